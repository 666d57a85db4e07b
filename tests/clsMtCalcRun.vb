''' <summary>
''' Starts the built MtCalc.exe with mono in a temporary folder of its own, so that its MtCalc.ini
''' is written there, types on its standard input and reads back what it printed.
''' </summary>
Friend Class clsMtCalcRun
    Friend ReadOnly Property Folder As String = Path.Combine(Path.GetTempPath(), "mtcalc-" & Guid.NewGuid().ToString("N"))

    Friend Sub New()
        Directory.CreateDirectory(Folder)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MtCalc.exe"), Path.Combine(Folder, "MtCalc.exe"))
    End Sub

    Friend ReadOnly Property IniPath As String
        Get
            Return Path.Combine(Folder, "MtCalc.ini")
        End Get
    End Property

    ''' <summary>
    ''' Types the lines, which must end the program, and returns its output split at its "&gt;"
    ''' prompts: item 0 is the banner and item n the answer to the n-th prompt, trimmed.
    ''' </summary>
    Friend Function Run(ParamArray sLines() As String) As String()
        Dim sOutput As String = Execute("mono", "MtCalc.exe", sLines.Select(Function(s) s & vbLf), 0)
        Return sOutput.Replace(vbCr, "").Split({vbLf & ">"}, StringSplitOptions.None).Select(Function(s) s.Trim()).ToArray()
    End Function

    ''' <summary>
    ''' Runs the program on a terminal that script(1) makes, so that Console.ReadKey reads the keys
    ''' typed, and types each item after a pause. Returns all that the terminal showed.
    ''' </summary>
    Friend Function RunInTerminal(ParamArray sKeys() As String) As String
        Return Execute("script", "-qfec ""mono MtCalc.exe"" /dev/null", sKeys, 500)
    End Function

    Private Function Execute(sProgram As String, sArgs As String, sInputs As IEnumerable(Of String), nPause As Integer) As String
        Dim objInfo As New ProcessStartInfo(sProgram, sArgs)
        objInfo.UseShellExecute = False
        objInfo.RedirectStandardInput = True
        objInfo.RedirectStandardOutput = True
        objInfo.StandardOutputEncoding = Text.Encoding.UTF8
        objInfo.WorkingDirectory = Folder
        objInfo.EnvironmentVariables("TERM") = "xterm"
        Using objProcess As Process = Process.Start(objInfo)
            Dim objOutput As Task(Of String) = objProcess.StandardOutput.ReadToEndAsync()
            For Each sInput As String In sInputs
                Threading.Thread.Sleep(nPause)
                objProcess.StandardInput.Write(sInput)
                objProcess.StandardInput.Flush()
            Next
            objProcess.StandardInput.Close()
            If Not objProcess.WaitForExit(30000) Then
                objProcess.Kill()
                Throw New TimeoutException("MtCalc did not end after: " & String.Join(" | ", sInputs))
            End If
            Return objOutput.Result
        End Using
    End Function
End Class
