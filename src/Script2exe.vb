' Runs an awk script through an external awk interpreter, passing the script on the interpreter's
' standard input and the user's file names as data files. The script pulls figure references and
' "term numeral" pairs out of English patent-style text and prints them as two sorted lists. If
' standard input is redirected, Main first saves it to a Shift_JIS temp file and adds that file as
' the last data file. It waits for the interpreter to exit before deleting that file. Words in a
' data file named NOISE.txt act as term delimiters, so NOISE.txt must be named before the text
' files it applies to.
Option Explicit
Class Script2exe
Public Shared Sub Main( ByVal args() As String)
Dim startInfo As System.Diagnostics.ProcessStartInfo
Dim TMPFILE As String
Dim PROG As String = "mawk.exe"
Dim MBCSPATCH As String = " {1.3.3 Adaptation for MBCS (P. yedoensis R28) by KIMURA Koichi} "
' "-f -" makes the interpreter read its program from its own standard input, which is filled and
' closed below.
Dim ARGS1 As String = " -f - "
Dim p As System.Diagnostics.Process = Nothing
If args.Length = 0 Then
Else
     Dim arg As String
     For Each arg In args
		Dim quoted As String = arg
		' Arguments containing a space or tab are wrapped in double quotes, with inner quotes
		' backslash-escaped, so each stays one argument; other arguments pass unchanged.
		If arg.IndexOfAny(New Char() {" "c, ControlChars.Tab}) >= 0 Then
			quoted = """" + arg.Replace("""", "\""") + """"
		End If
		ARGS1=ARGS1 + " " + quoted
     Next arg
