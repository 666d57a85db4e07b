''' <summary>
''' Helpers shared by the calculator, the number class and the ini reader.
''' </summary>
Class clsPub
    ''' <summary>
    ''' Reports a file or program error on the console: the messages, each extra one on a line of
    ''' its own, then the file name and line number of every stack frame. The program goes on.
    ''' </summary>
    Friend Shared Sub ErrMsg(ByVal StackTrace As StackTrace, ByVal sErrMsg As String,
Optional ByVal sErrMsg2 As String = "", Optional ByVal sErrMsg3 As String = "",
Optional ByVal sErrMsg4 As String = "")
        If sErrMsg2 <> "" Then sErrMsg = sErrMsg & vbCrLf & sErrMsg2
        If sErrMsg3 <> "" Then sErrMsg = sErrMsg & vbCrLf & sErrMsg3
        If sErrMsg4 <> "" Then sErrMsg = sErrMsg & vbCrLf & sErrMsg4

        Dim StackMsg As String = ""
        For Each objFrame As StackFrame In StackTrace.GetFrames
            StackMsg = StackMsg & vbCrLf & objFrame.GetFileName & " : " & objFrame.GetFileLineNumber
        Next
        System.Console.WriteLine(sErrMsg & vbCrLf & StackMsg)
    End Sub

    ''' <summary>
    ''' Index of the last character of s that is neither a space nor a tab, or -1 when there is none.
    ''' </summary>
    Friend Shared Function GetLastStr(ByVal s As String) As Integer
        Return s.TrimEnd(" "c, ControlChars.Tab).Length - 1
    End Function
End Class
