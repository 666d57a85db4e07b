''' <summary>
''' The rules that the jobs rest on, each through the program as a user runs it.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub DivisionTruncatesTowardZeroAndTheRemainderTakesTheDividendsSign()
        ' -7/2 gives -3, not -4, and -7 mod 2 gives -1. With x = -2, 7 mod x gives 1, since 7 =
        ' (-3)(-2) + 1.
        Dim r() As String = New clsMtCalcRun().Run("-7/2", "-7 mod 2", "x = -2", "7/x", "7 mod x", "q")
        Assert.Equal({"-3", "-1", "Constant variable ""x"" is registered. value is -2.", "-3", "1"}, r.Skip(1).Take(5))
    End Sub

    <Fact>
    Public Sub NumbersFarPastALongMultiplyAndDivideBackExactly()
        ' 12345 is below 3**150, so the division drops it exactly and the remainder returns it.
        Dim r() As String = New clsMtCalcRun().Run("big = (2**200)*(3**150)+12345", "big/(3**150) - 2**200", "big mod (3**150)", "q")
        Assert.Equal({"0", "12,345"}, r.Skip(2).Take(2))
    End Sub

    <Fact>
    Public Sub PowerAndFactorialStopAt1000()
        ' Exponent 1001 is cut to 1000, giving 2 where 4 is true, and 1001! becomes 1000!, giving
        ' 1. "8!!" gives 8*6*4*2 = 384.
        Dim r() As String = New clsMtCalcRun().Run("(2^1001) / (2^999)", "1001! / 1000!", "8!!", "q")
        Assert.Equal("warning : Pow operation(num**num,num^num) is automatically limitted To 1000 loop." & vbLf & "2", r(1))
        Assert.Equal("warning : factorial(number!) operation is automatically limitted To 1000 loop." & vbLf & "1", r(2))
        Assert.Equal("384", r(3))
    End Sub

    <Fact>
    Public Sub SaveKeepsCommentsAndForeignLinesAndWritesKeysSorted()
        Dim objRun As New clsMtCalcRun()
        File.WriteAllLines(objRun.IniPath, {"# my notes", "[ application global ]", "pertmit_iniSave=""True""", "", "[ global const variable ]",
                                            "rem old values", "n=""5""", "", "[ other ]", "k=""v"""})
        ' The file already grants permission, so "save v" writes without "save on".
        objRun.Run("b = 2", "a = 1", "save v", "save off", "q")
        ' Comments, the stored n and the foreign section survive. Keys are sorted, and an empty
        ' functions section is added.
        Assert.Equal({"# my notes", "[ application global ]", "pertmit_iniSave=""True""", "", "[ global const variable ]", "rem old values",
                      "a=""1""", "b=""2""", "n=""5""", "", "[ functions ]", "", "[ other ]", "k=""v"""}, File.ReadAllLines(objRun.IniPath))
    End Sub

    <Fact>
    Public Sub ALongValueIsWrappedOverLinesAndReadsBackWhole()
        Dim objRun As New clsMtCalcRun()
        objRun.Run("save on", "save linecharcount 30", "big = 2**200", "q")
        ' The 30-character limit wraps 2**200 into a "big=" line plus three lines starting with
        ' two tabs.
        Assert.Equal(4, File.ReadAllLines(objRun.IniPath).Count(Function(s) s.StartsWith("big=") OrElse s.StartsWith(vbTab & vbTab)))
        Assert.Equal("0", objRun.Run("big - 2**200", "q")(1))
    End Sub
End Class
