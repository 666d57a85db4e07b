' Reads and rewrites an INI file that sits beside the running assembly, keeping sections in a
' configured order and keys sorted within each section. clsIniRW holds the shared file paths,
' section order, write flag and wrapping widths that Init sets, and every other member reads them.
' Each write streams the old file line by line into a temporary file, then deletes the original
' and moves the temporary file into its place. The nested clsSaveSection walk does both writing
' and loading: clsSaveSection_UpdateKey merges keys through it, and clsSaveSection_LoadSection and
' clsLoadKey reuse the same walk with output switched off to collect values. GetIniKey and the
' shared SaveSection are a separate reader and writer that do not use the walk.
Option Explicit On
Imports System.IO
Imports System.Text


Class clsIniRW
    ''' <summary>
    ''' Path of the INI file. Init sets it to the executing assembly's location with the extension
    ''' changed to ini. It is Nothing until Init runs, so every read and write needs Init first.
    ''' </summary>
    Private Shared mstrIniFileName As String
    ''' <summary>
    ''' Scratch file that each rewrite fills before it replaces the INI file. It is in the same
    ''' folder, with _temp added to the base name.
    ''' </summary>
    Private Shared mstrIniFileNameTemp As String
    ''' <summary>
    ''' Section names in the order they must appear. A section's position in this array is its
    ''' SecIndex.
    ''' </summary>
    Private Shared marSecOrder() As String
    ''' <summary>
    ''' Every save path returns False at once while this is False. The loaders run the same save
    ''' walk, so clsLoadKey and clsSaveSection_LoadSection fail too when it is False.
    ''' </summary>
    Private Shared mblWriteExecute As Boolean
    ''' <summary>
    ''' Line width for wrapping values, counting the two tabs that start each continuation line.
    ''' </summary>
    Private Shared mn1LineStringCount As Integer = 80
    ''' <summary>
    ''' Step used by GetTabSpaceStr, and the fallback gap before a re-attached comment.
    ''' </summary>
    Private Shared mnTabStringCount As Integer = 6
    Friend Shared Property WritePermitted() As Boolean
        Get
            Return clsIniRW.mblWriteExecute
        End Get

        Set(ByVal Value As Boolean)
            clsIniRW.mblWriteExecute = Value
        End Set
    End Property

    ''' <summary>
    ''' Each clsSaveSection constructor reads this once, so a new value applies only to instances
    ''' created afterwards.
    ''' </summary>
    Friend Shared Property SectionOrder() As String()
        Get
            Return clsIniRW.marSecOrder
        End Get

        Set(ByVal Value As String())
            clsIniRW.marSecOrder = Value
        End Set
    End Property

    Friend Shared Property LineStringCount() As Integer
        Get
            Return clsIniRW.mn1LineStringCount
        End Get

        Set(ByVal Value As Integer)
            clsIniRW.mn1LineStringCount = Value
        End Set
    End Property

    Friend Shared Property TabStringCount() As Integer
        Get
            Return clsIniRW.mnTabStringCount
        End Get

        Set(ByVal Value As Integer)
            clsIniRW.mnTabStringCount = Value
        End Set
    End Property


    ''' <summary>
    ''' Get builds a new clsLoadKey on each call, so each read walks the whole file. It yields
    ''' Nothing when the load fails, which includes WritePermitted being False, and also when the
    ''' section or key is absent. Set merges one key through clsSaveSection_UpdateKey, which wraps
    ''' long values and creates the section when it is missing.
    ''' </summary>
    Public Shared Property IniKey(ByVal strSection As String, ByVal strKey As String, Optional blWithReturn As Boolean = False) As String
        Get
            Dim bln As Boolean
            Dim objLoadKey As clsLoadKey
            objLoadKey = New clsLoadKey
            Dim strValueRaw As String = Nothing
            Dim strValue As String = Nothing
            ' strValueRaw receives the line-broken form of a multi-line value, but only the joined
            ' value is returned.
            bln = objLoadKey.LoadKey(strSection, strKey, strValue, strValueRaw)
            If bln = False Then
                strValue = Nothing
            End If
            Return strValue
        End Get
        Set(ByVal value As String)
            Dim bln As Boolean
            Dim objUpdateKey As clsSaveSection_UpdateKey
            objUpdateKey = New clsSaveSection_UpdateKey
            ' The Boolean from UpdateIniKey stays inside the setter, so the caller of the property
            ' cannot see whether the write succeeded.
            bln = objUpdateKey.UpdateIniKey(strSection, strKey, value)
        End Set
    End Property


    ''' <summary>
    ''' Scans the file directly instead of using the clsSaveSection walk. Returns False only when
    ''' the file cannot be opened or the section header is absent. When the section exists but the
    ''' key does not, it returns True with strValue set to Nothing. blErrMsg only controls whether
    ''' an open failure is reported.
    ''' </summary>
    Public Shared Function GetIniKey(ByVal strSection As String, ByVal strKey As String, ByRef strValue As String, Optional blWithReturn As Boolean = False, Optional blErrMsg As Boolean = True) As Boolean
        Dim srReader As StreamReader
        Try
            ' The reader is not in a Using block, so each exit path below closes it by hand.
            srReader = New StreamReader(clsIniRW.mstrIniFileName)
        Catch ex As Exception
            If blErrMsg Then
                clsPub.ErrMsg(New StackTrace(True), " 開けない！ ファイル名 = " & clsIniRW.mstrIniFileName, "", "", "")
            End If
            Return False
        End Try

        ' The header must match this spaced form exactly, with no other spacing or trailing text.
        ' It is the same form that clsSectionData.SecNameWithB produces.
        strSection = "[ " & strSection & " ]"
        Dim strLine As String = srReader.ReadLine
        While strLine IsNot Nothing
            If strLine = strSection Then Exit While
            strLine = srReader.ReadLine
        End While
        If strLine Is Nothing Then
            srReader.Close()
            srReader.Dispose()
            srReader = Nothing
            Return False
        End If
        ' strValue is cleared only after the section is found, so a missing section leaves the
        ' caller's variable untouched.
        strValue = Nothing
        strLine = srReader.ReadLine
        While strLine IsNot Nothing
            ' Keys are matched as written, with no spaces before '='. Including "=" in the test
            ' stops key a from matching a line such as ab=1.
            If strLine.StartsWith(strKey & "=") Then
                    ' A quote right after '=' starts a quoted value that may span lines. Without
                    ' that quote, the rest of the line is taken as it is.
                    If strLine.Length > strKey.Length + 1 AndAlso _
                                strLine.Chars(strKey.Length + 1) = """" _
                                Then

                        Dim strSep As String
                        Dim bld As New System.Text.StringBuilder
                        ' Example: with key k, the lines k="abc and <tab><tab>def" give abc on the
                        ' first pass and <tab><tab>def on the second, because continuation lines
                        ' keep their leading tabs. The result is abc<tab><tab>def. With
                        ' blWithReturn True it is abc, then CR LF, then <tab><tab>def.
                        strLine = strLine.Substring(strKey.Length + 2)
                        While strLine IsNot Nothing
                            ' Only text before the first quote on a line is kept, so anything
                            ' after the closing quote, such as a comment, is dropped.
                            Dim intIdx As Integer = strLine.IndexOf("""")
                            If intIdx >= 0 Then
                                strLine = strLine.Substring(0, intIdx)
                                ' The separator goes only between pieces, never before the first
                                ' one.
                                If blWithReturn AndAlso bld.Length > 0 Then
                                    strSep = vbCrLf
                                Else
                                    strSep = ""
                                End If
                                bld.Append(strSep & strLine)
                                Exit While
                            Else
                                If blWithReturn AndAlso bld.Length > 0 Then
                                    strSep = vbCrLf
                                Else
                                    strSep = ""
                                End If
                                bld.Append(strSep & strLine)
                            End If
                            ' If the file ends before a closing quote, the pieces read so far
                            ' become the value.
                            strLine = srReader.ReadLine
                        End While
                        strValue = bld.ToString
                    Else
                        ' Example: a=xyz with key a yields xyz, together with any trailing comment
                        ' text on the line.
                        strValue = strLine.Substring(strKey.Length + 1)
                    End If
                Exit While
            End If
            strLine = srReader.ReadLine
        End While
        srReader.Close()
        srReader.Dispose()
        srReader = Nothing
        Return True
    End Function


    ''' <summary>
    ''' Merges keys into one section while copying the file into the temporary file, then swaps the
    ''' files. It expects the file's sections in ascending String.Compare order and lstKeys in
    ''' ascending order. lstValues must have at least as many items as lstKeys. Every value is
    ''' written on one line as key="value".
    ''' </summary>
    Public Shared Function SaveSection(ByVal strSection As String, _
            ByVal lstKeys As List(Of String), _
            ByVal lstValues As List(Of String) _
        ) As Boolean

        If clsIniRW.mblWriteExecute = False Then
            Return False
        End If
        ' This writer uses the unspaced [name] header form, while WriteSection writes and
        ' GetIniKey looks for the [ name ] form.
        strSection = "[" & strSection & "]"

        Dim strNext As String
        ' 指定されたセクション名が、読んだ行より小さい場合 True となる。
        Dim blFindNext As Boolean

        ' When there is no file yet, the section goes straight to the INI path and no temporary
        ' file is used.
        If File.Exists(clsIniRW.mstrIniFileName) = False Then
            Dim sw As StreamWriter
            Try
                sw = New StreamWriter(clsIniRW.mstrIniFileName)
            Catch ex As Exception
                clsPub.ErrMsg(New StackTrace(True), " 書き込むファイルが開けない！ ファイル名 = " & clsIniRW.mstrIniFileName, "", "", "")
                Return False
            End Try
            sw.WriteLine(strSection)
            If lstKeys.Count > 0 Then
                Dim i1 As Integer
                For i1 = 0 To lstKeys.Count - 1
                    sw.WriteLine("{0}=""{1}""", lstKeys(i1), lstValues(i1))
                Next
            End If
            sw.WriteLine("")
            sw.Close()
            sw.Dispose()
            sw = Nothing
            Return True
        End If
        Dim sr As StreamReader
        Try
            sr = New StreamReader(clsIniRW.mstrIniFileName)
        Catch ex As Exception
            clsPub.ErrMsg(New StackTrace(True), " can't read file. file name is """ & clsIniRW.mstrIniFileName & """. ", "", "", "")
            Return False
        End Try
        Try
            ' File.Delete does not throw for a missing file; the empty catch only absorbs other
            ' failures.
            File.Delete(clsIniRW.mstrIniFileNameTemp)
        Catch ex1 As Exception
        End Try

        Dim sw2 As StreamWriter
        Try
            sw2 = New StreamWriter(clsIniRW.mstrIniFileNameTemp)
        Catch ex As Exception
            clsPub.ErrMsg(New StackTrace(True), " can't open file """ & clsIniRW.mstrIniFileNameTemp & """. ", "", "", "")
            sr.Close()
            Return False
        End Try

        ' strNext keeps the first line that sorted after the header, so it can be written after
        ' the new section.
        strNext = ""
        Dim sLine As String = sr.ReadLine
        While sLine IsNot Nothing
            ' An exact header match is copied, and the reader is left on the section's first line.
            If sLine = strSection Then
                ' 指定されたセクション名が見つかった時
                sw2.WriteLine(sLine)
                Exit While
            End If
            ' Every line is compared, not only headers, so a key line that sorts after the header
            ' text also marks the insertion point. Example: when looking for [B], the line [C]
            ' compares greater, so [B] is inserted before it.
            If String.Compare(sLine, strSection) > 0 Then
                ' 指定されたセクションがファイル内に無い時、この行の前に書く
                blFindNext = True

                strNext = sLine
                Exit While
            End If
            sw2.WriteLine(sLine)
            sLine = sr.ReadLine
        End While

        ' Reached when no line matched or sorted later, so the section goes at the end of the
        ' file.
        If sLine Is Nothing Then
            ' ファイル最後まで行ってしまった。
            ' 指定されたセクション名が無かったので、追加しておく。
            sw2.WriteLine(strSection)
            If lstKeys.Count > 0 Then
                Dim i1 As Integer
                For i1 = 0 To lstKeys.Count - 1
                    sw2.WriteLine("{0}=""{1}""", lstKeys(i1), lstValues(i1))
                Next
            End If
            sw2.WriteLine("")
        Else
            If blFindNext Then
                ' 指定されたセクション名が無かったので、追加しておく。
                sw2.WriteLine(strSection)
                If lstKeys.Count > 0 Then
                    Dim i1 As Integer
                    For i1 = 0 To lstKeys.Count - 1
                        sw2.WriteLine("{0}=""{1}""", lstKeys(i1), lstValues(i1))
                    Next
                End If
                sw2.WriteLine("")

                ' The held line has already been taken from the reader, so it is written here
                ' before the remaining lines are copied unchanged.
                sw2.WriteLine(strNext)
                sLine = sr.ReadLine
                While sLine IsNot Nothing
                    sw2.WriteLine(sLine)
                    sLine = sr.ReadLine
                End While
            Else
                ' lstKeys must be in ascending CompareTo order for this merge. nKeyNo counts how
                ' many of them have been written.
                Dim nKeyNo As Integer = 0
                sLine = sr.ReadLine
                Dim sLineTrim As String
                If sLine IsNot Nothing Then
                    sLineTrim = sLine.Trim(" "c)
                Else
                    sLineTrim = Nothing
                End If
                While sLine IsNot Nothing
                    ' A line whose trimmed text starts with '[' ends the section. That line stays
                    ' in sLine and is copied after the unwritten keys.
                    If sLineTrim.Length > 0 AndAlso sLineTrim(0) = "["c Then
                        Exit While
                    End If

                    ' keys が無い、または keys 要素をすべて出力した時、
                    ' Trueとなる。
                    Dim blCopyLine As Boolean = False
                    If lstKeys.Count = 0 Then
                        blCopyLine = True
                    ElseIf nKeyNo >= lstKeys.Count Then
                        blCopyLine = True
                    End If

                    Dim nPosLoadEqual As Integer
                    If Not blCopyLine Then
                        ' The first '=' or quote on the line decides whether it is a key line. If
                        ' a quote comes first, or neither character appears, the line is copied as
                        ' it is.
                        nPosLoadEqual = sLine.IndexOfAny("=""".ToCharArray)
                        If nPosLoadEqual < 0 Then
                            blCopyLine = True
                        ElseIf sLine.Chars(nPosLoadEqual) <> "="c Then
                            nPosLoadEqual = -1
                            blCopyLine = True
                        End If
                    End If
                    If blCopyLine Then
                        sw2.WriteLine(sLine)
                        sLine = sr.ReadLine
                        If sLine IsNot Nothing Then
                            sLineTrim = sLine.Trim(" "c)
                        Else
                            sLineTrim = Nothing
                        End If
                    Else
                        ' The key is the trimmed text before '='. nComp2 below zero means the file
                        ' key comes first and is kept. Zero means it is replaced. Above zero means
                        ' some lstKeys entries come before it.
                        Dim sCompKeyLoad As String = sLineTrim.Substring(0, nPosLoadEqual).Trim(" "c)
                        Dim sCompKeyStock As String = lstKeys(nKeyNo)
                        Dim nComp2 As Integer = sCompKeyLoad.CompareTo(sCompKeyStock)
                        If nComp2 <= 0 Then
                            ' A key line whose trimmed text does not end with a quote starts a
                            ' multi-line value. Its continuation lines are copied when the key is
                            ' kept and skipped when it is replaced.
                            If sLineTrim.Chars(sLineTrim.Length - 1) <> """" Then
                                ' 1つのキーに対して複数行の時
                                Dim blFoundEOF As Boolean = False
                                If nComp2 < 0 Then sw2.WriteLine(sLine)
                                While True
                                    sLine = sr.ReadLine
                                    If sLine Is Nothing Then
                                        blFoundEOF = True
                                        Exit While
                                    End If
                                    sLineTrim = sLine.Trim(" "c)
                                    ' A continuation line ends the value when the first quote in
                                    ' its trimmed text sits at the raw line's last index.
                                    Dim nHasDQ As Integer = sLineTrim.IndexOf("""")
                                    If nHasDQ = sLine.Length - 1 Then
                                        Exit While
                                    End If
                                    If nComp2 < 0 Then sw2.WriteLine(sLine)
                                End While
                                If blFoundEOF Then
                                    Exit While
                                End If
                                ' For a kept key, the closing line is still in sLine. The next
                                ' pass of the outer loop copies it, because a line whose first '='
                                ' or quote is a quote counts as a non-key line.
                                If nComp2 < 0 Then
                                    Continue While
                                End If
                            ElseIf nComp2 <> 0 Then
                                ' A smaller single-line key is kept, and the loop moves on without
                                ' changing nKeyNo.
                                sw2.WriteLine(sLine)
                                sLine = sr.ReadLine
                                If sLine IsNot Nothing Then
                                    sLineTrim = sLine.Trim(" "c)
                                Else
                                    sLineTrim = Nothing
                                End If
                                Continue While
                            End If
                        End If

                        ' When nComp2 is positive, the key is read again from the raw line. When
                        ' nComp2 is zero, the trimmed key from above is kept.
                        If nComp2 <> 0 Then sCompKeyLoad = sLine.Substring(0, nPosLoadEqual).Trim(" "c)
                        ' Writes lstKeys entries while they sort before the file key. Example:
                        ' with lstKeys b, d and file key c, b is written; then d compares greater
                        ' than c, so the loop stops with nKeyNo at 1.
                        While True
                            sw2.WriteLine("{0}=""{1}""", lstKeys(nKeyNo), lstValues(nKeyNo))
                            nKeyNo += 1
                            If nKeyNo < lstKeys.Count Then
                                sCompKeyStock = lstKeys(nKeyNo)
                                If sCompKeyLoad.CompareTo(sCompKeyStock) > 0 Then
                                    Continue While
                                End If
                            End If
                            Exit While
                        End While
                        ' If the next pending key equals the file key, its new value replaces the
                        ' file line. Otherwise a larger file key is copied after the keys just
                        ' inserted. For an exact match (nComp2 zero) the old line is dropped.
                        If nKeyNo < lstKeys.Count AndAlso sLine.StartsWith(lstKeys(nKeyNo) & "=") Then
                            sw2.WriteLine("{0}=""{1}""", lstKeys(nKeyNo), lstValues(nKeyNo))
                            nKeyNo += 1
                        ElseIf nComp2 <> 0 Then
                            sw2.WriteLine(sLine)
                        End If
                        ' At end of file sLineTrim is not updated, but the loop condition ends the
                        ' loop first.
                        sLine = sr.ReadLine
                        If sLine IsNot Nothing Then sLineTrim = sLine.Trim(" "c)
                    End If
                End While

                ' まだ書いていない keys を書いてから、残りの行を書く
                If lstKeys.Count > 0 Then
                    Dim i1 As Integer
                    ' Keys still pending sort after every key left in the section, so they go at
                    ' its end.
                    For i1 = nKeyNo To lstKeys.Count - 1
                        sw2.WriteLine("{0}=""{1}""", lstKeys(i1), lstValues(i1))
                    Next
                End If
                ' A blank line always separates the merged section from whatever follows.
                sw2.WriteLine("")
                While sLine IsNot Nothing
                    sw2.WriteLine(sLine)
                    sLine = sr.ReadLine
                End While
            End If
        End If
        ' Both streams are closed before the files are swapped, because an open handle would block
        ' the delete and the move.
        sr.Close()
        sw2.Close()
        sr.Dispose()
        sw2.Dispose()
        sr = Nothing
        sw2 = Nothing
        ' The original is deleted before the temporary file takes its name. A failure here is
        ' reported and returns False.
        Try
            File.Delete(clsIniRW.mstrIniFileName)
            File.Move(clsIniRW.mstrIniFileNameTemp, clsIniRW.mstrIniFileName)
        Catch ex As Exception
            clsPub.ErrMsg(New StackTrace(True), " 削除or上書きできない！ 移動元ファイル名 = " & clsIniRW.mstrIniFileNameTemp, " 移動先ファイル名 = " & clsIniRW.mstrIniFileName, "", "")
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Must run before any read or write, because it fixes both file paths and the section order.
    ''' arSecOder must hold at least one name, since AddSectionData and GetSecOrder dereference the
    ''' array and the list built from it. Example: an assembly at folder\tool.exe gives
    ''' folder\tool.ini and folder\tool_temp.ini.
    ''' </summary>
    Public Shared Sub Init(ByRef arSecOder() As String)
        clsIniRW.marSecOrder = arSecOder

        clsIniRW.mstrIniFileName = System.Reflection.Assembly.GetExecutingAssembly().Location
        mstrIniFileName = System.IO.Path.ChangeExtension(clsIniRW.mstrIniFileName, "ini")

        Dim strTempName As String = System.IO.Path.GetFileNameWithoutExtension(mstrIniFileName) & "_" & "temp"
        mstrIniFileNameTemp = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(clsIniRW.mstrIniFileName), strTempName & ".ini")

        Try
            ' Ini ファイルの存在を確認
            Dim sr As StreamReader
            ' Opens and closes the INI file. Any exception is ignored, so a missing file does not
            ' stop Init.
            sr = New StreamReader(clsIniRW.mstrIniFileName)
            sr.Close()
            sr.Dispose()
        Catch ex As Exception
        End Try
        Try
            ' Removes a temporary file left behind by an interrupted save. File.Delete does not
            ' throw for a missing file, so the message appears only on real failures such as a
            ' locked file.
            System.IO.File.Delete(clsIniRW.mstrIniFileNameTemp)
        Catch ex As Exception
            clsPub.ErrMsg(New StackTrace(True), " cant delete temporary file! .  > " & clsIniRW.mstrIniFileNameTemp, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Both deletes share one Try, so if deleting the INI file throws, the temporary file is not
    ''' tried.
    ''' </summary>
    Public Shared Sub DeleteFiles()
        Try
            System.IO.File.Delete(clsIniRW.mstrIniFileName)
            System.IO.File.Delete(clsIniRW.mstrIniFileNameTemp)
        Catch ex As Exception
            clsPub.ErrMsg(New StackTrace(True), " cant delete ini or temporary file! .  > " & clsIniRW.mstrIniFileNameTemp & ex.Message, "", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Stored as Boolean.TrueString or Boolean.FalseString through IniKey. Get accepts True in any
    ''' casing. A missing key, a failed load or any other text reads as False.
    ''' </summary>
    Public Shared Property IniKey_Boolean(ByVal strSection As String, ByVal strKey As String) As Boolean
        Get
            Dim strValue As String = IniKey(strSection, strKey)
            If strValue IsNot Nothing AndAlso strValue.ToLower = Boolean.TrueString.ToLower Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim strValue As String
            If value Then
                strValue = Boolean.TrueString
            Else
                strValue = Boolean.FalseString
            End If
            IniKey(strSection, strKey) = strValue
        End Set
    End Property

    ''' <summary>
    ''' Streaming rewriter behind the instance API. mlstSecDatas holds one clsSectionData per
    ''' section to handle, sorted by the comparer: ordered sections by SecIndex, then unordered ones
    ''' by name. SaveSection walks the INI file line by line with a one-line buffer, writes to the
    ''' temporary file, and inserts or updates sections in list order. mnCurrentSecIndex and
    ''' mnCurrentKeyNo mark the section and key reached. Derived classes change the walk through the
    ''' overridable hooks and WriteLine.
    ''' </summary>
    Friend Class clsSaveSection
        ''' <summary>
        ''' Starts with a Preserve placeholder for every ordered section. The walk therefore copies
        ''' those sections and writes headers for any that are missing from the file.
        ''' </summary>
        Private mlstSecDatas As List(Of clsSectionData) = Nothing
        Private mnCurrentSecIndex As Integer
        Protected msr As StreamReader = Nothing
        Protected msw As StreamWriter = Nothing
        ''' <summary>
        ''' Current line of the walk. Several steps leave a line here that has not been handled yet,
        ''' such as the next section's header, for the caller to deal with next.
        ''' </summary>
        Protected msLine As String
        ''' <summary>
        ''' msLine with only spaces trimmed. Tabs stay, so a tab-only line does not count as blank
        ''' in the Length checks.
        ''' </summary>
        Private msLineTrim As String
        ''' <summary>
        ''' Empty lines are counted rather than written. They can then be written before the next
        ''' content, collapsed to one, or dropped when keys are inserted.
        ''' </summary>
        Private mnBlankCount As Integer
        ''' <summary>
        ''' Index of the next new key of the current section that still has to be written.
        ''' </summary>
        Private mnCurrentKeyNo As Integer = -1
        ''' <summary>
        ''' Looked up by GetSecOrder to turn a section name into its position.
        ''' </summary>
        Protected marSecOrder() As String = Nothing
        Private mobjSecDataComparer As clsSectionData.clsSaveSectionDataListComparer
        Friend Sub New()
            SetSectionOrderArray(clsIniRW.SectionOrder)
        End Sub
        ''' <summary>
        ''' Each ordered name becomes a Preserve entry with SecIndex equal to its position and no
        ''' keys. A Nothing or empty array leaves mlstSecDatas Nothing, and SaveSection rejects
        ''' that.
        ''' </summary>
        Friend Sub SetSectionOrderArray(ByVal arSecName() As String)
            marSecOrder = arSecName
            If arSecName Is Nothing Then
                mlstSecDatas = Nothing
                Exit Sub
            End If
            If arSecName.Length <= 0 Then
                mlstSecDatas = Nothing
                Exit Sub
            End If
            mlstSecDatas = New List(Of clsSectionData)
            Dim i1 As Integer
            For i1 = 0 To arSecName.Length - 1
                Dim objSecData As clsSectionData
                objSecData = New clsSectionData
                objSecData.SecNameRaw = arSecName(i1)
                objSecData.SecIndex = i1
                objSecData.Keys = Nothing
                objSecData.Values = Nothing
                objSecData.Preserve = True
                mlstSecDatas.Add(objSecData)
            Next
        End Sub
        ''' <summary>
        ''' Adds or replaces the entry for one section. lstMutilinedValues is changed in place, with
        ''' each value wrapped by ToMultiLinedValue. SortByKeys may then replace both lists with
        ''' sorted copies. Returns False when keys and values differ in count or a key repeats, and
        ''' in that case the section list is not changed.
        ''' </summary>
        Friend Function AddSectionData(ByVal sSecName As String, ByVal lstKeys As List(Of String), ByVal lstMutilinedValues As List(Of String), Optional ByVal bPreserve As Boolean = False) As Boolean
            Dim objSecData As clsSectionData
            objSecData = New clsSectionData
            objSecData.SecNameRaw = sSecName
            ' A name that is not in the order array gets -1, and the comparer places such sections
            ' after all ordered ones.
            objSecData.SecIndex = GetSecOrder(objSecData.SecNameRaw)
            objSecData.Keys = lstKeys
            objSecData.Values = lstMutilinedValues
            objSecData.ValuesRaw = Nothing
            objSecData.Preserve = bPreserve
            If objSecData.Values IsNot Nothing Then
                If objSecData.Values.Count > 0 Then
                    Dim i1 As Integer
                    For i1 = 0 To objSecData.Values.Count - 1
                        Dim sKey As String = objSecData.Keys(i1)
                        Dim sValue As String = objSecData.Values(i1)
                        ' Values that already contain CR LF plus the two-tab indent are left
                        ' alone, so they are not indented twice.
                        If Not Me.IsMultiLinedValue(sKey, sValue) Then
                            sValue = Me.ToMultiLinedValue(sKey, sValue)
                            objSecData.Values(i1) = sValue
                        End If
                    Next
                End If
            End If
            If Not objSecData.SortByKeys Then
                Return False
            End If
            If Me.mobjSecDataComparer Is Nothing Then
                Me.mobjSecDataComparer = New clsSectionData.clsSaveSectionDataListComparer
            End If
            Dim oldidx As Integer
            ' BinarySearch depends on the list staying sorted by the same comparer. A match (same
            ' SecIndex, or the same name for unordered sections) replaces the entry; this is how
            ' an update replaces its section's Preserve placeholder. Example: with order A, B and
            ' section B added, SecIndex 1 matches the placeholder at position 1.
            oldidx = Me.mlstSecDatas.BinarySearch(objSecData, Me.mobjSecDataComparer)
            If oldidx >= 0 Then
                Me.mlstSecDatas.Item(oldidx) = objSecData
            Else
                ' Applying Not to a negative BinarySearch result gives the insertion index that
                ' keeps the list sorted.
                Me.mlstSecDatas.Insert(Not oldidx, objSecData)
            End If
            Return True
        End Function
        ''' <summary>
        ''' Runs the whole rewrite. Returns False when writing is not permitted, when the list is
        ''' Nothing or empty, or when the streams cannot be set up. Otherwise it returns the result
        ''' of EndsRW, which commits the temporary file. A missing INI file is created from the list
        ''' in one pass.
        ''' </summary>
        Friend Function SaveSection() As Boolean
            Dim blAppend As Boolean
            If clsIniRW.mblWriteExecute = False Then
                Return False
            End If
            ' This check comes before the list checks, so a new file is created even when the list
            ' is Nothing.
            If File.Exists(clsIniRW.mstrIniFileName) = False Then
                Return Me.CreateNewIni
            End If
            If Me.mlstSecDatas Is Nothing Then
                Console.WriteLine("Program Error!  {0}.clsSaveSection : SaveSection : Me.mlstSecDatas is Nothing. ", Me.ToString)
                Return False
            End If
            If Me.mlstSecDatas.Count = 0 Then
                Console.WriteLine("Program Error!  {0}.clsSaveSection : SaveSection : Me.mlstSecDatas.Count is 0. ", Me.ToString)
                Return False
            End If
            If Not Me.SetupRW Then
                ' Cancelling closes the reader and deletes any partial temporary file.
                Me.EndsRW(True)
                Return False
            End If

            blAppend = False


            ' Entries in mlstSecDatas are used in order as the file is read; objSecData is the
            ' entry expected next.
            Me.mnCurrentSecIndex = 0
            Dim objSecData As clsSaveSection.clsSectionData = Me.mlstSecDatas.Item(Me.mnCurrentSecIndex)

            Me.ReadLine()
            Me.mnBlankCount = 0
            While Me.msLine IsNot Nothing
                ' Blank lines are held in mnBlankCount and written only when the next content
                ' arrives.
                If Me.msLine.Length = 0 Then
                    Me.mnBlankCount += 1
                    Me.ReadLine()
                ElseIf Me.msLineTrim.Length = 0 Then
                    Me.WriteBlankLines()
                    Me.WriteLine(Me.msLine)
                    Me.ReadLine()
                Else
                    ' Only lines that both start with '[' and end with ']' after trimming count as
                    ' headers here. Every other line outside a matched section is copied.
                    If (Me.msLineTrim.Chars(0) <> "["c) Or Not msLineTrim.EndsWith("]") Then
                        Me.WriteBlankLines()
                        Me.WriteLine(Me.msLine)
                        Me.ReadLine()
                        Continue While
                    End If
                    ' The name between the brackets is trimmed, so [A] and [ A ] both match
                    ' section A.
                    Dim sInBrackets As String = Me.msLineTrim.Substring(1, Me.msLineTrim.Length - 2)
                    Dim nComp As Integer
                    Dim sSecNameComp As String = sInBrackets.Trim(" "c)
                    If sSecNameComp = objSecData.SecNameRaw Then
                        ' The header is written before any held blank lines. Those blanks pass
                        ' into SaveSection_UpdateKeys and end up after the header.
                        Me.WriteLine(Me.msLine)
                        ' On return msLine is either Nothing or the next section's header, not yet
                        ' written. The results that let the loop continue have already advanced
                        ' mnCurrentSecIndex.
                        Dim retKeyupd As clsSaveSection.RET_SaveSection_UpdateKeys = Me.SaveSection_UpdateKeys
                        Select Case retKeyupd
                            Case clsSaveSection.RET_SaveSection_UpdateKeys.PRESERVE_AND_FILEEOF_ALLSECCOPIED
                                Return Me.EndsRW()
                            Case clsSaveSection.RET_SaveSection_UpdateKeys.PRESERVE_SECINC_EXIT_ALLINPUT_COPIED
                                Return Me.EndsRW()
                            Case clsSaveSection.RET_SaveSection_UpdateKeys.PRESERVE_FIND_NEXTSEC
                                objSecData = Me.mlstSecDatas.Item(Me.mnCurrentSecIndex)
                            Case clsSaveSection.RET_SaveSection_UpdateKeys.FOUND_NEXTSEC_AND_SAVED_CURRENT_RESTKEYS_AND_ALLSEC_WROUTE
                                Return Me.EndsRW()
                            Case clsSaveSection.RET_SaveSection_UpdateKeys.FOUND_NEXTSEC_AND_SAVED_CURRENT_RESTKEYS
                                objSecData = Me.mlstSecDatas.Item(Me.mnCurrentSecIndex)
                            Case clsSaveSection.RET_SaveSection_UpdateKeys.READLINE_IS_EOF_ALLKEYS_AND_SECS_WROUTE
                                Return Me.EndsRW()
                            Case Else
                                Me.mnCurrentSecIndex += 1
                                If Me.mnCurrentSecIndex >= Me.mlstSecDatas.Count Then
                                    Me.WriteBufferAndInputRests()
                                    Return Me.EndsRW()
                                End If
                                objSecData = Me.mlstSecDatas.Item(Me.mnCurrentSecIndex)
                        End Select
                    Else
                        ' nComp decides whether the target section belongs before the header just
                        ' read. Two ordered sections compare by position. An ordered header always
                        ' comes before an unordered target (-1). An unordered header always comes
                        ' after an ordered target (1). Two unordered names are compared with
                        ' String.Compare.
                        Dim nReadSecIndex As Integer = Me.GetSecOrder(sSecNameComp)
                        If nReadSecIndex >= 0 Then
                            If objSecData.SecIndex >= 0 Then
                                nComp = nReadSecIndex - objSecData.SecIndex
                            Else
                                nComp = -1
                            End If
                        Else
                            If objSecData.SecIndex < 0 Then
                                nComp = String.Compare(sSecNameComp, objSecData.SecNameRaw)
                            Else
                                nComp = 1
                            End If
                        End If
                        ' The target is missing from the file, so it is written here. The header
                        ' in msLine is not used up and is compared again with the next target.
                        ' Example: with order A, B, C, target B and header C, 2 - 1 = 1, so B is
                        ' written before C.
                        If nComp > 0 Then
                            ' 今読んだセクションより前に、指定されたセクションを書く
                            Me.WriteBlankLines()
                            Me.WriteSection(Me.mnCurrentSecIndex)
                            ' WriteSection already ends with a blank line unless it wrote the last
                            ' entry and that entry had no keys, so this line adds a further blank.
                            Me.WriteLine("")
                            Me.mnCurrentSecIndex += 1
                            If Me.mnCurrentSecIndex >= Me.mlstSecDatas.Count Then
                                ' 指定されたセクションをすべて書いたので、残りの行をそのまま書く
                                Me.WriteBufferAndInputRests()
                                Return Me.EndsRW()
                            End If
                            objSecData = Me.mlstSecDatas(Me.mnCurrentSecIndex)
                        Else
                            ' A section that sorts before the target, or is not in the list, is
                            ' copied line by line through this branch and the non-header branch.
                            Me.WriteBlankLines()
                            Me.WriteLine(Me.msLine)
                            Me.ReadLine()
                        End If
                    End If
                End If
            End While
            ' Reached at end of file. Any sections not yet met are appended.
            If Me.msLine Is Nothing Then
                ' ファイル最後まで読んだので、まだ書いていないセクションを書く
                Me.WriteRestSections()
                Return Me.EndsRW()
            End If

            clsPub.ErrMsg(New StackTrace(True), " Program Error! " & Me.ToString & ".clsSaveSection: SaveSection() :  unknown execution path, function last return false . ", "", "", "")
            Console.ReadKey(False)
            Return False
        End Function

        ''' <summary>
        ''' Handles the body of the matched section after its header has been written. A Preserve
        ''' section is copied unchanged. Otherwise the file's key lines are merged with the entry's
        ''' sorted keys. Equal keys are rewritten by SaveSection_UpdateKeys_Compare0. New keys that
        ''' sort earlier are inserted before a file key. File keys that sort earlier go to the
        ''' hooks. New keys still left are written before the next header or at end of file.
        ''' </summary>
        Private Function SaveSection_UpdateKeys() As RET_SaveSection_UpdateKeys
            Dim objSecData As clsSectionData = Me.mlstSecDatas.Item(Me.mnCurrentSecIndex)
            ' Lets a loader pick its collector for this section before any key is read.
            Me.SetLoadSecIndex(objSecData.SecNameRaw)


            ' A preserved section is copied up to the next line whose trimmed text starts with
            ' '['.
            If objSecData.Preserve Then
                ' ここに入ってくるのは初回実行時以外は、既に読んでいる状態なので注意が必要
                Me.ReadLine()
                While Me.msLine IsNot Nothing
                    If Me.msLine.Length = 0 Then
                        Me.ReadLine()
                        Me.mnBlankCount += 1
                    ElseIf Me.msLineTrim.Length = 0 Then
                        Me.WriteBlankLines()
                        Me.WriteLine(Me.msLine)
                        Me.ReadLine()
                    ElseIf Me.msLineTrim.Chars(0) = "["c Then
                        Exit While
                    Else
                        Me.WriteBlankLines()
                        Me.WriteLine(Me.msLine)
                        Me.ReadLine()
                    End If
                End While
                ' At end of file, held blank lines are written, then the sections after this one
                ' are appended.
                If Me.msLine Is Nothing Then
                    If Me.mnBlankCount >= 1 Then
                        Me.WriteBlankLines()
                    End If
                    Me.mnCurrentSecIndex += 1
                    If Me.mnCurrentSecIndex < Me.mlstSecDatas.Count Then
                        Me.WriteRestSections()
                    End If
                    Return RET_SaveSection_UpdateKeys.PRESERVE_AND_FILEEOF_ALLSECCOPIED
                Else
                    ' Sets the gap before the next header. None or one held blank becomes exactly
                    ' one written blank. More than two are all written. Exactly two stay held for
                    ' whichever step writes next.
                    If Me.mnBlankCount <= 1 Then
                        Me.WriteLine("")
                        Me.mnBlankCount = 0
                    ElseIf Me.mnBlankCount > 2 Then
                        Me.WriteBlankLines()
                    Else
                    End If
                    Me.mnCurrentSecIndex += 1
                    If Me.mnCurrentSecIndex >= Me.mlstSecDatas.Count Then
                        Me.WriteBufferAndInputRests()
                        Return RET_SaveSection_UpdateKeys.PRESERVE_SECINC_EXIT_ALLINPUT_COPIED
                    Else
                        Return RET_SaveSection_UpdateKeys.PRESERVE_FIND_NEXTSEC
                    End If
                End If
            End If

            ' With no new keys, every file key compares as smaller and goes to the hooks. The base
            ' class skips it, clsSaveSection_UpdateKey keeps it, and the loaders collect it.
            Dim blSecEOF As Boolean = False
            If objSecData.Keys.Count = 0 Then
                blSecEOF = True
            End If

            Me.mnCurrentKeyNo = 0
            Me.ReadLine()
            While Me.msLine IsNot Nothing
                If Me.msLine.Length = 0 Then
                    Me.ReadLine()
                    Me.mnBlankCount += 1
                ElseIf Me.msLineTrim.Length = 0 Then
                    Me.WriteBlankLines()
                    Me.WriteLine(Me.msLine)
                    Me.ReadLine()
                    Continue While
                ElseIf Me.msLineTrim.Chars(0) = "["c Then
                    If objSecData.Keys.Count = 0 Then
                        If Me.mnBlankCount >= 1 Then
                            Me.WriteBlankLines()
                        Else
                            Me.WriteLine("")
                        End If
                    Else
                        ' With more than one held blank, the blanks go before the remaining keys.
                        ' Otherwise a single held blank is replaced by the blank written after the
                        ' keys.
                        If Me.mnCurrentKeyNo < objSecData.Keys.Count Then
                            If Me.mnBlankCount > 1 Then
                                Me.WriteBlankLines()
                                Me.WriteQuedAllKeys()
                                Me.WriteLine("")
                            Else
                                Me.WriteQuedAllKeys()
                                Me.WriteLine("")
                                Me.mnBlankCount = 0
                            End If
                        Else
                            If Me.mnBlankCount = 0 Then
                                Me.WriteLine("")
                            Else
                                Me.WriteBlankLines()
                            End If
                        End If
                    End If
                    ' The next header stays in msLine so SaveSection can match it against the next
                    ' entry.
                    Me.mnCurrentSecIndex += 1
                    If Me.mnCurrentSecIndex >= Me.mlstSecDatas.Count Then
                        Me.WriteBufferAndInputRests()
                        Return RET_SaveSection_UpdateKeys.FOUND_NEXTSEC_AND_SAVED_CURRENT_RESTKEYS_AND_ALLSEC_WROUTE
                    Else
                        Me.mnCurrentKeyNo = 0
                        Return RET_SaveSection_UpdateKeys.FOUND_NEXTSEC_AND_SAVED_CURRENT_RESTKEYS
                    End If
                Else
                    ' Comment lines are checked before key parsing, so a quote inside a comment
                    ' does not start a key.
                    Select Case Me.SaveSection_UpdateKeys_CommentLineSkip()
                        Case clsSaveSection.RET_SaveSection_UpdateKeys_CommentLineSkip.INPUTLINE_ISNOT_COMMENT
                        Case clsSaveSection.RET_SaveSection_UpdateKeys_CommentLineSkip.WROUTE_SINGLE_LINE_COMMENT_AND_READLINE_DONE
                            Continue While
                        Case clsSaveSection.RET_SaveSection_UpdateKeys_CommentLineSkip.FINDEOF_DURING_MUTILINE_READING
                            Exit While
                        Case clsSaveSection.RET_SaveSection_UpdateKeys_CommentLineSkip.WROUTE_MULTI_LINE_COMMENT_AND_READLINE_DONE
                            Continue While
                    End Select

                    Dim retCase As RET_SaveSection_UpdateKeys_Compare0
                    Dim sKey As String = Nothing
                    Dim sData As String = Nothing
                    Dim sCommnt As String = Nothing
                    Dim nPosComment As Integer
                    Dim IsMultiLineData As Boolean
                    ' GetKeyAndData returns False for a line that has no quoted value after '=',
                    ' such as an unquoted value; those lines are copied unchanged.
                    Dim blUpdateKey As Boolean = Me.GetKeyAndData(sKey, sData, sCommnt, _
                                                    nPosComment, IsMultiLineData)


                    If Not blUpdateKey Then
                        ' キーと値の組ではない行は、そのまま書く
                        Me.WriteLine(Me.msLine)
                        Me.ReadLine()
                    Else
                        Dim sKeyComp As String = Nothing
                        Dim nComp As Integer
                        ' Once all new keys are used (blSecEOF), every remaining file key is
                        ' treated as smaller.
                        If Not blSecEOF Then
                            sKeyComp = objSecData.Keys(Me.mnCurrentKeyNo)
                            nComp = sKey.CompareTo(sKeyComp)
                        Else
                            nComp = -1
                        End If

                        If nComp < 0 Then
                            ' The load hook runs first. NOT_INHERIT and
                            ' REQUESTS_MODULE_NATIVE_READKEYSMALL both fall through to the
                            ' overridable step that keeps or skips the line.
                            Dim retWhenLoad As RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad = Me.SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad(sKey, sData, IsMultiLineData)
                            Select Case retWhenLoad
                                Case RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad.VALUE_PARSED_AND_READLINE_DONE
                                    Continue While
                                Case RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad.FINDEOF_DURING_VALUE_MUTILINE_READING
                                    Exit While

                                Case RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad.NOT_INHERIT

                                Case RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad.REQUESTS_MODULE_NATIVE_READKEYSMALL

                            End Select
                            Dim retReadKeySmall As RET_SaveSection_UpdateKeys_Compare_ReadKeySmall
                            retReadKeySmall = Me.SaveSection_UpdateKeys_Compare_ReadKeySmall(nPosComment, sCommnt)
                            Select Case retReadKeySmall
                                Case clsSaveSection.RET_SaveSection_UpdateKeys_Compare_ReadKeySmall.IN_MULTILINE_READLINE_IS_SUDDENLY_EOF
                                    Exit While
                                Case clsSaveSection.RET_SaveSection_UpdateKeys_Compare_ReadKeySmall.READKEY_MULTILINE_SKIPPED
                                    Continue While
                                Case clsSaveSection.RET_SaveSection_UpdateKeys_Compare_ReadKeySmall.READKEY_SINGLELINE_SKIPPED
                                    Continue While
                            End Select
                        End If
                        ' On FOUNDEOF_WHILE_READING_MULTI_LINE the key was not written and
                        ' mnCurrentKeyNo did not move, so WriteQuedAllKeys after the loop writes
                        ' it.
                        If nComp = 0 Then
                            retCase = Me.SaveSection_UpdateKeys_Compare0(nPosComment, sCommnt, IsMultiLineData)
                            Select Case retCase
                                Case RET_SaveSection_UpdateKeys_Compare0.SAVESECSKEYS_ARE_ALL_CONSUMED_SO_INPUT_LKYS_SHOULDBE_DELETED
                                    blSecEOF = True
                                Case RET_SaveSection_UpdateKeys_Compare0.SUCCESS_KEYUPDATED_READLINE_DONE

                                Case Else
                                    Me.ReadLine()
                            End Select
                        Else
                            ' New keys that sort before the file key are written first. msLine is
                            ' not used up, so the same file line is compared again on the next
                            ' pass against the new current key. Example: with new keys b, d and
                            ' file keys a, c, e, clsSaveSection_UpdateKey writes a, b, c, d, e.
                            Dim blEnd As Boolean = False
                            ' Held blank lines are dropped before inserting, so the inserted keys
                            ' follow the previous line directly.
                            Me.mnBlankCount = 0
                            While True
                                Dim sKeyData As String
                                sKeyData = String.Format("{0}=""{1}""", sKeyComp, objSecData.Values(Me.mnCurrentKeyNo))
                                Me.WriteLine(sKeyData)
                                Me.mnCurrentKeyNo += 1
                                If Me.mnCurrentKeyNo >= objSecData.Keys.Count Then
                                    blEnd = True
                                Else
                                    sKeyComp = objSecData.Keys(Me.mnCurrentKeyNo)
                                    nComp = sKey.CompareTo(sKeyComp)
                                    If nComp > 0 Then Continue While
                                End If
                                Exit While
                            End While
                            ' blEnd is set only while nComp is still positive, so this marks every
                            ' new key as written.
                            If nComp > 0 Then
                                If blEnd Then
                                    blSecEOF = True
                                End If
                            End If
                        End If
                    End If
                End If
            End While
            ' Any pending new keys are written, then later sections are appended.
            ' mnCurrentSecIndex moves past this section first, so it is not written again.
            If Me.msLine Is Nothing Then
                If Me.mnCurrentKeyNo < objSecData.Keys.Count Then
                    Me.WriteQuedAllKeys()
                    Me.WriteLine("")
                End If
                Me.mnCurrentSecIndex += 1
                Me.WriteRestSections()
                Return RET_SaveSection_UpdateKeys.READLINE_IS_EOF_ALLKEYS_AND_SECS_WROUTE
            Else
                clsPub.ErrMsg(New StackTrace(True), " Program Error! " & Me.ToString & ".clsSaveSection: SaveSection() :  unknown execution path, function last return false . ", "", "", "")
                Console.ReadKey()
            End If
        End Function

        ''' <summary>
        ''' Base handling of a file key that sorts before the next new key: its key line is not
        ''' written. For a multi-line value, the remaining lines are skipped and only text after the
        ''' closing quote is written. For a single line, only its trailing comment is written,
        ''' starting at the column just after the closing quote.
        ''' </summary>
        Protected Overridable Function SaveSection_UpdateKeys_Compare_ReadKeySmall(ByVal nPosComment As Integer, ByRef sReadComment As String) As RET_SaveSection_UpdateKeys_Compare_ReadKeySmall
            If Me.IsMultiLine() Then
                Dim dummy As Integer
                Dim reSkpMulEnd As RET_SaveSection_UpdateKeys_SkipMutiLineEnd = Me.SaveSection_UpdateKeys_SkipMutiLineEnd(False, True, dummy)
                If reSkpMulEnd = RET_SaveSection_UpdateKeys_SkipMutiLineEnd.FINDEOF_DURING_MUTILINE_READING Then
                    Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall.IN_MULTILINE_READLINE_IS_SUDDENLY_EOF
                ElseIf reSkpMulEnd = RET_SaveSection_UpdateKeys_SkipMutiLineEnd.SKIPPED_MUTILINE Then
                    Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall.READKEY_MULTILINE_SKIPPED
                End If
            End If
            ' Example: a="1" ;x gives the comment ;x at column 5, so it is written as five spaces
            ' followed by ;x.
            If nPosComment <> -1 Then
                Dim sSP As String = New String(" "c, nPosComment)
                Me.WriteLine(sSP & sReadComment)
            End If
            Me.ReadLine()
            Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall.READKEY_SINGLELINE_SKIPPED
        End Function

        ''' <summary>
        ''' Base hook that lets the caller fall through to
        ''' SaveSection_UpdateKeys_Compare_ReadKeySmall; the loaders override it to collect the
        ''' value.
        ''' </summary>
        Protected Overridable Function SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad(ByRef sReadKey As String, ByRef sReadValues As String, ByVal bMutiLine As Boolean) As RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad
            Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad.NOT_INHERIT
        End Function


        ''' <summary>
        ''' A line counts as a comment when its trimmed text starts with rem and a space (in any
        ''' case), with #, or with an apostrophe. A comment is written as it is. If a quote after
        ''' the comment marker opens a multi-line string, the lines up to the closing quote are read
        ''' without being written, and only text after that quote is written.
        ''' </summary>
        Private Function SaveSection_UpdateKeys_CommentLineSkip() As RET_SaveSection_UpdateKeys_CommentLineSkip
            Dim nPosComment As Integer = -1
            If Me.msLineTrim.ToLower.StartsWith("rem ") Then
                nPosComment = Me.msLine.ToLower.IndexOf("rem ")
            ElseIf Me.msLineTrim.Chars(0) = "#"c Then
                nPosComment = Me.msLine.IndexOf("#"c)
            ElseIf Me.msLineTrim.Chars(0) = "'"c Then
                nPosComment = Me.msLine.IndexOf("'"c)
            End If
            If nPosComment < 0 Then
                Return RET_SaveSection_UpdateKeys_CommentLineSkip.INPUTLINE_ISNOT_COMMENT
            End If
            ' IsMultiLine searches from the comment marker, so a quote earlier on the line is
            ' ignored.
            If Not Me.IsMultiLine(nPosComment) Then
                Me.WriteBlankLines()
                Me.WriteLine(Me.msLine)
                Me.ReadLine()
                Return RET_SaveSection_UpdateKeys_CommentLineSkip.WROUTE_SINGLE_LINE_COMMENT_AND_READLINE_DONE
            End If
            Dim dum As Integer
            Dim reSkpMulEnd As RET_SaveSection_UpdateKeys_SkipMutiLineEnd = Me.SaveSection_UpdateKeys_SkipMutiLineEnd(False, True, dum)
            If reSkpMulEnd = RET_SaveSection_UpdateKeys_SkipMutiLineEnd.FINDEOF_DURING_MUTILINE_READING Then
                Return RET_SaveSection_UpdateKeys_CommentLineSkip.FINDEOF_DURING_MUTILINE_READING
            ElseIf reSkpMulEnd = RET_SaveSection_UpdateKeys_SkipMutiLineEnd.SKIPPED_MUTILINE Then
                Return RET_SaveSection_UpdateKeys_CommentLineSkip.WROUTE_MULTI_LINE_COMMENT_AND_READLINE_DONE
            End If
        End Function

        ''' <summary>
        ''' Moves msLine past the rest of a multi-line value, starting on its first line. With
        ''' bWrite, every line is copied, including the closing one. Without it, only text after the
        ''' closing quote is written, and only when bWriteComment is True. nPosComment returns that
        ''' text's column on the closing line, or -1. With bWriteComment False the closing line
        ''' stays in msLine for the caller; with it True the next line has been read.
        ''' </summary>
        Protected Function SaveSection_UpdateKeys_SkipMutiLineEnd(ByVal bWrite As Boolean, _
                ByVal bWriteComment As Boolean, _
                ByRef nPosComment As Integer _
            ) As RET_SaveSection_UpdateKeys_SkipMutiLineEnd

            Dim blFindMultiLineEnd As Boolean = False
            While True
                If bWrite Then
                    Me.WriteBlankLines()
                    Me.WriteLine(Me.msLine)
                End If
                Me.ReadLine()
                If Me.msLine Is Nothing Then
                    Exit While
                End If
                ' The closing line is the first line that holds any quote.
                If Me.IsMultiLineEnd(nPosComment) Then
                    blFindMultiLineEnd = True
                    If bWrite Then
                        ' 複数行の最後の行を書く
                        Me.WriteLine(Me.msLine)
                        Exit While
                    Else
                        ' 複数行の後ろのコメントを書く
                        If nPosComment >= 1 Then
                            If bWriteComment Then
                                ' GetTabSpaceStr shortens columns of six or more, so the comment
                                ' does not keep its exact column. Example: column 7 gives one plus
                                ' one, that is two spaces.
                                Dim sSP As String = Me.GetTabSpaceStr(nPosComment)
                                Dim sCommentLine As String = sSP & Me.msLine.Substring(nPosComment)
                                Me.WriteLine(sCommentLine)
                            End If
                        End If
                        Exit While
                    End If
                End If
            End While
            ' If the file ends while copying, a closing-quote line is written so the copied value
            ' is not left open.
            If Me.msLine Is Nothing Then
                If bWrite Then
                    Me.WriteLine("    "" ")
                End If
                Return RET_SaveSection_UpdateKeys_SkipMutiLineEnd.FINDEOF_DURING_MUTILINE_READING
            Else
                If bWriteComment = False Then
                    Return RET_SaveSection_UpdateKeys_SkipMutiLineEnd.SKIPPED_MUTILINE_NOT_READ_NEW_LINE_BUFFER_PRESERVED
                Else
                    If blFindMultiLineEnd Then
                        Me.ReadLine()
                        Return RET_SaveSection_UpdateKeys_SkipMutiLineEnd.SKIPPED_MUTILINE
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Writes the new value for the file key that equals the current new key, in place of the
        ''' old line or lines, and keeps any comment that followed the old value. It always reads
        ''' the next line before returning, except when the file ends inside the old multi-line
        ''' value; in that case nothing is written.
        ''' </summary>
        Private Function SaveSection_UpdateKeys_Compare0(ByVal nPosComment As Integer, _
                ByRef sReadComment As String, _
                ByVal bMutiLine As Boolean _
            ) As RET_SaveSection_UpdateKeys_Compare0

            Dim nGap As Integer
            Dim objSecData As clsSectionData = Me.mlstSecDatas.Item(Me.mnCurrentSecIndex)
            Dim sKeyComp As String

            sKeyComp = objSecData.Keys(Me.mnCurrentKeyNo)
            Dim sKeyData As String

            ' The new value may itself contain CR LF plus the indent from ToMultiLinedValue; it is
            ' written as one string either way.
            sKeyData = sKeyComp & "=""" & objSecData.Values(Me.mnCurrentKeyNo) & """"

            Dim nPosMLComment As Integer
            If bMutiLine Then
                ' Skips the old continuation lines without writing them. The closing line stays in
                ' msLine so its trailing comment can be found.
                Dim retSkpEnd As RET_SaveSection_UpdateKeys_SkipMutiLineEnd = Me.SaveSection_UpdateKeys_SkipMutiLineEnd(False, False, nPosMLComment)
                If retSkpEnd = RET_SaveSection_UpdateKeys_SkipMutiLineEnd.FINDEOF_DURING_MUTILINE_READING Then
                    Return RET_SaveSection_UpdateKeys_Compare0.FOUNDEOF_WHILE_READING_MULTI_LINE
                End If
                ' 複数行の値の後ろにコメントがある場合、コメントを残す
                If nPosMLComment >= 0 Then
                    ' Keeps a comment that followed the closing quote of the old multi-line value.
                    ' Example: the new line ab="x" is 6 long, and the closing line <tab><tab>yz"
                    ' ;c gives nPosTopBlank 0 and comment column 7. That is 7 - 6 + 1 = 2
                    ' spaces, giving ab="x"  ;c. When nNewLength reaches the column, the gap is
                    ' GetTabSpaceStr(TabStringCount), which is one space with the value 6.
                    Dim sMultiLineTopBlank As String
                    Dim nPosTopBlank As Integer
                    Dim nNewLength As Integer
                    Dim sTopBlank As String

                    sMultiLineTopBlank = Me.GetMultiLinedTopBlank(sKeyComp)

                    nPosTopBlank = Me.msLine.LastIndexOf(sMultiLineTopBlank)

                    If nPosTopBlank < 0 Then
                        nNewLength = sKeyData.Length
                    Else
                        nNewLength = sKeyData.Length - nPosTopBlank
                    End If

                    Dim iTabAddSpaceCount As Integer
                    If nNewLength >= nPosMLComment Then
                        iTabAddSpaceCount = clsIniRW.TabStringCount
                    Else
                        iTabAddSpaceCount = nPosMLComment - nNewLength + 1
                    End If
                    sTopBlank = Me.GetTabSpaceStr(iTabAddSpaceCount)

                    sKeyData = sKeyData & sTopBlank & Me.msLine.Substring(nPosMLComment)
                End If
            ElseIf nPosComment <> -1 Then
                ' 読んだ行のコメントを、新しい値の後ろに付ける
                nGap = nPosComment - sKeyData.Length
                If nGap < 0 Then
                    nPosComment = clsIniRW.TabStringCount
                End If

                Dim sSpace As String

                ' Example: the old line ab="xyz" ;c has comment column 8, just after its quote,
                ' and comment ;c. The new ab="1" is 6 long, so a gap of 2 gives ab="1"  ;c. A gap
                ' of zero or less attaches the comment with no space, as in ab="12345";c.
                If nGap > 0 Then
                    sSpace = Me.GetTabSpaceStr(nGap)
                Else
                    sSpace = ""
                End If
                sKeyData = sKeyData & sSpace & sReadComment
            End If
            ' Held blank lines are written first, so they stay above the rewritten key.
            Me.WriteBlankLines()
            Me.WriteLine(sKeyData)
            Me.mnCurrentKeyNo += 1

            ' Both results have already read the next line. The first one tells the caller that no
            ' new keys remain for this section.
            If Me.mnCurrentKeyNo >= objSecData.Keys.Count Then
                Me.ReadLine()
                Return RET_SaveSection_UpdateKeys_Compare0.SAVESECSKEYS_ARE_ALL_CONSUMED_SO_INPUT_LKYS_SHOULDBE_DELETED
            Else
                Me.ReadLine()
                Return RET_SaveSection_UpdateKeys_Compare0.SUCCESS_KEYUPDATED_READLINE_DONE
            End If
        End Function

        ''' <summary>
        ''' True when the value already contains a line break followed by the two-tab continuation
        ''' indent.
        ''' </summary>
        Private Function IsMultiLinedValue(ByRef sKey As String, ByRef sValue As String) As Boolean
            Dim sAddSpace As String
            sAddSpace = vbCrLf & Me.GetMultiLinedTopBlank(sKey)
            If sValue.IndexOf(sAddSpace) >= 0 Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Below TabStringCount the result is that many spaces. From TabStringCount up it is n \ 6
        ''' plus n Mod 6 spaces, so 6 gives 1 space and 14 gives 4.
        ''' </summary>
        Private Function GetTabSpaceStr(ByVal nSpaceCount As Integer) As String
            Dim sAddSpace As String
            If nSpaceCount < clsIniRW.TabStringCount Then
                sAddSpace = New String(" "c, nSpaceCount)
            Else
                sAddSpace = New String(" "c, nSpaceCount \ clsIniRW.TabStringCount) & New String(" "c, nSpaceCount Mod clsIniRW.TabStringCount)
            End If
            Return sAddSpace
        End Function

        ''' <summary>
        ''' Prepares a value for writing inside quotes. A value that already has line breaks gets
        ''' the two-tab indent after each CR LF. A longer single-line value is cut into pieces of
        ''' LineStringCount minus two characters, joined by CR LF and the indent. Example: key k
        ''' with a 100-character value gives 1 + 4 + 100, which is at least 80, so the first 78
        ''' characters stay on the key line and the last 22 follow on an indented line.
        ''' </summary>
        Private Function ToMultiLinedValue(ByRef sKey As String, ByRef sValue As String) As String
            If Me.IsMultiLinedValue(sKey, sValue) Then
                Return sValue.Clone
            End If
            Dim sAddSpace As String = Me.GetMultiLinedTopBlank(sKey)
            If sValue.IndexOf(vbCrLf) >= 0 Then
                ' 改行があった場合は、改行の後ろに行頭の空白を入れる。
                sValue = sValue.Replace(vbCrLf, vbCrLf & sAddSpace)
                Return sValue
            End If
            ' データの文字列長がキーの長さに 4文字を加えて、 mn1LineStringCount よりも短かければ 複数行にする必要は無い。
            If sKey.Length + 4 + sValue.Length < clsIniRW.mn1LineStringCount Then
                Return sValue.Clone
            End If
            Dim n1LineLimit As Integer
            ' With the default width of 80 and the two-tab indent, the piece length is 78.
            n1LineLimit = clsIniRW.mn1LineStringCount - sAddSpace.Length
            If sValue.Length < n1LineLimit Then
                Return sValue.Clone
            End If
            ToMultiLinedValue = sValue.Substring(0, n1LineLimit)
            Dim nPosPiece As Integer = n1LineLimit
            While nPosPiece < sValue.Length
                Dim nPieceLength As Integer
                nPieceLength = sValue.Length - nPosPiece
                If nPieceLength > n1LineLimit Then nPieceLength = n1LineLimit
                ToMultiLinedValue = ToMultiLinedValue & vbCrLf & sAddSpace & sValue.Substring(nPosPiece, nPieceLength)
                nPosPiece += nPieceLength
            End While
        End Function

        ''' <summary>
        ''' Always two tabs; the key does not change the result.
        ''' </summary>
        Protected Function GetMultiLinedTopBlank(ByRef sKey As String) As String
            Dim sAddSpace As String
            sAddSpace = New String(ControlChars.Tab, 2)
            Return sAddSpace
        End Function

        ''' <summary>
        ''' Apart from the clsPub.GetLastStr test, a="abc opens a multi-line value because no second
        ''' quote follows, while a="abc" does not.
        ''' </summary>
        Protected Function IsMultiLine(Optional ByVal nPosStart As Integer = 0) As Boolean
            ' 指定された所から " が始まり、行の最後で改行されているかどうかを返す関数
            Dim nPosiFirst As Integer = Me.msLine.IndexOf(""""c, nPosStart)
            If nPosiFirst < 0 Then Return False

            Dim iLastLetterIndex As Integer = clsPub.GetLastStr(Me.msLine)
            If nPosiFirst = iLastLetterIndex Then Return True

            nPosiFirst = Me.msLine.IndexOf(""""c, nPosiFirst + 1)
            If nPosiFirst < 0 Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Example: &lt;tab&gt;&lt;tab&gt;yz" ;c has its quote at 4 and the first character after
        ''' it that is not a space or tab at 6, so nPosComment is 6. A line that ends with the quote
        ''' gives -1. nPosComment is not changed when the line has no quote.
        ''' </summary>
        Private Function IsMultiLineEnd(ByRef nPosComment As Integer) As Boolean
            ' 文字列の最後が見つかり、何処の位置にあったかを取得する関数

            Dim nPos1stDQ As Integer = msLine.IndexOf(""""c)
            If nPos1stDQ >= 0 Then
                nPosComment = -1
                If nPos1stDQ < msLine.Length - 1 Then
                    ' " 以降に空白以外の文字が有れば、その位置をコメント位置とする。
                    Dim j1 As Integer
                    For j1 = nPos1stDQ + 1 To msLine.Length - 1
                        Select Case msLine.Chars(j1)
                            Case " "c, vbTab
                            Case Else
                                nPosComment = j1
                                Exit For
                        End Select
                    Next
                End If
                Return True
            End If
            Return False
        End Function

        Private Sub WriteCommentAfterMultiLineEnd()
            Dim nPosComment As Integer = Me.msLine.IndexOf(""""c)
            If nPosComment < 0 Then
                Exit Sub
            ElseIf nPosComment = Me.msLine.Length - 1 Then
                Exit Sub
            End If
            Dim sChar As String = Me.msLine(nPosComment + 1)
            If sChar.Trim(" "c).Length = 0 Then
                Exit Sub
            End If
            Dim sSP As String
            If nPosComment > 0 Then
                sSP = New String(" "c, nPosComment)
            Else
                sSP = ""
            End If
            Dim sCommentLine As String = sSP & sChar
            Me.WriteLine(sCommentLine)
        End Sub

        ''' <summary>
        ''' Parses msLine as key="value" with an optional trailing comment. Returns False when there
        ''' is no '=', when a quote comes before '=', or when no quote follows '='. When the value
        ''' has no closing quote on this line, it sets IsMultiLineData and returns the text read so
        ''' far, and sComment is not reset.
        ''' </summary>
        Private Function GetKeyAndData(ByRef sKey As String, ByRef sData As String, ByRef sComment As String, ByRef nPosComment As Integer, ByRef IsMultiLineData As Boolean) As Boolean
            Dim nPosiValueFirstDQ As Integer = Me.msLine.IndexOfAny("=""".ToCharArray)
            If nPosiValueFirstDQ < 0 Then
                If Me.msLineTrim.Length <> 0 Then
                    sComment = Nothing
                    nPosComment = -1
                End If
                Return False
            End If
            If Me.msLine.Chars(nPosiValueFirstDQ) <> "="c Then
                Return False
            End If
            sKey = Me.msLine.Substring(0, nPosiValueFirstDQ).Trim(" "c)

            ' Despite its name, this is the opening quote of the value.
            Dim nPos2ndDQ As Integer = Me.msLine.IndexOf(""""c, nPosiValueFirstDQ + 1)
            If nPos2ndDQ < 0 Then
                Return False
            End If

            If nPos2ndDQ = Me.msLine.Length - 1 Then
                ' In this code block, this line is data multi line value and
                ' first line
                IsMultiLineData = True
                sData = ""
                Return True
            End If
            ' In below code block, this line is single line value or first line of multi line value.

            IsMultiLineData = False

            Dim nLastDQ As Integer = Me.msLine.IndexOf(""""c, nPos2ndDQ + 1)
            If nLastDQ < 0 Then
                IsMultiLineData = True
                nLastDQ = Me.msLine.Length
            End If

            ' The length works out to nLastDQ - nPos2ndDQ - 1, the characters strictly between the
            ' quotes. Example: ab="xyz" ;c has the opening quote at 3 and the closing one at 7, so
            ' sData is xyz.
            sData = Me.msLine.Substring(nPos2ndDQ + 1, nLastDQ - 1 - nPos2ndDQ - 1 + 1)

            If IsMultiLineData Then
                nPosComment = -1
                Return True
            End If


            sComment = Nothing
            nPosComment = -1
            If nLastDQ < Me.msLine.Length - 1 Then
                ' 行最後の " の後ろに文字が有る時、コメントとして取得する
                sComment = Me.msLine.Substring(nLastDQ + 1).Trim(" "c)
                ' nPosComment is the column just after the closing quote, not where the comment
                ' text starts. SaveSection_UpdateKeys_Compare0 measures its gap from this column.
                nPosComment = nLastDQ + 1
                If sComment.Length = 0 Then
                    sComment = Nothing
                    nPosComment = -1
                End If
            End If
            Return True
        End Function



        ''' <summary>
        ''' Every read goes through here, so msLine and msLineTrim stay in step; both are Nothing at
        ''' end of file.
        ''' </summary>
        Protected Sub ReadLine()
            Me.msLine = msr.ReadLine
            If Me.msLine IsNot Nothing Then
                Me.msLineTrim = Me.msLine.Trim(" "c)
            Else
                Me.msLineTrim = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The single output point for the walk. The loaders override it with an empty body, so the
        ''' same walk writes nothing. The keep step in clsSaveSection_UpdateKey writes to msw
        ''' directly instead.
        ''' </summary>
        Protected Overridable Sub WriteLine(ByRef sWriteData As String)
            msw.WriteLine(sWriteData)
        End Sub

        ''' <summary>
        ''' Writes the held empty lines and clears the count.
        ''' </summary>
        Private Sub WriteBlankLines()
            While Me.mnBlankCount > 0
                Me.WriteLine("")
                Me.mnBlankCount -= 1
            End While
        End Sub


        ''' <summary>
        ''' Writes the new keys from mnCurrentKeyNo to the end without advancing mnCurrentKeyNo.
        ''' </summary>
        Private Sub WriteQuedAllKeys()
            Dim objSecData As clsSectionData = Me.mlstSecDatas.Item(Me.mnCurrentSecIndex)
            If objSecData.Keys Is Nothing Then Exit Sub
            If objSecData.Keys.Count = 0 Then Exit Sub
            If Me.mnCurrentKeyNo >= objSecData.Keys.Count Then Exit Sub

            Dim i1 As Integer
            For i1 = Me.mnCurrentKeyNo To objSecData.Keys.Count - 1
                Dim sKeyData As String
                sKeyData = String.Format("{0}=""{1}""", objSecData.Keys(i1), objSecData.Values(i1))
                Me.WriteLine(sKeyData)
            Next
        End Sub


        ''' <summary>
        ''' Copies the line in the buffer and everything after it unchanged; used once no entries
        ''' remain.
        ''' </summary>
        Private Sub WriteBufferAndInputRests()
            While Me.msLine IsNot Nothing
                Me.WriteLine(Me.msLine)
                Me.ReadLine()
            End While
        End Sub


        Private Sub WriteRestSections()
            If Me.mnCurrentSecIndex >= Me.mlstSecDatas.Count Then Exit Sub

            Dim i1 As Integer
            For i1 = Me.mnCurrentSecIndex To Me.mlstSecDatas.Count - 1
                Me.WriteSection(i1)
            Next
        End Sub


        ''' <summary>
        ''' Writes the header in the [ name ] form and each key as key="value". A Preserve
        ''' placeholder has Keys Nothing and gets only its header.
        ''' </summary>
        Private Sub WriteSection(ByVal nSecIndex As Integer)
            Dim blWriteSec_isWroteLastNoData As Boolean = True
            Dim objSecData As clsSectionData = Me.mlstSecDatas.Item(nSecIndex)
            Me.WriteLine(objSecData.SecNameWithB)
            If objSecData.Keys IsNot Nothing Then
                If objSecData.Keys.Count > 0 Then
                    blWriteSec_isWroteLastNoData = False
                    Dim i1 As Integer
                    For i1 = 0 To objSecData.Keys.Count - 1
                        Dim sKeyData As String = String.Format("{0}=""{1}""", objSecData.Keys(i1), objSecData.Values(i1))
                        Me.WriteLine(sKeyData)
                    Next
                End If
            End If

            ' 最後のセクションでキーが無い場合は、空白行を書かない
            If Me.mlstSecDatas.Count - 1 <> nSecIndex Or Not blWriteSec_isWroteLastNoData Then
                Me.WriteLine("")
            End If
        End Sub

        ''' <summary>
        ''' Runs when a section's body starts. It is empty here; the loaders override it to find
        ''' their collector.
        ''' </summary>
        Protected Overridable Sub SetLoadSecIndex(ByRef sSecName As String)
        End Sub

        ''' <summary>
        ''' Used when no INI file exists. It writes every entry, placeholders included, straight to
        ''' the INI path without a temporary file.
        ''' </summary>
        Protected Overridable Function CreateNewIni() As Boolean
            Try
                msw = New StreamWriter(clsIniRW.mstrIniFileName)
            Catch ex As Exception
                clsPub.ErrMsg(New StackTrace(True), " cannot open file to save! file name = """ & clsIniRW.mstrIniFileName & """", "", "", "")
                Return False
            End Try

            If Me.mlstSecDatas IsNot Nothing Then
                Dim i1 As Integer
                For i1 = 0 To Me.mlstSecDatas.Count - 1
                    Me.WriteSection(i1)
                Next
            End If

            msw.Close()
            msw.Dispose()
            msw = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Opens the INI file for reading and a new temporary file for writing. On a False return
        ''' the reader may already be open, so SaveSection calls EndsRW(True) to close it.
        ''' </summary>
        Protected Overridable Function SetupRW() As Boolean
            Try
                msr = New StreamReader(clsIniRW.mstrIniFileName)
            Catch ex As Exception
                clsPub.ErrMsg(New StackTrace(True), " can't read file. file name is """ & clsIniRW.mstrIniFileName & """. ", "", "", "")
                Return False
            End Try
            Try
                File.Delete(clsIniRW.mstrIniFileNameTemp)
            Catch ex1 As Exception
            End Try

            Try
                msw = New StreamWriter(clsIniRW.mstrIniFileNameTemp)
            Catch ex1 As UnauthorizedAccessException
                clsPub.ErrMsg(New StackTrace(True), " No access authority to """ & clsIniRW.mstrIniFileNameTemp & """. ", "", "", "")
                Return False
            Catch ex As Exception
                clsPub.ErrMsg(New StackTrace(True), " can't open file """ & clsIniRW.mstrIniFileNameTemp & """. " & vbCrLf & ex.Message, "", "", "")
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Closes both streams. A cancel deletes the temporary file and returns False. Otherwise
        ''' the original is deleted and the temporary file is moved to its name, so for a short time
        ''' no INI file exists. A failure during this step is reported and returns False.
        ''' </summary>
        Protected Overridable Function EndsRW(Optional ByVal bCancel As Boolean = False) As Boolean
            If msr IsNot Nothing Then
                msr.Close()
                msr.Dispose()
            End If
            If msw IsNot Nothing Then
                msw.Close()
                msw.Dispose()
            End If
            msr = Nothing
            msw = Nothing
            If bCancel Then
                Try
                    File.Delete(clsIniRW.mstrIniFileNameTemp)
                Catch ex1 As Exception
                End Try
                Return False
            End If

            Try
                File.Delete(clsIniRW.mstrIniFileName)
                File.Move(clsIniRW.mstrIniFileNameTemp, clsIniRW.mstrIniFileName)
            Catch ex1 As Exception
                clsPub.ErrMsg(New StackTrace(True), " 削除or上書きできない！ 移動元ファイル名 = " & clsIniRW.mstrIniFileNameTemp, " 移動先ファイル名 = " & clsIniRW.mstrIniFileName & vbCrLf & ex1.Message, "", "")
                Return False
            End Try

            Return True
        End Function


        ' 引数1：セクション名称(sSecCurrent)
        ' 戻り値：セクション順の表に見つかっていれば その sort no を返し、見つからなければ -1 を返す。
        Private Function GetSecOrder(ByVal sSecCurrent As String) As Integer
            GetSecOrder = -1
            If marSecOrder.Length > 0 Then
                Dim i1 As Integer
                For i1 = 0 To marSecOrder.Length - 1
                    ' Exact, case-sensitive match on the name; the array index is the position
                    ' returned.
                    If sSecCurrent = marSecOrder(i1) Then
                        Return i1
                    End If
                Next
            End If

            Return GetSecOrder
        End Function


        Public Overrides Function ToString() As String
            Return "clsSaveSection"
        End Function


        ''' <summary>
        ''' One section's name, order position, Preserve flag and parallel key and value lists. Keys
        ''' and Values must stay the same length with matching indexes. Only the loaders fill
        ''' ValuesRaw.
        ''' </summary>
        Friend Class clsSectionData
            Private msSectionWithBracket As String
            Private msSectionRaw As String
            Private mnSectionIndex As Integer
            Private mbPreserve As Boolean
            Private mlstKeys As List(Of String)
            Private mlstValues As List(Of String)
            Private mlstValuesRaw As List(Of String)

            Friend ReadOnly Property SecNameWithB() As String
                Get
                    Return Me.msSectionWithBracket
                End Get
            End Property

            Friend Property SecNameRaw() As String
                Get
                    Return Me.msSectionRaw
                End Get
                Set(ByVal Value As String)
                    Me.msSectionRaw = Value
                    ' The bracketed form is updated together with the raw name, so WriteSection
                    ' can use it directly.
                    Me.msSectionWithBracket = "[ " & Value & " ]"
                End Set
            End Property

            ''' <summary>
            ''' Position in the section order, or -1 for a name that is not in it.
            ''' </summary>
            Friend Property SecIndex() As Integer
                Get
                    Return Me.mnSectionIndex
                End Get
                Set(ByVal Value As Integer)
                    Me.mnSectionIndex = Value
                End Set
            End Property

            Friend Property Keys() As List(Of String)
                Get
                    Return Me.mlstKeys
                End Get
                Set(ByVal Value As List(Of String))
                    Me.mlstKeys = Value
                End Set
            End Property

            Friend Property Values() As List(Of String)
                Get
                    Return Me.mlstValues
                End Get
                Set(ByVal Value As List(Of String))
                    Me.mlstValues = Value
                End Set
            End Property

            Friend Property ValuesRaw() As List(Of String)
                Get
                    Return Me.mlstValuesRaw
                End Get
                Set(ByVal Value As List(Of String))
                    Me.mlstValuesRaw = Value
                End Set
            End Property

            ''' <summary>
            ''' When True, the walk copies the section's existing lines unchanged instead of merging
            ''' keys.
            ''' </summary>
            Friend Property Preserve() As Boolean
                Get
                    Return Me.mbPreserve
                End Get
                Set(ByVal Value As Boolean)
                    Me.mbPreserve = Value
                End Set
            End Property

            ''' <summary>
            ''' Makes sure Keys and Values are not Nothing, are equal in length, have no duplicates
            ''' and are in ascending order, moving each value with its key. Returns False on a count
            ''' mismatch or a duplicate key. Lists that are already sorted are kept; otherwise both
            ''' are replaced by new lists.
            ''' </summary>
            Friend Function SortByKeys() As Boolean
                If Me.mlstKeys Is Nothing Then
                    Me.mlstKeys = New List(Of String)(0)
                End If
                If Me.mlstValues Is Nothing Then
                    Me.mlstValues = New List(Of String)(0)
                End If
                If Me.mlstKeys.Count = 0 AndAlso Me.mlstValues.Count = 0 Then
                    Return True
                ElseIf Me.mlstKeys.Count <> Me.mlstValues.Count Then
                    Return False
                ElseIf Me.mlstKeys.Count = 1 Then
                    Return True
                End If
                Dim blSort As Boolean = False
                Dim i1 As Integer

                ' Finds the first descending pair. An equal pair of neighbours met before that is
                ' reported as a duplicate.
                For i1 = 1 To Me.mlstKeys.Count - 1
                    Dim nCompare As Integer = String.Compare(Me.mlstKeys(i1 - 1), Me.mlstKeys(i1))
                    If nCompare = 0 Then
                        Return False
                    ElseIf nCompare > 0 Then
                        blSort = True
                        Exit For
                    End If
                Next
                If Not blSort Then
                    Return True
                End If

                Dim listSKey As New List(Of String)(Me.mlstKeys.Count)
                Dim listSData As New List(Of String)(Me.mlstKeys.Count)
                For i1 = 0 To Me.mlstKeys.Count - 1
                    ' Insertion sort: BinarySearch on the growing sorted list finds each key's
                    ' slot, and the value is inserted at the same index. Example: keys c, a, b
                    ' give c, then a before it, then b between them, ending as a, b, c. A key that
                    ' is already present is a duplicate.
                    Dim n2 As Integer = listSKey.BinarySearch(Me.mlstKeys(i1))
                    If n2 >= 0 Then
                        Console.WriteLine("Program Error! clsSaveSection : clsSectionData : SortByKeys : new sorted keys has same key already. ")
                        Return False
                    End If
                    listSKey.Insert(Not n2, Me.mlstKeys(i1))
                    listSData.Insert(Not n2, Me.mlstValues(i1))
                Next

                Me.mlstKeys = listSKey
                Me.mlstValues = listSData
                Return True
            End Function

            Friend Class clsSaveSectionDataListComparer
                Implements IComparer(Of clsSectionData)
                ''' <summary>
                ''' Puts ordered sections, by SecIndex, ahead of all unordered ones, which compare
                ''' by name. Two ordered sections with the same SecIndex compare equal.
                ''' </summary>
                Public Function Compare(ByVal other1 As clsSectionData, ByVal other2 As clsSectionData) As Integer Implements IComparer(Of clsSectionData).Compare
                    Dim sec1 As Integer = other1.SecIndex
                    Dim sec2 As Integer = other2.SecIndex
                    If sec1 < 0 Then
                        If sec2 >= 0 Then
                            Return 1
                        End If
                        Return String.Compare(other1.SecNameRaw, other2.SecNameRaw)
                    ElseIf sec2 >= 0 Then
                        Return other1.SecIndex - other2.SecIndex
                    End If
                    Return -1
                End Function
            End Class
        End Class

        ''' <summary>
        ''' PRESERVE_FIND_NEXTSEC and FOUND_NEXTSEC_AND_SAVED_CURRENT_RESTKEYS mean msLine holds the
        ''' next header, not yet written, and mnCurrentSecIndex points at the next entry. The other
        ''' four mean all output has been written, and SaveSection commits.
        ''' </summary>
        Private Enum RET_SaveSection_UpdateKeys
            PRESERVE_AND_FILEEOF_ALLSECCOPIED
            PRESERVE_SECINC_EXIT_ALLINPUT_COPIED
            PRESERVE_FIND_NEXTSEC
            FOUND_NEXTSEC_AND_SAVED_CURRENT_RESTKEYS_AND_ALLSEC_WROUTE
            FOUND_NEXTSEC_AND_SAVED_CURRENT_RESTKEYS
            READLINE_IS_EOF_ALLKEYS_AND_SECS_WROUTE
        End Enum

        Private Enum RET_SaveSection_UpdateKeys_CommentLineSkip
            INPUTLINE_ISNOT_COMMENT
            WROUTE_SINGLE_LINE_COMMENT_AND_READLINE_DONE
            FINDEOF_DURING_MUTILINE_READING
            WROUTE_MULTI_LINE_COMMENT_AND_READLINE_DONE
        End Enum

        Private Enum RET_SaveSection_UpdateKeys_Compare0
            SAVESECSKEYS_ARE_ALL_CONSUMED_SO_INPUT_LKYS_SHOULDBE_DELETED
            SUCCESS_KEYUPDATED_READLINE_DONE
            FOUNDEOF_WHILE_READING_MULTI_LINE
        End Enum

        Protected Enum RET_SaveSection_UpdateKeys_Compare_ReadKeySmall
            IN_MULTILINE_READLINE_IS_SUDDENLY_EOF
            READKEY_MULTILINE_SKIPPED
            READKEY_SINGLELINE_SKIPPED
        End Enum

        Protected Enum RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad
            VALUE_PARSED_AND_READLINE_DONE
            FINDEOF_DURING_VALUE_MUTILINE_READING
            NOT_INHERIT
            REQUESTS_MODULE_NATIVE_READKEYSMALL
        End Enum

        ''' <summary>
        ''' SKIPPED_MUTILINE means the line after the value has been read.
        ''' SKIPPED_MUTILINE_NOT_READ_NEW_LINE_BUFFER_PRESERVED means the closing line is still in
        ''' msLine. FINDEOF_DURING_MUTILINE_READING means the file ended before a closing quote.
        ''' </summary>
        Protected Enum RET_SaveSection_UpdateKeys_SkipMutiLineEnd
            SKIPPED_MUTILINE
            SKIPPED_MUTILINE_NOT_READ_NEW_LINE_BUFFER_PRESERVED
            FINDEOF_DURING_MUTILINE_READING
        End Enum
    End Class

    ''' <summary>
    ''' Merges the given keys into one section and keeps every other line. A missing section is
    ''' created in its ordered or sorted place, equal keys get new values, and file keys with no new
    ''' value are copied rather than dropped.
    ''' </summary>
    Friend Class clsSaveSection_UpdateKey
        Inherits clsSaveSection
        Friend Function UpdateIniKey(ByVal sSectionName As String, ByVal sKey As String, ByVal sValue As String) As Boolean
            Dim lstKey As New List(Of String)
            Dim lstValue As New List(Of String)
            lstKey.Add(sKey)
            lstValue.Add(sValue)
            Return Me.UpdateIniKeys(sSectionName, lstKey, lstValue)
        End Function

        ''' <summary>
        ''' Keys may be given in any order and values may contain line breaks, since AddSectionData
        ''' sorts and wraps them. That step can change the caller's lists.
        ''' </summary>
        Friend Function UpdateIniKeys(ByVal sSectionName As String, ByVal lstKeys As List(Of String), ByVal lstValues As List(Of String)) As Boolean
            If Not Me.AddSectionData(sSectionName, lstKeys, lstValues, False) Then Return False
            Return MyBase.SaveSection()
        End Function

        ''' <summary>
        ''' Keeps a file key that has no new value. A multi-line value is copied through to its
        ''' closing line. A single line is written straight to msw, without writing held blank lines
        ''' first.
        ''' </summary>
        Protected Overrides Function SaveSection_UpdateKeys_Compare_ReadKeySmall(ByVal nPosComment As Integer, ByRef sReadComment As String) As RET_SaveSection_UpdateKeys_Compare_ReadKeySmall
            If Me.IsMultiLine Then
                Dim dmy As Integer
                Dim reSkpMulEnd As RET_SaveSection_UpdateKeys_SkipMutiLineEnd = Me.SaveSection_UpdateKeys_SkipMutiLineEnd(True, True, dmy)
                If reSkpMulEnd = RET_SaveSection_UpdateKeys_SkipMutiLineEnd.FINDEOF_DURING_MUTILINE_READING Then
                    Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall.IN_MULTILINE_READLINE_IS_SUDDENLY_EOF
                ElseIf reSkpMulEnd = RET_SaveSection_UpdateKeys_SkipMutiLineEnd.SKIPPED_MUTILINE Then
                    Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall.READKEY_MULTILINE_SKIPPED
                End If
            End If
            msw.WriteLine(Me.msLine)
            Me.ReadLine()

            Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall.READKEY_SINGLELINE_SKIPPED
        End Function

        Public Overrides Function ToString() As String
            Return "clsSaveSection_UpdateKey"
        End Function
    End Class

    ''' <summary>
    ''' Reuses the save walk to collect keys. Nothing is written and no temporary file is made. A
    ''' missing INI file still counts as success, with nothing loaded. WritePermitted must be True,
    ''' or the walk returns False.
    ''' </summary>
    Friend Class clsSaveSection_LoadSection
        Inherits clsSaveSection
        ''' <summary>
        ''' Collectors, one per requested section, kept separate from mlstSecDatas. Each has
        ''' SecIndex -1 and empty Keys, Values and ValuesRaw that the walk appends to.
        ''' </summary>
        Protected marLoadedSec As List(Of clsSectionData) = Nothing
        ''' <summary>
        ''' Index of the collector for the section being walked, or -1 when that section was not
        ''' requested.
        ''' </summary>
        Protected mnCurrentLoadSecIndex As Integer = -1
        ''' <summary>
        ''' Registers a section in two places. It adds an empty, non-Preserve entry to the walk
        ''' list, so the walk enters the section body and treats every key as smaller. It also adds
        ''' a collector to receive the keys. Registering a name twice adds a second collector, but
        ''' SetLoadSecIndex fills only the first.
        ''' </summary>
        Friend Sub AddLoadSectionNameToLoad(ByRef sSecName As String)
            Dim lstKeys As New List(Of String)(0)
            Dim lstValues As New List(Of String)(0)
            MyBase.AddSectionData(sSecName, lstKeys, lstValues, False)
            Dim objSecData As New clsSectionData
            objSecData.SecNameRaw = sSecName
            objSecData.SecIndex = -1
            objSecData.Keys = New List(Of String)
            objSecData.Values = New List(Of String)
            objSecData.ValuesRaw = New List(Of String)
            objSecData.Preserve = False
            If marLoadedSec Is Nothing Then
                ' marSecOrder only sets the starting capacity here.
                marLoadedSec = New List(Of clsSectionData)(marSecOrder.Count)
            End If
            marLoadedSec.Add(objSecData)
        End Sub

        ''' <summary>
        ''' Needs at least one section registered first. On success lstSecDatas receives the
        ''' collectors in registration order.
        ''' </summary>
        Friend Overridable Function LoadSections(ByRef lstSecDatas As List(Of clsSectionData)) As Boolean
            If marLoadedSec Is Nothing Then
                Return False
            End If
            If marLoadedSec.Count = 0 Then
                Return False
            End If
            Dim bln As Boolean = MyBase.SaveSection
            If bln Then
                ' when this module's LoadSection, care the need for copy at caller side use. 
                ' if copy items, must append items rather than replacing data at caller side
                lstSecDatas = Me.marLoadedSec
            End If
            Return bln
        End Function

        ''' <summary>
        ''' Registers and loads one section. On success the three lists hold every key="value" pair
        ''' of that section in file order, and ValuesRaw holds Nothing for single-line values. A
        ''' section that is not in the file gives empty lists and True.
        ''' </summary>
        Friend Overridable Function LoadSection(ByVal sSectionName As String, ByRef lstLoadedKeys As List(Of String), ByRef lstLoadedValues As List(Of String), ByRef lstLoadedValuesRaw As List(Of String)) As Boolean
            Dim lstKeys As New List(Of String)(0)
            Dim lstValues As New List(Of String)(0)
            Me.AddSectionData(sSectionName, lstKeys, lstValues, False)
            Dim objSecData As New clsSectionData
            objSecData.SecNameRaw = sSectionName
            objSecData.SecIndex = -1
            objSecData.Keys = New List(Of String)
            objSecData.Values = New List(Of String)
            objSecData.ValuesRaw = New List(Of String)
            objSecData.Preserve = False
            If Me.marLoadedSec Is Nothing Then
                Me.marLoadedSec = New List(Of clsSectionData)(Me.marSecOrder.Count)
            End If
            Me.marLoadedSec.Add(objSecData)
            Dim bln As Boolean = MyBase.SaveSection
            If bln Then
                lstLoadedKeys = objSecData.Keys
                lstLoadedValues = objSecData.Values
                lstLoadedValuesRaw = objSecData.ValuesRaw
            End If
            Return bln
        End Function

        ''' <summary>
        ''' Matches by exact name against the collectors. A section that was not requested leaves
        ''' -1, so its keys are skipped.
        ''' </summary>
        Protected Overrides Sub SetLoadSecIndex(ByRef sSecName As String)
            Me.mnCurrentLoadSecIndex = -1

            If Me.marLoadedSec IsNot Nothing AndAlso Me.marLoadedSec.Count > 0 Then
                Dim i2 As Integer
                For i2 = 0 To Me.marLoadedSec.Count - 1
                    If Me.marLoadedSec.Item(i2).SecNameRaw = sSecName Then
                        Me.mnCurrentLoadSecIndex = i2
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Collects a key of a requested section. For a multi-line value, continuation lines are
        ''' read up to the first line with a quote. Each adds its text before the quote, with a
        ''' leading two-tab indent removed. The raw form keeps the indent and joins the lines with
        ''' CR LF. Example: k="abc then &lt;tab&gt;&lt;tab&gt;def" give the value abcdef and the raw
        ''' form abc, CR LF, &lt;tab&gt;&lt;tab&gt;def.
        ''' </summary>
        Protected Overrides Function SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad(ByRef sReadKey As String, ByRef sReadValues As String, ByVal bMutiLine As Boolean) As RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad
            If Me.mnCurrentLoadSecIndex < 0 Then
                Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad.REQUESTS_MODULE_NATIVE_READKEYSMALL
            End If
            If Not Me.SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad__IsTargetKey(sReadKey) Then
                Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad.REQUESTS_MODULE_NATIVE_READKEYSMALL
            End If
            Dim sMultiReadValueRaw As String = Nothing
            If bMutiLine Then
                Dim sMultiSpace As String = Me.GetMultiLinedTopBlank(sReadKey)
                sMultiReadValueRaw = sReadValues.Clone
                While True
                    ' 複数行の値を、最後の " が有る行まで読む
                    Me.ReadLine()
                    If Me.msLine Is Nothing Then
                        Exit While
                    End If
                    Dim nPosDQ As Integer = Me.msLine.IndexOf(""""c)
                    Dim nSpaceEnd As Integer
                    If nPosDQ >= 0 Then
                        nSpaceEnd = nPosDQ
                    Else
                        nSpaceEnd = Me.msLine.Length
                    End If
                    Dim sLineValue As String
                    If Me.msLine.StartsWith(sMultiSpace) Then
                        sLineValue = Me.msLine.Substring(sMultiSpace.Length, nSpaceEnd - sMultiSpace.Length)
                    Else
                        sLineValue = Me.msLine.Substring(0, nSpaceEnd)
                    End If
                    sReadValues &= sLineValue

                    sMultiReadValueRaw &= vbCrLf & Me.msLine.Substring(0, nSpaceEnd)
                    If nPosDQ >= 0 Then
                        Exit While
                    End If
                End While
                If Me.msLine Is Nothing Then
                    Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad.FINDEOF_DURING_VALUE_MUTILINE_READING
                End If
            End If

            Me.SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad__AddLoadData(sReadKey, sReadValues, sMultiReadValueRaw)

            ' Moves past the value's last line so the walk continues on the next one.
            Me.ReadLine()
            Return RET_SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad.VALUE_PARSED_AND_READLINE_DONE
        End Function

        ''' <summary>
        ''' The base loader collects every key; clsLoadKey narrows this to one key.
        ''' </summary>
        Protected Overridable Function SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad__IsTargetKey(ByRef sKey As String) As Boolean
            Return True
        End Function


        Protected Overridable Sub SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad__AddLoadData(ByVal sReadKey As String, ByVal sReadValue As String, ByVal sReadValueRaw As String)
            Dim objSecData As clsSectionData = Me.marLoadedSec.Item(Me.mnCurrentLoadSecIndex)

            objSecData.Keys.Add(sReadKey)
            objSecData.Values.Add(sReadValue)
            objSecData.ValuesRaw.Add(sReadValueRaw)
        End Sub

        ''' <summary>
        ''' Empty, so the shared walk produces no output.
        ''' </summary>
        Protected Overrides Sub WriteLine(ByRef sWriteData As String)
        End Sub

        ''' <summary>
        ''' With no INI file there is nothing to read, so the collectors stay empty and the load
        ''' still returns True.
        ''' </summary>
        Protected Overrides Function CreateNewIni() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' msw stays Nothing. Every write in this walk goes through the overridden WriteLine, which
        ''' ignores msw.
        ''' </summary>
        Protected Overrides Function SetupRW() As Boolean
            Try
                msr = New StreamReader(clsIniRW.mstrIniFileName)
            Catch ex As Exception
                clsPub.ErrMsg(New StackTrace(True), " can't read file. file name is """ & clsIniRW.mstrIniFileName & """. ", "", "", "")
                Return False
            End Try
            msw = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Closes the reader and never replaces the INI file. The result is True unless the walk
        ''' was cancelled.
        ''' </summary>
        Protected Overrides Function EndsRW(Optional ByVal bCancel As Boolean = False) As Boolean
            If msr IsNot Nothing Then
                msr.Close()
                msr.Dispose()
            End If
            msr = Nothing
            If bCancel Then
                Return False
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Loads one key's value by running the loader walk with only that key targeted.
    ''' </summary>
    Friend Class clsLoadKey
        Inherits clsSaveSection_LoadSection
        Private msLoadKey As String
        ''' <summary>
        ''' On success sLoadedValue is Nothing when the key is not in the section. If the key
        ''' appears more than once, the last occurrence wins.
        ''' </summary>
        Friend Function LoadKey(ByVal sSectionName As String, ByVal sLoadedKey As String, ByRef sLoadedValue As String, ByRef sLoadedValueRaw As String) As Boolean
            Me.AddLoadSectionNameToLoad(sSectionName)
            Me.msLoadKey = sLoadedKey
            Dim bln As Boolean = MyBase.SaveSection
            If bln Then
                sLoadedValue = Me.msLoadedValue
                sLoadedValueRaw = Me.msLoadedValueRaw
            End If
            Return bln
        End Function

        ''' <summary>
        ''' Through a clsLoadKey reference, both section loaders return False without reading.
        ''' </summary>
        Friend Overloads Function LoadSection(ByVal sSectionName As String, ByRef lstLoadedKeys As List(Of String), ByRef lstLoadedValues As List(Of String), ByRef lstLoadedValuesRaw As List(Of String)) As Boolean
            Return False
        End Function
        Friend Overloads Function LoadSections(ByRef lstSecDatas As List(Of clsSectionData)) As Boolean
            Return False
        End Function


        ''' <summary>
        ''' Exact, case-sensitive key match.
        ''' </summary>
        Protected Overrides Function SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad__IsTargetKey(ByRef sKey As String) As Boolean
            If Me.msLoadKey = sKey Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Set by the collect hook; stays Nothing when no matching key is read.
        ''' </summary>
        Private msLoadedValue As String
        Private msLoadedValueRaw As String
        Protected Overrides Sub SaveSection_UpdateKeys_Compare_ReadKeySmall_WhenLoad__AddLoadData(ByVal sReadKey As String, ByVal sReadValue As String, ByVal sReadValueRaw As String)
            Me.msLoadedValue = sReadValue
            Me.msLoadedValueRaw = sReadValueRaw
        End Sub
    End Class
End Class