End If
startInfo = New System.Diagnostics.ProcessStartInfo(PROG)
startInfo.Arguments = ARGS1
startInfo.UseShellExecute = False
startInfo.RedirectStandardInput = True
TMPFILE = Nothing
p = Nothing
' Standard input is read to the end here, before the child starts, because the child's own
' standard input is already taken by the script. Appending the temp file last means it is
' processed after every named file, including NOISE.txt.
If Console.IsInputRedirected Then
	TMPFILE = System.IO.Path.GetTempFileName()
	Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
	Dim stream As New System.IO.StreamWriter(TMPFILE, false, enc)
	stream.Write(Console.In.ReadToEnd())
	stream.Close()
	startInfo.Arguments = ARGS1 + " """ + TMPFILE + """"
End If
Dim me_exe As String = System.IO.Path.GetFileName( _
	System.Reflection.Assembly.GetExecutingAssembly().Location )
Try
	p = System.Diagnostics.Process.Start(startInfo)
	p.StandardInput.WriteLine("#######################################")
	p.StandardInput.WriteLine("# 2024/07/02 eng_symbol2.awk")
	p.StandardInput.WriteLine("# listing symbols out of english pat spec.")
	p.StandardInput.WriteLine("#######################################")
	p.StandardInput.WriteLine("BEGIN{")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("#fugo=""[0-9]+[a-zA-Z-]*""")
	p.StandardInput.WriteLine("#fugo=""^[0-9]+[a-zA-Z]*$""")
	p.StandardInput.WriteLine("fugo=""[0-9]+[a-zA-Z]*$""")
	p.StandardInput.WriteLine("")
	' Worked example: "FIGS. 1-3 show" yields str_fig "FIGS. 1-3". The s-sub, dash and comma steps
	' turn it into "FIG,1,3", which splits into FIG.01 and FIG.03. A range gives only its
	' endpoints.
	p.StandardInput.WriteLine("figpat=""[Ff][Ii][Gg][UuRrEesS]*[. ]+[0-9]+[0-9]*[A-Za-z]*(and|to|,|[- ]|[0-9]|[0-9][A-Za-z])*[^0-9a-zA-Z]""")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("}")
	p.StandardInput.WriteLine("################")
	p.StandardInput.WriteLine("{")
	p.StandardInput.WriteLine("	if(FILENAME == ""NOISE.txt"") {")
	p.StandardInput.WriteLine("		delimiters[tolower($1)];")
	p.StandardInput.WriteLine("	}else{")
	p.StandardInput.WriteLine("       while(  match($0,figpat)){")
	p.StandardInput.WriteLine("			str_fig=substr($0,RSTART,RLENGTH);")
	p.StandardInput.WriteLine("#print "">>> "" str_fig;")
	p.StandardInput.WriteLine("			gsub(/[^0-9a-zA-Z]$/,"""",str_fig)")
	p.StandardInput.WriteLine("            sub(str_fig,"""",$0);")
	p.StandardInput.WriteLine("			")
	p.StandardInput.WriteLine("			sub(/[sS][\. ]/,"","",str_fig)")
	p.StandardInput.WriteLine("			gsub(/[ -]/,"","",str_fig)")
	p.StandardInput.WriteLine("			gsub(/and/,"","",str_fig)")
	p.StandardInput.WriteLine("			gsub(/to/,"","",str_fig)")
	p.StandardInput.WriteLine("			gsub(/\./,"","",str_fig)")
	p.StandardInput.WriteLine("			gsub(/,+/,"","",str_fig)")
	p.StandardInput.WriteLine("			gsub(/,$/,"""",str_fig)")
	p.StandardInput.WriteLine("#print ""++++""str_fig;")
	p.StandardInput.WriteLine("			if(match(str_fig,/,/)){")
	p.StandardInput.WriteLine("				nf=split(str_fig,ff,/[\.,]/);")
	p.StandardInput.WriteLine("				for(i=2;i<=nf;i++){")
	p.StandardInput.WriteLine("					match(ff[i],/[0-9]+/)")
	' A one-digit number is stored with a leading 0, e.g. FIG.05, and the END block turns ".0"
	' back into "." for printing.
	p.StandardInput.WriteLine("					if(RLENGTH >= 2){")
	p.StandardInput.WriteLine("						zuban[ ff[1] ""."" ff[i] ]")
	p.StandardInput.WriteLine("					}else{")
	p.StandardInput.WriteLine("						zuban[ ff[1] "".0"" ff[i] ]")
	p.StandardInput.WriteLine("					}")
	p.StandardInput.WriteLine("				}")
	p.StandardInput.WriteLine("			}else{")
	p.StandardInput.WriteLine("				match(str_fig,/[0-9]+/)")
	p.StandardInput.WriteLine("				if(RLENGTH >= 2){")
	p.StandardInput.WriteLine("       	         		zuban[str_fig];")
	p.StandardInput.WriteLine("				}else{")
	p.StandardInput.WriteLine("					gsub(/\./,"".0"",str_fig)")
	p.StandardInput.WriteLine("	                		zuban[str_fig];")
	p.StandardInput.WriteLine("				}")
	p.StandardInput.WriteLine("			} ")
	p.StandardInput.WriteLine("       }")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("############")
	' In awk, & in a replacement is the matched text, so each of , . ; ( ) becomes its own
	' space-padded field instead of being glued to a numeral.
	p.StandardInput.WriteLine("    gsub(""[,\.;\(\)]"","" & "");")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("		b="""";a="""";				")
	p.StandardInput.WriteLine("#print $0;")
	p.StandardInput.WriteLine("    gsub(/(may|might|can|could|shall|should) [a-zA-Z]+ /,"" "");")
	p.StandardInput.WriteLine("#print ""xxx"" $0;")
	' Fields are scanned right to left. A numeral-like field (digits then optional letters, e.g.
	' 12 or 10a) becomes b, and the non-delimiter words before it are prepended to a. Example:
	' with "the" in NOISE.txt, "the support plate 12" stores "12<TAB>support plate 12", with value
	' 2, the digit count of 12.
	p.StandardInput.WriteLine("	for(i=NF;i>=1;i--){")
	p.StandardInput.WriteLine("#print $i;")
	p.StandardInput.WriteLine("		if($i ~ fugo){")
	p.StandardInput.WriteLine("				if( b != """"  && a !="""" ){")
	p.StandardInput.WriteLine("					match(b,/^[0-9]+/);")
	p.StandardInput.WriteLine("					a = b ""\t"" a b;")
	p.StandardInput.WriteLine("				 	aaa[a]=RLENGTH;")
	p.StandardInput.WriteLine("					a="""";b="""";")
	p.StandardInput.WriteLine("				}")
	p.StandardInput.WriteLine("			b=$i;")
	p.StandardInput.WriteLine("		} else {")
	p.StandardInput.WriteLine("			if( !(tolower($i) in delimiters) ){")
	p.StandardInput.WriteLine("				if( b != """" )")
	p.StandardInput.WriteLine("					 a= $i "" "" a; ")
	p.StandardInput.WriteLine("#print b,""---"",a")
	p.StandardInput.WriteLine("			} else {")
	p.StandardInput.WriteLine("				if( b != """"  && a !="""" ){")
	p.StandardInput.WriteLine("					match(b,/^[0-9]+/);")
	p.StandardInput.WriteLine("					a = b ""\t"" a  b;")
	p.StandardInput.WriteLine("				 	aaa[a]=RLENGTH;")
	p.StandardInput.WriteLine("				}")
	p.StandardInput.WriteLine("		          b="""";a="""";				")
	p.StandardInput.WriteLine("			}")
	p.StandardInput.WriteLine("		}")
	p.StandardInput.WriteLine("	}")
	p.StandardInput.WriteLine("  }")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("}")
	p.StandardInput.WriteLine("#########")
	p.StandardInput.WriteLine("END{")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("print ""========== SYMBOLS ==========""")
	p.StandardInput.WriteLine("print """"")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("	n=1;")
	' Each collected entry is copied into a 1-based array because the sort works on index ranges
	' 1..n-1.
	p.StandardInput.WriteLine("	for( x in aaa){")
	p.StandardInput.WriteLine("# print aaa[x],x;")
	p.StandardInput.WriteLine("		out[n++]=x;")
	p.StandardInput.WriteLine("	}")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("	sort(out,1,n-1);")
	p.StandardInput.WriteLine("	for(i=1;i<n;i++){")
	' Entries whose text contains "claim" or "Claim" followed by a space or digit are left out of
	' the symbol list.
	p.StandardInput.WriteLine("		if(match(out[i],/[cC]laim[ 0-9]+/)){")
	p.StandardInput.WriteLine("		}else{")
	p.StandardInput.WriteLine("			print out[i];")
	p.StandardInput.WriteLine("		}")
	p.StandardInput.WriteLine("	}")
	p.StandardInput.WriteLine("######## FIGS ##################")
	p.StandardInput.WriteLine("print """"")
	p.StandardInput.WriteLine("print ""===== FIGS =====""")
	p.StandardInput.WriteLine("print """"")
	p.StandardInput.WriteLine("")
	' The FIGS entries have no tab, so acomp takes its plain string branch and never reads aaa
	' after it is deleted.
	p.StandardInput.WriteLine("delete aaa;")
	p.StandardInput.WriteLine("	n=1")
	p.StandardInput.WriteLine("	for( x in zuban){")
	p.StandardInput.WriteLine("		if(match(x,/[0-9]+/)){")
	p.StandardInput.WriteLine("				y=substr(x,RSTART,RLENGTH);")
	' The figure number is right-aligned to width 4 and used as a prefix, so plain string sorting
	' orders, e.g., "   2 FIG.02" before "  10 FIG.10".
	p.StandardInput.WriteLine("				y=sprintf(""%4d"",y);")
	p.StandardInput.WriteLine("				out9[n++]=y "" "" x;")
	p.StandardInput.WriteLine("		}")
	p.StandardInput.WriteLine("	}")
	p.StandardInput.WriteLine("	sort(out9,1,n-1);")
	p.StandardInput.WriteLine("	for(i=1;i<n;i++){")
	p.StandardInput.WriteLine("			gsub(/\.0/,""."",out9[i]);")
	p.StandardInput.WriteLine("			print out9[i];")
	p.StandardInput.WriteLine("	}")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("}")
	p.StandardInput.WriteLine("")
	p.StandardInput.WriteLine("function swap(A,i,j,    t){")
	p.StandardInput.WriteLine("        t=A[i];A[i] = A[j]; A[j] = t")
	p.StandardInput.WriteLine("}")
	p.StandardInput.WriteLine("function sort(A,l,r,    i,last){")
	p.StandardInput.WriteLine("        if(l >= r) ")
	p.StandardInput.WriteLine("                return")
	' Quicksort with a random pivot moved to position l. Elements for which acomp(x, pivot) is
	' true are gathered after it, then the pivot is swapped into place and both sides are sorted
	' recursively.
	p.StandardInput.WriteLine("        swap(A,l,l+int((r-l+1)*rand()))")
	p.StandardInput.WriteLine("        last=l")
	p.StandardInput.WriteLine("        for(i=l+1;i<=r;i++)")
	p.StandardInput.WriteLine("                if( acomp(A[i],A[l]) ) ")
	p.StandardInput.WriteLine("                        swap(A,++last,i)")
	p.StandardInput.WriteLine("        swap(A,l,last)")
	p.StandardInput.WriteLine("        sort(A,l,last-1)")
	p.StandardInput.WriteLine("        sort(A,last+1,r)")
	p.StandardInput.WriteLine("}")
	p.StandardInput.WriteLine("function acomp(A,B,  la,aa,bb){")
	p.StandardInput.WriteLine("		split(A,aa,""\t"")")
	p.StandardInput.WriteLine("		split(B,bb,""\t"")")
	p.StandardInput.WriteLine("	")
	' Tab-containing symbol entries sort by the digit count of their numeral first, so all
	' two-digit numerals precede three-digit ones. Within the same numeral, shorter entries come
	' first; otherwise plain string order decides.
	p.StandardInput.WriteLine("	if(index(A,""\t"")){")
	p.StandardInput.WriteLine("        if(aaa[A] == aaa[B]){")
	p.StandardInput.WriteLine("		if ( aa[1] == bb[1] ) return (length(A) < length(B))")
	p.StandardInput.WriteLine("		else return ( A < B)")
	p.StandardInput.WriteLine("        }else    return (aaa[A] <  aaa[B])")
	p.StandardInput.WriteLine("        ")
	p.StandardInput.WriteLine("     }else{")
	p.StandardInput.WriteLine("     #FIGS")
	p.StandardInput.WriteLine("#     		if ( length(aa[1]) == length(bb[1]) ){")
	p.StandardInput.WriteLine("     			return ( A < B)")
	p.StandardInput.WriteLine("#			}else{")
	p.StandardInput.WriteLine("#				if(length(A) == length(B)) return (A < B)")
	p.StandardInput.WriteLine("#			 	else return (length(aa[1]) < length(bb[1]))")
	p.StandardInput.WriteLine("#			}")
	p.StandardInput.WriteLine("     }")
	p.StandardInput.WriteLine("}")
	' Closing the child's standard input ends the program text. The interpreter then runs the
	' script on the data files, and its output goes straight to this console because standard
	' output is not redirected.
	p.StandardInput.Close()
	' Waiting here keeps the temp file in place until the interpreter has finished reading it.
	p.WaitForExit()
Catch ex As System.Exception
	Console.WriteLine(ex.Message)
	Console.Error.WriteLine( me_exe + "の実行には　" + PROG + "　が必要です。" )
	Console.Error.WriteLine( PROG + MBCSPATCH + " expected for this EXE." )
End Try
' The same condition that created TMPFILE guards the delete, so it is only removed when it was
' actually made.
If Console.IsInputRedirected Then
	My.Computer.FileSystem.DeleteFile( TMPFILE )
End If
End Sub
End Class
