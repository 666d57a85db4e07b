''' <summary>
''' Starts the built MtCalc.exe with mono in a temporary folder of its own, so that its MtCalc.ini
''' is written there, types the given lines on its standard input and reads back its output.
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
    ''' Returns what the program printed, split at its "&gt;" prompts: item 0 is the banner and
    ''' item n the answer to the n-th prompt, trimmed. The lines must end the program.
    ''' </summary>
    Friend Function Run(ParamArray sLines() As String) As String()
        Dim objInfo As New ProcessStartInfo("mono", """" & Path.Combine(Folder, "MtCalc.exe") & """")
        objInfo.UseShellExecute = False
        objInfo.RedirectStandardInput = True
        objInfo.RedirectStandardOutput = True
        objInfo.StandardOutputEncoding = Text.Encoding.UTF8
        objInfo.WorkingDirectory = Folder
        Using objProcess As Process = Process.Start(objInfo)
            Dim objOutput As Task(Of String) = objProcess.StandardOutput.ReadToEndAsync()
            For Each sLine As String In sLines
                objProcess.StandardInput.WriteLine(sLine)
            Next
            objProcess.StandardInput.Close()
            If Not objProcess.WaitForExit(30000) Then
                objProcess.Kill()
                Throw New TimeoutException("MtCalc did not end after: " & String.Join(" | ", sLines))
            End If
            Return objOutput.Result.Replace(vbCr, "").Split({vbLf & ">"}, StringSplitOptions.None).Select(Function(s) s.Trim()).ToArray()
        End Using
    End Function
End Class
