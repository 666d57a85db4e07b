''' <summary>
''' One test a job of MtCalc, each through the program as a user runs it.
''' </summary>
Public Class JobTests
    <Fact>
    Public Sub Arithmetic()
        Dim r() As String = New clsMtCalcRun().Run("1+2*3-4", "2**4", "5!", "100 mod 7", "123456789*987654321", "1+_", "2", "1/0", "q")
        Assert.Equal({"3", "16", "120", "2", "121,932,631,,112,635,269", "3", "zero divide done. near > ""/0"".", ""}, r.Skip(1))
    End Sub
End Class
