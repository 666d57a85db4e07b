' Implements an arbitrary-size signed integer as a little-endian list of base-10^9 blocks plus a
' sign field that is 1, -1, or 0 for an instance not yet given a value. Values enter through
' SetLong, SetStringNum or the layout-sniffing SetStringNum2, which hands the text to one of
' several comma-layout readers, and leave through ToString, ToHexString and ToExcelPasteString.
' Each operator wraps a Long operand in a new instance and calls a sign-dispatching helper
' (RetAddSNum, RetSubSNum, RetMultiUNum, RetDivideSNum). Those helpers call the magnitude routines
' CalcAddedUNum and CalcSubUNum and the two-phase block long division, all of which expect no zero
' blocks above the top and zero stored as positive. Division remembers its last dividend, divisor
' and results per instance, so a Mod followed by \ on the same values reuses one computation.
' Shared flags decide whether division results are verified by multiplying back and whether a zero
' divisor throws.
Option Explicit On
Imports System.Diagnostics

Class clsStringNumber
    'なんだって。Visual Basic は Int32=Integer(-2147483648～2147483647) だって。
    '             Int64=Long(-9223372036854775808～9223372036854775807) だって。
    '-=hexa:&H7FFFFFFFFFFFFFFF
    Friend Const LNG9_MAX As Long = 999999999
    ''' <summary>
    ''' Besides 1 and -1, the value 0 marks an instance that has not been given a number yet, as
    ''' after New(). ToString returns an empty string for it, and RetAddSNum and RetSubSNum send it
    ''' down their negative branches.
    ''' </summary>
    Dim mnMinus As Integer '最上位の１なら、プラス数値。-1ならマイナス数値
    ''' <summary>
    ''' Holds the text most recently parsed or produced. Each formatter overwrites it with its own
    ''' result and SetLong clears it, so it does not follow changes made to the blocks.
    ''' </summary>
    Dim mstrNum As String
    ''' <summary>
    ''' Blocks are ordered low to high, so index 0 carries the lowest nine decimal digits; for
    ''' example, 1234567890123 is {567890123, 1234}. The list is Nothing after New() until a value
    ''' is set, and comparison relies on no zero block being left above the top.
    ''' </summary>
    Dim mlstNum As List(Of Long)
    ''' <summary>
    ''' Powers 10^0 through 10^9 shared by every instance. The table must stay ascending because
    ''' RetDivideUNum_DivideBlock1_TopNumInf searches it with Array.BinarySearch.
    ''' </summary>
    Shared mlng10pow() As Long
    ''' <summary>
    ''' Builds the power table once, but every call resets both division flags. Constructors reach
    ''' it only while the table is still Nothing, so among constructions only the first clears flags
    ''' set before it.
    ''' </summary>
    Friend Shared Sub InitSharedVars()
        If mlng10pow Is Nothing Then
            mlng10pow = New Long(9) {}
            mlng10pow(0) = 1
            For i As Integer = 1 To 9
                mlng10pow(i) = mlng10pow(i - 1) * 10
            Next
        End If
        mblDivCheck = False
        mblDivExceptOn = False
    End Sub
    ''' <summary>
    ''' Leaves the blocks Nothing and the sign 0, so Lng9Length, IsZero and the arithmetic need a
    ''' value first. SetLong, SetStringNum and the Lng9Length setter create the list when it is
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        mnMinus = 0 : mstrNum = Nothing : mlstNum = Nothing
        InitModuleVars()
    End Sub
    ''' <summary>
    ''' The success flag from SetStringNum is dropped here, so text that is not a number raises no
    ''' error. Callers that must know should call SetStringNum or SetStringNum2 directly.
    ''' </summary>
    Friend Sub New(ByVal Value As String)
        SetStringNum(Value) : InitModuleVars()
    End Sub
    ''' <summary>
    ''' Any Long, Long.MinValue included, is accepted through SetLong.
    ''' </summary>
    Friend Sub New(ByVal Value As Long)
        SetLong(Value) : InitModuleVars()
    End Sub
    ''' <summary>
    ''' Makes sure the shared power table exists and starts each instance with an empty division
    ''' cache.
    ''' </summary>
    Private Sub InitModuleVars()
        If mlng10pow Is Nothing Then InitSharedVars()
        '割り算結果キャッシュ用を消しておく
        ClearDivCash()
    End Sub

    ''' <summary>
    ''' Plain access to the cached text; assigning it does not parse and leaves the blocks and sign
    ''' as they are.
    ''' </summary>
    Friend Property StrNum() As String
        Get
            Return mstrNum
        End Get
        Set(ByVal value As String)
            mstrNum = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning changes only the sign field. Setting -1 on a zero value makes it unequal under =
    ''' to the zero that SetLong(0) builds, because = compares signs too.
    ''' </summary>
    Friend Property Minus() As Integer
        Get
            Return mnMinus
        End Get
        Set(ByVal value As Integer)
            mnMinus = value
        End Set
    End Property
    ''' <summary>
    ''' Raw block access with no carry, range check or trimming. A caller that writes blocks must
    ''' keep each one within 0..LNG9_MAX and remove top zero blocks with CutZeroBlock before
    ''' comparing or dividing.
    ''' </summary>
    Default Friend Property Lng9(ByVal nBlockNo As Integer) As Long
        Get
            Return mlstNum(nBlockNo)
        End Get
        Set(ByVal value As Long)
            mlstNum(nBlockNo) = value
        End Set
    End Property
    ''' <summary>
    ''' Reading needs an existing list. Writing resizes the list, keeping the low blocks and filling
    ''' any new high blocks with zeros.
    ''' </summary>
    Friend Property Lng9Length() As Integer
        Get
            Return mlstNum.Count
        End Get
        Set(ByVal value As Integer)
            ' Lets the setter work on an instance made with New(), sizing the new list to the
            ' requested count.
            If mlstNum Is Nothing Then mlstNum = New List(Of Long)(value)
            Dim nNowLng9Length As Integer = mlstNum.Count, nDifLength As Integer = value - nNowLng9Length
            Dim nAddLoopX10 As Integer, nLoopAdded As Integer = 0
            If nDifLength < 0 Then '現在のTLng9の個数が代入される数より多かった場合
                ' Shrinking drops the highest blocks, so the value keeps only its low blocks; for
                ' example, {5, 7, 9} set to 2 becomes {5, 7}.
                mlstNum.RemoveRange(value, nNowLng9Length - value)
            End If
            ' After a shrink Count already equals value, so the capacity is not set below the
            ' count.
            mlstNum.Capacity = value
            If nDifLength < 10 Then
                ' Fewer than ten new blocks are appended one at a time. When the list shrinks or
                ' keeps its size, nDifLength - 1 is negative and Add0To10 adds nothing.
                nAddLoopX10 = nDifLength - 1 : Add0To10(nAddLoopX10)
                Exit Property
            End If
            '#### 増える数3 + (TLng9長　\ 9) ###################
            nAddLoopX10 = 10 + nDifLength Mod 10 - 1 : Add0To10(nAddLoopX10)
            nLoopAdded = nAddLoopX10 + 1 : If (nDifLength - nLoopAdded) = 0 Then Exit Property

            ' The ten blocks starting at the old count are zeros that were just added, so each
            ' AddRange of this copy appends ten zeros at once.
            Dim lst0to101 As List(Of Long) = mlstNum.GetRange(nNowLng9Length, 10)
            If nDifLength - nLoopAdded < 100 Then
                nAddLoopX10 = (nDifLength - nLoopAdded) \ 10 - 1 : AddListNTime(lst0to101, nAddLoopX10)
                nLoopAdded = nLoopAdded + (nAddLoopX10 + 1) * 10 : Exit Property
            End If
            '#### 増える数3 + (TLng9長　\ 90) ###################
            nAddLoopX10 = 10 + ((nDifLength - nLoopAdded) Mod 100) \ 10 - 1 : AddListNTime(lst0to101, nAddLoopX10)
            nLoopAdded = nLoopAdded + (nAddLoopX10 + 1) * 10
            ' By now at least 110 zeros sit above the old count, so a hundred-block source range
            ' exists; the same pattern repeats for 1000 and 10000.
            Dim lst0to1002 As List(Of Long) = mlstNum.GetRange(nNowLng9Length, 100)
            If nDifLength - nLoopAdded < 1000 Then
                nAddLoopX10 = (nDifLength - nLoopAdded) \ 100 - 1 : AddListNTime(lst0to1002, nAddLoopX10)
                nLoopAdded = nLoopAdded + (nAddLoopX10 + 1) * 100 : Exit Property
            End If
            '#### 増える数3 + (TLng9長　\ 900) ###################
            nAddLoopX10 = 10 + ((nDifLength - nLoopAdded) Mod 1000) \ 100 - 1 : AddListNTime(lst0to1002, nAddLoopX10)
            nLoopAdded = nLoopAdded + (nAddLoopX10 + 1) * 100
            Dim lst0to10003 As List(Of Long) = mlstNum.GetRange(nNowLng9Length, 1000)
            If nDifLength - nLoopAdded < 10000 Then
                nAddLoopX10 = (nDifLength - nLoopAdded) \ 1000 - 1 : AddListNTime(lst0to10003, nAddLoopX10)
                nLoopAdded = nLoopAdded + (nAddLoopX10 + 1) * 1000 : Exit Property
            End If
            '#### 増える数3 + (TLng9長　\ 9000) ###################
            nAddLoopX10 = 10 + ((nDifLength - nLoopAdded) Mod 10000) \ 1000 - 1 : AddListNTime(lst0to10003, nAddLoopX10)
            nLoopAdded = nLoopAdded + (nAddLoopX10 + 1) * 1000
            Dim lst0to100004 As List(Of Long) = mlstNum.GetRange(nNowLng9Length, 10000)
            ' The last stage covers whatever remains with ten-thousand-block copies and has no
            ' larger stage above it.
            nAddLoopX10 = (nDifLength - nLoopAdded) \ 10000 - 1 : AddListNTime(lst0to100004, nAddLoopX10)
        End Set
    End Property
    ''' <summary>
    ''' Shared by all instances. When True, RetDivideUNum multiplies the quotient back by the
    ''' divisor, adds the remainder and reports any mismatch with the dividend.
    ''' </summary>
    Private Shared mblDivCheck As Boolean
    Friend Shared Property DividedResultCheck() As Boolean
        Get
            Return mblDivCheck
        End Get
        Set(ByVal value As Boolean)
            mblDivCheck = value
        End Set
    End Property
    ''' <summary>
    ''' Shared by all instances. When True, a zero divisor or a failed division check throws; when
    ''' False, both are reported through clsPub.ErrMsg and division returns its result.
    ''' </summary>
    Private Shared mblDivExceptOn As Boolean
    Public Shared Property DivideErrorException() As Boolean
        Get
            Return mblDivExceptOn
        End Get
        Set(ByVal value As Boolean)
            mblDivExceptOn = value
        End Set
    End Property
    ''' <summary>
    ''' Appends nLoop + 1 zero blocks; a negative nLoop appends none.
    ''' </summary>
    Private Sub Add0To10(ByVal nLoop As Integer)
        For i As Integer = 0 To nLoop
            mlstNum.Add(0)
        Next
    End Sub
    ''' <summary>
    ''' Appends nLoop + 1 copies of lst; a negative nLoop appends none.
    ''' </summary>
    Private Sub AddListNTime(ByVal lst As List(Of Long), ByVal nLoop As Integer)
        For i As Integer = 0 To nLoop
            mlstNum.AddRange(lst)
        Next
    End Sub

    ''' <summary>
    ''' Splits a Long into up to three blocks, lowest first. It clears the cached text, creates the
    ''' list if needed, and resizes the list to exactly the blocks used, so any old higher blocks
    ''' are removed.
    ''' </summary>
    Friend Sub SetLong(ByVal value As Long)
        If mlstNum Is Nothing Then mlstNum = New List(Of Long)
        StrNum = Nothing
        If value < 0 Then
            mnMinus = -1
            ' Long.MinValue has no positive counterpart, so negating it would overflow. Its
            ' magnitude is stored directly as {854775808, 223372036, 9}.
            If value = Long.MinValue Then
                Lng9Length = 3 : Lng9(0) = 854775808 : Dim Long922 As Long = 9223372036
                Lng9(1) = Long922 Mod 1000000000 : Lng9(2) = Long922 \ 1000000000 : Exit Sub
            End If
            ' From here on the code works on the magnitude; the sign is already recorded.
            value *= -1
        Else
            Minus = 1
        End If
        Dim nModDiv As Long, n2ndModDiv As Long
        ' Example 1234567890123: the low nine digits give 567890123 and the rest is 1234, which is
        ' below 10^9, so two blocks {567890123, 1234} are stored.
        n2ndModDiv = value Mod 1000000000
        nModDiv = value \ 1000000000
        If nModDiv > 0 Then
            ' A third block appears only from 10^18 up; Long.MaxValue becomes {854775807,
            ' 223372036, 9}.
            Dim nModDiv2nd As Long = nModDiv \ 1000000000
            If nModDiv2nd > 0 Then
                nModDiv = nModDiv Mod 1000000000
                Lng9Length = 3 : Lng9(0) = n2ndModDiv : Lng9(1) = nModDiv : Lng9(2) = nModDiv2nd
            Else
                Lng9Length = 2 : Lng9(0) = n2ndModDiv : Lng9(1) = nModDiv
            End If
        Else
            ' Zero lands here as a single 0 block with sign 1.
            Lng9Length = 1 : Lng9(0) = n2ndModDiv
        End If

    End Sub
    ''' <summary>
    ''' Copies sign, text and blocks from objBase and empties this instance's division cache,
    ''' because cached results belonged to the old value.
    ''' </summary>
    Friend Sub SetclsStringNumber(ByVal objBase As clsStringNumber)
        With objBase
            ClearDivCash() : mnMinus = .Minus : mstrNum = .StrNum
            Lng9Length = .Lng9Length
            If Lng9Length > 0 Then
                For i As Integer = 0 To Lng9Length - 1
                    Lng9(i) = .Lng9(i)
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' The default NMT form groups digits by three inside each block and puts ",," between blocks,
    ''' for example "1,234,,567,890,123"; SetStringNum2 sends this layout to ParseTripleCommaFormat.
    ''' </summary>
    Friend Overloads Function ToString() As String
        Return ToString("NMT")
    End Function
    ''' <summary>
    ''' Only the first character picks the family. For D and N, the whole string compared
    ''' case-insensitively with dmt or nmt selects ",," between blocks. The result is also stored as
    ''' the cached text.
    ''' </summary>
    Public Overloads Function ToString(ByVal sFormat As String) As String
        ' An instance that holds no value yet formats as an empty string.
        If mnMinus = 0 Then mstrNum = "" : Return mstrNum
        Dim sLoop As String(), nCommaPos As Integer = 1, nStrBtLngth As Integer
        Dim nLoop As Integer, nBtCount As Integer, chFormat As Char, nBtVal As Long, sTmpFormat As String
        chFormat = sFormat(0)
        Select Case chFormat
            Case "D"c, "d"c
                sLoop = {"D", "D9"}
                If sFormat.ToLower = "dmt" Then
                    'ブロックの間を,,で区切って出力
                    nCommaPos = 2 : nStrBtLngth = Lng9Length * 11 + 1
                Else
                    nCommaPos = 0 : nStrBtLngth = Lng9Length * 9 + 1
                End If
            Case "N"c, "n"c
                ' The top block is unpadded and lower blocks are padded to nine digits, so the
                ' joined blocks read as one number. In .NET custom formats "," inserts the current
                ' culture's group separator, while the separators written between blocks are
                ' literal commas.
                sLoop = {"###,###,##0", "000,000,000"}
                If sFormat.ToLower = "nmt" Then
                    'ブロックの間を,,で区切って出力
                    nCommaPos = 3 : nStrBtLngth = Lng9Length * 13 + 1
                Else
                    'カンマ間隔3桁で出力
                    nCommaPos = 1 : nStrBtLngth = Lng9Length * 11 + 1
                End If
            ' Hex output comes from repeated division of the whole value rather than block by
            ' block; see ToHexString.
            Case "x"c, "X"c : Return ToHexString(sFormat)
            Case "e"c, "E"c
                ' An "emt" prefix hands the rest of the format to ToExcelPasteString, for example
                ' "emtN"; other E formats fall back to the default NMT form.
                If sFormat.ToLower.Substring(0, 3) = "emt" Then
                    Return ToExcelPasteString(sFormat.Substring(3))
                Else
                    Return ToString()
                End If
            ' Any other letter prints plain decimal digits with no separators.
            Case Else
                nCommaPos = 0
                sLoop = {"D", "D9"}
                nStrBtLngth = Lng9Length * 9 + 1
        End Select
        ' Capacity estimate: nine digits plus room for separators per block, plus one character
        ' for the sign.
        Dim sb As New System.Text.StringBuilder(nStrBtLngth)
        sb.Capacity = nStrBtLngth
        If mnMinus = -1 Then sb.Append("-")
        nLoop = mlstNum.Count - 1
        ' Walks from the highest block down, and only the top block uses the unpadded first
        ' format. Example {567890123, 1234} with "N" gives "1,234", then ",", then "567,890,123",
        ' that is "1,234,567,890,123"; with "D" it gives "1234567890123".
        For nBtCount = 0 To nLoop
            If nBtCount = 0 Then
                sTmpFormat = sLoop(0)
            Else : sTmpFormat = sLoop(1)
                If nCommaPos = 2 Or nCommaPos = 3 Then
                    sb.Append(",,")
                ElseIf nCommaPos = 1 Then
                    sb.Append(",")
                End If
            End If
            nBtVal = mlstNum(nLoop - nBtCount)
            sb.Append(nBtVal.ToString(sTmpFormat))
        Next
        mstrNum = sb.ToString()
        Return mstrNum
    End Function
    ''' <summary>
    ''' The default form groups hex digits four at a time in lower case.
    ''' </summary>
    Public Overloads Function ToHexString() As String
        Return ToHexString("xw")
    End Function
    ''' <summary>
    ''' Matches sFormat exactly: x for no grouping, b for groups of 2, w for 4, dw for 8 and qw for
    ''' 16. All-lower spellings give lower-case digits, any listed spelling with a capital gives
    ''' upper-case digits, and an unlisted format groups by four in lower case.
    ''' </summary>
    Public Overloads Function ToHexString(ByVal sFormat As String) As String
        Dim bCapU As Boolean = False, nCommaPos As Integer, nStrBytLength As Integer
        Select Case sFormat
            Case "x" : nCommaPos = 0 : nStrBytLength = 9 * Lng9Length + 1
            Case "X" : nCommaPos = 0 : bCapU = True : nStrBytLength = 9 * Lng9Length + 1
            Case "xb" : nCommaPos = 2 : nStrBytLength = Lng9Length * 9 + (Lng9Length * 9 + 3) * 3 \ 2 + 1
            Case "XB", "xB", "Xb" : nCommaPos = 2 : bCapU = True
                nStrBytLength = Lng9Length * 9 + (Lng9Length * 9 + 3) * 3 \ 2 + 1
            Case "xw" : nCommaPos = 4 : nStrBytLength = Lng9Length * 9 + (Lng9Length * 9 + 4) * 5 \ 4 + 1
            Case "XW", "xW", "Xw" : nCommaPos = 4 : bCapU = True
                nStrBytLength = Lng9Length * 9 + (Lng9Length * 9 + 4) * 5 \ 4 + 1
            Case "xdw" : nCommaPos = 8 : nStrBytLength = Lng9Length * 9 + (Lng9Length * 9 + 8) * 9 \ 8 + 1
            Case "XDW", "xDW", "XdW", "XDw", "xdW", "xDw", "Xdw"
                nCommaPos = 8 : bCapU = True
                nStrBytLength = Lng9Length * 9 + (Lng9Length * 9 + 8) * 9 \ 8 + 1
            Case "xqw" : nCommaPos = 16 : nStrBytLength = Lng9Length * 9 + (Lng9Length * 9 + 16) * 17 \ 16 + 1
            Case "XQW", "xQW", "XqW", "XQw", "xqW", "xQw", "Xqw"
                nCommaPos = 16
                bCapU = True
                nStrBytLength = Lng9Length * 9 + (Lng9Length * 9 + 16) * 17 \ 16 + 1
            Case Else : nCommaPos = 4
                nStrBytLength = Lng9Length * 9 + (Lng9Length * 9 + 4) * 5 \ 4 + 1
        End Select
        ' The decimal-based length estimate is scaled by lngLongAssume / 1000000 to size the
        ' builder; only the capacity depends on it, not the text.
        Dim lngLongAssume As Long = 8304820, nBigTransStrLng As Long = nStrBytLength * lngLongAssume
        nBigTransStrLng = CLng(nBigTransStrLng / 1000000)
        nStrBytLength = Convert.ToInt32(nBigTransStrLng)
        Dim sb As New System.Text.StringBuilder(nStrBytLength)
        sb.Capacity = nStrBytLength
        Dim clsDiv As New clsStringNumber(16), clsRemain As clsStringNumber, sFormatX As String,
            nCommaPosCount As Integer, nSignCounter As Integer
        If bCapU Then sFormatX = "X" Else sFormatX = "x"
        ' Works on a clone with the sign stripped, so Me keeps its sign and its division cache;
        ' the minus sign is put back at the very end.
        Dim clsBase As clsStringNumber = Me.Clone()
        If clsBase.Minus = -1 Then nSignCounter = -1 : clsBase.Minus = 1
        ' Digits come out lowest first and are inserted at the front of the builder, one division
        ' by 16 per digit.
        Do
            ' Once the rest is below 16 it is the top digit, and writing it ends the loop.
            If clsBase < 16 Then
                If nCommaPos > 0 Then
                    If nCommaPosCount = nCommaPos Then sb.Insert(0, ",") : nCommaPosCount = 0
                End If
                sb.Insert(0, clsBase.Lng9(0).ToString(sFormatX))
                If nCommaPos > 0 Then nCommaPosCount = nCommaPosCount + 1
                ' The top group is padded with zeros to the full group width. Example 256 with
                ' "xw": remainders 0 and 0, then top digit 1, give "100", padded to "0100". 255
                ' with "xb" gives "ff" with nothing to pad.
                If nCommaPos > 0 And nCommaPosCount <> nCommaPos Then
                    While Not nCommaPosCount = nCommaPos : sb.Insert(0, "0") : nCommaPosCount = nCommaPosCount + 1 : End While
                End If
                If nSignCounter = -1 Then sb.Insert(0, "-"c)
                Exit Do
            Else
                ' Mod and \ run on the same operands, so Mod fills clsBase's division cache and \
                ' is answered from it. clsBase is then replaced by the quotient instance, whose
                ' own cache is empty.
                clsRemain = clsBase Mod clsDiv : clsBase = clsBase \ clsDiv
            End If
            If nCommaPos > 0 Then
                ' A comma goes in before a digit only when the group to its right is full, so the
                ' text does not start with a comma.
                If nCommaPosCount = nCommaPos Then sb.Insert(0, ",") : nCommaPosCount = 0
            End If
            sb.Insert(0, clsRemain.Lng9(0).ToString(sFormatX))
            If nCommaPos > 0 Then nCommaPosCount = nCommaPosCount + 1
        Loop
        mstrNum = sb.ToString()
        Return mstrNum
    End Function
    ''' <summary>
    ''' The default layout uses N formatting.
    ''' </summary>
    Public Overloads Function ToExcelPasteString() As String
        Return ToExcelPasteString("N")
    End Function
    ''' <summary>
    ''' Lays the blocks out as rows of three cells for pasting into a spreadsheet: cells are
    ''' separated by tabs, rows end with CRLF, and the highest block comes first. An empty format
    ''' acts like D.
    ''' </summary>
    Public Overloads Function ToExcelPasteString(ByVal sFormat As String) As String
        Dim sLoop As String(), bForDspAlignLeft As Boolean = False
        Dim chFormat As Char
        If sFormat.Length > 0 Then
            chFormat = sFormat(0)
        Else
            chFormat = "D"c
        End If
        Select Case chFormat
            Case "D"c, "d"c
                sLoop = {"D", "D9"}
            Case "N"c, "n"c
                sLoop = {"###,###,##0", "000,000,000"}
                bForDspAlignLeft = True
            ' x and X print each decimal block's value in hex padded to nine digits, so the cells
            ' still split the number at powers of 10^9.
            Case "x"c
                sLoop = {"x9", "x9"}
            Case "X"c
                sLoop = {"X9", "X9"}
            Case Else : sLoop = {"D", "D9"}
        End Select

        Dim nStrBtLngth As Integer, nStrPos As Integer, nCommaPos As Integer, nWrotComma As Integer
        ' bForDspAlignLeft affects only the builder capacity.
        If bForDspAlignLeft Then
            nStrBtLngth = Lng9Length * 14 + Lng9Length \ 3 * 1 + 1
        Else
            nStrBtLngth = Lng9Length * 11 + Lng9Length \ 3 * 1 + 1
        End If
        Dim sb As New System.Text.StringBuilder(nStrBtLngth)
        sb.Capacity = nStrBtLngth
        '1行に3ブロックずつ、ブロックの間はTab、行末は改行
        nWrotComma = 0 : nStrPos = Lng9Length - 1
        ' Example with four blocks: the first three go into one row as "b3 tab b2 tab b1" followed
        ' by CRLF, then b0 starts a second row.
        For nBtCount As Integer = 0 To nStrPos
            If nBtCount = 0 Then nCommaPos = 0 Else nCommaPos = 1
            If nWrotComma > 0 Then sb.Append(vbTab)

            sb.Append(Lng9(nStrPos - nBtCount).ToString(sLoop(nCommaPos)))
            If nWrotComma = 2 Then sb.Append(vbCrLf)
            nWrotComma = nWrotComma + 1
            If nWrotComma = 3 Then nWrotComma = 0
        Next
        ' A short last row gets tabs until nWrotComma reaches 2, then a CRLF. In the four-block
        ' example that row becomes b0, one tab, CRLF.
        If nWrotComma > 0 Then '#### 行の残りをTabで埋めて改行 ##############
            While nWrotComma < 3 - 1 : sb.Append(vbTab) : nWrotComma = nWrotComma + 1 : End While
            sb.Append(vbCrLf)
        End If
        mstrNum = sb.ToString()
        Return mstrNum
    End Function

    ''' <summary>
    ''' Copies blocks, sign and text from objValue and clears the division cache, because the cached
    ''' results were for the previous value.
    ''' </summary>
    Public Sub SetClassClone(ByVal objValue As clsStringNumber)
        Lng9Length = objValue.Lng9Length
        For i As Integer = 0 To Lng9Length - 1
            Lng9(i) = objValue.Lng9(i)
        Next
        mnMinus = objValue.Minus
        mstrNum = objValue.mstrNum
        ClearDivCash() 'Auto Drivide Cash Clear
    End Sub

    ''' <summary>
    ''' Compares block count, sign and each block. This matches numeric equality only for trimmed
    ''' values with zero stored as positive; for example, {5, 0} and {5} compare unequal.
    ''' </summary>
    Public Shared Operator =(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As clsStringNumber) As [Boolean]
        If Not operand1.Lng9Length = operand2.Lng9Length Or
            Not operand1.Minus = operand2.Minus Or
            Not operand1.Lng9Length = operand2.Lng9Length Then Return False
        For i As Integer = 0 To operand1.Lng9Length - 1
            If Not operand1.Lng9(i) = operand2.Lng9(i) Then Return False
        Next
        Return True
    End Operator
    Public Shared Operator <>(ByVal operand1 As clsStringNumber,
                            ByVal operand2 As clsStringNumber) As [Boolean]
        Return Not (operand1 = operand2)
    End Operator

    ''' <summary>
    ''' The Long overloads wrap the Long in a new instance through SetLong and reuse the instance
    ''' operator.
    ''' </summary>
    Public Shared Operator =(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As Long) As [Boolean]
        Dim objOp2 As New clsStringNumber(operand2)
        Return operand1 = objOp2
    End Operator
    Public Shared Operator =(ByVal operand1 As Long,
                             ByVal operand2 As clsStringNumber) As [Boolean]
        Dim objOp1 As New clsStringNumber(operand1)
        Return objOp1 = operand2
    End Operator
    Public Shared Operator <>(ByVal operand1 As clsStringNumber,
                            ByVal operand2 As Long) As [Boolean]
        Dim objOp2 As New clsStringNumber(operand2)
        Return operand1 <> objOp2
    End Operator
    Public Shared Operator <>(ByVal operand1 As Long,
                              ByVal operand2 As clsStringNumber) As [Boolean]
        Dim objOp1 As New clsStringNumber(operand1)
        Return objOp1 <> operand2
    End Operator
    ''' <summary>
    ''' Neither operand is changed, because the sum is built in clones by the magnitude routines.
    ''' </summary>
    Public Shared Operator +(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As clsStringNumber) As clsStringNumber
        Dim objOp1 As clsStringNumber = operand1.Clone
        Return objOp1.RetAddSNum(operand2)
    End Operator
    Public Shared Operator +(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As Long) As clsStringNumber
        Dim objOp2 As New clsStringNumber(operand2)
        Dim objRet As clsStringNumber = operand1 + objOp2
        Return objRet
    End Operator

    ''' <summary>
    ''' Subtraction goes through RetSubSNum on a copy of operand1; operand2 is only read.
    ''' </summary>
    Public Shared Operator -(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As clsStringNumber) As clsStringNumber
        Dim objOp1 As clsStringNumber = operand1.Clone
        Return objOp1.RetSubSNum(operand2)
    End Operator
    Public Shared Operator -(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As Long) As clsStringNumber
        Dim objOp2 As New clsStringNumber(operand2)
        Dim objRet As clsStringNumber = operand1 - objOp2
        Return objRet
    End Operator

    ''' <summary>
    ''' The quotient is truncated toward zero and takes the product of the signs, so -7 \ 2 gives
    ''' -3.
    ''' </summary>
    Public Shared Operator \(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As clsStringNumber) As clsStringNumber
        Return operand1.RetDivideSNum(operand2).objQuotient
    End Operator
    Public Shared Operator \(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As Long) As clsStringNumber
        Dim objOp2 As New clsStringNumber(operand2)
        Return operand1 \ objOp2
    End Operator
    ''' <summary>
    ''' The remainder takes the dividend's sign: -7 Mod 2 gives -1 and 7 Mod -2 gives 1. Quotient
    ''' times divisor plus remainder then gives back the dividend.
    ''' </summary>
    Public Shared Operator Mod(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As clsStringNumber) As clsStringNumber
        Return operand1.RetDivideSNum(operand2).objRemainder
    End Operator
    Public Shared Operator Mod(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As Long) As clsStringNumber
        Dim objOp2 As New clsStringNumber(operand2)
        Return operand1 Mod objOp2
    End Operator
    ''' <summary>
    ''' The sign is the product of the operand signs, except that a zero result is stored positive.
    ''' </summary>
    Public Shared Operator *(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As clsStringNumber) As clsStringNumber
        Return operand1.RetMultiUNum(operand2)
    End Operator
    Public Shared Operator *(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As Long) As clsStringNumber
        Dim objOp2 As New clsStringNumber(operand2)
        Return operand1 * objOp2
    End Operator
    ''' <summary>
    ''' Swaps the operands so the Long becomes the right operand and is wrapped there.
    ''' </summary>
    Public Shared Operator *(ByVal operand1 As Long,
                             ByVal operand2 As clsStringNumber) As clsStringNumber
        Return operand2 * operand1
    End Operator

    ''' <summary>
    ''' Decides by sign first. When both are negative the smaller magnitude is larger: -3 &gt; -8
    ''' because CompareUNum of 3 against 8 is below zero. Signs are expected to be 1 or -1.
    ''' </summary>
    Public Shared Operator >(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As clsStringNumber) As [Boolean]
        If operand2.Minus = -1 Then
            If operand1.Minus = 1 Then
                Return True
            ElseIf operand1.CompareUNum(operand2) < 0 Then
                Return True
            Else
                Return False
            End If
        Else
            If operand1.Minus = -1 Then
                Return False
            ElseIf operand1.CompareUNum(operand2) > 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Operator
    ''' <summary>
    ''' Mirror of &gt;, with the same sign-first rule.
    ''' </summary>
    Public Shared Operator <(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As clsStringNumber) As [Boolean]
        If operand2.Minus = -1 Then
            If operand1.Minus = 1 Then
                Return False
            ElseIf operand1.CompareUNum(operand2) > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            If operand1.Minus = -1 Then
                Return True
            ElseIf operand1.CompareUNum(operand2) < 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Operator
    Public Shared Operator >(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As Long) As [Boolean]
        Dim objOp2 As New clsStringNumber(operand2), Ret As Boolean
        Ret = operand1 > objOp2
        Return Ret
    End Operator
    Public Shared Operator <(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As Long) As [Boolean]
        Dim objOp2 As New clsStringNumber(operand2)
        Return operand1 < objOp2
    End Operator
    ''' <summary>
    ''' &lt;= and &gt;= are built as the negation of &gt; and &lt;, so they inherit those operators'
    ''' sign rules.
    ''' </summary>
    Public Shared Operator <=(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As clsStringNumber) As [Boolean]
        Dim Ret As Boolean = operand1 > operand2 : Ret = Not Ret : Return Ret
    End Operator
    Public Shared Operator >=(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As clsStringNumber) As [Boolean]
        Dim Ret As Boolean = operand1 < operand2 : Ret = Not Ret : Return Ret
    End Operator
    Public Shared Operator <=(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As Long) As [Boolean]
        Dim objOp2 As New clsStringNumber(operand2)
        Return operand1 <= objOp2
    End Operator
    Public Shared Operator >=(ByVal operand1 As clsStringNumber,
                             ByVal operand2 As Long) As [Boolean]
        Dim objOp2 As New clsStringNumber(operand2)
        Return operand1 >= objOp2
    End Operator
    '█████ End Operators ############################################


    Friend Function RetAddSNum(ByVal other As clsStringNumber) As clsStringNumber
        'thisも正、otherも正なら
        '   加算実行     CalcAddUNum(other) 即終了
        'thisが正、otherが負なら
        '   引き算実行   CalcSubUNum(other) 即終了
        'thisが負、otherが正なら
        '   引き算実行   other.CalcSubUNum(this) 結果=0なら結果.mnMinus=1して即終了
        'thisも負、otherも負なら
        '   加算実行　　　CalcAddUNum(other) 結果.mnMinus=-1して即終了
        Dim objAdded As clsStringNumber
        If mnMinus = 1 Then
            If other.Minus = 1 Then
                objAdded = CalcAddedUNum(other) : Return objAdded
            Else
                ' Example 5 + (-8): CalcSubUNum compares 5 with 8, subtracts 5 from a copy of 8
                ' and marks the result -1, giving -3.
                objAdded = CalcSubUNum(other) : Return objAdded
            End If
        Else ''this 以下マイナス = 0 or -1 ####################################
            If other.Minus = 1 Then
                ' The order is swapped here, so |other| - |this| already carries the right sign,
                ' and an equal pair gives zero.
                objAdded = other.CalcSubUNum(Me)
                If objAdded.IsZero Then objAdded.Minus = 1
                Return objAdded
            Else
                ' Both negative: the magnitudes add and the sum is marked negative, so (-2) + (-3)
                ' gives -5.
                objAdded = CalcAddedUNum(other) : objAdded.Minus = -1 : Return objAdded
            End If
        End If
    End Function
    Friend Function RetSubSNum(ByVal other As clsStringNumber) As clsStringNumber
        'thisが正、otherも正なら
        '   引き算実行   CalcSubUNum(other) 即終了
        'thisが正、otherが負なら
        '   加算実行     CalcAddUNum(other) 結果.mnMinus=1して即終了
        'thisが負、otherが正なら
        '   加算実行     CalcAddUNum(other) 結果.mnMinus=-1して即終了
        'thisも負、otherも負なら
        '   引き算実行   CalcSubUNum(other) 結果=0なら結果.mnMinus=1、≠0なら符号を反転して即終了
        Dim objSubed As clsStringNumber
        If mnMinus = 1 Then
            If other.Minus = 1 Then
                objSubed = CalcSubUNum(other) : Return objSubed
            Else
                ' Positive minus negative adds the magnitudes, so 5 - (-3) gives 8.
                objSubed = CalcAddedUNum(other) : objSubed.Minus = 1 : Return objSubed
            End If
        Else ''this 以下マイナス = 0 or -1 ####################################
            If other.Minus = 1 Then
                objSubed = CalcAddedUNum(other) : objSubed.Minus = -1 : Return objSubed
            Else
                objSubed = CalcSubUNum(other)
                ' Example (-3) - (-8): CalcSubUNum of 3 against 8 gives 5 marked -1, and the flip
                ' yields +5. Equal magnitudes give zero kept positive.
                If objSubed.IsZero Then objSubed.Minus = 1 Else objSubed.Minus *= -1
                Return objSubed
            End If
        End If
    End Function

    Friend Function SetStringNum(ByRef other As String) As Boolean
        '文字列の最後尾から1文字ずつ読み、9桁ごとに1ブロックとしてmlstNumに追加する。
        other = other.Trim(" "c)
        ' Up to nine characters fit a Long. Long.TryParse with its default integer style accepts a
        ' leading sign, and on failure the function returns False with blocks and sign untouched.
        ' The trimmed text is written back through the ByRef argument.
        If other.Length <= 9 Then
            Dim lngRet As Long
            Dim blTryParse As Boolean = Long.TryParse(other, lngRet)
            If blTryParse Then SetLong(lngRet) : mstrNum = other
            Return blTryParse
        End If
        Dim bMinus As Integer = 0
        Dim lngStrLast As Long, lng1000000000 As Long, lngNumSub As Long
        Dim nBtCount As Integer, objStr As Char, lngNum As Long,
            nLng9Px As Integer, nCtForLng As Integer
        lngStrLast = other.Length - 1 : nCtForLng = 0 : lng1000000000 = 1 : lngNumSub = 0
        ' One block per nine characters, plus one spare slot in the capacity.
        nLng9Px = lngStrLast \ 9 + 1
        If mlstNum IsNot Nothing Then
            mlstNum.Clear()
        Else
            mlstNum = New List(Of Long)
        End If
        mlstNum.Capacity = nLng9Px + 1
        For nBtCount = 0 To lngStrLast
            objStr = other(lngStrLast - nBtCount)
            ' A minus sign is accepted only as the first character, and reading stops there
            ' because it is the last character visited.
            If nBtCount = lngStrLast And objStr = "-"c Then bMinus = -1 : Exit For
            ' Any other non-digit makes the function return False and records the text; blocks
            ' already read stay in the list.
            If objStr < "0"c Or objStr > "9"c Then mstrNum = other : mnMinus = bMinus : Return False
            lngNum = Convert.ToInt64(objStr) - Convert.ToInt64("0"c)
            ' Digits are read right to left and weighted 1, 10, 100 and so on within the block;
            ' after nine digits the block is pushed and the weight restarts. Example "-1234567890"
            ' yields {234567890, 1} with sign -1.
            lngNumSub = lngNumSub + lngNum * lng1000000000
            lng1000000000 = lng1000000000 * 10
            nCtForLng = nCtForLng + 1
            bMinus = 1
            If nCtForLng >= 9 Then
                mlstNum.Add(lngNumSub) : lngNumSub = 0 : lng1000000000 = 1 : nCtForLng = 0
            End If
        Next
        If nCtForLng > 0 Then mlstNum.Add(lngNumSub)
        ' Leading zeros leave zero blocks at the top, which are removed. A value of zero is stored
        ' as positive.
        CutZeroBlock()
        If IsZero() Then bMinus = 1
        mnMinus = bMinus : mstrNum = other
        Return True
    End Function
    ''' <summary>
    ''' Detects the text layout from the first 22 characters and hands the whole text to one reader.
    ''' The text must not be empty. An optional '-' may be followed by "0x" or "&amp;h"/"&amp;H" for
    ''' hexadecimal. Commas may separate hex digits every 2, 4, 8 or 16, decimal digits every 3, or
    ''' 9-digit blocks with ",,".
    ''' </summary>
    Friend Function SetStringNum2(ByRef strNumber As String) As Boolean
        '一先ず最初から最大22Charを取り出して書式を判定する
        Dim strNumberParse As String, nParseLast As Integer
        ' Only the first 22 characters are inspected to pick a layout; the chosen reader then
        ' parses the whole text.
        If strNumber.Length < 22 Then
            strNumberParse = strNumber
            nParseLast = strNumber.Length - 1
        Else
            strNumberParse = strNumber.Substring(0, 22)
            nParseLast = 21
        End If
        Dim blIsHexFormat As Boolean = False, nParsePos As Integer '最終的数値の解析スタートポインタ
        Dim blMinus As Integer = 0
        ' A leading '-' moves the parse start past the sign; the chosen reader reads the sign
        ' again from the full text.
        If strNumberParse(0) = "-"c Then
            nParsePos = 1 : blMinus = -1
        Else
            nParsePos = 0
        End If
        ' The prefix is taken only when at least three characters follow the sign, so "0x" alone
        ' is not hex; the parse start then moves past the prefix.
        If (strNumberParse.Length - nParsePos) >= 3 AndAlso (strNumberParse(nParsePos) = "0" And strNumberParse(nParsePos + 1) = "x" Or
           strNumberParse(nParsePos) = "&" And (strNumberParse(nParsePos + 1) = "h" Or strNumberParse(nParsePos + 1) = "H")) Then
            blIsHexFormat = True
            nParsePos = nParsePos + 2
        End If
        Dim blTripleCF As Boolean = False, blNineDigitCF As Boolean = False, blDoubleCF As Boolean = False
        Dim nLeng9_2Chr As Integer = -1
        '文字列解析しやすいフォーマットに変える
        Dim nBigParseddHexBitOrder As Integer
        ' A ",," anywhere after the first character marks block-separated text, which later goes
        ' to ParseDoubleCommaFormat or ParseTripleCommaFormat.
        If strNumberParse.IndexOf(",,", 1) >= 1 Then blDoubleCF = True
        ' The position of the first comma decides the layout; -1 means the 22-character window
        ' holds no comma.
        nBigParseddHexBitOrder = strNumberParse.IndexOf(",", nParsePos)
        If nBigParseddHexBitOrder < 0 Then 'カンマ無し
            If Not blDoubleCF Then
                ' For text longer than 22 characters with no comma in the window, any a-f makes it
                ' hexadecimal, and any other non-hex character rejects it.
                If strNumberParse.Length > (16 + nParsePos) And strNumberParse.Length < strNumber.Length Then
                    Dim eachChr As Char, lng0x9 As Long, blParse As Boolean
                    For i As Integer = nParsePos To strNumberParse.Length - 1
                        eachChr = strNumberParse(i)
                        blParse = ParseHexFormat_HexChrToLong(eachChr, lng0x9)
                        If Not blParse Then Return False
                        If 10 <= lng0x9 Then
                            blIsHexFormat = True : Exit For
                        End If
                    Next
                    If Not blIsHexFormat Then blNineDigitCF = True
                Else
                    '### Length 2 4 8 16か########################
                    Dim nStrParseLng_Str As Integer = strNumberParse.Length - nParsePos
                    ' A window of exactly 2, 4, 8 or 16 digits starting with '0' is taken as
                    ' fixed-width hex, for example "00ff". Otherwise any letter a-f makes the text
                    ' hex, and an all-decimal window is read as plain digits.
                    If (nStrParseLng_Str = 2 Or nStrParseLng_Str = 4 Or nStrParseLng_Str = 8 Or nStrParseLng_Str = 16) AndAlso
                        strNumberParse(nParsePos) = "0"c Then
                        blIsHexFormat = True : nLeng9_2Chr = nStrParseLng_Str
                    Else
                        Dim eachChr As Char, lng0x9 As Long, blParse As Boolean
                        For i As Integer = nParsePos To strNumberParse.Length - 1
                            eachChr = strNumberParse(i)
                            blParse = ParseHexFormat_HexChrToLong(eachChr, lng0x9)
                            If Not blParse Then Return False
                            If 10 <= lng0x9 Then
                                blIsHexFormat = True
                                Exit For
                            End If
                        Next
                        If Not blIsHexFormat Then blNineDigitCF = True
                    End If
                End If
            End If
        Else
            '### 最初のカンマの次の文字 ####
            Dim nCFPos2nd As Integer = nBigParseddHexBitOrder + 1
            ' At least two characters must follow the first comma inside the window, or the text
            ' is rejected. A second comma right after the first is skipped as a ",," separator.
            If Not nCFPos2nd < strNumberParse.Length - 1 Then Return False
            If strNumberParse(nCFPos2nd) = ","c Then
                nCFPos2nd = nCFPos2nd + 1
                If Not nBigParseddHexBitOrder < strNumberParse.Length Then Return False
            End If
            ' Width of the first group after the sign and prefix: exactly 16 selects 16-digit hex
            ' groups without looking further.
            Dim nHexChrColumn As Integer = nBigParseddHexBitOrder - nParsePos
            If nHexChrColumn = 16 Then
                nLeng9_2Chr = 16 : blIsHexFormat = True
            Else
                ' Otherwise the width of the second group decides; it runs from just after the
                ' first separator to the next comma or the end of the window.
                Dim nNextBigParsedHexBitOrder As Integer = strNumberParse.IndexOf(",", nCFPos2nd)
                If nNextBigParsedHexBitOrder < 0 AndAlso (strNumberParse(0) = "-" And blDoubleCF And strNumberParse.Length = 22) Then
                    blTripleCF = False : blNineDigitCF = False
                Else
                    If nNextBigParsedHexBitOrder < 0 Then
                        nNextBigParsedHexBitOrder = strNumberParse.Length - 1
                    Else
                        nNextBigParsedHexBitOrder = nNextBigParsedHexBitOrder - 1
                    End If
                    '2番目のカンマ区切りの文字数
                    Dim nStrParseColumn As Integer = nNextBigParsedHexBitOrder - nCFPos2nd + 1
                    ' A width of 2, 4, 8 or 16 means hex groups of that width, 3 means three-digit
                    ' groups, and 9 means nine-digit blocks. Example "1,234,567" has a 3-wide
                    ' second group and goes to ParseSingleCommaFormat; "12,,345678901" has a
                    ' 9-wide one and goes to ParseDoubleCommaFormat; "0x00ff,00ff" has 4-wide
                    ' groups and goes to ParseHexFormat with width 4.
                    If nStrParseColumn = 2 Or nStrParseColumn = 4 Or nStrParseColumn = 8 Or nStrParseColumn = 16 Then
                        nLeng9_2Chr = nStrParseColumn : blIsHexFormat = True
                    ElseIf nStrParseColumn = 3 Then
                        blTripleCF = True
                    ElseIf nStrParseColumn = 9 Then
                        blTripleCF = False : blNineDigitCF = True
                    End If
                End If
            End If
        End If
        ' When no width or grouping was settled, a single a-f letter in the window makes the text
        ' hex with no fixed group width.
        If blIsHexFormat And Not nLeng9_2Chr = -1 Then
            '区切り幅の決まった16進数
        ElseIf blTripleCF Then
            '3桁区切り
        ElseIf Not blTripleCF And blNineDigitCF Then
            '9桁区切り
        Else
            Dim chHex As Char
            For nChr As Integer = nParsePos To nParseLast
                chHex = strNumberParse(nChr)
                If chHex >= "a"c And chHex <= "f"c Or chHex >= "A"c And chHex <= "F"c Then
                    blIsHexFormat = True : Exit For
                End If
            Next
        End If
        ' Hex takes precedence over every comma layout. Text with ",," goes to the block readers,
        ' three-digit grouping goes to ParseSingleCommaFormat, and everything else goes to
        ' SetStringNum.
        If blIsHexFormat Then Return ParseHexFormat(strNumber, nParsePos, nLeng9_2Chr)
        If blDoubleCF Then
            If blTripleCF And Not blNineDigitCF Then Return ParseTripleCommaFormat(strNumber)
            Return ParseDoubleCommaFormat(strNumber)
        End If
        If blTripleCF And Not blNineDigitCF Then Return ParseSingleCommaFormat(strNumber)
        Return ParseNoCommaFormat(strNumber)
    End Function

    Friend Function ParseHexFormat(ByRef strNumber As String, ByVal nHexStartPos As Integer,
                            ByVal nOrder As Integer) As Boolean
        Dim lngDigit As Long
        Dim nLogBitOrder16 As Integer
        ' lngDigit is the multiplier applied per chunk: 256, 65536 or 2^32 for groups of 2, 4 and
        ' 8 digits. For -1 and 16 it is squared below to 2^64, the value of 16 hex digits.
        Select Case nOrder
            Case -1 : lngDigit = 4294967296 : nLogBitOrder16 = CLng(strNumber.Length) * 120412 \ 10000
            Case 2 : lngDigit = 256 : nLogBitOrder16 = CLng(strNumber.Length) * 120412 * 2 \ 30000
            Case 4 : lngDigit = 65536 : nLogBitOrder16 = CLng(strNumber.Length) * 120412 * 4 \ 50000
            Case 8 : lngDigit = 4294967296 : nLogBitOrder16 = CLng(strNumber.Length) * 120412 * 8 \ 90000
            Case 16 : lngDigit = 4294967296 : nLogBitOrder16 = CLng(strNumber.Length) * 120412 * 16 \ 170000
        End Select
        Dim bigDigit As New clsStringNumber(lngDigit)
        If nOrder = -1 Or nOrder = 16 Then bigDigit *= bigDigit
        Dim blnParse As Boolean
        Dim bltIsMinus As Boolean = False
        If strNumber(0) = "-"c Then bltIsMinus = True
        ' Up to 15 hex digits fit a Long, so short comma-free text is read in one pass. The sign
        ' is applied after reading, and zero stays positive.
        If (strNumber.Length - nHexStartPos) <= 15 Then
            '15文字以内ならLongで一度に読める
            Dim iCommaMark As Integer = strNumber.IndexOf(",", nHexStartPos)
            If iCommaMark < 0 Then
                Dim lngBigMatryoChan As Long
                blnParse = ParseHexFormat_Int64TryParse(strNumber, nHexStartPos, lngBigMatryoChan)
                If blnParse Then
                    SetLong(lngBigMatryoChan)
                    mstrNum = strNumber
                    If bltIsMinus And Not IsZero() Then mnMinus = -1 Else mnMinus = 1
                    Return True
                Else
                    Return False
                End If
            End If
        ElseIf (strNumber.Length - nHexStartPos) = 16 Then
            '16文字のHexa数
            Dim obj16Chr As Integer = strNumber.IndexOf(",", nHexStartPos)
            If obj16Chr < 0 Then
                Dim objBig As New clsStringNumber
                blnParse = ParseHexFormat_16Chr(strNumber, nHexStartPos, objBig)
                If Not blnParse Then Return False
                SetClassClone(objBig) : If bltIsMinus And Not IsZero() Then mnMinus = -1 Else mnMinus = 1
                Return True
            End If
        End If
        ' General case: chunks are read left to right and folded in as W = W * multiplier + chunk.
        ' Example "00ff,00ff" with width 4: W = 255, then 255 * 65536 + 255 = 16711935.
        Dim nParseReadChr As Integer = nHexStartPos : Dim objWMatryoChan As New clsStringNumber(0)
        While True
            Dim nStrParseEnd As Integer
            ' Without a group width the text is cut into 16-digit chunks with no separator. With a
            ' width, each chunk is that many digits and one separator character is skipped after
            ' it.
            If nOrder = -1 Then nStrParseEnd = nParseReadChr + 16 Else nStrParseEnd = nParseReadChr + nOrder
            If nStrParseEnd > strNumber.Length - 1 Then nStrParseEnd = strNumber.Length
            Dim strParse As String = strNumber.Substring(nParseReadChr, nStrParseEnd - nParseReadChr),
                objMatryoChan As New clsStringNumber
            If (nOrder = -1 And strParse.Length = 16) Or nOrder = 16 Then
                blnParse = ParseHexFormat_16Chr(strParse, 0, objMatryoChan)
            Else
                Dim lngMatryoChan As Long = 0
                blnParse = ParseHexFormat_Int64TryParse(strParse, 0, lngMatryoChan)
                If blnParse Then
                    objMatryoChan.SetLong(lngMatryoChan)
                End If
            End If
            If Not blnParse Then Return False
            ' Without a width only the last chunk can be shorter than 16, so its multiplier
            ' becomes 16 to the power of its length. For example, 20 digits are read as 16 and
            ' then 4, with multiplier 65536 for the second chunk.
            If nOrder = -1 And strParse.Length < 16 Then
                bigDigit.SetLong(16 ^ strParse.Length)
            End If
            objWMatryoChan *= bigDigit
            objWMatryoChan += objMatryoChan
            If nStrParseEnd = strNumber.Length Then Exit While
            If nOrder = -1 Then
                nParseReadChr = nStrParseEnd
            Else
                nParseReadChr = nStrParseEnd + 1
            End If
        End While
        SetClassClone(objWMatryoChan)
        ' The sign comes from the first character of the whole text and is dropped for zero.
        If bltIsMinus And Not objWMatryoChan.IsZero() Then mnMinus = -1 Else mnMinus = 1
        Return True
    End Function
    Private Function ParseHexFormat_16Chr(ByRef strNumber As String,
                    ByVal nStrParseStartPos As Integer, ByRef objRead As clsStringNumber) As Boolean
        '先頭の1文字は16^15倍、残り15文字はLongで読む
        Dim objTarget1Lng, lngRead, lngLowest9, lngChosu, lngKosu As Long,
            blnParse As Boolean
        ' A 16-digit value is split into the first digit times 16^15 plus the other 15 digits. The
        ' first part can exceed Long.MaxValue, so it is multiplied inside an instance, and the
        ' ByRef objRead is replaced by that instance.
        blnParse = ParseHexFormat_HexChrToLong(strNumber(nStrParseStartPos), objTarget1Lng)
        If Not blnParse Then Return False
        Dim clsParse16 As New clsStringNumber(CLng(16 ^ 15))
        clsParse16 *= objTarget1Lng : objRead = clsParse16
        Dim blHexFormatNoZZero As Boolean = False
        blnParse = ParseHexFormat_Int64TryParse(strNumber, nStrParseStartPos + 1, lngRead)
        If Not blnParse Then Return False
        ' The 15-digit part is below 16^15, so it splits into at most three base-10^9 blocks
        ' before being added.
        lngLowest9 = lngRead Mod 1000000000
        lngRead = lngRead \ 1000000000
        lngChosu = lngRead Mod 1000000000
        lngKosu = lngRead \ 1000000000
        If blHexFormatNoZZero Then
            If objRead Is Nothing Then
                objRead = New clsStringNumber
            Else
                objRead.SetLong(0)
            End If
            If Not lngKosu = 0 Then
                objRead.Lng9Length = 3 : objRead.Lng9(2) = lngKosu : objRead.Lng9(1) = lngChosu
                objRead.Lng9(0) = lngLowest9
            ElseIf Not lngChosu = 0 Then
                objRead.Lng9Length = 2 : objRead.Lng9(1) = lngChosu
                objRead.Lng9(0) = lngLowest9
            Else
                objRead.Lng9Length = 1 : objRead.Lng9(0) = lngLowest9
            End If
        Else
            Dim objParseWord As New clsStringNumber
            If Not lngKosu = 0 Then
                objParseWord.Lng9Length = 3 : objParseWord.Lng9(2) = lngKosu : objParseWord.Lng9(1) = lngChosu
                objParseWord.Lng9(0) = lngLowest9
            ElseIf Not lngChosu = 0 Then
                objParseWord.Lng9Length = 2 : objParseWord.Lng9(1) = lngChosu
                objParseWord.Lng9(0) = lngLowest9
            Else
                objParseWord.Lng9Length = 1 : objParseWord.Lng9(0) = lngLowest9
            End If
            ' The lower part is built block by block, marked positive and added to the top-digit
            ' product.
            objParseWord.Minus = 1
            objRead += objParseWord
        End If
        Return True
    End Function
    ''' <summary>
    ''' Reads at most 15 hex digits starting at nStrParseStartPos, or fewer when the text ends
    ''' first, as value = value * 16 + digit. Fifteen digits stay below 16^15 and fit a Long; for
    ''' example, "1a" gives 26. Any non-hex character returns False.
    ''' </summary>
    Friend Function ParseHexFormat_Int64TryParse(ByRef strHex8Chr As String, ByVal nStrParseStartPos As Integer,
                                                 ByRef lngReaded As Long) As Boolean
        Dim nIUsingMeReadingHex As Integer, eachChr As Char, lngAddWord As Long
        Dim nHex1stChr As Integer = nStrParseStartPos, nHex15ChrOr1stLast As Integer = 15
        If strHex8Chr.Length - nHex1stChr < nHex15ChrOr1stLast Then nHex15ChrOr1stLast = strHex8Chr.Length - nHex1stChr
        Dim nHexChrLast As Integer = nHex15ChrOr1stLast - 1 + nHex1stChr
        lngReaded = 0
        '1文字ずつ処理するフェーズ
        For nIUsingMeReadingHex = nHex1stChr To nHexChrLast
            '16進数表示文字列から1文字取り出し、数値に。
            eachChr = strHex8Chr(nIUsingMeReadingHex)
            ParseHexFormat_Int64TryParse = ParseHexFormat_HexChrToLong(eachChr, lngAddWord)
            If Not ParseHexFormat_Int64TryParse Then Return False
            lngReaded = lngReaded * 16
            lngReaded = lngReaded + lngAddWord
        Next
        Return True
    End Function
    ''' <summary>
    ''' Maps one hex character of either case to 0-15. The decimal readers reuse it and reject
    ''' results of 10 or more.
    ''' </summary>
    Friend Function ParseHexFormat_HexChrToLong(ByVal cChr As Char, ByRef lngReaded As Long) As Boolean
        '１文字を16進数でLngに
        Select Case cChr
            Case "0"c : lngReaded = 0
            Case "1"c : lngReaded = 1
            Case "2"c : lngReaded = 2
            Case "3"c : lngReaded = 3
            Case "4"c : lngReaded = 4
            Case "5"c : lngReaded = 5
            Case "6"c : lngReaded = 6
            Case "7"c : lngReaded = 7
            Case "8"c : lngReaded = 8
            Case "9"c : lngReaded = 9
            Case "a"c, "A"c : lngReaded = 10
            Case "b"c, "B"c : lngReaded = 11
            Case "c"c, "C"c : lngReaded = 12
            Case "d"c, "D"c : lngReaded = 13
            Case "e"c, "E"c : lngReaded = 14
            Case "f"c, "F"c : lngReaded = 15
            Case Else : Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Reads text such as "1,234,,567,890,123", where ",," splits nine-digit blocks and single
    ''' commas group digits by three inside each block.
    ''' </summary>
    Friend Function ParseTripleCommaFormat(ByRef strNumber As String) As Boolean
        Dim blMinus As Boolean = False, nComma_CMCounter As Integer = 0, nLng9 As Integer
        '分段数取り出し
        While True
            ' Counting the ",," occurrences sizes the list to separators plus one before any digit
            ' is read.
            nComma_CMCounter = strNumber.IndexOf(",,", nComma_CMCounter)
            If nComma_CMCounter < 0 Then Exit While
            nLng9 = nLng9 + 1 : nComma_CMCounter = nComma_CMCounter + 2
        End While
        Lng9Length = nLng9 + 1
        Dim lngNum9 As Long, nLng9Read1st As Integer, nLng9Read2nd As Integer,
            blnTmpParse As Boolean, n1LoopNumChr As Integer, lngNum As Long, nLoopChr As Integer,
            n2nd1LoopElse1stLastNum As Integer, n3rd1LoopElse2ndLast2BtNum As Integer
        nLng9Read1st = 0 : nLng9Read2nd = 0 : nLng9 = 0 : blMinus = False
        ' A leading '-' is skipped by moving both start markers, so the first block is still
        ' recognized by their equality.
        If strNumber(0) = "-"c Then blMinus = True : nLng9Read2nd = 1 : nLng9Read1st = 1
        While True
            nComma_CMCounter = strNumber.IndexOf(",,", nLng9Read1st)
            If nComma_CMCounter < 0 Then nComma_CMCounter = strNumber.Length
            lngNum9 = 0
            Dim strCount As String = strNumber.Substring(nLng9Read1st, nComma_CMCounter - nLng9Read1st)
            '1ブロックの文字数でカンマの位置を決める
            If nLng9Read1st = nLng9Read2nd Then  '最初のブロックは
                ' The top block may hold 1-9 digits, so its comma positions are counted from its
                ' right end. Up to 3 characters have no comma, up to 7 have one at length-4, and
                ' longer blocks have commas at length-8 and length-4; for example, "1,234" has its
                ' comma at index 1.
                If strCount.Length <= 3 Then
                    n1LoopNumChr = strCount.Length - 1 : n2nd1LoopElse1stLastNum = -1 : n3rd1LoopElse2ndLast2BtNum = -1
                ElseIf strCount.Length <= 3 * 2 + 1 Then
                    n1LoopNumChr = strCount.Length - 1 : n2nd1LoopElse1stLastNum = strCount.Length - 3 - 1
                    n3rd1LoopElse2ndLast2BtNum = -1
                Else
                    n1LoopNumChr = strCount.Length - 1 : n2nd1LoopElse1stLastNum = strCount.Length - (3 + 1) * 2
                    n3rd1LoopElse2ndLast2BtNum = strCount.Length - (3 + 1)
                End If
            Else
                ' Every later block must be exactly "ddd,ddd,ddd", 11 characters with commas at
                ' indexes 3 and 7.
                n2nd1LoopElse1stLastNum = 3 : n3rd1LoopElse2ndLast2BtNum = 3 + 1 + 3 : n1LoopNumChr = n3rd1LoopElse2ndLast2BtNum + 3
                If (strCount.Length <> n1LoopNumChr + 1) Then Return False
            End If
            For nLoopChr = 0 To n1LoopNumChr
                If nLoopChr = n2nd1LoopElse1stLastNum Or nLoopChr = n3rd1LoopElse2ndLast2BtNum Then
                    If strCount(nLoopChr) = ","c Then Continue For
                    Return False
                Else
                    blnTmpParse = ParseHexFormat_HexChrToLong(strCount(nLoopChr), lngNum)
                    If Not blnTmpParse Or lngNum >= 10 Then Return False
                    lngNum9 = lngNum9 * 10 : lngNum9 = lngNum9 + lngNum
                End If
            Next
            ' Blocks are filled from the top index down as the text is read left to right. Example
            ' "1,234,,567,890,123" gives block 1 = 1234 and block 0 = 567890123.
            Lng9(Lng9Length - 1 - nLng9) = lngNum9
            If nComma_CMCounter = strNumber.Length Then Exit While
            nLng9 = nLng9 + 1 : nLng9Read1st = nComma_CMCounter + 2
        End While
        ' A minus sign on a zero value is dropped, so zero is stored positive.
        If blMinus = False Or IsZero() Then mnMinus = 1 Else mnMinus = -1
        mstrNum = strNumber.Clone : ClearDivCash()
        Return True
    End Function
    ''' <summary>
    ''' Reads nine-digit blocks separated by ",,", with no single commas inside a block; for
    ''' example, "12,,345678901" becomes {345678901, 12}.
    ''' </summary>
    Friend Function ParseDoubleCommaFormat(ByRef strNumber As String) As Boolean
        Dim blMinus As Boolean = False, nComma_CMCounter As Integer = 0, nLng9 As Integer
        '分段数取り出し
        While True
            nComma_CMCounter = strNumber.IndexOf(",,", nComma_CMCounter)
            If nComma_CMCounter < 0 Then Exit While
            nLng9 = nLng9 + 1 : nComma_CMCounter = nComma_CMCounter + 2
        End While
        Lng9Length = nLng9 + 1
        Dim lngNum9 As Long, nLng9Read1st As Integer,
            blnTmpParse As Boolean, nParse1LoopLast As Integer, lngNum As Long, nLoopChr As Integer,
            nBlockMode As Integer
        nLng9Read1st = 0 : nLng9 = 0
        If strNumber(0) = "-"c Then blMinus = True : nLng9Read1st = 1
        While True
            nComma_CMCounter = strNumber.IndexOf(",,", nLng9Read1st)
            If nComma_CMCounter < 0 Then nComma_CMCounter = strNumber.Length
            lngNum9 = 0
            Dim strCount As String = strNumber.Substring(nLng9Read1st, nComma_CMCounter - nLng9Read1st)
            nParse1LoopLast = strCount.Length - 1
            ' The first block may have up to nine digits; every later block must have exactly
            ' nine.
            If nBlockMode = 0 And nParse1LoopLast + 1 > 9 Then Return False
            If nBlockMode > 0 And Not nParse1LoopLast + 1 = 9 Then Return False
            For nLoopChr = 0 To nParse1LoopLast
                blnTmpParse = ParseHexFormat_HexChrToLong(strCount(nLoopChr), lngNum)
                If Not blnTmpParse Or lngNum >= 10 Then Return False
                lngNum9 = lngNum9 * 10 : lngNum9 = lngNum9 + lngNum
            Next
            Lng9(Lng9Length - 1 - nBlockMode) = lngNum9
            If nComma_CMCounter = strNumber.Length Then Exit While
            nBlockMode = nBlockMode + 1 : nLng9Read1st = nComma_CMCounter + 2
        End While
        If blMinus = False Or IsZero() Then mnMinus = 1 Else mnMinus = -1
        mstrNum = strNumber : ClearDivCash()
        Return True
    End Function
    Friend Function ParseSingleCommaFormat(ByRef strNumber As String) As Boolean
        '3桁ごとにカンマ。先頭ブロックの後は「999,999,999,」の12文字ずつ
        Dim blMinus As Boolean = False, nAddCtXpos As Integer, nCFPlace As Integer, nReadCtAdd As Integer = 0
        Dim nLng9 As Integer, n9digits As Integer,
            lngNum9 As Long, n2ysdr6ord As Integer, n3rd1LoopElse2ndLast2BtNum As Integer,
            blnTmpParse As Boolean, nParse1LoopLast As Integer, lngNum As Long, nLoopChr As Integer
        If strNumber(0) = "-"c Then blMinus = True : nReadCtAdd = 1 : nAddCtXpos = 1
        ' The block count and top-part length come from the text length: after the sign, the text
        ' is the top part plus 12 characters per lower block. Example "1,234,567,890": 13
        ' characters give 2 blocks and a 1-character top part.
        nLng9 = (strNumber.Length - nAddCtXpos) \ 12 + 1 : Lng9Length = nLng9
        n9digits = (strNumber.Length - nAddCtXpos) Mod 12
        ' Allowed top-part lengths are those of 1-9 digits grouped by three (1-3, 5-7 or 9-11
        ' characters); any other length is rejected.
        Select Case n9digits
            Case 1, 2, 3
            Case 5, 6, 7
            Case 9, 10, 11
            Case Else : Return False
        End Select
        nCFPlace = 0 : nLng9 = 0
        While True
            ' The top part ends after n9digits characters and each later block 11 characters
            ' further on. The character at that point must be a comma unless it is the end of the
            ' text.
            If nReadCtAdd = nAddCtXpos Then
                nCFPlace = nAddCtXpos + n9digits
            Else
                nCFPlace = nReadCtAdd + 11
            End If
            If Not nCFPlace < strNumber.Length + 1 Then Return False
            If nCFPlace < strNumber.Length Then
                If Not strNumber(nCFPlace) = ","c Then Return False
            End If
            lngNum9 = 0
            Dim strCount As String = strNumber.Substring(nReadCtAdd, nCFPlace - nReadCtAdd)
            If Not nReadCtAdd = nAddCtXpos AndAlso Not strCount.Length = 11 Then Return False
            If nReadCtAdd = nAddCtXpos Then
                If strCount.Length <= 3 Then
                    nParse1LoopLast = strCount.Length - 1 : n2ysdr6ord = -1 : n3rd1LoopElse2ndLast2BtNum = -1
                ElseIf strCount.Length <= 3 * 2 + 1 Then
                    nParse1LoopLast = strCount.Length - 1 : n2ysdr6ord = strCount.Length - 3 - 1
                    n3rd1LoopElse2ndLast2BtNum = -1
                Else
                    nParse1LoopLast = strCount.Length - 1 : n2ysdr6ord = strCount.Length - (3 + 1) * 2
                    n3rd1LoopElse2ndLast2BtNum = strCount.Length - (3 + 1)
                End If
            Else
                n2ysdr6ord = 3 : n3rd1LoopElse2ndLast2BtNum = 3 + 1 + 3 : nParse1LoopLast = n3rd1LoopElse2ndLast2BtNum + 3
            End If
            For nLoopChr = 0 To nParse1LoopLast
                If nLoopChr = n2ysdr6ord Or nLoopChr = n3rd1LoopElse2ndLast2BtNum Then
                    If strCount(nLoopChr) = ","c Then Continue For
                    Return False
                Else
                    blnTmpParse = ParseHexFormat_HexChrToLong(strCount(nLoopChr), lngNum)
                    If Not blnTmpParse Or lngNum >= 10 Then Return False
                    lngNum9 = lngNum9 * 10 : lngNum9 = lngNum9 + lngNum
                End If
            Next
            Lng9(Lng9Length - 1 - nLng9) = lngNum9
            If nCFPlace = strNumber.Length Then Exit While
            nLng9 = nLng9 + 1 : nReadCtAdd = nCFPlace + 1
        End While
        If blMinus = False Or IsZero() Then mnMinus = 1 Else mnMinus = -1
        mstrNum = strNumber : ClearDivCash()
        Return True
    End Function
    ''' <summary>
    ''' Comma-free decimal text goes through SetStringNum.
    ''' </summary>
    Friend Function ParseNoCommaFormat(ByRef strNumber As String) As Boolean
        ParseNoCommaFormat = SetStringNum(strNumber)
    End Function
    ''' <summary>
    ''' Compares magnitudes only and returns 1, 0 or -1. A longer block list counts as larger, so
    ''' operands must have no zero blocks above the top.
    ''' </summary>
    Friend Function CompareUNum(ByVal other As clsStringNumber) As Integer
        If Lng9Length = other.Lng9Length Then
            Dim nNum As Long, nChkNum As Long, i As Integer = Lng9Length - 1
            Do
                ' With equal lengths, blocks are compared from the highest down and the first
                ' difference decides.
                nNum = Lng9(i) : nChkNum = other.Lng9(i)
                If nNum = nChkNum Then
                    i = i - 1 : If i < 0 Then Return 0
                Else
                    If nNum > nChkNum Then
                        Return 1
                    Else : Return -1
                    End If
                End If
            Loop
        End If
        If Lng9Length > other.Lng9Length Then
            Return 1
        Else : Return -1
        End If
    End Function
    ''' <summary>
    ''' Zero is a single block holding 0; a value with a leftover zero block on top is not
    ''' recognized as zero.
    ''' </summary>
    Friend Function IsZero() As Boolean
        Return Not (mlstNum.Count > 1 OrElse mlstNum(0) <> 0)
    End Function
    ''' <summary>
    ''' Subtracts the smaller magnitude from a copy of the larger and marks the result -1 when Me
    ''' was the smaller. Equal magnitudes give a fresh positive zero, and neither operand is
    ''' changed.
    ''' </summary>
    Friend Function CalcSubUNum(ByVal other As clsStringNumber) As clsStringNumber
        Dim UTgt As clsStringNumber, UBase As clsStringNumber, objSubed As clsStringNumber,
            nSign As Integer, nLp As Integer
        Select Case Me.CompareUNum(other)
            Case -1 : UTgt = other.Clone : UBase = Me : nSign = -1
            Case 0 : objSubed = New clsStringNumber : objSubed.Lng9Length = 1
                objSubed.Lng9(0) = 0 : objSubed.Minus = 1 : Return objSubed
            Case Else : UTgt = Me.Clone : UBase = other : nSign = 1
        End Select
        For nLp = 0 To UBase.Lng9Length - 1
            Dim lngTgt As Long = UTgt.Lng9(nLp)
            lngTgt = lngTgt - UBase.Lng9(nLp)
            If lngTgt < 0 Then
                '繰り下がり
                lngTgt = lngTgt + 1000000000 : UTgt.Lng9(nLp) = lngTgt
                ' A borrow walks up, turning zero blocks into LNG9_MAX until it can take 1 from a
                ' nonzero block; the larger magnitude guarantees that such a block exists. Example
                ' {0, 1} - {1}: block 0 becomes 999999999, and block 1 drops to 0 and is trimmed.
                For i As Integer = nLp + 1 To Integer.MaxValue
                    If UTgt.Lng9(i) = 0 Then
                        UTgt.Lng9(i) = LNG9_MAX : Continue For
                    Else
                        UTgt.Lng9(i) -= 1 : Exit For
                    End If
                Next
            Else
                UTgt.Lng9(nLp) = lngTgt
            End If
        Next
        ' Trimming keeps the length-based comparison valid for the result.
        UTgt.CutZeroBlock() : UTgt.Minus = nSign
        Return UTgt
    End Function
    ''' <summary>
    ''' Removes zero blocks above the highest nonzero block but keeps block 0, so zero ends up as
    ''' {0}.
    ''' </summary>
    Friend Sub CutZeroBlock()
        With Me
            If .mlstNum IsNot Nothing Then
                Dim nLpBlk As Integer
                ' When the loop runs without Exit For, nLpBlk ends at 0, which means every block
                ' above index 0 is zero. Example {5, 0, 0} keeps only {5}.
                For nLpBlk = .mlstNum.Count - 1 To 1 Step -1
                    If .mlstNum(nLpBlk) > 0 Then Exit For
                Next
                If Not nLpBlk = .mlstNum.Count - 1 Then
                    Dim nDel As Integer
                    For nDel = .mlstNum.Count - 1 To nLpBlk + 1 Step -1 : .mlstNum.RemoveAt(nDel) : Next
                    .mlstNum.Capacity = nLpBlk + 1
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Adds magnitudes into a clone of the longer operand (Me when the lengths are equal). The
    ''' result keeps that clone's sign, which callers overwrite as needed.
    ''' </summary>
    Friend Function CalcAddedUNum(ByVal other As clsStringNumber) As clsStringNumber
        Dim nBaseLng9idx As Integer, UBase As clsStringNumber, UTgt As clsStringNumber
        If Lng9Length < other.Lng9Length Then
            UTgt = other.Clone()
            UBase = Me
        Else
            UTgt = Clone()
            UBase = other
        End If 'UTgtの方を正規にする。レングスは大きいの。
        For nBaseLng9idx = 0 To UBase.Lng9Length - 1
            Dim lngTgt As Long = UTgt.Lng9(nBaseLng9idx)
            lngTgt = lngTgt + UBase.Lng9(nBaseLng9idx)
            If lngTgt <= LNG9_MAX Then
                UTgt.Lng9(nBaseLng9idx) = lngTgt
            Else
                lngTgt = lngTgt - 1000000000
                UTgt.Lng9(nBaseLng9idx) = lngTgt
                ' A carry clears LNG9_MAX blocks on its way up and adds a new top block of 1 when
                ' it passes the end. Example {999999999} + {1} gives {0, 1}.
                For i As Integer = nBaseLng9idx + 1 To Integer.MaxValue
                    If UTgt.Lng9Length <= i Then
                        UTgt.Lng9Length = UTgt.Lng9Length + 1
                        UTgt.Lng9(i) = 1 : Exit For
                    Else
                        If UTgt.Lng9(i) = LNG9_MAX Then
                            UTgt.Lng9(i) = 0 : Continue For
                        End If
                        UTgt.Lng9(i) += 1 : Exit For
                    End If
                Next
            End If
        Next
        Return UTgt
    End Function
    ''' <summary>
    ''' Schoolbook multiplication on blocks. Each pair product is below 10^18 and fits a Long; its
    ''' low and high nine digits are added at positions i+j and i+j+1. Example {2} * {500000000}:
    ''' the product 10^9 adds 0 at position 0 and 1 at position 1, giving {0, 1}.
    ''' </summary>
    Friend Function RetMultiUNum(ByVal other As clsStringNumber) As clsStringNumber
        Dim objTBase As New clsStringNumber(0)
        ' m + n blocks always hold the product of an m-block and an n-block magnitude, so carries
        ' do not run past the end; an unused top block is trimmed afterwards.
        objTBase.Lng9Length = Lng9Length + other.Lng9Length
        Dim nLng999999999_x1 As Long, nLng999999999_x999999999, nTargetAllocation As Long
        Dim nLoopSelfAllocate, nLoopOther, nSelfX5Last, nOtherX5Last As Integer
        nSelfX5Last = Lng9Length - 1 : nOtherX5Last = other.Lng9Length - 1
        For nLoopSelfAllocate = 0 To nSelfX5Last
            ' Zero blocks are skipped because they add nothing.
            If Not mlstNum(nLoopSelfAllocate) = 0 Then
                For nLoopOther = 0 To nOtherX5Last

                    If Not 0 = other.Lng9(nLoopOther) Then
                        nTargetAllocation = mlstNum(nLoopSelfAllocate) * other.Lng9(nLoopOther)
                        nLng999999999_x999999999 = nTargetAllocation Mod 1000000000
                        nLng999999999_x1 = nTargetAllocation \ 1000000000
                        ' Both halves are below 10^9, so they fit the Integer parameter of
                        ' RetMultiUNum_Add1Block.
                        objTBase.RetMultiUNum_Add1Block(nLng999999999_x999999999, nLoopSelfAllocate + nLoopOther)
                        objTBase.RetMultiUNum_Add1Block(nLng999999999_x1, nLoopSelfAllocate + nLoopOther + 1)

                    End If
                Next
            End If
        Next
        objTBase.CutZeroBlock()
        If objTBase.IsZero Then objTBase.Minus = 1 Else objTBase.Minus = Minus * other.Minus
        Return objTBase
    End Function
    ''' <summary>
    ''' Adds one value below 10^9 at nPos and carries upward, turning LNG9_MAX blocks into 0. There
    ''' is no bound check, so the caller must size the list for the final result.
    ''' </summary>
    Friend Sub RetMultiUNum_Add1Block(ByVal lngBlocked As Integer, ByVal nPos As Integer)
        Dim lngTargetAdd As Long = mlstNum(nPos) + lngBlocked
        If lngTargetAdd <= LNG9_MAX Then
            mlstNum(nPos) = lngTargetAdd
        Else '最上位でなかったらまだ繰り上がった数足してね
            lngTargetAdd = lngTargetAdd - 1000000000 : mlstNum(nPos) = lngTargetAdd
            For i As Integer = nPos + 1 To Integer.MaxValue
                If mlstNum(i) = LNG9_MAX Then
                    mlstNum(i) = 0 : Continue For
                End If
                mlstNum(i) += 1 : Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Multiplies by 10^(9 * nBlockCount) by moving each block up and leaving zeros below;
    ''' nBlockCount 0 returns a copy.
    ''' </summary>
    Friend Function RetLShiftLng9(ByVal nBlockCount As Integer) As clsStringNumber
        If nBlockCount = 0 Then Return Clone()
        Dim obj As New clsStringNumber, i As Integer
        obj.Lng9Length = Lng9Length + nBlockCount
        For i = 0 To Lng9Length - 1
            obj.Lng9(nBlockCount + i) = Lng9(i)
        Next
        obj.Minus = Minus : Return obj
    End Function
    ''' <summary>
    ''' Divides by 10^(9 * nBlockCount) by dropping the low blocks, keeping the sign. Example {5, 7,
    ''' 9} shifted by 1 gives {7, 9}.
    ''' </summary>
    Friend Function RetRShiftLng9(ByVal nBlockCount As Integer) As clsStringNumber
        If nBlockCount = 0 Then Return Clone()
        Dim obj As New clsStringNumber, i As Integer
        obj.Lng9Length = Lng9Length - nBlockCount
        For i = 0 To obj.Lng9Length - 1
            obj.Lng9(0 + i) = Lng9(i + nBlockCount)
        Next
        obj.Minus = Minus : Return obj
    End Function

    ''' <summary>
    ''' Makes an independent copy of text, sign and blocks; the new instance starts with an empty
    ''' division cache.
    ''' </summary>
    Friend Function Clone() As clsStringNumber
        Dim objRet As New clsStringNumber, nLng9 As Integer, nLp As Integer
        With objRet
            .StrNum = StrNum : .Minus = Minus : nLng9 = Lng9Length : .Lng9Length = nLng9
            If nLng9 > 0 Then
                For nLp = 0 To nLng9 - 1
                    Try
                        .Lng9(nLp) = Lng9(nLp)
                    Catch ex As ArgumentOutOfRangeException
                        Console.WriteLine("Clone failed . nLng9Length={0}, objRet.Lng9Length={1} . ", nLng9, objRet.Lng9Length)
                        Throw ex
                    End Try
                Next
            End If
        End With : Return objRet
    End Function

    ''' <summary>
    ''' Shows one message box with the non-empty extra messages on separate lines, followed by the
    ''' file and line of each stack frame; it needs System.Windows.Forms at run time.
    ''' </summary>
    Private Sub ErrMsg(ByVal StackTrace As StackTrace, ByVal sErrMsg As String,
Optional ByVal sErrMsg2 As String = "", Optional ByVal sErrMsg3 As String = "",
Optional ByVal sErrMsg4 As String = "")
        If sErrMsg2 = "" = False Then sErrMsg = sErrMsg & vbCrLf & sErrMsg2
        If sErrMsg3 = "" = False Then sErrMsg = sErrMsg & vbCrLf & sErrMsg3
        If sErrMsg4 = "" = False Then sErrMsg = sErrMsg & vbCrLf & sErrMsg4

        Dim objFrame As StackFrame, arrFrame As StackFrame()
        arrFrame = StackTrace.GetFrames
        objFrame = arrFrame(0)
        Dim StackMsg As String = ""
        For Each objFrame In arrFrame
            StackMsg = StackMsg & vbCrLf & objFrame.GetFileName & " : " & objFrame.GetFileLineNumber
        Next
        System.Windows.Forms.MessageBox.Show(sErrMsg & vbCrLf & StackMsg)
    End Sub

    ''' <summary>
    ''' The key is compared by value and sign under =, so results are reused only for a dividend and
    ''' divisor equal to the ones they were computed from, even if the instance changed in between.
    ''' </summary>
    Friend ReadOnly Property IsDivideCashed(ByVal objBase As clsStringNumber, ByVal objDivide As clsStringNumber) As Boolean
        Get
            If mLastDivideBase Is Nothing Or mLastDivideDivide Is Nothing Then Return False
            If mLastDivideBase = objBase And mLastDivideDivide = objDivide Then Return True Else Return False
        End Get
    End Property
    ''' <summary>
    ''' Called from the constructors, SetClassClone, SetclsStringNumber and the comma readers.
    ''' </summary>
    Friend Sub ClearDivCash()
        mLastDivideBase = Nothing : mLastDivideDivide = Nothing
        mLastDivideQuotient = Nothing : mLastDivideRemain = Nothing
    End Sub
    ''' <summary>
    ''' Pairs the quotient and remainder returned by the division routines.
    ''' </summary>
    Friend Structure stDivideResult
        Public objQuotient As clsStringNumber, objRemainder As clsStringNumber
    End Structure
    ''' <summary>
    ''' The dividend and divisor key, plus the quotient and remainder, are private copies taken
    ''' after each division.
    ''' </summary>
    Private mLastDivideBase, mLastDivideDivide, mLastDivideQuotient, mLastDivideRemain As clsStringNumber
    Friend Function RetDivideSNum(ByVal objDivide As clsStringNumber) As clsStringNumber.stDivideResult
        ' On a hit the cached objects themselves are handed out, not copies, so every hit shares
        ' them.
        If IsDivideCashed(Me, objDivide) Then
            RetDivideSNum.objQuotient = mLastDivideQuotient
            RetDivideSNum.objRemainder = mLastDivideRemain
            Exit Function
        End If
        Dim nBaseMinus, nDevideMinus, nTmp As Integer
        nBaseMinus = Minus : nDevideMinus = objDivide.Minus
        ' Division works on magnitudes, so both signs are set to 1 for the call. objDivide is the
        ' caller's instance and is changed while this runs.
        Minus = 1 : objDivide.Minus = 1
        ' Signs are restored before the cache copies are taken, so the cache key carries the real
        ' signs, and also when the division throws.
        Try
            RetDivideSNum = RetDivideUNum(objDivide)
        Finally
            Minus = nBaseMinus : objDivide.Minus = nDevideMinus
        End Try
        ' Example -7 divided by 2: the magnitudes give 3 remainder 1, so the quotient becomes -3
        ' and the remainder -1; zero results stay positive.
        nTmp = nBaseMinus * nDevideMinus
        If RetDivideSNum.objQuotient.IsZero Then
            RetDivideSNum.objQuotient.Minus = 1
        Else
            RetDivideSNum.objQuotient.Minus = nTmp
        End If
        If Not RetDivideSNum.objRemainder.IsZero Then
            RetDivideSNum.objRemainder.Minus = nBaseMinus
        End If
        'キャッシュ記録
        mLastDivideBase = Clone()
        mLastDivideDivide = objDivide.Clone()
        mLastDivideQuotient = RetDivideSNum.objQuotient.Clone()
        mLastDivideRemain = RetDivideSNum.objRemainder.Clone()
    End Function

    ''' <summary>
    ''' Divides magnitudes and ignores signs; RetDivideSNum sets the signs afterwards. Trivial cases
    ''' return early, then the top-block phase reduces the dividend until it has as many blocks as
    ''' the divisor, and the same-block phase finishes the division.
    ''' </summary>
    Friend Function RetDivideUNum(ByVal objDivide As clsStringNumber) As clsStringNumber.stDivideResult
        Dim stResult As stDivideResult
        If IsZero() Then
            stResult.objQuotient = New clsStringNumber(0)
            stResult.objRemainder = New clsStringNumber(0)
            Return stResult
        End If
        '０で割ったらエラーにする
        If objDivide.IsZero() Then
            If mblDivExceptOn = True Then
                Throw New System.DivideByZeroException()
            Else
                clsPub.ErrMsg(New StackTrace(True), " 割る数がゼロです！Me = " & ToString(), "", "", "")
            End If
            stResult.objQuotient = New clsStringNumber(0) : stResult.objRemainder = Me.Clone()
            Return stResult
        End If
        Select Case CompareUNum(objDivide)
            Case -1 '割る数の方が大きかったら
                stResult.objQuotient = New clsStringNumber(0) : stResult.objRemainder = Me.Clone()
                Return stResult
            Case 0 '割られる数と割る数が同じ
                stResult.objQuotient = New clsStringNumber(1) : stResult.objRemainder = New clsStringNumber(0)
                Return stResult
        End Select
        Dim blDivReturn As Boolean
        Dim nFirstBlock As Integer = 0
        Dim nAddingZeroB As Integer = Lng9Length
        '▼これは最上位ブロックの筆算
        Dim objQuotientTop As New clsStringNumber(0), objRemainTop As clsStringNumber = Clone()
        ' The top-block phase returns True when it has already brought the remainder below the
        ' divisor; otherwise its remainder has the divisor's block count.
        blDivReturn = RetDivideUNum_DivideByTopBlock(objRemainTop, objDivide, objQuotientTop)
        If blDivReturn Then
            stResult.objQuotient = objQuotientTop : stResult.objRemainder = objRemainTop
            Return stResult
        End If
        '▼同じブロック数になった残りの筆算
        Dim objResultT12 As New clsStringNumber(0), objRemainB As New clsStringNumber(0)
        RetDivideUNum_DivideBySameBlockOrder(objRemainTop, objDivide, objResultT12, objRemainB)
        ' The two phase quotients add up, because each phase subtracted its multiples of the
        ' divisor from one running remainder.
        stResult.objQuotient = objQuotientTop + objResultT12 : stResult.objRemainder = objRemainB
        If mblDivCheck Then
            Dim mTmpOBClone As clsStringNumber
            ' Verification rebuilds the dividend as quotient * divisor + remainder and compares it
            ' with =, at the cost of a full multiplication per division.
            mTmpOBClone = stResult.objQuotient * objDivide + stResult.objRemainder
            If Me <> mTmpOBClone Then
                Dim strErrMsg As String
                If mblDivExceptOn Then
                    strErrMsg = "Program Error! clsStringNumber RetDivideNum : divide function returns incorrect remain&Quotient. In divide operation, the restored value from remain and quotient is not the base dividied value. This is occured from divide program logic's out-case pettern. Sorry, please need to Fix code divide function!  Me : " & ToString() & ", divide : " & objDivide.ToString() & ", Quotient : " & stResult.objQuotient.ToString() & ", remain : " & stResult.objRemainder.ToString()
                    Throw New ArithmeticException(strErrMsg)
                Else
                    strErrMsg = "Program Error! clsStringNumber RetDivideNum : 割り算検算したら間違ってたよ。プログラム作り込み不足だぁ！  Me : " & ToString() & ", divide : " & objDivide.ToString() & ", Quotient : " & stResult.objQuotient.ToString() & ", remain : " & stResult.objRemainder.ToString()
                    clsPub.ErrMsg(New StackTrace(True), strErrMsg, "", "", "")
                End If
            End If
        End If
        Return stResult
    End Function
    'objRemain:割られる数。objDivide:割る数。objQuotient:商
    Friend Function RetDivideUNum_DivideByTopBlock(ByRef objRemain As clsStringNumber,
                            ByVal objDivide As clsStringNumber, ByRef objQuotient As clsStringNumber) As Boolean
        '割る数の上位2ブロックで商の概算用の係数を求めてから、ブロック単位で商を出していく
        Dim blNormalDiv As Boolean, objBetaX1Alpha As clsStringNumber,
            nDivNum As Integer, nDiv2ndNum As Integer, nDivOrder As Integer,
            objDivTop2 As clsStringNumber, objTopShift As clsStringNumber, objBeta As clsStringNumber,
            blTopBlockOnly As Boolean, lngDiv2ndBlock As Long, blDeltaMinus As Boolean,
            nnumb10 As Integer, nln10 As Integer, nCtGoalNum As Integer, nCtGoalNum2nd As Integer, nCtCopyGoalOrder As Integer,
            nCtGoalPower As Integer, nDelta As Integer, nTgtNum As Integer,
            objRemain1 As clsStringNumber, objWCopyGoalNumAtBFirst As clsStringNumber, objJust10 As clsStringNumber,
            objMonthlyLSD As clsStringNumber, nNumber As Integer
        ' Long division that takes a whole block of quotient at a time. Before the loop it
        ' computes objBetaX1Alpha, about 10^9 times (top block * 10^9) / D2, where D2 is the
        ' divisor's top two blocks; each block estimate is scaled by this factor to allow for the
        ' second block. Example D2 = 1500000000 (top 1, second 500000000): the factor is about
        ' 666666666, so estimates shrink to about two thirds.
        blTopBlockOnly = False
        ' A divisor with one block, or with a zero second block, needs no correction; block
        ' estimates are then used unscaled.
        If objDivide.Lng9Length = 1 Then
            blTopBlockOnly = True
        ElseIf objDivide.Lng9(objDivide.Lng9Length - 2) = 0 Then
            blTopBlockOnly = True
        End If
        If blTopBlockOnly Then
            objBetaX1Alpha = New clsStringNumber(1000000000)
        Else
            '割る数の上位2ブロック
            objTopShift = New clsStringNumber(0)
            objTopShift = objTopShift.RetLShiftLng9(1)
            objTopShift.Lng9(1) = objDivide.Lng9(objDivide.Lng9Length - 1)
            If objDivide.Lng9Length > 1 Then
                lngDiv2ndBlock = objDivide.Lng9(objDivide.Lng9Length - 2)
            Else
                lngDiv2ndBlock = 0
            End If
            objDivTop2 = objTopShift + lngDiv2ndBlock
            objTopShift = objTopShift.RetLShiftLng9(1)
            RetDivideUNum_DivideBlock1_TopNumInf(objDivTop2.Lng9(objDivTop2.Lng9Length - 1), nDivNum, nDiv2ndNum, nDivOrder)
            objBeta = objTopShift.Clone()
            objBetaX1Alpha = New clsStringNumber(0)
            ' Computes the factor one decimal digit at a time, in at most nine rounds. Each round
            ' estimates a digit and its power of ten from the leading digits of objBeta and D2,
            ' subtracts digit * 10^power * D2, corrects the digit, and stops once objBeta is below
            ' D2.
            For nCtGoalPower = 0 To 8
                RetDivideUNum_DivideBlock1_TopNumInf(objBeta.Lng9(objBeta.Lng9Length - 1), nCtGoalNum, nCtGoalNum2nd, nCtCopyGoalOrder)
                ' nDivOrder is counted within D2's top block. A three-block objBeta has its top
                ' one block higher, so its order is raised by 9 to put both on that scale.
                If objBeta.Lng9Length = 3 Then
                    nCtCopyGoalOrder = nCtCopyGoalOrder + 9
                End If
                '最上位の数字が割る数以下なら2桁目まで使う
                If nCtGoalNum <= nDivNum And nCtCopyGoalOrder > 0 Then
                    nCtGoalNum = nCtGoalNum * 10 : nCtGoalNum = nCtGoalNum + nCtGoalNum2nd
                    nCtCopyGoalOrder = nCtCopyGoalOrder - 1
                End If
                blDeltaMinus = False
                ' When the remainder's order is below the divisor's, the divisor's two leading
                ' digits are used instead, one order lower.
                If nCtCopyGoalOrder < nDivOrder Then
                    nnumb10 = 10 * nDivNum + nDiv2ndNum : nln10 = nDivOrder - 1 : blDeltaMinus = True
                Else
                    nnumb10 = nDivNum : nln10 = nDivOrder
                End If

                nDelta = nCtCopyGoalOrder - nln10
                nTgtNum = nCtGoalNum \ nnumb10

                ' With a one-digit divisor lead, the estimate is scaled by 10*d1 / (10*d1 + d2) to
                ' allow for the second digit, and kept at least 1.
                If Not blDeltaMinus AndAlso nDivNum > 0 Then
                    nTgtNum = nTgtNum * (10 * nDivNum)
                    nTgtNum = nTgtNum \ (10 * nDivNum + nDiv2ndNum)
                    If nTgtNum = 0 Then nTgtNum = 1
                End If
                ' 10^nDelta is built as 10^(nDelta Mod 9), moved up one block when nDelta is 9 or
                ' more.
                objMonthlyLSD = New clsStringNumber(mlng10pow(nDelta Mod 9))
                nNumber = nDelta \ 9
                If nNumber > 0 Then
                    objMonthlyLSD = objMonthlyLSD.RetLShiftLng9(1)
                End If
                objWCopyGoalNumAtBFirst = objMonthlyLSD * objDivTop2
                objJust10 = objWCopyGoalNumAtBFirst * Convert.ToInt64(nTgtNum)
                objRemain1 = objBeta - objJust10
                ' A digit of 1 that overshoots, or a digit of 0 with room below, is retried one
                ' order lower with digit 9.
                If (objRemain1.Minus = -1 And nTgtNum = 1) Or (nTgtNum = 0 And nDelta >= 1) Then
                    nDelta = nDelta - 1
                    nTgtNum = 9
                    objMonthlyLSD = New clsStringNumber(mlng10pow(nDelta Mod 9))
                    nNumber = nDelta \ 9
                    If nNumber > 0 Then
                        objMonthlyLSD = objMonthlyLSD.RetLShiftLng9(1)
                    End If
                    objWCopyGoalNumAtBFirst = objMonthlyLSD * objDivTop2
                    objJust10 = objWCopyGoalNumAtBFirst * Convert.ToInt64(nTgtNum)
                    objRemain1 = objBeta - objJust10
                End If
                ' On overshoot, the step is added back and the digit lowered until the remainder
                ' is not negative. On undershoot, more steps are subtracted until the remainder is
                ' below one step. Console lines flag more than five correction rounds.
                If objRemain1.Minus = -1 Then
                    Dim Count As Integer = 0
                    Do
                        nTgtNum = nTgtNum - 1
                        objRemain1 = objRemain1 + objWCopyGoalNumAtBFirst
                        If objRemain1.Minus = 1 OrElse nTgtNum = 0 Then Exit Do
                        Count = Count + 1
                        If Count = 5 Then Console.WriteLine("Program Archiecture Error : posstion 5(Toplock-objBeta), divShift adding is done for more than 5 times! ")
                    Loop
                ElseIf objRemain1 > objWCopyGoalNumAtBFirst Then
                    Dim Count As Integer = 0
                    Do
                        nTgtNum = nTgtNum + 1
                        objRemain1 = objRemain1 - objWCopyGoalNumAtBFirst
                        If objRemain1 < objWCopyGoalNumAtBFirst Then Exit Do
                        Count = Count + 1
                        If Count = 5 Then Console.WriteLine("Program Archiecture Error : posstion 6(Toplock-objBeta), divShift reducing is done for more than 5 times! ")
                    Loop
                End If
                objBeta = objRemain1
                ' Each settled digit adds digit * 10^nDelta to the factor.
                objBetaX1Alpha += (objMonthlyLSD * Convert.ToInt64(nTgtNum))
                If objBeta < objDivTop2 Then Exit For
            Next

            ' A factor of exactly 10^9 means no correction, so block estimates are used unscaled.
            blNormalDiv = True
            If objBetaX1Alpha.Lng9Length = 2 AndAlso
                (objBetaX1Alpha.Lng9(0) = 0 And objBetaX1Alpha.Lng9(1) = 1) Then
                blNormalDiv = False
            End If
        End If
        'この先で上位ブロックから商を出し、割られる数を更新していく
        Do
            ' Each round subtracts q * divisor * 10^(9 * shift) from the remainder and adds q *
            ' 10^(9 * shift) to the quotient, q being one block's worth of quotient.
            nnumb10 = objRemain.CompareUNum(objDivide)

            ' An exact match ends the division with one more in the quotient and a zero remainder.
            If nnumb10 = 0 Then
                objQuotient = objQuotient + 1
                objQuotient.Minus = Minus * objDivide.Minus
                objRemain = New clsStringNumber(0)
                Return True
            ElseIf nnumb10 = -1 Then
                If objRemain.Minus = -1 Then
                    Do While objRemain.Minus = -1
                        objRemain = objRemain + objDivide
                        objQuotient = objQuotient - 1
                    Loop
                End If
                objQuotient.Minus = Minus * objDivide.Minus
                Return True
            End If
            ' Once the remainder has the divisor's block count, the rest goes to the same-block
            ' phase and the function returns False.
            If objRemain.Lng9Length = objDivide.Lng9Length Then Exit Do
            Dim nShiftDigitCountby32p As Long, lngVmW30 As Long, objDivideNum1 As Long, lngQ As Long,
                objDivideBitAccess As clsStringNumber, objQ10p As clsStringNumber, objRemainder As clsStringNumber,
                objPPrematureQuotient As clsStringNumber
            nShiftDigitCountby32p = objRemain.Lng9Length - objDivide.Lng9Length
            lngVmW30 = objRemain.Lng9(objRemain.Lng9Length - 1)
            objDivideNum1 = objDivide.Lng9(objDivide.Lng9Length - 1)
            ' The shift is the block difference. When the remainder's top block is below the
            ' divisor's, the remainder's top two blocks are divided instead and the shift drops by
            ' one. Example: remainder top 3, next 400000000, divisor top 5 give 3400000000 \ 5 =
            ' 680000000.
            If lngVmW30 < objDivideNum1 Then '最上位ブロックが割る数より小さければ1ブロック下まで使う
                nShiftDigitCountby32p = nShiftDigitCountby32p - 1 : lngVmW30 = lngVmW30 * 1000000000
                lngVmW30 = lngVmW30 + objRemain.Lng9(objRemain.Lng9Length - 2)
            End If
            '商を求める
            lngQ = lngVmW30 \ objDivideNum1

            objDivideBitAccess = objDivide.RetLShiftLng9(CInt(nShiftDigitCountby32p))
            ' The estimate is scaled by factor / 10^9 to allow for the divisor's second block; the
            ' product stays below 10^18 and fits a Long. With factor 666666666, 680000000 becomes
            ' 453333332.
            If blNormalDiv Then
                lngQ = lngQ * objBetaX1Alpha.Lng9(0) : lngQ = lngQ \ 1000000000
            End If
            objQ10p = lngQ * objDivideBitAccess
            objRemainder = objRemain - objQ10p

            ' If q = 1 overshoots, or q is 0 with a block to spare, the step is retried one block
            ' lower, starting from LNG9_MAX.
            If (objRemainder.Minus = -1 And lngQ = 1) Or (lngQ = 0 And nShiftDigitCountby32p >= 1) Then
                nShiftDigitCountby32p = nShiftDigitCountby32p - 1 : lngQ = LNG9_MAX
                objDivideBitAccess = objDivide.RetLShiftLng9(CInt(nShiftDigitCountby32p))
                If blNormalDiv Then
                    lngQ = lngQ * objBetaX1Alpha.Lng9(0) : lngQ = lngQ \ 1000000000
                End If
                objQ10p = lngQ * objDivideBitAccess
                objRemainder = objRemain - objQ10p
            End If

            ' Corrections add the shifted divisor back while the remainder is negative, or
            ' subtract more while the remainder exceeds one shifted divisor; more than five rounds
            ' are flagged.
            If objRemainder.Minus = -1 Then
                Dim n As Integer = 0
                Do
                    lngQ = lngQ - 1 : objRemainder = objRemainder + objDivideBitAccess
                    If objRemainder.Minus = 1 Then Exit Do
                    If lngQ = 0 Then Exit Do
                    n = n + 1
                    If n = 5 Then
                        Console.WriteLine("Program Archiecture Error : posstion 1, divShift adding is done for more than 5 times! ")
                    End If
                Loop
            ElseIf objRemainder > objDivideBitAccess Then
                Dim n As Integer = 0
                Do
                    lngQ = lngQ + 1 : objRemainder = objRemainder - objDivideBitAccess
                    If objRemainder < objDivideBitAccess Then Exit Do
                    n = n + 1 : If n = 5 Then
                        Dim tmpST As StackTrace = New StackTrace(True)
                        clsPub.ErrMsg(tmpST, "Program Archiecture Error : posstion 2, divShift reducing is done for more than 5 times! objRemain=""" & objRemain.ToString() & """ objDivide=""" & objDivide.ToString() & """ lngRemain=""" & lngVmW30.ToString() & """ lngDivide=""" & objDivideNum1.ToString() & """", "", "", "")
                        Console.WriteLine()
                    End If
                Loop
            End If

            ' q * 10^(9 * shift) joins the quotient, and the trimmed remainder feeds the next
            ' round.
            objPPrematureQuotient = New clsStringNumber(lngQ) : objPPrematureQuotient = objPPrematureQuotient.RetLShiftLng9(CInt(nShiftDigitCountby32p))
            objQuotient = objQuotient + objPPrematureQuotient
            objRemain = objRemainder
            objRemain.CutZeroBlock()
        Loop

    End Function
    ''' <summary>
    ''' Gives the leading digit, second digit and decimal order (digit count minus one) of a block
    ''' value by binary search in the power table. Example 4567: the search misses with insertion
    ''' point 4, so the order is 3, the leading digit 4 and the second digit 5. An exact power of
    ''' ten such as 1000 gives leading digit 1 and order 3.
    ''' </summary>
    Friend Sub RetDivideUNum_DivideBlock1_TopNumInf(ByVal lngValue As Long, ByRef nNum As Integer, ByRef nNum2nd As Integer, ByRef nOder As Integer)
        '1 10 100 ... 1000000000 の中から lngValue の最上位の数字・2桁目の数字・桁を求める
        Dim nBinary As Integer = System.Array.BinarySearch(mlng10pow, lngValue)
        If 0 <= nBinary Then
            nNum = 1 : nOder = nBinary : Exit Sub
        End If
        nBinary = Not nBinary
        If nBinary = 0 Then nNum = 0 : nOder = 0
        nBinary = nBinary - 1
        nNum = Convert.ToInt32(lngValue \ mlng10pow(nBinary))
        If nBinary > 0 Then
            nNum2nd = Convert.ToInt32((lngValue - nNum * mlng10pow(nBinary)) \ mlng10pow(nBinary - 1))
        Else
            nNum2nd = 0
        End If
        nOder = nBinary

    End Sub
    'objRemain:割られる数。objDivide:割る数。objQuotientResult:商 objRemainResult:余り
    Friend Sub RetDivideUNum_DivideBySameBlockOrder(ByVal objRemain As clsStringNumber,
                                    ByVal objDivide As clsStringNumber,
                                    ByRef objQuotientResult As clsStringNumber,
                                    ByRef objRemainResult As clsStringNumber)
        '▼中間桁(ブロック)の筆算
        Dim nDivNum, nDiv2ndNum, nDivOrder As Integer
        ' Finishes a division whose remainder has the divisor's block count, so the quotient is
        ' below 10^9 and is built one decimal digit per round. Example 7000 / 3: digits 2, 3, 3, 3
        ' at orders 3, 2, 1, 0 subtract 6000, 900, 90 and 9, giving 2333 remainder 1.
        RetDivideUNum_DivideBlock1_TopNumInf(objDivide.Lng9(objDivide.Lng9Length - 1), nDivNum, nDiv2ndNum, nDivOrder)
        objQuotientResult = New clsStringNumber(0) : objRemainResult = objRemain.Clone()
        Do
            ' A negative remainder left by a correction is raised by adding the divisor while
            ' lowering the quotient, and the phase ends.
            If objRemainResult.Minus = -1 Then
                Do
                    objRemainResult = objRemainResult + objDivide : objQuotientResult = objQuotientResult - 1
                    If objRemainResult.Minus = 1 Then Exit Do
                Loop
                Exit Sub
            End If
            ' A remainder below the divisor is final.
            If objRemainResult < objDivide Then Exit Sub
            Dim blMove10order As Boolean
            Dim nFCopyGoalOrder, nNumber, nCtGoalNum, nCtCopyGoalOrder, nCtCopyGoalOrderDiv10, nTgtOrder As Integer
            Dim objAdded As clsStringNumber, lngWork As Long
            ' Strips decimal digits off the remainder's top block until one digit is left, or two
            ' when the first digit does not exceed the divisor's leading digit; nFCopyGoalOrder
            ' counts the digits removed. Example: against divisor 3, 7000 keeps 7 at order 3 and
            ' 1000 keeps 10 at order 2.
            lngWork = objRemainResult.Lng9(objRemainResult.Lng9Length - 1)
            nFCopyGoalOrder = 0
            Do
                If lngWork < 100 AndAlso lngWork \ 10 <= nDivNum Then nCtGoalNum = Convert.ToInt32(lngWork) : Exit Do
                If lngWork < 10 Then nCtGoalNum = Convert.ToInt32(lngWork) : Exit Do
                lngWork = lngWork \ 10 : nFCopyGoalOrder = nFCopyGoalOrder + 1
            Loop
            blMove10order = False
            If nFCopyGoalOrder < nDivOrder Then
                nCtCopyGoalOrderDiv10 = 10 * nDivNum + nDiv2ndNum : nCtCopyGoalOrder = nDivOrder - 1 : blMove10order = True
            Else
                nCtCopyGoalOrderDiv10 = nDivNum : nCtCopyGoalOrder = nDivOrder
            End If

            ' The quotient digit goes at 10 to the power of the order difference; its estimate
            ' divides the remainder's leading digits by those of the divisor.
            nTgtOrder = nFCopyGoalOrder - nCtCopyGoalOrder
            nNumber = nCtGoalNum \ nCtCopyGoalOrderDiv10
            If Not blMove10order AndAlso nDiv2ndNum > 0 Then
                nNumber = nNumber * (10 * nCtCopyGoalOrderDiv10)
                nNumber = nNumber \ (10 * nCtCopyGoalOrderDiv10 + nDiv2ndNum)
                If nNumber = 0 Then nNumber = 1
            End If
            ' An order outside 0-9 writes the values to the console and waits for a line from
            ' Console.ReadLine before going on.
            If nTgtOrder > 9 Or nTgtOrder < 0 Then
                Dim tmpErrString As String =
"SameBlock : nTargetOrder > 9 Or nTargetOrder < 0 ! nTargetOrder={0} nRemainOrder={1} nDivOrder={2}" _
 & "  nDivOrderEffective={3}     lngRemainNum={4} nDivNum={5} nRemainNum={6} objDivide={7}"
                Console.WriteLine(tmpErrString, nTgtOrder, nFCopyGoalOrder, nDivOrder, nCtCopyGoalOrder,
                                  objRemainResult.Lng9(objRemainResult.Lng9Length - 1), nDivNum, nCtGoalNum, objDivide)
                Console.ReadLine()
            End If
            ' One step is divisor * 10^nTgtOrder. The digit is corrected by adding back or
            ' subtracting further steps, as in the top-block phase.
            Dim WkCpGoalNum2nd As clsStringNumber = New clsStringNumber(mlng10pow(nTgtOrder))
            WkCpGoalNum2nd = WkCpGoalNum2nd * objDivide
            objAdded = WkCpGoalNum2nd * Convert.ToInt64(nNumber)

            objRemainResult = objRemainResult - objAdded
            If objRemainResult.Minus = -1 Then
                Dim nCount As Integer = 0
                Do
                    objRemainResult = objRemainResult + WkCpGoalNum2nd
                    nNumber = nNumber - 1
                    If nNumber = 0 OrElse objRemainResult.Minus = 1 Then Exit Do
                    nCount = nCount + 1
                    If nCount = 5 Then Console.WriteLine("Program Archiecture Error : posstion 3(sameblock), divShift adding is done for more than 5 times! ")
                Loop
            ElseIf objRemainResult > WkCpGoalNum2nd Then
                Dim nCount As Integer = 0
                Do
                    objRemainResult = objRemainResult - WkCpGoalNum2nd
                    nNumber = nNumber + 1 : If nNumber = 0 Then Exit Do
                    If objRemainResult < WkCpGoalNum2nd Then Exit Do
                    nCount = nCount + 1
                    If nCount = 5 Then Console.WriteLine("Program Archiecture Error : posstion 4(sameblock), divShift reducing is done for more than 5 times! ")
                Loop
            End If
            ' The settled digit times its power of ten joins the quotient.
            objQuotientResult = objQuotientResult + (Convert.ToInt64(nNumber) * mlng10pow(nTgtOrder))
        Loop
    End Sub
End Class
