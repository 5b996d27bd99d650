' Starts the built App.exe with mono as a user does: from the project's root, so that the shipped
' NOISE.txt is read, with stubs/ first on PATH unless a test leaves it off.
Public Class AppTests
	Implements IDisposable
	''' <summary>
	''' The expected listing below shows how this text should come out: 10 and 14 occur twice but
	''' are listed once, "FIGS. 2 and 3" yields figures 2 and 3, and "Fig. 4A" is listed as figure 4
	''' with its label kept.
	''' </summary>
	Const Spec As String = "The housing 12 has a lid 14." & vbLf & _
		"The shaft 10 lid 14 is open." & vbLf & _
		"As shown in FIG. 1, the base 9 supports a shaft 10 and a lever 11a." & vbLf & _
		"FIGS. 2 and 3 show the lid 14 in section, and Fig. 4A shows the spring 16." & vbLf & _
		"FIG. 12 is a view of the device according to claim 1." & vbLf

	Const Listing As String = "========== SYMBOLS ==========" & vbLf & vbLf & _
		"9" & vbTab & "base 9" & vbLf & _
		"10" & vbTab & "shaft 10" & vbLf & _
		"11a" & vbTab & "lever 11a" & vbLf & _
		"12" & vbTab & "housing 12" & vbLf & _
		"14" & vbTab & "lid 14" & vbLf & _
		"16" & vbTab & "spring 16" & vbLf & vbLf & _
		"===== FIGS =====" & vbLf & vbLf & _
		"   1 FIG.1" & vbLf & "   2 FIG.2" & vbLf & "   3 FIG.3" & vbLf & "   4 Fig.4A" & vbLf & "  12 FIG.12" & vbLf

	''' <summary>
	''' Each test gets its own random directory under the system temp path, which Dispose removes.
	''' </summary>
	ReadOnly Work As String = System.IO.Directory.CreateDirectory( _
		System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName())).FullName
	''' <summary>
	''' App.exe is given this directory as TMPDIR, so tests can check that it leaves no temporary
	''' files.
	''' </summary>
	ReadOnly TempDir As String = System.IO.Directory.CreateDirectory(System.IO.Path.Combine(Work, "tmp")).FullName

	' Returns standard output and error of App.exe started with arguments, fed input on its stdin.
	Function Run(ByVal arguments As String, ByVal input As String, ByVal withStubs As Boolean, ByRef errors As String) As String
		Dim root As String = AppDomain.CurrentDomain.BaseDirectory
		' Walks up from the build output until a directory holding NOISE.txt is found. TrimEnd is
		' needed because BaseDirectory ends in "/", and GetDirectoryName would otherwise return
		' the same path.
		Do Until System.IO.File.Exists(System.IO.Path.Combine(root, "NOISE.txt"))
			root = System.IO.Path.GetDirectoryName(root.TrimEnd("/"c))
		Loop
		' The executable comes from the build output, while the working directory is the root
		' found above.
		Dim exe As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe")
		Dim info As New System.Diagnostics.ProcessStartInfo("mono", """" & exe & """ " & arguments)
		info.UseShellExecute = False
		info.WorkingDirectory = root
		info.RedirectStandardInput = True
		info.RedirectStandardOutput = True
		info.RedirectStandardError = True
		info.EnvironmentVariables("TMPDIR") = TempDir
		If withStubs Then
			' Puts the stubs directory in front of the existing PATH, joined with ":" as on Unix,
			' so its programs are found first.
			info.EnvironmentVariables("PATH") = System.IO.Path.Combine(root, "stubs") & ":" & info.EnvironmentVariables("PATH")
		End If
		Dim p As System.Diagnostics.Process = System.Diagnostics.Process.Start(info)
		p.StandardInput.Write(input)
		' Closing stdin gives App.exe end of input, so it can finish reading redirected text.
		p.StandardInput.Close()
		Dim output As String = p.StandardOutput.ReadToEnd()
		errors = p.StandardError.ReadToEnd()
		p.WaitForExit()
		Return output
	End Function

	''' <summary>
	''' The recursive delete also removes TempDir.
	''' </summary>
	Sub Dispose() Implements IDisposable.Dispose
		System.IO.Directory.Delete(Work, True)
	End Sub

	Function WriteSpec(ByVal name As String) As String
		Dim path As String = System.IO.Path.Combine(Work, name)
		System.IO.File.WriteAllText(path, Spec)
		' The quotes keep a path with spaces as one argument.
		Return """" & path & """"
	End Function

	<Fact>
	Sub SpecFilesOnTheCommandLineAreListed()
		Dim errors As String = Nothing
		Assert.Equal(Listing, Run("NOISE.txt " & WriteSpec("spec.txt"), "", True, errors))
		Assert.Equal("", errors)
	End Sub

	<Fact>
	Sub SpecOnRedirectedInputIsListedAndItsTempFileDeleted()
		Dim errors As String = Nothing
		Assert.Equal(Listing, Run("NOISE.txt", Spec, True, errors))
		Assert.Empty(System.IO.Directory.GetFiles(TempDir))
	End Sub

	<Fact>
	Sub MissingMawkIsReportedAndTheTempFileStillDeleted()
		Dim errors As String = Nothing
		' Stubs are left off PATH here.
		Dim output As String = Run("NOISE.txt", Spec, False, errors)
		Assert.DoesNotContain("SYMBOLS", output)
		' The trailing newline is trimmed first, so an error text of two lines splits into exactly
		' two entries.
		Dim lines() As String = errors.TrimEnd(ControlChars.Lf).Split(ControlChars.Lf)
		Assert.Equal(2, lines.Length)
		Assert.All(lines, Sub(line) Assert.Contains("mawk.exe", line))
		Assert.Empty(System.IO.Directory.GetFiles(TempDir))
	End Sub

	<Fact>
	Sub SpecFileWhoseNameHoldsASpaceIsRead()
		Dim errors As String = Nothing
		Assert.Equal(Listing, Run("NOISE.txt " & WriteSpec("my spec.txt"), "", True, errors))
	End Sub
End Class
