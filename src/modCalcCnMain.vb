''' <summary>
''' Prints a greeting, then passes the command-line arguments to clsmtCalc.Main2.
''' </summary>
Module modCalcCnMain
    <STAThread>
    Sub Main(args As String())
        System.Console.WriteLine("Hello, VB!")
        Dim objCalc As New clsmtCalc
        objCalc.Main2(args)
    End Sub
End Module
