''' <summary>
''' One test a job of MtCalc, each through the program as a user runs it.
''' </summary>
Public Class JobTests
    <Fact>
    Public Sub Arithmetic()
        ' "1+_" ends in "_", so "2" continues it and the pair gives one "3" under a single ">"
        ' split. That is why ten typed lines give nine items after the banner.
        Dim r() As String = New clsMtCalcRun().Run("1+2*3-4", "2**4", "5!", "100 mod 7", "123456789*987654321", "1+_", "2", "1/0", "-5*0", "q")
        ' Results are grouped by three with "," and by nine with ",,". For example,
        ' 121932631112635269 shows as 121,932,631,,112,635,269. The trailing "" is what follows
        ' the prompt that read "q".
        Assert.Equal({"3", "16", "120", "2", "121,932,631,,112,635,269", "3", "zero divide done. near > ""/0"".", "0", ""}, r.Skip(1))
    End Sub

    <Fact>
    Public Sub Brackets()
        ' "{}" and "[]" work like "()". A bracket pair may carry a number, written "1_(...)_1",
        ' "(_12...)_12" or "12_(...12_)", and the two numbers must match.
        Dim r() As String = New clsMtCalcRun().Run("4+(1+2+3+4)", "{1+[2*3]}", "1_(2*3)_1", "(_12 1+2 )_12", "12_( 3*3 12_)", "( ]", "1_(2*3)_2", "1+(2)x", "q")
        ' Take(5) keeps the five sums. The last three inputs give messages with more text after
        ' them, so only their starts are checked.
        Assert.Equal({"14", "7", "6", "3", "9"}, r.Skip(1).Take(5))
        Assert.StartsWith("un matched bracket From ""("" vs To ""]""", r(6))
        ' "1_(" must close with ")_1", and ")_2" does not. The message names the end bracket it
        ' looked for.
        Assert.StartsWith("not found numbered-end-bracket ""1_)""", r(7))
        Assert.StartsWith("cant recognize string ""x"" after (...).", r(8))
    End Sub

    <Fact>
    Public Sub NumberInputForms()
        ' Commas inside numbers are dropped, and "0x" and "&h" start hex. "abc" with no prefix
        ' still reads as hex. The last input has 70 groups of sixteen zeros before its final
        ' group.
        Dim r() As String = New clsMtCalcRun().Run("1,234+1", "0xff", "&h12,34,56", "123456789,,123456789", "abc",
                                                    "0x0123456789abcdef,0123456789abcdef", "-0x0123456789abcdef,0123456789abcdef", "0000000000001",
                                                    "0x" & String.Join(",", Enumerable.Repeat("0000000000000000", 70)) & ",0000000000000001", "q")
        ' "&h12,34,56" is 0x123456 = 1193046, and "abc" is 0xabc = 2748. Leading zeros vanish
        ' however many there are, so both last inputs print "1". A minus sign applies to hex input
        ' too.
        Assert.Equal({"1,235", "255", "1,193,046", "123,456,789,,123,456,789", "2,748",
                      "1,,512,366,075,,204,170,929,,049,582,354,,406,559,215", "-1,,512,366,075,,204,170,929,,049,582,354,,406,559,215", "1", "1", ""}, r.Skip(1))
    End Sub

    <Fact>
    Public Sub DisplayFormats()
        Dim sFormats() As String = {"d", "n", "dmt", "nmt", "x", "xb", "xw", "xdw", "xqw"}
        ' r(1) is the big number itself, r(2) to r(10) are the nine "/" switches in list order,
        ' and r(11) is the answer to "255".
        Dim r() As String = New clsMtCalcRun().Run({"123456789012345678901234567890"}.Concat(sFormats.Select(Function(s) "/" & s)).Concat({"255", "q"}).ToArray())
        ' d prints plain digits, n groups by three, dmt groups by nine with ",,", and nmt does
        ' both. x is lowercase hex, and xb, xw, xdw and xqw group it by 2, 4, 8 and 16 digits with
        ' the leftmost group zero-padded.
        Dim sShown() As String = {"123456789012345678901234567890", "123,456,789,012,345,678,901,234,567,890",
            "123,,456789012,,345678901,,234567890", "123,,456,789,012,,345,678,901,,234,567,890", "18ee90ff6c373e0ee4e3f0ad2",
            "01,8e,e9,0f,f6,c3,73,e0,ee,4e,3f,0a,d2", "0001,8ee9,0ff6,c373,e0ee,4e3f,0ad2", "00000001,8ee90ff6,c373e0ee,4e3f0ad2",
            "000000018ee90ff6,c373e0ee4e3f0ad2"}
        For i As Integer = 0 To sFormats.Length - 1
            ' Each switch answer reprints the last result in the new form on a second line.
            Assert.Equal("Display number To """ & sFormats(i) & """ mode." & vbLf & sShown(i), r(i + 2))
        Next
        ' Under xqw even a small value fills a whole sixteen-digit group, so 255 becomes
        ' 00000000000000ff.
        Assert.Equal("00000000000000ff", r(11))
    End Sub

    <Fact>
    Public Sub ParserModes()
        ' "v" alone only reports the mode, while "v1" and "v2" set it. The first answer shows the
        ' program starts in V2.
        Dim r() As String = New clsMtCalcRun().Run("v", "v1", "2*3+4", "v", "v2", "v", "q")
        Assert.Equal({"V2 mode.", "V1 mode.", "10", "V1 mode.", "V2 mode.", "V2 mode.", ""}, r.Skip(1))
    End Sub

    <Fact>
    Public Sub Variables()
        ' "__result" gives 6 from "x*2", so registering, updating or removing x leaves the last
        ' result as it was.
        Dim r() As String = New clsMtCalcRun().Run("x = 3", "x*2", "x = 4", "__result", "x =", "x", "sum = 1", "2+2", "q")
        Assert.Equal("Constant variable ""x"" is registered. value is 3.", r(1))
        Assert.Equal("6", r(2))
        Assert.Equal("Constant variable ""x"" Is updated to new value. value is from 3 to 4.", r(3))
        Assert.Equal("6", r(4))
        Assert.Equal("Constant variable ""x"" Is UN-resigered. value was 4.", r(5))
        ' Once "x =" removes x, the name no longer resolves and is read as a failed number.
        Assert.Equal("Unrecognized number. > x", r(6))
        ' "sum" is refused because it holds "m", the mod letter, and the echo starts at that "m".
        ' The next line still gives 4.
        Assert.Equal({"Cant use operator ""-+*/m^!"" Or bracket ""{}[]"" In func/varriable name. > m = 1", "4"}, r.Skip(7).Take(2))
    End Sub

    <Fact>
    Public Sub Functions()
        ' Functions are keyed by name and argument count, so "sq(a, b)" is added beside "sq(a)"
        ' rather than replacing it.
        Dim r() As String = New clsMtCalcRun().Run("sq(a) = a*a", "sq(5)", "sq(a) = a*a*a", "sq(2)", "sq(a, b) = a*b", "sq(2, 3)", "sq(2)",
                                                    "add(a, b) = a+b", "add(1,000, 2)", "add(1,2)", "a = 100", "sq(3)",
                                                    "sq(a) =", "sq(2)", "f(1a) = 1", "f(a, a) = 1", "f(1)", "q")
        Assert.StartsWith("function ""sq"" is registered", r(1))
        Assert.Equal("25", r(2))
        ' Defining "sq(a)" again with one argument replaces the body, so sq(2) gives 2*2*2 = 8.
        Assert.StartsWith("function ""sq( a )"" is update-registered", r(3))
        ' r(6) is sq(2, 3) = 6, and r(7) shows the one-argument sq still cubes.
        Assert.Equal({"8", "function ""sq"" is registered . > sq( a, b ) = "" a*b"" .", "6", "8"}, r.Skip(4).Take(4))
        ' "1,000" reads as one thousand, so 1000 + 2 = 1002, but "1,2" splits into two arguments,
        ' giving 3.
        Assert.Equal({"1,002", "3"}, r.Skip(9).Take(2))
        ' With a global a = 100, sq(3) still gives 27, because the argument a hides the variable
        ' of the same name.
        Assert.Equal("27", r(12))
        Assert.StartsWith("function ""sq( a )"" is un-registered", r(13))
        ' "sq(a) =" removed only the one-argument sq, so a one-argument call finds nothing even
        ' though sq(a, b) remains.
        Assert.StartsWith("un resigtered funcion ""sq""", r(14))
        Assert.StartsWith("bad argument variable name ""1a""", r(15))
        Assert.StartsWith("bad argument argument variable name", r(16))
        ' "f(1a)" and "f(a, a)" were both refused, so no f exists.
        Assert.StartsWith("un resigtered funcion ""f""", r(17))
    End Sub

    <Fact>
    Public Sub Lists()
        ' Names are defined in the order zz, b, sq, add to show that listing does not follow
        ' definition order.
        Dim r() As String = New clsMtCalcRun().Run("l a", "zz = 2", "b = 1", "sq(a) = a*a", "add(a, b) = a+b", "l a", "list v", "l f", "q")
        Assert.Equal("constant variable list:" & vbLf & "   no definition." & vbLf & "function definition list:" & vbLf & "   no definition.", r(1))
        Dim sVars As String = "constant variable list:" & vbLf & "   b = 1" & vbLf & "   zz = 2"
        ' Bodies keep the space that followed "=", hence "=  a+b". Entries come in name order: b
        ' before zz, add before sq.
        Dim sFuncs As String = "function definition list:" & vbLf & "   add( a, b ) =  a+b" & vbLf & "   sq( a ) =  a*a"
        Assert.Equal(sVars & vbLf & sFuncs, r(6))
        Assert.Equal({sVars, sFuncs}, r.Skip(7).Take(2))
    End Sub

    <Fact>
    Public Sub ContinuedInput()
        ' Continued lines add no ">" item. So r(2) is the registration of f(x) = x*10, joined from
        ' "x*_" and "10", and r(3) is f(4) = 40.
        Dim r() As String = New clsMtCalcRun().Run("1+_", "2+_", "3", "f(x) = x*_", "10", "f(4)", "q")
        Assert.Equal("6", r(1))
        Assert.Equal("40", r(3))
    End Sub

    <Fact>
    Public Sub SaveSwitch()
        Dim objRun As New clsMtCalcRun()
        ' "save a" comes before "save on", so r(3) is the refusal.
        Dim r() As String = objRun.Run("save", "x = 1", "save a", "save on", "save", "save off", "save", "q")
        Assert.Equal("Now save switch is ""off"".", r(1))
        Assert.Equal("Now Save If not permitted. Use ""save on"" command if you want save.", r(3))
        Assert.StartsWith("save switch is to ""on"".", r(4))
        Assert.Equal("Now save switch is ""on"".", r(5))
        Assert.StartsWith("save switch is to ""off"".", r(6))
        Assert.Equal("Now save switch is ""off"".", r(7))
        ' The switch alone writes no file, so no MtCalc.ini is left.
        Assert.False(File.Exists(objRun.IniPath))
    End Sub

    <Fact>
    Public Sub SaveAndLoad()
        Dim objRun As New clsMtCalcRun()
        ' The "save" commands write when typed: the file holds them although the switch ends off.
        ' z is stored only by "save a".
        objRun.Run("save on", "x = 3", "y = 7", "save v", "sq(a) = a*a", "save f", "z = 1", "save a", "save off", "q")
        ' Values are quoted, function keys look like "sq( a )", and bodies keep their leading
        ' space. The application section has no key after a run that ended with the switch off.
        Assert.Equal({"[ application global ]", "", "[ global const variable ]", "x=""3""", "y=""7""", "z=""1""", "",
                      "[ functions ]", "sq( a )="" a*a"""}, File.ReadAllLines(objRun.IniPath))
        ' This run starts with x, y, z and sq read from the file. x is removed and then set to 5,
        ' and sq is removed, before the loads.
        Dim r() As String = objRun.Run("save on", "x =", "x = 5", "sq(a) =", "load v", "l v", "load f", "sq(4)", "x =", "load a", "l a", "q")
        Assert.Equal("load Done.", r(5))
        ' "load v" puts x back to the stored 3 in place of 5.
        Assert.Equal("constant variable list:" & vbLf & "   x = 3" & vbLf & "   y = 7" & vbLf & "   z = 1", r(6))
        ' "load f" restores sq(a), so sq(4) = 16.
        Assert.Equal({"load Done.", "16"}, r.Skip(7).Take(2))
        Assert.StartsWith("constant variable list:" & vbLf & "   x = 3", r(11))
        r = objRun.Run("l a", "q")
        Assert.Equal("constant variable list:" & vbLf & "   x = 3" & vbLf & "   y = 7" & vbLf & "   z = 1" & vbLf &
                     "function definition list:" & vbLf & "   sq( a ) =  a*a", r(1))
        ' The second run quit with the switch on, so the permission key is written this time.
        Assert.Contains("pertmit_iniSave=""True""", File.ReadAllLines(objRun.IniPath))
    End Sub

    <Fact>
    Public Sub Settings()
        Dim objRun As New clsMtCalcRun()
        ' Each setting name alone reports its value, and with a value sets it. A value that is not
        ' a number is refused.
        Dim r() As String = objRun.Run("save on", "save linecharcount", "save linecharcount 60", "save tab", "save tab 4", "save tab x", "save linecharcount y",
                                       "save resultvalue", "save resultvalue on", "save saveresult", "save saveresult off", "save resultvalue on", "6*7", "q")
        ' The defaults are 80 characters a line and a tab size of 6. "saveresult" reports the same
        ' switch as "resultvalue".
        Assert.Equal({"one line character max count is 80 .", "new  1 line count is 60. Old value was 80.", "tab size is 6 .",
                      "new  tab size is 4. Old value was 6.", "unrecognized number ""x"" for tab size .", "unrecognized number ""y"" for 1 line count .",
                      "Now variable ""__result""  to save to ini file is ""off"" .",
                      "Now swich that saves calculation result variable ""__result"" to ini file is  on .",
                      "Now variable ""__result""  to save to ini file is ""on"" .",
                      "Now swich that saves calculation result variable ""__result"" to ini file is  off ."}, r.Skip(2).Take(10))
        ' The result switch was on at quit, so 6*7 = 42 is stored as __result.
        Assert.Contains("__result=""42""", File.ReadAllLines(objRun.IniPath))
        r = objRun.Run("save linecharcount", "save tab", "save resultvalue", "save", "q")
        Assert.Equal({"one line character max count is 60 .", "tab size is 4 .", "Now variable ""__result""  to save to ini file is ""on"" .",
                      "Now save switch is ""on""."}, r.Skip(1).Take(4))
        Dim lstIni As List(Of String) = File.ReadAllLines(objRun.IniPath).ToList()
        ' Index 2 places a key the program does not know right after the first global key. Its
        ' quoted value continues on a line starting with two tabs.
        lstIni.InsertRange(2, {"a_note=""first", vbTab & vbTab & "second"""})
        File.WriteAllLines(objRun.IniPath, lstIni)
        objRun.Run("save tab 5", "q")
        ' Rewriting for "save tab 5" keeps the foreign key and its continuation line in place, and
        ' the tab value becomes 5.
        Assert.Equal({"[ application global ]", "1LineCharacterCount=""60""", "a_note=""first", vbTab & vbTab & "second""", "pertmit_iniSave=""True""",
                      "Save_ResultValue_WhenQuit=""True""", "TabCharacterCount=""5"""}, File.ReadAllLines(objRun.IniPath).Take(7))
    End Sub

    <Fact>
    Public Sub SaveReset()
        Dim objRun As New clsMtCalcRun()
        objRun.Run("save on", "save a", "save off", "q")
        ' Switching saving off later leaves the file that "save a" wrote.
        Assert.True(File.Exists(objRun.IniPath))
        Assert.Equal("delete aceppted.", objRun.Run("save reset", "q")(1))
        Assert.False(File.Exists(objRun.IniPath))
    End Sub

    <Fact>
    Public Sub Help()
        Dim objRun As New clsMtCalcRun()
        ' Piped input has no pager stop, so r(3) holds the whole "help all" text down to its last
        ' example.
        Dim r() As String = objRun.Run("?", "help", "help all", "help a", "help func", "help ^", "help !", "help save", "q")
        Assert.StartsWith("q  : exit." & vbLf & "? or help   : Show Command.", r(1))
        Assert.Equal(r(1), r(2))
        Assert.EndsWith("1_(2*3)_1   -> returns 6 etc.", r(3))
        Assert.Equal(r(3), r(4))
        Assert.StartsWith("variable details  :", r(5))
        Assert.EndsWith("l/list f/func/function   show all functions only.", r(5))
        Assert.StartsWith("num1 ^/** num2  :  pow.", r(6))
        Assert.StartsWith("num! : factrial.", r(7))
        Assert.StartsWith("save          :  shows current save permission switch.", r(8))
        Assert.EndsWith("encoding format is unicode,UTF-8 encode.", r(8))

        ' On a terminal, long help pauses at "hit any key more". The key "q", typed without a line
        ' end, or Esc (27) stops it before the later lines appear. Afterwards "2+3" still gives 5.
        Dim sShown As String = objRun.RunInTerminal("help all" & vbLf, "q", "help save" & vbLf, ChrW(27), "2+3" & vbLf, "q" & vbLf)
        Assert.Contains("hit any key more", sShown)
        Assert.DoesNotContain("varname = number", sShown)
        Assert.Contains("save on/off   :  changes switch.", sShown)
        Assert.DoesNotContain("save r/reset", sShown)
        ' Terminal output ends lines with CR LF.
        Assert.Contains(vbCrLf & "5" & vbCrLf, sShown)
    End Sub

    <Fact>
    Public Sub ExitWords()
        ' Each exit word ends the program, and no file appears because saving was never switched
        ' on.
        For Each sWord As String In {"q", "exit", "end"}
            Dim objRun As New clsMtCalcRun()
            Assert.Equal({"4", ""}, objRun.Run("x = 1", "2+2", sWord).Skip(2))
            Assert.False(File.Exists(objRun.IniPath))
        Next
        ' With no exit word, closing standard input also ends the run with the same answers.
        Assert.Equal({"4", ""}, New clsMtCalcRun().Run("x = 1", "2+2").Skip(2))
    End Sub

    <Fact>
    Public Sub ErrorReports()
        Dim objRun As New clsMtCalcRun()
        ' A folder at the file's path makes opening the file fail.
        Directory.CreateDirectory(objRun.IniPath)
        Dim r() As String = objRun.Run("save on", "save a", "2+2", "1/0", "5 mod 0", "= 5", "7 mod", "save off", "q")
        ' The failed save is reported and the session goes on, as the next answer, 4, shows.
        Assert.StartsWith("cannot open file to save! file name = """ & objRun.IniPath & """", r(2))
        Assert.Equal({"4", "zero divide done. near > ""/0"".", "zero divide done. near > ""mod 0"".",
                      "canoot resigter no name variable or function . > = 5", "not found 2nd number after operator mod? mod."}, r.Skip(3).Take(5))
    End Sub
End Class
