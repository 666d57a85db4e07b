' Runs an interactive console calculator on clsStringNumber values. Main2 reads lines and handles
' help, display-format, parser-mode, list, save and load commands, treats lines with "=" as
' variable or function definitions, and evaluates everything else. ParseA_Ope_B evaluates its own
' string argument. The v2 chain passes index ranges into the shared field msLine: ParseMultiTerms
' handles "+" and "-", ParseSingleTerm handles "*", "/", "mod" and "^", and
' ParseSingleTerm_CalcBracketOrFunction handles brackets, calls and "!". Function bodies and
' arguments are evaluated by swapping msLine through ParseMultiTerms_Buffer. Init must run first:
' it builds mobjConstVarList and mobjFuncList and loads them from the ini file.
Partial Friend Class clsmtCalc

	''' <summary>
	''' Every v2 parser position is an index into this text. Main2 sets it before each command,
	''' ParseMultiTerms_Buffer swaps it for function bodies and arguments, and GetFuncsFromSecData
	''' overwrites it with each ini key. An index or stRange is meaningful only against the msLine
	''' that was current when it was computed.
	''' </summary>
	Private msLine As String
	Private msLine_Command As String
	''' <summary>
	''' Display format for results and listings, stored without the leading slash (for example "x"
	''' after "/x"). An empty string means the number's default ToString is used.
	''' </summary>
	Private msResultFormat As String

	'-----------------------------------------------------------------
	'   Var def


	Private mobjConstVarList As clsArrayHash(Of String, clsConstVarDef.clsSNumWithSavedValue)
	''' <summary>
	''' Reserved variable that StartParseMultiTerms overwrites with each v2 result. The save code
	''' leaves it out unless mbSaveResultValue is on.
	''' </summary>
	Private Const msSConstVar_Result As String = "__result"
	''' <summary>
	''' Registered functions keyed by signature (name plus argument count). Each maps to its body
	''' text, which is kept unevaluated until a call.
	''' </summary>
	Private mobjFuncList As clsArrayHash(Of clsFunctionDef, clsFunctionDef.clsContentWithSavedValue)

	''' <summary>
	''' Chooses the evaluator in Main2: True (the value Init sets) uses StartParseMultiTerms, False
	''' uses ParseA_Ope_B.
	''' </summary>
	Private mblParserv2Mode As Boolean

	'for ini comment
	Private Const INI_SEC_APP As String = "application global"
	''' <summary>
	''' Key for the write permission. Init_GetIni reads this key first and loads nothing else when
	''' it cannot be read.
	''' </summary>
	Private Const INI_KEY_SAVEINI As String = "pertmit_iniSave"
	Private Const INI_KEY_1LINE_CHRCOUNT As String = "1LineCharacterCount"
	Private Const INI_KEY_TAB_CHRCOUNT As String = "TabCharacterCount"
	Private Const INI_KEY_SAVERESULT As String = "Save_ResultValue_WhenQuit"
	''' <summary>
	''' Section whose keys are variable names and whose values are the variables' number texts.
	''' </summary>
	Private Const INI_SEC_VARIABLE As String = "global const variable"
	''' <summary>
	''' Section whose keys are signatures such as "box( x, y )" and whose values are function
	''' bodies.
	''' </summary>
	Private Const INI_SEC_FUNCTION As String = "functions"
	''' <summary>
	''' Section order handed to clsIniRW.Init before any ini access.
	''' </summary>
	Private marSEC_PRIORITY() As String = {INI_SEC_APP, INI_SEC_VARIABLE, INI_SEC_FUNCTION}
	''' <summary>
	''' When False, "__result" is skipped while saving variables. Init_GetIni resets it to False and
	''' then takes it from the ini key if that key parses as a Boolean.
	''' </summary>
	Private mbSaveResultValue As Boolean

	''' <summary>
	''' Inclusive index range nSta..nEnd over sLine, which is normally msLine. Length is nEnd - nSta
	''' + 1, so a range with nSta greater than nEnd has a length of zero or less.
	''' </summary>
	Private Structure stRange
		Dim nSta As Integer
		Dim nEnd As Integer
		Dim sLine As String

		Public Sub New(nSta As Integer, nEnd As Integer, ByRef sLine As String)
			Me.nSta = nSta
			Me.nEnd = nEnd
			Me.sLine = sLine
		End Sub
		''' <summary>
		''' Copies only the bounds of other and binds them to sLine. SkipSpace2 and ParseSingleTerm
		''' use this to start a working copy they can shrink or stretch without touching the
		''' original.
		''' </summary>
		Public Sub New(ByRef other As stRange, ByRef sLine As String)
			Me.nSta = other.nSta
			Me.nEnd = other.nEnd
			Me.sLine = sLine
		End Sub

		Friend ReadOnly Property Length() As Integer
			Get
				Return (nEnd - nSta + 1)
			End Get
		End Property

		''' <summary>
		''' Indexes relative to nSta: element 0 is sLine(nSta). The index is not checked against
		''' nEnd, only against the string itself.
		''' </summary>
		Default Friend ReadOnly Property Chars(nIndex As Integer) As Char
			Get
				Return sLine(nIndex + nSta)
			End Get
		End Property

		''' <summary>
		''' True only when nPos lies inside both the range and the string. This double check lets
		''' SkipSpace2 move nSta and nEnd freely without reading past either end.
		''' </summary>
		Friend ReadOnly Property IsIn(nPos As Integer) As Boolean
			Get
				If nPos < nSta Then
					Return False
				End If
				If nPos > nEnd Or nPos >= sLine.Length Then
					Return False
				End If
				Return True
			End Get
		End Property

		''' <summary>
		''' Returns the text of the range. A range with nEnd equal to nSta - 1 yields an empty
		''' string; a range with nEnd below that makes Substring throw ArgumentOutOfRangeException.
		''' </summary>
		Friend Function ToString() As String
			Return sLine.Substring(nSta, nEnd - nSta + 1)
		End Function

	End Structure
	''' <summary>
	''' Layout of one bracket pair filled in by GetEndBracketPos or GetEndBracketPosWithNum. The
	''' fields give where the opening tag starts, the inner content range, where the closing tag
	''' starts, the tag length and the first index after the closing tag.
	''' </summary>
	Private Structure stBracketInfo
		Dim nPosBracket1 As Integer
		Dim nPosContent As Integer
		Dim nPosContentEnd As Integer
		Dim nPosBracket2 As Integer
		''' <summary>
		''' Tag length: 1 for a plain bracket, longer for numbered ones. For example, "12_(" has
		''' length 4 and "(_3" has length 3.
		''' </summary>
		Dim nBracketLength As Integer
		''' <summary>
		''' First index after the closing tag, including any "!" marks that
		''' ParseSingleTerm_CalcBracketOrFunction consumed after it.
		''' </summary>
		Dim nPosNextParse As Integer
		''' <summary>
		''' Filled by no shown code. The function name is read directly from msLine by the callers.
		''' </summary>
		Dim sFuncName As String
		''' <summary>
		''' Set only while a function is being defined or loaded. It makes the numbered-bracket name
		''' search accept a name that is not registered yet.
		''' </summary>
		Dim bFuncRegister As Boolean
		''' <summary>
		''' Marks every position as not found (-1). New on a Structure leaves all fields at zero,
		''' which is a valid index, so callers call Init before filling the structure.
		''' </summary>
		Public Sub Init()
			Me.nPosBracket1 = -1
			Me.nPosContent = -1
			Me.nPosContentEnd = -1
			Me.nPosBracket2 = -1
			Me.nBracketLength = -1
			Me.nPosNextParse = -1
			Me.sFuncName = Nothing
			Me.bFuncRegister = False
		End Sub
	End Structure
	''' <summary>
	''' Holds the value type and the two comparers that mobjConstVarList is built from.
	''' </summary>
	Private Class clsConstVarDef

		''' <summary>
		''' A variable's number plus SavedValue, the raw text it was loaded with. When SavedValue is
		''' not Nothing, saving writes that text back unchanged instead of reformatting SNum. Any
		''' change to the number clears it.
		''' </summary>
		Friend Class clsSNumWithSavedValue
			Private mobjsNum As clsStringNumber = Nothing
			Private msSavedFormat As String = Nothing

			Friend Property SNum() As clsStringNumber
				Get
					Return mobjsNum
				End Get
				Set(objValue As clsStringNumber)
					mobjsNum = objValue
				End Set
			End Property
			Friend Property SavedValue() As String
				Get
					Return msSavedFormat
				End Get
				Set(sValue As String)
					msSavedFormat = sValue
				End Set
			End Property
		End Class
		''' <summary>
		''' Groups variable names into buckets by their first two characters, or their only
		''' character. Names that share a bucket are told apart by clsListWithFullKeyComparer. For
		''' example, Equals("abc", "abd") is True here because both reduce to "ab".
		''' </summary>
		Friend Class clsDicKeyComparer
			Implements clsArrayHash(Of String, clsSNumWithSavedValue).IEqualityComparerPlusHashMaker

			Function Equals(other1 As String, other2 As String) As Boolean Implements IEqualityComparer(Of String).Equals
				If other1.Length >= 2 Then
					other1 = other1.Substring(0, 2)
				Else
					other1 = other1.Substring(0, 1)
				End If
				If other2.Length >= 2 Then
					other2 = other2.Substring(0, 2)
				Else
					other2 = other2.Substring(0, 1)
				End If
				Return String.Equals(other1, other2)
			End Function
			''' <summary>
			''' Names of exactly two characters hash to the sum of both character codes; names of
			''' any other length hash to the first code only. The result is masked to 0..255, which
			''' matches the 256 slots Init requests. For example, "ab" gives (97 + 98) And 255 =
			''' 195.
			''' </summary>
			Function GetHashCode(sVarName As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
				Dim nRet As Integer
				With sVarName
					If .Length = 2 Then
						nRet = Convert.ToInt32(.Chars(0)) + Convert.ToInt32(.Chars(1))
					Else
						nRet = Convert.ToInt32(.Chars(0))
					End If
				End With
				nRet = nRet And &HFF
				Return nRet
			End Function

			''' <summary>
			''' Reduces a full name to the bucket key that Equals and GetHashCode work on. For
			''' example, "length" becomes "le" and "x" stays "x".
			''' </summary>
			Function GetDicKey(sSourceKey As String) As String Implements clsArrayHash(Of String, clsSNumWithSavedValue).IEqualityComparerPlusHashMaker.GetDicKey
				Dim sKey As String
				If sSourceKey.Length >= 2 Then
					sKey = sSourceKey.Substring(0, 2)
				Else
					sKey = sSourceKey.Substring(0, 1)
				End If
				Return sKey
			End Function
		End Class
		''' <summary>
		''' Orders full variable names within one bucket. String.CompareTo is culture-sensitive, so
		''' the order follows the current culture's string comparison.
		''' </summary>
		Friend Class clsListWithFullKeyComparer
			Implements IComparer(Of String)
			''' <summary>
			''' Comapres full key, called between same Dic key. 
			''' </summary>
			''' <param name="other1">The first object to compare.</param>
			''' <param name="other2">The second object to compare.</param>
			''' <returns></returns>
			''' <remarks>普通のString.Compare()である。</remarks>
			Function Compare(other1 As String, other2 As String) As Integer Implements IComparer(Of String).Compare
				Dim nRet As Integer
				nRet = other1.CompareTo(other2)
				Return nRet
			End Function

		End Class
	End Class
	''' <summary>
	''' One function signature or one call in progress. msArgs holds parameter names at registration
	''' and argument source texts during a call, and mobjArgValues holds the evaluated arguments
	''' that the body reads through GetValueFromArgs. A Nothing msArgs means zero arguments.
	''' </summary>
	Private Class clsFunctionDef
		Friend msName As String
		Friend msArgs() As String
		Friend mobjArgValues() As clsStringNumber
		''' <summary>
		''' Shared switch read by both function comparers. While it is True, functions match by name
		''' alone and argument counts are ignored. GetEndBracketPosWithNum turns it on around its
		''' name search and back off afterwards; Init sets it to False.
		''' </summary>
		Private Shared mblArgMatchOff As Boolean

		''' <summary>
		''' Linear search of the parameter names while a body is running. It returns Nothing when
		''' sName is not a parameter, so GetSNum_FromNumberOrVar falls back to global variables. A
		''' parameter therefore hides a global variable of the same name.
		''' </summary>
		Friend Function GetValueFromArgs(sName As String) As clsStringNumber
			If msArgs Is Nothing Then
				Return Nothing
			End If
			For i1 As Integer = 0 To msArgs.Length - 1
				If msArgs(i1) = sName Then
					Return mobjArgValues(i1)
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Produces text such as "clsFunctionDef{box},3" for a three-argument function. Because it
		''' Shadows, this version is used only through a clsFunctionDef reference.
		''' </summary>
		Public Shadows Function ToString() As String
			Dim sRet As String
			If msArgs Is Nothing Then
				sRet = "0"
			Else
				sRet = msArgs.Length.ToString
			End If

			sRet = "clsFunctionDef{" & msName & "}," & sRet
			Return sRet
		End Function

		''' <summary>
		''' True when every character passes IsFuncNameLetter at its position. "x1" and "_a" pass,
		''' "1x" and "a-b" fail, and an empty name passes because the loop never runs.
		''' </summary>
		Friend Shared Function IsVarOrFuncNameLetters(ByRef sName As String) As Boolean
			For i1 As Integer = 0 To sName.Length - 1
				If IsFuncNameLetter(sName.Chars(i1), i1) = False Then
					Return False
				End If
			Next
			Return True
		End Function
		''' <summary>
		''' nIsNotTop is the character's position, not a flag: at position 0, digits are refused.
		''' Only ASCII letters and "_" count as letters, while Char.IsDigit accepts any Unicode
		''' decimal digit.
		''' </summary>
		Friend Shared Function IsFuncNameLetter(c As Char, nIsNotTop As Integer) As Boolean
			If c >= "a"c And c <= "z"c Or c >= "A"c And c <= "Z"c Or c = "_"c Then
				Return True
			End If
			If nIsNotTop <> 0 Then
				If Char.IsDigit(c) Then
					Return True
				End If
			End If
			Return False
		End Function

		Friend ReadOnly Property ArgCount As Integer
			Get
				If msArgs Is Nothing Then
					Return 0
				Else
					Return msArgs.Length
				End If
			End Get
		End Property

		Friend Shared Property ArgMatchOff As Boolean
			Get
				Return mblArgMatchOff
			End Get
			Set(bValue As Boolean)
				mblArgMatchOff = bValue
			End Set
		End Property

		''' <summary>
		''' Renders the parameter list shown in messages and used as the ini key. For example, {"x",
		''' "y"} gives "( x, y )" and no arguments gives "()". GetFuncsFromSecData parses this text
		''' back with GetEndBracketPos and GetArgsWhenRegister, so it must stay comma-separated
		''' inside one bracket pair.
		''' </summary>
		Friend Function GetFuncArgExpression() As String
			Dim sRet As String
			If msArgs Is Nothing Then
				sRet = "()"
			Else
				sRet = "( "
				For i1 As Integer = 0 To msArgs.Length - 1
					sRet &= msArgs(i1)
					If i1 <> msArgs.Length - 1 Then
						sRet &= ", "
					End If
				Next
				sRet &= " )"
			End If
			Return sRet
		End Function

		''' <summary>
		''' Message prefix naming the function whose body is being evaluated, such as "box : ". At
		''' top level, where currentFunc is Nothing, it is empty.
		''' </summary>
		Friend Shared Function GetFuncName(objFuncDef As clsFunctionDef) As String
			If objFuncDef Is Nothing Then
				Return ""
			End If
			Return objFuncDef.msName & " : "

		End Function
		''' <summary>
		''' The same prefix with "&gt; " in front, or empty at top level.
		''' </summary>
		Friend Shared Function GetFuncNameOnTop(objFuncDef As clsFunctionDef) As String
			Dim sRet As String
			sRet = GetFuncName(objFuncDef)
			If sRet <> "" Then
				sRet = "> " & sRet
			End If
			Return sRet
		End Function

		''' <summary>
		''' A function body kept as raw text, plus the ini text it was loaded from. The body is
		''' parsed again on every call, so variables it mentions are read at call time.
		''' </summary>
		Friend Class clsContentWithSavedValue
			Private msContent As String = Nothing
			Private msSavedFormat As String = Nothing

			Friend Property Content() As String
				Get
					Return msContent
				End Get
				Set(objValue As String)
					msContent = objValue
				End Set
			End Property
			Friend Property SavedValue() As String
				Get
					Return msSavedFormat
				End Get
				Set(sValue As String)
					msSavedFormat = sValue
				End Set
			End Property

		End Class
		''' <summary>
		''' Two signatures land on the same entry when their names share the first two characters
		''' and, unless ArgMatchOff is set, their argument counts match. So f(x) and f(x, y) are
		''' different entries. A Nothing key never matches anything.
		''' </summary>
		Friend Class clsDicKeyComparer
			Implements clsArrayHash(Of clsFunctionDef, clsContentWithSavedValue).IEqualityComparerPlusHashMaker

			Function Equals(other1 As clsFunctionDef, other2 As clsFunctionDef) As Boolean Implements IEqualityComparer(Of clsFunctionDef).Equals

				If other1 Is Nothing Or other2 Is Nothing Then
					Return False
				End If
				Dim s1 As String = other1.msName
				If s1.Length >= 2 Then
					s1 = s1.Substring(0, 2)
				Else
					s1 = s1.Substring(0, 1)
				End If
				Dim s2 As String = other2.msName
				If s2.Length >= 2 Then
					s2 = s2.Substring(0, 2)
				Else
					s2 = s2.Substring(0, 1)
				End If
				If s1 <> s2 Then
					Return False
				End If

				' Only argument counts are compared, never parameter names, so a new definition of
				' f(a) updates an existing f(x).
				If clsFunctionDef.mblArgMatchOff = False Then
					If other1.msArgs Is Nothing Then
						If other2.msArgs Is Nothing Then
							Return True
						Else
							Return False
						End If
					Else
						If other2.msArgs Is Nothing Then
							Return False
						End If
					End If
					If other1.msArgs.Length <> other2.msArgs.Length Then
						Return False
					End If
				End If
				Return True
			End Function
			''' <summary>
			''' Hashes the name only, masked to 0..255, so all argument counts of one name share a
			''' hash slot. Equals and the full-key comparer then separate them.
			''' </summary>
			Function GetHashCode(arg1 As clsFunctionDef) As Integer Implements IEqualityComparer(Of clsFunctionDef).GetHashCode
				Dim nRet As Integer
				If arg1.msName.Length >= 2 Then
					nRet = Convert.ToInt32(arg1.msName(0)) + Convert.ToInt32(arg1.msName(1))
				Else
					nRet = Convert.ToInt32(arg1.msName(0))
				End If
				nRet = nRet And &HFF
				Return nRet
			End Function

			''' <summary>
			''' Builds the bucket key: a new definition holding the two-character name prefix and
			''' the same msArgs array reference, so the argument count still takes part in Equals.
			''' </summary>
			Public Function GetDicKey(objSourceKey As clsFunctionDef) As clsFunctionDef Implements clsArrayHash(Of clsFunctionDef, clsContentWithSavedValue).IEqualityComparerPlusHashMaker.GetDicKey
				Dim objNew As New clsFunctionDef
				Dim sNameSrc As String = objSourceKey.msName
				If sNameSrc.Length >= 2 Then
					sNameSrc = sNameSrc.Substring(0, 2)
				Else
					sNameSrc = sNameSrc.Substring(0, 1)
				End If
				objNew.msName = sNameSrc
				objNew.msArgs = objSourceKey.msArgs
				Return objNew
			End Function
		End Class
		''' <summary>
		''' Orders signatures by full name and then by argument count, with no arguments first. With
		''' ArgMatchOff on, the name alone decides, so a name-only lookup finds a function of any
		''' argument count.
		''' </summary>
		Friend Class clsListWithFullKeyComparer
			Implements IComparer(Of clsFunctionDef)
			''' <summary>
			''' Comapres full key, called between same Dic key. 
			''' </summary>
			''' <param name="other1">The first object to compare.</param>
			''' <param name="other2">The second object to compare.</param>
			''' <returns></returns>
			''' <remarks>普通のString.Compare()である。</remarks>
			Public Function Compare(other1 As clsFunctionDef, other2 As clsFunctionDef) As Integer Implements IComparer(Of clsFunctionDef).Compare
				Dim nRet As Integer
				Dim sName1 As String = other1.msName
				Dim sName2 As String = other2.msName
				nRet = sName1.CompareTo(sName2)
				If nRet <> 0 Then
					Return nRet
				End If

				If clsFunctionDef.ArgMatchOff = False Then
					If other1.msArgs Is Nothing Then
						If other2.msArgs Is Nothing Then
							Return 0
						Else
							Return -1
						End If
					Else
						If other2.msArgs Is Nothing Then
							Return 1
						End If
					End If
					' Equal counts return 0, so signatures that differ only in parameter names are
					' the same key.
					Return other1.msArgs.Length.CompareTo(other2.msArgs.Length)
				End If
				Return nRet
			End Function
		End Class
	End Class

	'-----------------------------------------------------------------
	'   Main

	Friend Sub Main2(args() As String)
		' Builds both tables, sets the parser mode and loads the ini file. Every branch below
		' depends on this having run.
		Init()

		System.Console.WriteLine("太郎 計算機 2023.")
		System.Console.WriteLine("q  : exit.")
		System.Console.WriteLine("? or help   : Show Command.")
		'--------------------------

		Dim objKey As System.ConsoleKeyInfo

		' Empty means results print with the number's default format until a "/d"-style command
		' changes it.
		msResultFormat = ""
		' Last computed result, kept across loop passes so that a format command can reprint it at
		' once.
		Dim objResult As New clsStringNumber

		'-----------------------------------------------------------------
		'   Main Loop

		Dim sLineLo As String

		Do While True
			System.Console.WriteLine("")
			System.Console.Write(">")

			' ReadLine returns Nothing at the end of input. The loop then ends exactly as it does
			' on "q", so SaveApp still runs.
			Dim sIn As String = System.Console.ReadLine()
			If sIn Is Nothing Then
				Exit Do
			End If
			If sIn = "" Then
				Continue Do
			End If

			Dim n As Boolean
			' A negative index from clsPub.GetLastStr makes the line count as empty and skips it.
			Dim nLast As Integer = clsPub.GetLastStr(sIn)
			If nLast < 0 Then
				Continue Do
			End If
			' A trailing "_" joins the next line: the "_" and anything after it are cut, and CRLF
			' plus the next line are appended. An empty line or end of input stops the joining and
			' keeps what has been gathered. The v2 parser later removes the CRLFs.
			Do While sIn(nLast) = "_"
				Dim sLineAdd As String = System.Console.ReadLine
				If sLineAdd Is Nothing Then
					Exit Do
				End If
				If sLineAdd = "" Then
					Exit Do
				End If

				sIn = sIn.Substring(0, nLast) & vbCrLf & sLineAdd
				nLast = clsPub.GetLastStr(sIn)
			Loop

			' Only spaces are trimmed, not tabs. sLineLo is the lowercase copy used to match
			' commands, while sIn keeps the original case for evaluation and format names.
			sIn = sIn.Trim(CChar(" "))
			sLineLo = sIn.ToLower

			' The exit words are compared against sIn, so they match case-sensitively; every other
			' command is matched on sLineLo.
			If sIn = "q" Or sIn = "exit" Or sIn = "end" Then
				Exit Do
			ElseIf sLineLo = "?" Or sLineLo = "help" Then
				System.Console.WriteLine("q  : exit.")
				System.Console.WriteLine("? or help   : Show Command.")
				System.Console.WriteLine("number1 +/-/* number2   : show plus/minus/multiple.")
				System.Console.WriteLine("number1 / number2       : show division (only integer).")
				System.Console.WriteLine("number1 mod number2     : show quotient.")
				System.Console.WriteLine("")
				System.Console.WriteLine("/d, /n, /dmt, /nmt, /x, /xb ......  : result format change.")
				System.Console.WriteLine("more help, ""help all"" command.")
				System.Console.WriteLine("")
			ElseIf sLineLo = "? all" Or sLineLo = "help all" Or sLineLo = "? a" Or sLineLo = "help a" Then
				System.Console.WriteLine("q/exit/end     : exit application.")
				System.Console.WriteLine("? or help      : Show short help Command.")
				System.Console.WriteLine("?/help a/all   : Show almost help (this help).")
				System.Console.WriteLine("")
				System.Console.WriteLine("number1 +/-/* number2   : show plus/minus/multiple.")
				System.Console.WriteLine("number1 / number2       : show division (only integer).")
				System.Console.WriteLine("number1 mod number2     : show quotient.")
				System.Console.WriteLine("")
				System.Console.WriteLine("hit any key more....[ESC] or [q] exits help.(escape-key shadows "">""! ) ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("varname = number                    : register constant value.")
				System.Console.WriteLine("varname =                           : un-register constant value.")
				System.Console.WriteLine("varname( x,y,z,... ) = number/x/y/z...")
				System.Console.WriteLine("                                    : register function.")
				System.Console.WriteLine("aaa _")
				System.Console.WriteLine("bbb                                 : same as ""aaabbb""(mutilne input).")
				System.Console.WriteLine("save on/off")
				System.Console.WriteLine("              : save some application's data to mtCalc.ini")
				System.Console.WriteLine("                more help, see ""? save"" or ""help save"" command.")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("number  more details  : ")
				System.Console.WriteLine("    123456789 (no comma. ToString( ""d"" ) )")
				System.Console.WriteLine("    123,456,789 (single comma, ""n"")")
				System.Console.WriteLine("    123456789,,123456789,,123456789 (double comma, ""dmt"" )")
				System.Console.WriteLine("    123,456,789,,123,456,789,,123,456,789 (triple comma, ""nmt"").")
				System.Console.WriteLine("    ")
				System.Console.WriteLine("    0x123456789abcdef    &h12,34,56   &h1234,5678,9abc ")
				System.Console.WriteLine("                        (hex near-infinite/2/4 odrer, ""x/xb/xw"" ).")
				System.Console.WriteLine("    0x01234567,89abcdef,01234567,89abcdef  (hex 8 odrer, ""xdw"" ).")
				System.Console.WriteLine("    0x0123456789abcdef,0123456789abcdef    (hex 16 odrer, ""xqw"" ).")
				System.Console.WriteLine("     ! first 22 characteres are used to distinguish number-modes( ")
				System.Console.WriteLine("      (There, alphabets a-f/A-F are treated as hex-number).")
				System.Console.WriteLine("")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("number  display format command details  : ")

				System.Console.WriteLine("/d, /n, /dmt, /nmt, /x, /xb ......  : result format change.")
				System.Console.WriteLine("")

				System.Console.WriteLine("(), {}, []                          : brackets. (...) , {...}, [...] are treated as ")
				System.Console.WriteLine("                                      same function. ")
				System.Console.WriteLine("v1/v2/v                             : parser v1Mode/V2Mode/show current mode.")
				System.Console.WriteLine("                                      v1Mode returns many mistakes result and ignores ")
				System.Console.WriteLine("                                      almost mtCalc's function, variable/function resigter etc. ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("variable/function resigter:  ")
				System.Console.WriteLine("        variablename = value ")
				System.Console.WriteLine("        functionname( localvariable1, localvariable2, ... ) = value ")
				System.Console.WriteLine("        list all     (shows all registered variables/functions)  ")
				System.Console.WriteLine("To use variable/funtions: ")
				System.Console.WriteLine("    > length * 8               => returns variable ""length"" * 8. ")
				System.Console.WriteLine("    > boxvolume( 1, 2, 3 )     => returns function ""boxvolume"" ) ")
				System.Console.WriteLine("    >                          with arguments 1,2,3 . ")
				System.Console.WriteLine("more help, see ""help variable"" or ""help function"" or ""? f"" . ")
				System.Console.WriteLine("")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("numbered-bracket details  :  ")
				System.Console.WriteLine("    (....), {....}, [....], number_( ... )_number , (_number ... number_)  ")
				System.Console.WriteLine("    format bracket can be used.  ")
				System.Console.WriteLine("    In numbered-brackets, ""{}"" and ""[]"" are allowed as well as ""()"".   ")
				System.Console.WriteLine("    number_( ....  number_)  => OK. (_number ....  )_number  => OK   ")
				System.Console.WriteLine("    number is only a disit. &hXX and 0xXX format are NG.  ")
				System.Console.WriteLine("")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("num1 ^/** num2  :  pow. More help, see ""help ^"" or ""help **"". ")
				System.Console.WriteLine("num!            : factrial. More help, see ""help !"". ")
				System.Console.WriteLine("?/help v/var/f/func/function:")
				System.Console.WriteLine("           shows the detail about variable/function. ")
				System.Console.WriteLine("?/help ^/**/!/pow/factorial:")
				System.Console.WriteLine("           shows the detail about pow/factrial. ")
				System.Console.WriteLine("")
				System.Console.WriteLine("example:")
				System.Console.WriteLine("              1+2+3+4     -> returns 10")
				System.Console.WriteLine("              4+(1+2+3+4) -> returns 14.")
				System.Console.WriteLine("              a           -> returns 10.")
				System.Console.WriteLine("              1_(2*3)_1   -> returns 6 etc.")
				System.Console.WriteLine("")

				' help "function" or variable.......................................................................
			ElseIf sLineLo = "? func" Or sLineLo = "help func" _
						Or sLineLo = "? function" Or sLineLo = "help function" _
						Or sLineLo = "? var" Or sLineLo = "help var" _
						Or sLineLo = "? variable" Or sLineLo = "help variable" _
						Or sLineLo = "? v" Or sLineLo = "help v" _
						Or sLineLo = "? f" Or sLineLo = "help f" Then
				' Paged help on variables and functions, with the same Q or Escape exit after each
				' page.
				System.Console.WriteLine("variable details  :  ")
				System.Console.WriteLine("    register variable :")
				System.Console.WriteLine("        variable  = value ")
				System.Console.WriteLine("    un-register variable :")
				System.Console.WriteLine("        variable  = (space only) ")
				System.Console.WriteLine("    re-register(update) variable :")
				System.Console.WriteLine("        variable  = new-value ")
				System.Console.WriteLine("    They can be reffered from all functions or input line, it is ")
				System.Console.WriteLine("    global. ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("    mtCalc system reserved variable ""__result"" is treated as the ")
				System.Console.WriteLine("   value at last calicuration . ")
				System.Console.WriteLine("    The value of variable is decided when you resiger.")
				System.Console.WriteLine("    The right value can includes other variables, functions, operators etc. ")
				System.Console.WriteLine("")

				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("function details  :  ")
				System.Console.WriteLine("    register funtion :")
				System.Console.WriteLine("        functionname( variable1, variable2, variable3, ... ) = value ")
				System.Console.WriteLine("    un-register funtion :")
				System.Console.WriteLine("        functionname( variable1, variable2, variable3, ... ) =  (space only )")
				System.Console.WriteLine("    re-register(update) funtion :")
				System.Console.WriteLine("        functionname( variable1, variable2, variable3, ... ) =  new-value")
				System.Console.WriteLine("")

				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("    variablename/functionname's letters are limitted between only ")
				System.Console.WriteLine("    ""a-z"",""A-Z"",""0-9"" and ""_"". Top letter ""0-9"" ")
				System.Console.WriteLine("    of functionname is not permitted.  ")
				System.Console.WriteLine("")
				System.Console.WriteLine("    To discribe one more arguments, use "", ""( space "" "" after "","" needed).  ")
				System.Console.WriteLine("        func( A, B, C, ... ) = value ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("    right value from ""="" is saved to RAM as string-format, so  ")
				System.Console.WriteLine("    when you register a funtion, right value are not evaluated at all, ")
				System.Console.WriteLine("    only at the time of calling the function, right value is evaluated. ")
				System.Console.WriteLine("    Though function names are same, If args count are not same count, ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("     they are distinguished as each other function. ")
				System.Console.WriteLine("     Function re-resiger(update) is the same input way as when resistering.")
				System.Console.WriteLine("")

				System.Console.WriteLine("    "" ""(space) can be omitted when all arguments has no with-comma number ")
				System.Console.WriteLine("    when funtion is called. ")
				System.Console.WriteLine("    mtCalc switches "", ""( with "" ""space) mode or "",""(no space) ")
				System.Console.WriteLine("   mode on the existance of  "", "" separator. ")
				System.Console.WriteLine("")

				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If
				System.Console.WriteLine("   Its switching serator-mode is done only when called a function. ")
				System.Console.WriteLine("   When registering function, the argument separetor is only "","" ")
				System.Console.WriteLine("   ( "" ""(space) is ignored.) because local variables, not any  ")
				System.Console.WriteLine("   number are allowed as the arguments. ")
				System.Console.WriteLine("")

				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("      If a local variable in only the function scope and one global ")
				System.Console.WriteLine("     variable are same name, and if the variable is called, ")
				System.Console.WriteLine("     the value of local variable in only the function scope is used. ")
				System.Console.WriteLine("     Then no warning message is displayed. So be cafeful.( Ordinal ")
				System.Console.WriteLine("     major compilers, VB etc shows warning. but mtCalc vomits no ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("     warning messages in almost warning cases! Borthering mass")
				System.Console.WriteLine("     messages is unlikely to me. ) ")
				System.Console.WriteLine("")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("      When calling a function, and if the called function has ")
				System.Console.WriteLine("     been already registered as only one argument,  ")
				System.Console.WriteLine("     the argument can have with-comma-number.  ")
				System.Console.WriteLine("     On more than 2 functions which has same name but ")
				System.Console.WriteLine("     and one has one arumgent and other has more than 2 ")
				System.Console.WriteLine("     arguments, you should distinguish the these function ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("     call by using "", "" arument separator. If "", "" ")
				System.Console.WriteLine("     separetor is not used and argument includes ")
				System.Console.WriteLine("     with-comma-number,and a function with one argument is ")
				System.Console.WriteLine("     resigered, the function call is treated as calling ")
				System.Console.WriteLine("     one-argument function.")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("      When calling a function, don't put any spaces or tabs between ")
				System.Console.WriteLine("     function name and start-bracket. If puts, mtCalc stops with the error ")
				System.Console.WriteLine("     message.")
				System.Console.WriteLine("")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("    When calling functions, in argument part, any bracket-calicuration, ")
				System.Console.WriteLine("    +-*/mod^**, variable reffers and function-calls are allowed. ")
				System.Console.WriteLine("    ")
				System.Console.WriteLine("    Maybe eternal function each-other reffering is enabled, but the ")
				System.Console.WriteLine("   block check is not done, please avoid it. ")
				System.Console.WriteLine("    ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("To show resigtered variables and functions : ")
				System.Console.WriteLine("  > l a                      show all variables and")
				System.Console.WriteLine("                               functions. ")
				System.Console.WriteLine("  > l/list a/all             same avobe.")
				System.Console.WriteLine("  > l/list v/var/variable    show all variables only.")
				System.Console.WriteLine("  > l/list f/func/function   show all functions only.")
				System.Console.WriteLine("")

				' help pow
			ElseIf sLineLo = "? ^" Or sLineLo = "help ^" Or sLineLo = "? **" Or sLineLo = "help **" Or sLineLo = "? pow" Or sLineLo = "help pow" Then
				' Help on the power operator, two pages.
				System.Console.WriteLine("num1 ^/** num2  :  pow. ")
				System.Console.WriteLine("    Returns ""num1*num1*num1*...""(it is done num2 times ). ")
				System.Console.WriteLine("  > 2^3          => returns 8 (=2x2x2). ")
				System.Console.WriteLine("  > 2**4         => retuns 16 (=2x2x2x2). ")
				System.Console.WriteLine("    num1 ^/** num2 ( pow( num1, num2 )) doesn't support state when num2 < 0, ")
				System.Console.WriteLine("    pow returns with the assumption as num2 = 1 when num2 <0. ")
				System.Console.WriteLine("")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("    pow's exponent value is automatillaly limitted to 10,000. ")
				System.Console.WriteLine("     In the ""num"" block, variables,functions or brackets(which includes ")
				System.Console.WriteLine("    operators) are used in ""num!"" and ""num1^/**"", I intend so. ")
			ElseIf sLineLo = "? !" Or sLineLo = "help !" Or sLineLo = "? factorial" Or sLineLo = "help factorial" Then
				' Help on the factorial marks; it has a single page and no key wait.
				System.Console.WriteLine("num! : factrial.  returns the result of ""num*(num-1)*(num-2)*....2*1"" . ")
				System.Console.WriteLine("    ""number!""'s base-value is limited From 1 to 1,000.")
				System.Console.WriteLine("    2 more than ""!"" returns more interval mutiplied result. ")
				System.Console.WriteLine("")
				System.Console.WriteLine("    3!          => returns 6 (=3x2x1). ")
				System.Console.WriteLine("    8!!         => two ""!"", returns 40,320 (=8x6x4x2). ")
				System.Console.WriteLine("    10!!!!!!!   => seven ""!"", returns 30 (=10x3). ")

				' help save
			ElseIf sLineLo = "? save" Or sLineLo = "help save" _
					Or sLineLo = "? load" Or sLineLo = "help load" Then
				' Paged help on save and load commands and the ini file.
				System.Console.WriteLine("save          :  shows current save permission switch. ")
				System.Console.WriteLine("save on/off   :  changes switch. ")
				System.Console.WriteLine("save a/v/f/all/variable/variables/function/functions")
				System.Console.WriteLine("              :  saves variables/functions/both to mtCalc.ini. ")
				System.Console.WriteLine("load a/v/f/all/variable/variables/function/functions")
				System.Console.WriteLine("                 load. ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("save r/reset  :  delete mtCalc.ini and mtCalc.ini's tempolary file.(for debug) ")
				System.Console.WriteLine("save linecharcount      : ")
				System.Console.WriteLine("                 shows current maximum length in mtCal.ini. ")
				System.Console.WriteLine("save linecharcount  num :  shows current maximum length in mtCal.ini. ")
				System.Console.WriteLine("                 set maximum length in mtCal.ini. ")
				System.Console.WriteLine("save tab      :  shows current space count  that tab character is(unused). ")
				System.Console.WriteLine("save tab num  :  set space count  that tab character is. ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("save resultvalue       :  show switch whether caliculation result variable  ")
				System.Console.WriteLine("                 ""__result"" is saved to the ini file when mtCalc quits and.")
				System.Console.WriteLine("                 all variables are saved to the ini file. ")
				System.Console.WriteLine("save resultvalue on/off ")
				System.Console.WriteLine("             :  switches on/off . ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("    In ""mtCalc.ini"", you can use comments ""rem"", ""#"", ""'"" by ")
				System.Console.WriteLine("   using the text editor. mtCalc preserves comments as possible as it can. ")
				System.Console.WriteLine("    In mtCalc.ini, After key-value's end double-comma( "" ), ")
				System.Console.WriteLine("   you can write any comments here. ")
				System.Console.WriteLine("    All keys in the section should be sorted. ")
				System.Console.WriteLine("    any string from """" to """", it is treated as 1 line, though they are muti-lined.")
				System.Console.WriteLine("   So wnen key's value has mutiple lines, and you want to treat it as comment line, ")
				System.Console.WriteLine("   it is done by only adding ""rem"" at the line-start possion of key. ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("Furture may be written there factorial caliculation result for casche,  ")
				System.Console.WriteLine("constant variables/function registerd, permission of ini file save-setting. ")
				System.Console.WriteLine("At application default, no write operations to mtCalc.ini is executed. ")
				System.Console.WriteLine("If you want to use these functions, use ""save on"" command. ")
				System.Console.WriteLine("To disable these, use ""save off"". ")
				objKey = System.Console.ReadKey(False)
				If objKey.Key = ConsoleKey.Q Or objKey.Key = ConsoleKey.Escape Then
					Continue Do
				End If

				System.Console.WriteLine("")
				System.Console.WriteLine("mtCalc.ini : ")
				System.Console.WriteLine("    Text file, old like windows ini file. It has sections and keys.")
				System.Console.WriteLine("    If application shows about its error, please delete the file, and restart ")
				System.Console.WriteLine("    mtCalc, and use save ""on"" command, then mtCalc.ini is made newly.")
				System.Console.WriteLine("    encoding format is unicode,UTF-8 encode. ")
				System.Console.WriteLine("")

				'end help
			ElseIf sLineLo = "/d" Or sLineLo = "/n" Or sLineLo = "/dmt" Or sLineLo = "/nmt" Or sLineLo = "/x" _
				 Or sLineLo = "/xb" Or sLineLo = "/xw" Or sLineLo = "/xdw" Or sLineLo = "/xqw" Then
				' Substring(1) drops the slash and keeps the user's case, so "/X" stores "X" even
				' though matching was done on "/x".
				msResultFormat = sIn.Substring(1)
				System.Console.WriteLine("Display number To ""{0}"" mode.", msResultFormat)

				' Reprints the last result immediately in the new format.
				System.Console.WriteLine(objResult.ToString(msResultFormat))

			ElseIf sLineLo = "v1" Then
				' Switches to ParseA_Ope_B, which reads only literal numbers and ignores variables
				' and functions.
				mblParserv2Mode = False
				System.Console.WriteLine("V1 mode.")
			ElseIf sLineLo = "v2" Then
				mblParserv2Mode = True
				System.Console.WriteLine("V2 mode.")
			ElseIf sLineLo = "v" Then
				' Reports the current mode without changing it.
				If mblParserv2Mode = True Then
					System.Console.WriteLine("V2 mode.")
				Else
					System.Console.WriteLine("V1 mode.")
				End If

			ElseIf sLineLo.StartsWith("l a") Or sLineLo.StartsWith("list a") _
						Or sLineLo.StartsWith("list a") Or sLineLo.StartsWith("list all") Then

				' The list, save and load handlers read msLine instead of a parameter, so it is
				' set first. The matches are prefixes, and ExecuteFuncOrVariableListCommand picks
				' the kind again from the first letter of the second word.
				msLine = sIn
				ExecuteFuncOrVariableListCommand()

			ElseIf sLineLo.StartsWith("l v") Or sLineLo.StartsWith("list v") _
						Or sLineLo.StartsWith("l var") Or sLineLo.StartsWith("list va") _
						Or sLineLo.StartsWith("l variable") Or sLineLo.StartsWith("list variable") Then
				msLine = sIn
				ExecuteFuncOrVariableListCommand()

			ElseIf sLineLo.StartsWith("l f") Or sLineLo.StartsWith("list f") _
						Or sLineLo.StartsWith("l func") Or sLineLo.StartsWith("list func") _
						Or sLineLo.StartsWith("l function") Or sLineLo.StartsWith("list function") Then
				msLine = sIn
				ExecuteFuncOrVariableListCommand()

			ElseIf sLineLo.StartsWith("save") Then
				msLine = sIn
				ParseSaveCommand()
			ElseIf sLineLo.StartsWith("load") Then
				msLine = sIn
				ParseLoadCommand()
			Else

				' From here msLine is the line being evaluated, so v2 positions index into this
				' trimmed text.
				msLine = sIn.Trim(CChar(" "))

				' Any line containing "=" is consumed here, even when the definition fails, so it
				' is never evaluated as an expression.
				If ParseFuncOrVariableCommand() Then
					Continue Do
				End If

				' A line of only spaces trims to empty and prints just a blank line.
				If mblParserv2Mode Then
					If msLine Is Nothing Or msLine = "" Then
						System.Console.WriteLine("")
						Continue Do
					End If

					' Passes sIn, not msLine. StartParseMultiTerms rebuilds msLine from sIn with
					' the CRLFs from line joining removed.
					n = StartParseMultiTerms(sIn, objResult)
				Else
					n = ParseA_Ope_B(sIn.Trim(CChar(" ")), objResult)
				End If
				' Output appears only on success. On failure the parser has already printed its
				' own message.
				If n Then
					If msResultFormat <> "" Then
						System.Console.WriteLine(objResult.ToString(msResultFormat))
					Else
						System.Console.WriteLine(objResult.ToString())
					End If
				End If
			End If
		Loop

		' Settings are written only when leaving through q, exit or end, or at the end of input.
		SaveApp()
	End Sub
	''' <summary>
	''' Order matters here: shared number settings first, then both tables with their bucket and
	''' full-key comparers, then the matching switch and parser mode, and last the ini load, which
	''' fills the tables created just above.
	''' </summary>
	Private Sub Init()
		clsStringNumber.InitSharedVars()
		' Set before any calculation. The division paths in Calc_A_Ope_B and Calc_A_Ope_Bv2 report
		' a zero divisor only through a caught exception.
		clsStringNumber.DivideErrorException = True

		Dim objVarListComparer As New clsConstVarDef.clsListWithFullKeyComparer
		Dim objVarDicComparer As New clsConstVarDef.clsDicKeyComparer
		' 256 matches the 0..255 hash range of both bucket comparers. The full-key comparer is
		' given both here and through SetListFullKeyComparer.
		mobjConstVarList = New clsArrayHash(Of String, clsConstVarDef.clsSNumWithSavedValue)(256, objVarDicComparer, objVarListComparer)
		mobjConstVarList.SetListFullKeyComparer(objVarListComparer)

		Dim objFuncListComparer As New clsFunctionDef.clsListWithFullKeyComparer
		Dim objFuncDicComparer As New clsFunctionDef.clsDicKeyComparer

		mobjFuncList = New clsArrayHash(Of clsFunctionDef, clsFunctionDef.clsContentWithSavedValue)(256, objFuncDicComparer, objFuncListComparer)
		mobjFuncList.SetListFullKeyComparer(objFuncListComparer)

		' Argument counts take part in function matching everywhere except during the
		' numbered-bracket name search.
		clsFunctionDef.ArgMatchOff = False

		mblParserv2Mode = True

		Init_GetIni()
	End Sub
	''' <summary>
	''' Called once when Main2's loop ends. Nothing is written unless saving is permitted.
	''' </summary>
	Private Sub SaveApp()
		SaveAppDatasWhenEnd()
	End Sub

	''' <summary>
	''' Older evaluator working on its own string; it consults no variables or functions and has no
	''' "^" or "!". It reads a first number, or a leading bracket group evaluated recursively, and
	''' folds "*", "/" and "mod" into it left to right until the first "+" or "-". It then evaluates
	''' everything after that operator recursively and combines the two parts.
	''' </summary>
	Private Function ParseA_Ope_B(strParseData As String, ByRef objRet As clsStringNumber) As Boolean
		Dim ope1 As Integer
		Dim pos2ndNumStart As Integer

		Dim n As Boolean

		Dim objFirst As New clsStringNumber
		Dim objSecond As New clsStringNumber
		Dim objResult As New clsStringNumber

		'----------------------------------------------------------------------
		'   Get 1st Number

		Dim nBracketStaPos As Integer = -1
		strParseData = strParseData.Trim(CChar(" "))
		' Only a bracket at index 0 is evaluated as a group first. A bracket later in the text
		' sends parsing down the number-first path of the bracket branch.
		nBracketStaPos = strParseData.IndexOfAny("(){}[]")

		Dim sNum1st As String
		Dim n1stOpeEndPos As Integer

		If nBracketStaPos < 0 Then

			' The letter "m" is searched for as the start of "mod"; the spelling is checked later
			' from that position.
			ope1 = strParseData.IndexOfAny("-+*/m")
			' A leading "-" is a sign, so the search restarts after it. "-3*2" then reads "-3" as
			' the first number.
			If ope1 = 0 Then
				If strParseData(0) = "-"c Then
					ope1 = strParseData.IndexOfAny("-+*/m", 1)
				Else
					System.Console.WriteLine("number not found before operator . > {0}", strParseData)
					Return False
				End If
			End If

			' No operator at all: the whole text must be a single number.
			If ope1 < 0 Then
				n = objFirst.SetStringNum2(strParseData)
				If n = False Then
					System.Console.WriteLine("Unrecognized number. > {0}", strParseData)
					Return False
				End If
				objRet = objFirst
				Return True
			End If

			sNum1st = strParseData.Substring(0, ope1).Trim(CChar(" "))
			n = objFirst.SetStringNum2(sNum1st)
			If n = False Then
				System.Console.WriteLine("Unrecognized number. > {0}", sNum1st)
				Return False
			End If
			' Folds "*", "/" and "mod" left to right into objFirst and stops at the first "+" or
			' "-", leaving ope1 on it. For "2*3+4" this computes 6 and stops with ope1 on the "+".
			Do
				'	'-----------------  2nd number start pos
				pos2ndNumStart = ope1 + 1
				n = GetPos_AfterOperator(Nothing, ope1, strParseData.Length - 1, pos2ndNumStart)
				If n = False Then
					Return False
				End If

				If strParseData(ope1) = "+" Or strParseData(ope1) = "-" Then
					Exit Do
				End If

				'	'-----------------------------------  String 2nd Number
				n1stOpeEndPos = strParseData.IndexOfAny("-+*/m", pos2ndNumStart)
				' The right operand runs up to the next operator or to the end. An operator found
				' exactly where the operand should begin is refused.
				If n1stOpeEndPos < 0 Then
					sNum1st = strParseData.Substring(pos2ndNumStart)
				ElseIf n1stOpeEndPos = pos2ndNumStart Then
					sNum1st = ""
					System.Console.WriteLine("no number between operator and operator. > {0}", sNum1st)
					Return False
				Else
					sNum1st = strParseData.Substring(pos2ndNumStart, n1stOpeEndPos - pos2ndNumStart)
				End If

				'	'-----------------------------------  clsStringNumber 2nd Number
				objSecond = New clsStringNumber

				n = objSecond.SetStringNum2(sNum1st)
				If n = False Then
					System.Console.WriteLine("Unrecognized number. > {0}", sNum1st)
					Return False
				End If

				'	'-----------------------------------  Operate and Get result
				n = Calc_A_Ope_B(objFirst, strParseData, ope1, objSecond, objResult)
				If n = False Then
					Return False
				End If

				' The running result becomes the new left operand. The loop ends when no operator
				' follows, because n1stOpeEndPos is then -1.
				objFirst = objResult
				ope1 = n1stOpeEndPos
			Loop While (ope1 >= 0)
			'//-----------------------------------
		Else
			'//----------------------------------- first is Bracket (,{,[
			If nBracketStaPos = 0 Then
				' sNum1st is reused as the opening/closing pair that IndexOfAny searches for.
				Select Case strParseData(nBracketStaPos)
					Case "("c
						sNum1st = "()"
					Case "{"c
						sNum1st = "{}"
					Case "["c
						sNum1st = "[]"
					Case Else
						System.Console.WriteLine("un-paired bracket : {0}, strParseData=""{1}"".", strParseData.Substring(nBracketStaPos), strParseData)
						Return False
				End Select
				Dim n1stBracketEndPos As Integer = nBracketStaPos + 1
				Dim nNestCount As Integer = 0

				Dim nPos As Integer
				' Finds the matching close of the same kind by counting depth and ignores other
				' bracket kinds. For "(1+(2))*3" the depth goes to 1 at index 3, back to 0 at
				' index 5, and to -1 at index 6, which ends the group.
				Do
					nPos = strParseData.IndexOfAny(sNum1st, n1stBracketEndPos)
					If nPos < 0 Then
						System.Console.WriteLine("not found bracket ""{0}"": > {1}. ", sNum1st.Chars(1), strParseData.Substring(nBracketStaPos))
						Return False
					End If
					If strParseData.Chars(nPos) = sNum1st.Chars(0) Then
						nNestCount += 1
					Else
						nNestCount -= 1
					End If
					If nNestCount < 0 Then
						n1stBracketEndPos = nPos
						Exit Do
					End If
					n1stBracketEndPos = nPos + 1
				Loop While True

				' The group's inner text is evaluated recursively, so nested groups reduce from
				' the inside out.
				Dim sNum1stBracket As String = strParseData.Substring(nBracketStaPos + 1, n1stBracketEndPos - nBracketStaPos - 1).Trim(CChar(" "))
				Dim objFirstBracket As New clsStringNumber
				n = ParseA_Ope_B(sNum1stBracket, objFirstBracket)
				If n = False Then
					Return False
				End If
				objFirst = objFirstBracket.Clone

				' An operator after the closing bracket continues the fold. With none, the group
				' is the whole value.
				ope1 = strParseData.IndexOfAny("-+*/m", n1stBracketEndPos + 1)
				If ope1 < 0 Then
					objRet = objFirst
					Return True
				End If
			Else
				'//--------------------------------------------- First is normal operator, next first-bracket
				ope1 = strParseData.IndexOfAny("-+*/m")
				If ope1 < 0 Then
					System.Console.WriteLine("not found operator before bracket. > {0}", strParseData)
					Return False
				End If
				If ope1 = 0 Then
					System.Console.WriteLine("not found 1st number before operand. > {0}", strParseData)
					Return False
				End If
				objFirst = New clsStringNumber
				Dim sNum As String = strParseData.Substring(0, ope1).Trim(CChar(" "))
				n = objFirst.SetStringNum2(sNum)
				If n = False Then
					System.Console.WriteLine("Unrecognized number. > {0}", sNum)
					Return False
				End If
			End If

			' The same left-to-right fold as in the bracket-free branch, stopping at the first "+"
			' or "-".
			Do
				'	'-----------------  2nd number start pos
				pos2ndNumStart = ope1 + 1
				n = GetPos_AfterOperator(Nothing, ope1, strParseData.Length - 1, pos2ndNumStart)
				If n = False Then
					Return False
				End If


				If strParseData(ope1) = "+" Or strParseData(ope1) = "-" Then
					Exit Do
				End If

				'	'-----------------------------------  String 2nd Number
				n1stOpeEndPos = strParseData.IndexOfAny("-+*/m", pos2ndNumStart)
				If n1stOpeEndPos < 0 Then
					sNum1st = strParseData.Substring(pos2ndNumStart)
				ElseIf n1stOpeEndPos = pos2ndNumStart Then
					sNum1st = ""
					System.Console.WriteLine("no number between operator and operator. > {0}", sNum1st)
					Return False
				Else
					sNum1st = strParseData.Substring(pos2ndNumStart, n1stOpeEndPos - pos2ndNumStart)
				End If

				'	'-----------------------------------  clsStringNumber 2nd Number
				objSecond = New clsStringNumber

				n = objSecond.SetStringNum2(sNum1st)
				If n = False Then
					System.Console.WriteLine("Unrecognized number. > {0}", sNum1st)
					Return False
				End If

				'	'-----------------------------------  Operate and Get result
				n = Calc_A_Ope_B(objFirst, strParseData, ope1, objSecond, objResult)
				If n = False Then
					Return False
				End If

				objFirst = objResult
				ope1 = n1stOpeEndPos
			Loop While (ope1 >= 0)
		End If

		' ope1 below zero means the fold consumed the whole text.
		If ope1 < 0 Then
			'//-----------------------------------  No more Operater
			objRet = objFirst
			Return True
		End If
		'//===================================================

		' This operater makes string parsing.
		Dim nNext2ndNumPos As Integer = ope1 + 1
		' Both folding loops stop early only on "+" or "-", so from here ope1 is one of them and
		' the text after it is the right operand. An operator in the last position leaves no
		' operand.
		If ope1 >= strParseData.Length - 1 Then
			'//-----------------------------------  number and operator only => error
			System.Console.WriteLine("not found 2nd number after operator {0}. ", strParseData.Substring(ope1))
			Return False
		End If

		If strParseData(ope1) = "m"c Then
			'//-----------------------------------  MOD or bad command

			If ope1 >= strParseData.Length - 1 - 2 Then
				System.Console.WriteLine("not found 2nd number after operator mod? {0}. ", strParseData.Substring(ope1))
				Return False
			End If
			If strParseData.Substring(ope1, 3).Trim(CChar(" ")).ToLower = "mod" Then
				nNext2ndNumPos = ope1 + 3
			Else
				System.Console.WriteLine("un-recognized operator( not mod?). >  {0} ", strParseData.Substring(ope1))
				Return False
			End If
		End If

		'	'--------------------------------------- tryed bracket
		Dim sRight As String
		' The right operand text, for example "2-1" in "5-2-1".
		sRight = strParseData.Substring(nNext2ndNumPos).Trim(CChar(" "))

		'	'----------------------------------  2nd num is first char is bracket
		Dim nBracket2ndStaPos As Integer = sRight.IndexOfAny("(){}[]")
		Dim nNext1stOpePos As Integer
		Dim nNextOpePos As Integer

		' The right side contains no bracket. Either it is one number, or it holds a further
		' operator and is handled by recursion.
		If nBracket2ndStaPos < 0 Then
			'	'---------------------------------- 2nd num and brackets do not mix.
			nNext1stOpePos = -1
			nNextOpePos = sRight.IndexOfAny("-+*/m")
			If nNextOpePos >= 0 Then
				nNext1stOpePos = nNextOpePos + 1
			End If
			If nNextOpePos >= 0 AndAlso sRight(nNextOpePos) = "m"c Then
				'		'	'---------------------------------------------  2nd num is MOD.
				If nNextOpePos <= sRight.Length - 1 - 2 Then
					If sRight.Substring(nNextOpePos, 3) = "mod" Then
						nNext1stOpePos = nNext1stOpePos + 3
					End If
				Else
					System.Console.WriteLine("un-recognized operator. mod?. > {0}", sRight.Substring(nNextOpePos))
					Return False
				End If
			End If

			' A single number on the right: "5-2" reads 2 here and combines it below as 5 - 2 = 3.
			If nNextOpePos < 0 Then
				'//-------------------------------------------- 2nd number is last
				n = objSecond.SetStringNum2(sRight)
				If n = False Then
					System.Console.WriteLine("Unrecognized number. > {0}", sRight)
					Return False
				End If

			Else

				'----------------------------------------------------------  2nd number is 1 number and operator after.
				If strParseData(ope1) = "-" Or strParseData(ope1) = "+" Then
					Dim sRightSigned As String
					If strParseData(ope1) = "-" Then
						sRightSigned = ("-" & sRight)
					Else
						sRightSigned = sRight
					End If

					n = ParseA_Ope_B(sRightSigned, objSecond)
					If n = False Then
						System.Console.WriteLine("Unrecognized number. > {0}", sRight)
						Return False
					End If
					objRet = objFirst + objSecond
					Return True

				End If

				Dim sPart As String
				sPart = strParseData.Substring(0, nNext2ndNumPos + nNextOpePos).Trim(CChar(" "))
				n = ParseA_Ope_B(sPart, objFirst)
				If n = False Then
					Return False
				End If
				sPart = sRight.Substring(nNext1stOpePos).Trim(CChar(" "))
				n = ParseA_Ope_B(sPart, objSecond)
				If n = False Then
					Return False
				End If
				n = Calc_A_Ope_B(objFirst, strParseData, nNext2ndNumPos + nNextOpePos, objSecond, objResult)
				If n = False Then
					Return False
				End If

				objRet = objResult
				Return True

			End If
		ElseIf nBracket2ndStaPos >= 0 Then
			'	'-----------------------------------------------------------------------------------------------

			Select Case sRight(nBracket2ndStaPos)
				Case "("c
					sNum1st = "()"
				Case "{"c
					sNum1st = "{}"
				Case "["c
					sNum1st = "[]"
				Case Else
					System.Console.WriteLine("un-paired bracket : {0}.", sRight.Substring(nBracket2ndStaPos))
					Return False
			End Select
			' The right side holds a bracket, as in "3-(1+1)". The loop below only checks that the
			' first group closes; the whole right side is then evaluated recursively to 2, and the
			' final step gives 3 - 2 = 1.
			Dim nBracketEndPos As Integer = nBracket2ndStaPos + 1
			Dim nNestCount As Integer = 0

			Dim nPos As Integer
			Do
				nPos = sRight.IndexOfAny(sNum1st, nBracketEndPos)
				If nPos < 0 Then
					System.Console.WriteLine("not found bracket ""{0}"": > {1}. ", sNum1st.Chars(1), sRight.Substring(nBracket2ndStaPos))
					Return False
				End If
				If sRight.Chars(nPos) = sNum1st.Chars(0) Then
					nNestCount += 1
				Else
					nNestCount -= 1
				End If
				If nNestCount < 0 Then
					nBracketEndPos = nPos
					Exit Do
				End If
				nBracketEndPos = nPos + 1
			Loop While True

			Dim objSecondBracket As New clsStringNumber
			n = ParseA_Ope_B(sRight, objSecondBracket)
			If n = False Then
				Return False
			End If
			objSecond = objSecondBracket.Clone

		End If
		'-----------------------------------  Operate and Get result
		n = Calc_A_Ope_B(objFirst, strParseData, ope1, objSecond, objResult)
		If n = False Then
			Return False
		End If
		objRet = objResult
		Return True

	End Function

	''' <summary>
	''' Entry point of the v2 parser. It removes the CRLFs left by line joining, evaluates the whole
	''' of msLine and, on success, stores the result in "__result". SavedValue is cleared so that
	''' the next save writes the new number rather than older loaded text.
	''' </summary>
	Private Function StartParseMultiTerms(ByRef sInput As String, ByRef objRet As clsStringNumber) As Boolean
		msLine = sInput.Replace("" & vbCrLf, Nothing)

		Dim nPosNextParse_Out As Integer
		Dim bRet As Boolean

		bRet = ParseMultiTerms(Nothing, 0, msLine.Length - 1, objRet, nPosNextParse_Out)

		If bRet = True Then
			Dim objConstVarDef As clsConstVarDef.clsSNumWithSavedValue
			' Looked up through the default Item, which is expected to yield Nothing when the name
			' is absent. The entry is then created on the first successful evaluation.
			objConstVarDef = mobjConstVarList.Item(msSConstVar_Result)
			If objConstVarDef Is Nothing Then
				objConstVarDef = New clsConstVarDef.clsSNumWithSavedValue
				objConstVarDef.SNum = objRet.Clone
				objConstVarDef.SavedValue = Nothing
				mobjConstVarList.Add(msSConstVar_Result, objConstVarDef)
			Else
				objConstVarDef.SNum = objRet.Clone
				objConstVarDef.SavedValue = Nothing
			End If

		End If
		Return bRet

	End Function

	''' <summary>
	''' Evaluates an additive expression over msLine from nParseSta to nParseEnd. It reads a first
	''' term, then repeatedly applies "+" or "-" with the next term from ParseSingleTerm, which
	''' stops before the following "+" or "-" and returns that position. currentFunc is the function
	''' whose body is running (Nothing at top level). On success nPosNextParse_Out is nParseEnd + 1.
	''' </summary>
	Private Function ParseMultiTerms(currentFunc As clsFunctionDef, nParseSta As Integer, nParseEnd As Integer, _
																						ByRef objRet As clsStringNumber, ByRef nPosNextParse_Out As Integer) As Boolean
		Dim rngParse As New stRange(nParseSta, nParseEnd, msLine)
		' An empty range, such as the inside of "()", has nothing to evaluate.
		If rngParse.nSta > rngParse.nEnd Then
			System.Console.WriteLine("not found any number or operator ( only ""()""? ). > {0}", clsFunctionDef.GetFuncName(currentFunc) & rngParse.ToString)
			Return False
		End If

		Dim objNum1st As New clsStringNumber
		Dim objNum As New clsStringNumber
		Dim objNumMiddle As New clsStringNumber

		Dim rngSkipSta As New stRange
		Dim n As Boolean = SkipSpace2(rngParse, rngSkipSta)
		If n = False Then
			System.Console.WriteLine("input is all blank . {0} ", clsFunctionDef.GetFuncNameOnTop(currentFunc))
			Return False
		End If

		Dim nOperatorPos As Integer
		Dim nPosRead As Integer = rngSkipSta.nSta
		' A "-" at the start of the range, after any blanks, is a sign, so the operator search
		' skips it. "-5+3" then reads "-5" as the first number, and so does "x = -5".
		If msLine.Chars(nPosRead) = "-"c Then
			' Both searches end exactly at rngParse.nEnd. The counts differ by one because the
			' signed search starts one character later.
			nOperatorPos = msLine.IndexOfAny("(){}[]-+*/m^", nPosRead + 1, rngParse.nEnd - nPosRead)
		Else
			nOperatorPos = msLine.IndexOfAny("(){}[]-+*/m^", nPosRead, rngParse.nEnd - nPosRead + 1)
		End If

		Dim nState As Integer
		' No operator or bracket: the range is a single number, variable or parameter, possibly
		' followed by "!" marks.
		If nOperatorPos < 0 Then
			n = GetSNum_FromNumberOrVar(rngParse.nSta, rngParse.nEnd, currentFunc, objRet)
			If n = False Then
				Return False
			End If
			nPosNextParse_Out = rngParse.nEnd + 1
			Return True
		End If

		Select Case msLine(nOperatorPos)
			Case ")"c, "}"c, "]"c
				System.Console.WriteLine("End-Bracket is top, can't read. > {0} ", clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nOperatorPos, rngParse.nEnd - nOperatorPos + 1))
				Return False
			' The first term opens with a bracket or contains a multiplicative operator before any
			' "+" or "-". ParseSingleTerm evaluates the whole term and returns in nState the index
			' where it stopped.
			Case "("c, "{"c, "["c, "*"c, "/"c, "m"c, "^"c
				n = ParseSingleTerm(currentFunc, rngSkipSta.nSta, rngSkipSta.nEnd, objNum1st, nState)
				If n = False Then
					Return False
				End If

				nPosRead = nState
				' nState past the range means that one term was the whole expression.
				If nState > rngSkipSta.nEnd Then
					objRet = objNum1st
					nPosNextParse_Out = rngParse.nEnd + 1
					Return True
				End If

				Dim rngSkipSta2 As New stRange(nState, rngSkipSta.nEnd, msLine)
				Dim rngSkipEnd2 As New stRange
				n = SkipSpace2(rngSkipSta2, rngSkipEnd2)
				If n = False Then
					nPosNextParse_Out = rngParse.nEnd + 1
					objRet = objNum1st
					Return True
				End If
				' Only "+" or "-" can legally follow a finished term, because ParseSingleTerm
				' consumes "*", "/", "m" and "^" itself. Finding one of those here is reported as
				' an internal error.
				nOperatorPos = rngSkipEnd2.nSta

				Select Case msLine.Chars(nOperatorPos)
					Case "+"c, "-"c

					'---  other is nothing.

					' "*/m^"
					Case "*"c, "/"c, "m"c, "^"c
						Dim sErr As String = "Program Error! ParseMultiTerms 1nd-num Case ({{}})*/m^, after ParseSingleTerm, nOperator=*/m^. currentFunc=""{0}"", Me.msLine=""{1}"", Operator={2}, objNum={3}, rngParse.nSta={4}, rngParse.nEnd={5}, ""."
						System.Console.WriteLine(sErr, clsFunctionDef.GetFuncName(currentFunc) & msLine, nOperatorPos, objNum1st.ToString, rngParse.nSta, rngParse.nEnd)
						Return False

					Case "("c, "{"c, "["c, ")"c, "}"c, "]"c
						System.Console.WriteLine("cant recognize () after (...). > {0} ", clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nOperatorPos, rngParse.nEnd - nOperatorPos + 1))
						Return False

					Case Else
						System.Console.WriteLine("cant recognize string ""{0}"" after (...). > {1} ", msLine.Chars(nOperatorPos), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nOperatorPos, rngParse.nEnd - nOperatorPos + 1))
						Return False
				End Select

			Case Else
				' Only "+" or "-" reach this branch. The text before it is the first operand:
				' "7+2*3" reads "7" and leaves nOperatorPos on the "+".
				If msLine.Chars(nOperatorPos) = "+"c OrElse msLine.Chars(nOperatorPos) = "-"c Then
					' A trailing "+" or "-" has no right operand.
					If nOperatorPos = rngParse.nEnd Then
						System.Console.WriteLine("not found any number after {0}. > {1}", msLine.Chars(nOperatorPos), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nOperatorPos))
						Return False
					End If

					n = GetSNum_FromNumberOrVar(rngParse.nSta, nOperatorPos - 1, currentFunc, objNum1st)
					If n = False Then
						Return False
					End If
				End If

		End Select

		' Each pass applies the operator at nOperatorPos to the next term. For "7+2*3",
		' ParseSingleTerm returns 6 for "2*3", the sum becomes 13, and a stop index past the range
		' ends the loop.
		While True
			Select Case msLine.Chars(nOperatorPos)
				Case "+"c, "-"c
					' The term after the operator starts one character later. If that lies beyond
					' the range, the operator was the last character.
					Dim rngParse2nd As New stRange(nOperatorPos + 1, rngParse.nEnd, msLine)
					If rngParse2nd.nSta > rngParse.nEnd Then
						System.Console.WriteLine("not found any number after operator {0} . > {1} ", msLine.Chars(nOperatorPos), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nOperatorPos))
						Return False
					End If

					Dim rngSkipSta2nd As New stRange
					n = SkipSpace2(rngParse2nd, rngSkipSta2nd)
					If n = False Then
						System.Console.WriteLine("not found any number after operator {0} . > {1} ", msLine.Chars(nOperatorPos), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nOperatorPos))
						Return False
					End If

					n = ParseSingleTerm(currentFunc, rngSkipSta2nd.nSta, rngSkipSta2nd.nEnd, objNum, nState)
					If n = False Then
						Return False
					End If

					' Terms combine strictly left to right, so "10-3+2" is (10 - 3) + 2 = 9.
					If msLine.Chars(nOperatorPos) = "+"c Then
						objNum1st = objNum1st + objNum
					Else
						objNum1st = objNum1st - objNum
					End If
					If nState > rngSkipSta2nd.nEnd Then
						objRet = objNum1st
						nPosNextParse_Out = rngParse.nEnd + 1
						Return True
					End If

					' ParseSingleTerm stops only before "+" or "-" or at the end, so the next
					' operator found must be one of those. Leftover text with no operator is
					' reported as unrecognized.
					nOperatorPos = msLine.IndexOfAny("(){}[]-+*/m^", nState, rngParse.nEnd - nState + 1)
					If nOperatorPos < 0 Then
						Dim sRest As String = msLine.Substring(nState, rngParse.nEnd - nState + 1).Trim()
						System.Console.WriteLine("cant recognize string ""{0}"" after (...). > {1} ", sRest, clsFunctionDef.GetFuncName(currentFunc) & sRest)
						Return False
					End If
					If msLine.Chars(nOperatorPos) <> "+" And msLine.Chars(nOperatorPos) <> "-" Then
						Dim sErr As String = "Program Error!  ParseMultiTerms 2nd number ""+/-"", currentFunc=""{0}"" IndexOfAny next operator nOperator={1} objNum={2}, rngParse.nSta={3}, rngParse.nEnd={4}, Me.msLine=""{5}""."
						System.Console.WriteLine(sErr, clsFunctionDef.GetFuncName(currentFunc), nOperatorPos, objNum1st.ToString, rngParse.nSta, rngParse.nEnd, msLine)
						Return False
					End If

				Case Else
					Dim sErr As String = "Program Error! ParseMultiTerms 2nd Case else currentFunc=""{0}"" Operator={1} objNum={2}, rngParse.nSta={3}, rngParse.nEnd={4}, Me.msLine=""{5}""."
					System.Console.WriteLine(sErr, clsFunctionDef.GetFuncName(currentFunc), nOperatorPos, objNum1st.ToString, rngParse.nSta, rngParse.nEnd, msLine)
					Return False
			End Select
		End While

	End Function
	''' <summary>
	''' Evaluates a separate string, a function body or an argument text, by making it msLine for
	''' the call and restoring the previous msLine afterwards, so the caller's positions stay valid.
	''' Nested calls save and restore in turn, like a stack, and CRLFs are removed first.
	''' </summary>
	Private Function ParseMultiTerms_Buffer(currentFunc As clsFunctionDef, ByRef strParseData As String, ByRef objRet As clsStringNumber) As Boolean
		Dim nReadPosNext As Integer

		Dim sOld As String = Me.msLine
		Me.msLine = strParseData.Replace("" & vbCrLf, Nothing)

		Dim bRet As Boolean = ParseMultiTerms(currentFunc, 0, Me.msLine.Length - 1, objRet, nReadPosNext)
		Me.msLine = sOld
		Return bRet

	End Function
	''' <summary>
	''' Evaluates one multiplicative term from nPosParseSta and stops before the next "+" or "-", or
	''' at the end of the range. The first operand is a number, variable, bracket group or function
	''' call. "*", "/", "mod", "^" and "**" are then applied strictly left to right, so "2^3*2"
	''' gives 16 and "2*3^2" gives 36. nPosNextParse_out is the stop position.
	''' </summary>
	Private Function ParseSingleTerm(currentFunc As clsFunctionDef, nPosParseSta As Integer, nPosParseEnd As Integer, ByRef objRet As clsStringNumber, ByRef nPosNextParse_out As Integer) As Boolean
		'----------------------------------------------------------------------------------------
		If msLine.Length = 0 Or nPosParseSta > msLine.Length Then
			System.Console.WriteLine("not found any number or operator ( only ""()""? ). " & clsFunctionDef.GetFuncName(currentFunc))
			Return False
		End If

		Dim n As Boolean
		Dim nPosRead, nPosOperator As Integer
		Dim objNum1st As New clsStringNumber
		Dim objNum As New clsStringNumber
		Dim objWorkResult As New clsStringNumber
		nPosOperator = -1

		nPosRead = 0
		objNum1st.SetLong(0)

		Dim rngSkipSta As New stRange(nPosParseSta, nPosParseEnd, msLine)
		Dim rngSkipEnd As New stRange
		n = SkipSpace2(rngSkipSta, rngSkipEnd)
		If n = False Then
			System.Console.WriteLine("not found any number ." & clsFunctionDef.GetFuncName(currentFunc))
			Return False
		End If
		' A leading "-" counts as a sign only when the term starts at index 0 of msLine, the start
		' of the text being evaluated.
		If nPosParseSta = 0 And msLine.Chars(rngSkipEnd.nSta) = "-"c Then
			nPosRead = msLine.IndexOfAny("(){}[]-+*/m^", rngSkipEnd.nSta + 1, rngSkipEnd.Length - 1)
		Else
			nPosRead = msLine.IndexOfAny("(){}[]-+*/m^", rngSkipEnd.nSta, rngSkipEnd.Length)
		End If

		' No operator or bracket inside the trimmed range: the whole range is one operand.
		If nPosRead < 0 Or nPosRead > rngSkipEnd.nEnd Then
			n = GetSNum_FromNumberOrVar(rngSkipEnd.nSta, rngSkipEnd.nEnd, currentFunc, objRet)
			If n = False Then
				Return False
			End If
			nPosNextParse_out = rngSkipEnd.nEnd + 1
			Return True
		End If

		' The first operand is a bracket group, or a function call when a name precedes the
		' bracket. The helper evaluates it, applies any "!" after it and returns the next index to
		' read.
		If msLine.Chars(nPosRead) = "("c OrElse msLine.Chars(nPosRead) = "{"c OrElse msLine.Chars(nPosRead) = "["c Then
			Dim stBracket1 As New stBracketInfo
			Dim objResultBrackets As New clsStringNumber
			Dim nPosBracketNext As Integer

			n = ParseSingleTerm_CalcBracketOrFunction(nPosRead, rngSkipEnd.nSta, rngSkipEnd.nEnd, currentFunc, objResultBrackets, nPosBracketNext, stBracket1)
			If n = False Then
				Return False
			End If

			Dim bRetEnd As Boolean = False
			' The term ends when the range ends at the group or no operator follows it.
			If nPosBracketNext > rngSkipEnd.nEnd Then
				bRetEnd = True
			Else
				nPosRead = msLine.IndexOfAny("(){}[]-+*/m^", nPosBracketNext, nPosParseEnd - nPosBracketNext + 1)
				If nPosRead < 0 Then
					bRetEnd = True
				End If
			End If

			If bRetEnd Then
				objRet = objResultBrackets
				nPosNextParse_out = nPosBracketNext
				Return True
			End If

			objNum1st = objResultBrackets

			' A bracket directly after a group, as in "(1)(2)", cannot be read.
			Select Case msLine.Chars(nPosRead)
				Case "("c, "{"c, "["c, ")"c, "}"c, "]"c
					System.Console.WriteLine("continuous bracket. (....), next {0}. can't recognized . > {1}", msLine.Chars(nPosRead), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nPosRead))
					Return False
			End Select
			Dim sSpaceTab As String = Nothing
			Dim nReadPos As Integer = nPosBracketNext
			' Only blanks may sit between the closing bracket and the next operator. Any other
			' character, such as the digit in "(2)3*4", is reported as garbage.
			While nReadPos <> nPosRead
				Select Case msLine.Chars(nReadPos)
					Case ControlChars.CrLf.Chars(0)
						If nReadPos + 1 < nPosRead Then
							If msLine.Chars(nReadPos) = ControlChars.CrLf.Chars(1) Then
								nReadPos += 2
								Continue While
							End If
						End If

					Case " "c, vbTab
						nReadPos += 1
						Continue While

				End Select

				Dim sErr As String = "unknown gabage ""{0}"" between brackets ""{1}"" To operator ""{2}"" . > {3}"
				System.Console.WriteLine(sErr, msLine.Substring(nPosBracketNext, nPosRead - 1 - nPosBracketNext + 1), msLine.Substring(stBracket1.nPosBracket2, stBracket1.nBracketLength), msLine.Chars(nPosRead), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(rngSkipEnd.nSta, rngSkipEnd.nEnd - rngSkipEnd.nSta + 1))
				Return False

			End While

		Else
			' operator is first, or  1st number and after operator, os 345 -6 etc
			If nPosRead - 1 < nPosParseSta Then
				System.Console.WriteLine("not found any number/variable after operator ""{0}"" . > {1}", msLine.Chars(nPosRead), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nPosRead))
				Return False
			End If

			' The left operand is everything before the first operator, for example "12" in
			' "12*3".
			n = GetSNum_FromNumberOrVar(nPosParseSta, nPosRead - 1, currentFunc, objNum1st)
			If n = False Then
				Return False
			End If
		End If


		' nWorkOperatorNext walks the operator chain, and objNum1st carries the running value
		' between steps.
		nPosOperator = nPosRead
		Dim nWorkOperatorNext As Integer = nPosOperator
		While True
			Select Case msLine.Chars(nWorkOperatorNext)
				Case "("c, "{"c, "["c, ")"c, "}"c, "]"c
					System.Console.WriteLine("continuous bracket. (....), next {0}. can't recognized . > {1}", msLine.Chars(nWorkOperatorNext), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nWorkOperatorNext))
					Return False

				' One step per "*", "/", "mod", "^" or "**": find where the right operand starts
				' (after the three letters of "mod" or the two characters of "**"), then find the
				' next operator, which bounds that operand.
				Case "*"c, "/"c, "m"c, "^"c
					Dim bMiddleNumEndLast As Boolean = False
					Dim rng2ndStaEndmid As New stRange(0, 0, msLine)

					n = GetPos_AfterOperator(currentFunc, nWorkOperatorNext, rngSkipEnd.nEnd, rng2ndStaEndmid.nSta)
					If n = False Then
						Return False
					End If

					nPosRead = msLine.IndexOfAny("(){}[]-+*/m^", rng2ndStaEndmid.nSta, nPosParseEnd - rng2ndStaEndmid.nSta + 1)
					' No further operator: the right operand runs to nPosParseEnd, and this is the
					' last step of the term.
					If nPosRead < 0 Then
						bMiddleNumEndLast = True
						rng2ndStaEndmid.nEnd = nPosParseEnd

					Else

						Dim cNext As Char = msLine.Chars(nPosRead)
						' The right operand is a bracket group or function call. It is evaluated,
						' applied to the running value, and the scan continues after it. A
						' following "+" or "-" ends the term there.
						If cNext = "("c Or cNext = "{"c Or cNext = "["c Then
							' Keeps the operand's start but stretches the end to nPosParseEnd so
							' SkipSpace2 trims all the remaining text. Because the range starts at
							' the operand and not at the bracket, a name in "2*f(3)" is read as a
							' function call.
							Dim rng2ndStaEndmidBracket As New stRange(rng2ndStaEndmid, msLine)
							rng2ndStaEndmidBracket.nEnd = nPosParseEnd
							Dim rngSkipEnd2nd As New stRange

							n = SkipSpace2(rng2ndStaEndmidBracket, rngSkipEnd2nd)
							If n = False Then
								System.Console.WriteLine("not found End bracket . > {0} ", clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nWorkOperatorNext, rng2ndStaEndmidBracket.nEnd - nWorkOperatorNext + 1))
								Return False
							End If

							Dim objNum2ndBracket As New clsStringNumber
							Dim stBracket2nd As New stBracketInfo
							Dim nNextPos As Integer
							n = ParseSingleTerm_CalcBracketOrFunction(nPosRead, rngSkipEnd2nd.nSta, rngSkipEnd2nd.nEnd, currentFunc, objNum2ndBracket, nNextPos, stBracket2nd)
							If n = False Then
								Return False
							End If
							n = Calc_A_Ope_Bv2(currentFunc, objNum1st, nWorkOperatorNext, objNum2ndBracket, objWorkResult)
							If n = False Then
								Return False
							End If

							' Looks for what follows the group; nothing more ends the term with
							' the stop position just after the group.
							nPosRead = msLine.IndexOfAny("(){}[]-+*/m^", nNextPos, nPosParseEnd - nNextPos + 1)
							If nPosRead < 0 Then
								objRet = objWorkResult
								nPosNextParse_out = nNextPos
								Return True
							End If

							cNext = msLine.Chars(nPosRead)
							Select Case msLine.Chars(nPosRead)
								Case "("c, ")"c, "{"c, "}"c, "["c, "]"c
									System.Console.WriteLine("continuous bracket. (....), next {0}. can't recognized . > {1}", msLine.Chars(nPosRead), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nPosRead))
									Return False

								Case "+"c, "-"c
									objRet = objWorkResult
									nPosNextParse_out = nNextPos
									Return True

								' Another multiplicative operator follows the group; the chain
								' continues from it with the updated value.
								Case Else
									rng2ndStaEndmid.nEnd = nPosRead - 1
									objNum1st = objWorkResult.Clone

							End Select

							nWorkOperatorNext = nPosRead
							Continue While

						ElseIf cNext = "+"c OrElse cNext = "-"c Then
							bMiddleNumEndLast = True
						ElseIf cNext = "*"c Then
						ElseIf cNext = "/"c OrElse cNext = "m"c OrElse cNext = "^"c Then
						Else
							' Only operators listed in the search set can appear here; any other
							' character is reported.
							System.Console.WriteLine("unrecognized oparator ""{0}"" after ""{1}"". > {2}", cNext, msLine.Chars(nWorkOperatorNext), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nWorkOperatorNext, nPosParseEnd - nWorkOperatorNext + 1))
							Return False

						End If
						' The right operand ends just before the next operator.
						rng2ndStaEndmid.nEnd = nPosRead - 1

					End If

					Dim rngSkipSta2nd As New stRange
					n = SkipSpace2(rng2ndStaEndmid, rngSkipSta2nd)
					If n = False Then
						System.Console.WriteLine("not found any number after operator {0}. > {1} ", msLine.Chars(nWorkOperatorNext), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nWorkOperatorNext, nPosParseEnd - nWorkOperatorNext + 1))
						Return False
					End If
					' The operand may be a literal, a parameter of currentFunc or a global
					' variable, each with optional "!" marks.
					n = GetSNum_FromNumberOrVar(rngSkipSta2nd.nSta, rngSkipSta2nd.nEnd, currentFunc, objNum)
					If n = False Then
						Return False
					End If

					n = Calc_A_Ope_Bv2(currentFunc, objNum1st, nWorkOperatorNext, objNum, objWorkResult)
					If n = False Then
						Return False
					End If

					' After the last step, nPosNextParse_out points at the "+" or "-" that stopped
					' the term, or just past the operand when the range ended.
					If bMiddleNumEndLast Then
						objRet = objWorkResult
						If nPosRead < 0 Then
							nPosNextParse_out = rng2ndStaEndmid.nEnd + 1
						Else
							nPosNextParse_out = nPosRead
						End If
						Return True
					End If

					objNum1st = objWorkResult.Clone
					' The next step starts from the operator that bounded this operand.
					nWorkOperatorNext = nPosRead
					Continue While

				' A "+" or "-" ends the term and is left for ParseMultiTerms to apply.
				Case "+"c, "-"c
					objRet = objNum1st
					nPosNextParse_out = nWorkOperatorNext
					Return True

				Case Else

			End Select

		End While

	End Function
	''' <summary>
	''' Evaluates the bracket at nPosBracket. If its tag starts exactly at nPosParseSta, the content
	''' is a nested expression. Otherwise the text from nPosParseSta up to the tag is a function
	''' name and the content holds the arguments. "!" marks after the closing tag apply a factorial.
	''' stBracketInfo returns the bracket layout, and nPosNextParse the index after everything
	''' consumed.
	''' </summary>
	Private Function ParseSingleTerm_CalcBracketOrFunction( _
							nPosBracket As Integer, nPosParseSta As Integer, nPosParseEnd As Integer, currentFunc As clsFunctionDef, _
							ByRef objRet As clsStringNumber, ByRef nPosNextParse As Integer, ByRef stBracketInfo As stBracketInfo) As Boolean

		stBracketInfo = New stBracketInfo
		stBracketInfo.Init()

		Dim n As Boolean
		n = GetEndBracketPos(currentFunc, nPosBracket, nPosParseSta, nPosParseEnd, stBracketInfo)
		If n = False Then
			Return False
		End If

		Dim nReadPosNext As Integer
		' The group starts the range, so it is a plain or numbered bracket group such as "(1+2)"
		' or "1_(1+2)_1".
		If stBracketInfo.nPosBracket1 = nPosParseSta Then
			Dim objNum2 As New clsStringNumber

			n = ParseMultiTerms(currentFunc, stBracketInfo.nPosContent, stBracketInfo.nPosContentEnd, objNum2, nReadPosNext)
			If n = False Then
				Return False
			End If
			objRet = objNum2

		Else
			Dim objFuncDef As New clsFunctionDef
			' With a plain bracket, a space or tab between name and bracket, as in "f (2)", is
			' refused. Numbered tags have their name trimmed below instead.
			If stBracketInfo.nBracketLength = 1 AndAlso msLine.IndexOfAny(" "c & ControlChars.Tab, nPosParseSta, stBracketInfo.nPosBracket1 - 1 - nPosParseSta + 1) >= 0 Then
				System.Console.WriteLine("function name ""{0}"", which is called now, has space "" "" or tab, it is not recommanded. > {1}", msLine.Substring(nPosParseSta, stBracketInfo.nPosBracket1 - 1 - nPosParseSta + 1), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nPosParseSta, nPosParseEnd - nPosParseSta + 1))
				Return False
			End If

			' The name is the text from the range start to just before the tag, for example "box"
			' in "box(1, 2, 3)".
			objFuncDef.msName = msLine.Substring(nPosParseSta, stBracketInfo.nPosBracket1 - 1 - nPosParseSta + 1)
			If stBracketInfo.nBracketLength > 1 Then
				objFuncDef.msName = objFuncDef.msName.Trim(CChar(" "))
			End If

			Dim rngArg As New stRange(stBracketInfo.nPosContent, stBracketInfo.nPosContentEnd, msLine)
			' Splits and counts the argument texts, so that the lookup below finds the definition
			' with that many arguments.
			GetArgsWhenReffer(currentFunc, rngArg, objFuncDef)
			' The registered signature is needed for its parameter names. Nothing means no
			' function with this name and argument count.
			Dim objRegisterdFuncDef As clsFunctionDef = mobjFuncList.ContainedKey(objFuncDef)
			If objRegisterdFuncDef Is Nothing Then
				System.Console.WriteLine("un resigtered funcion ""{0}"" or argument count is not match. . > {1}", objFuncDef.msName, clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(stBracketInfo.nPosContent, stBracketInfo.nPosContentEnd - stBracketInfo.nPosContent + 1))
				Return False
			End If

			' Arguments are evaluated in the caller's context, before the parameter names replace
			' the argument texts. Inside g(x), a call "f(x+1)" therefore uses g's x.
			n = ResolveArgs(currentFunc, objFuncDef)
			If n = False Then
				Return False
			End If

			' msArgs now holds parameter names paired by index with the evaluated values, which is
			' what GetValueFromArgs reads while the body runs.
			If objFuncDef.ArgCount > 0 Then
				For i1 As Integer = 0 To objFuncDef.msArgs.Length - 1
					objFuncDef.msArgs(i1) = objRegisterdFuncDef.msArgs(i1)
				Next
			End If

			' The body is evaluated in its own msLine buffer with objFuncDef as the current
			' function, so names in it resolve to parameters first and then to global variables.
			Dim sContent As String = mobjFuncList(objFuncDef).Content
			Dim objFuncResult As New clsStringNumber
			n = ParseMultiTerms_Buffer(objFuncDef, sContent, objFuncResult)

			If n = False Then
				Return False
			End If

			objRet = objFuncResult

		End If

		' Factorial marks: blanks may separate the closing bracket from the first "!", but further
		' "!" marks must follow directly.
		If stBracketInfo.nPosNextParse <= msLine.Length - 1 Then
			Dim rngSkipStaFact As New stRange(stBracketInfo.nPosNextParse, nPosParseEnd, msLine)
			Dim rngSkipEndFact As New stRange
			Dim nPosFactorialStart As Integer
			n = SkipSpace2(rngSkipStaFact, rngSkipEndFact)
			If n = False Then
				nPosFactorialStart = -1
			Else
				nPosFactorialStart = rngSkipEndFact.nSta

			End If

			If Not (nPosFactorialStart = -1) AndAlso nPosFactorialStart <= nPosParseEnd Then
				If msLine.Chars(nPosFactorialStart) = "!"c Then
					Dim nBangPos As Integer = nPosFactorialStart
					Dim nBangCount As Integer = 1

					' Counts consecutive "!" characters. For "(5)!!" the count is 2, and
					' GetFactorial returns 5*3*1 = 15.
					Do While True
						If nBangPos + 1 <= nPosParseEnd Then
							If nBangPos + 1 < msLine.Length Then
								If msLine.Chars(nBangPos + 1) = "!"c Then
									nBangPos += 1
									nBangCount += 1
									Continue Do

								End If
							End If
						End If

						Exit Do

					Loop

					' nPosNextParse moves past the last "!" so the caller does not read it as
					' stray text.
					objRet = GetFactorial(objRet, nBangCount)
					stBracketInfo.nPosNextParse = nBangPos + 1
				End If
			End If
		End If

		nPosNextParse = stBracketInfo.nPosNextParse
		Return True

	End Function
	''' <summary>
	''' Splits a definition's parameter list at every comma into trimmed names; " a , b,c " gives
	''' "a", "b" and "c". Each name gets an empty value slot. An empty or all-blank list gives a
	''' zero-argument function (msArgs Nothing). Names are not checked here; ParseFunctionCommand
	''' validates them when defining.
	''' </summary>
	Private Function GetArgsWhenRegister(rngArg As stRange, ByRef objFuncDef As clsFunctionDef) As Boolean
		Dim n As Boolean

		Dim rngSkipArgs As New stRange
		n = SkipSpace2(rngArg, rngSkipArgs)
		If n = False Then
			objFuncDef.msArgs = Nothing
			objFuncDef.mobjArgValues = Nothing
			Return True
		End If

		Dim nArgCount As Integer = 1
		Dim nPosSta As Integer = rngSkipArgs.nSta
		' The first pass counts commas to size the arrays: two commas mean three arguments. A -1
		' from IndexOf when no comma remains is below the range start and ends the count.
		Do
			nPosSta = msLine.IndexOf(",", nPosSta, rngSkipArgs.nEnd - nPosSta + 1)
			If nPosSta < rngSkipArgs.nSta Then
				Exit Do
			End If
			nArgCount += 1
			nPosSta += 1
		Loop While True

		objFuncDef.msArgs = New String(nArgCount - 1) {}
		objFuncDef.mobjArgValues = New clsStringNumber(nArgCount - 1) {}
		nPosSta = rngSkipArgs.nSta
		nArgCount = 0
		' The second pass cuts the pieces. The last one runs to the end of the range.
		Do
			Dim nPosComma As Integer = msLine.IndexOf(",", nPosSta, rngSkipArgs.nEnd - nPosSta + 1)
			Dim sArg As String
			If nPosComma < 0 Then
				sArg = msLine.Substring(nPosSta, rngSkipArgs.nEnd - nPosSta + 1)
			Else
				sArg = msLine.Substring(nPosSta, nPosComma - nPosSta)
			End If

			objFuncDef.msArgs(nArgCount) = sArg.Trim(CChar(" "))
			objFuncDef.mobjArgValues(nArgCount) = New clsStringNumber

			If nPosComma < 0 Then
				Exit Do
			End If
			nArgCount += 1
			nPosSta = nPosComma + 1
		Loop While True

		Return True

	End Function
	''' <summary>
	''' Splits the argument text of a call. ", " (comma and space) separates arguments. Without it,
	''' commas may be digit-group separators: "f(1,234)" is one argument "1,234" when a one-argument
	''' f is registered, and otherwise two arguments "1" and "234". With no comma at all, the whole
	''' text is one argument. Texts are only split here; ResolveArgs evaluates them.
	''' </summary>
	Private Function GetArgsWhenReffer(currentFunc As clsFunctionDef, rngArgs As stRange, ByRef objFuncDef As clsFunctionDef) As Boolean

		Dim nArgCount As Integer
		Dim nPosSta As Integer
		Dim n As Boolean

		Dim rngSkipArgs As New stRange
		n = SkipSpace2(rngArgs, rngSkipArgs)
		If n = False Then
			objFuncDef.msArgs = Nothing
			objFuncDef.mobjArgValues = Nothing
			Return True
		End If


		Dim nCommaSpace As Integer = msLine.IndexOf(", ", rngSkipArgs.nSta, rngSkipArgs.nEnd - rngSkipArgs.nSta + 1)

		If nCommaSpace < 0 Then
			' Call by [1234567]. May be number. puting comma is required to recognize number.
			nCommaSpace = msLine.IndexOf(",", rngSkipArgs.nSta, rngSkipArgs.nEnd - rngSkipArgs.nSta + 1)
			If nCommaSpace >= 0 Then
				' Call by [1,234,567]. Treated as 1 arg if a 1-arg function is registered.
				Dim objOneArgFuncDef As New clsFunctionDef
				objOneArgFuncDef.msName = objFuncDef.msName
				objOneArgFuncDef.msArgs = New String(0) {}
				objOneArgFuncDef.mobjArgValues = New clsStringNumber(0) {}
				objOneArgFuncDef.msArgs(0) = ""
				objOneArgFuncDef.mobjArgValues(0) = New clsStringNumber

				If Me.mobjFuncList.ContainsKey(objOneArgFuncDef) = True Then
					objFuncDef.msArgs = objOneArgFuncDef.msArgs
					objFuncDef.msArgs(0) = rngArgs.ToString.Trim(CChar(" "))
					objFuncDef.mobjArgValues = objOneArgFuncDef.mobjArgValues
					Return True
				End If
			Else
				' Call by [123456]. No comma at all, treated as 1 arg.
				objFuncDef.msArgs = New String(0) {}
				objFuncDef.msArgs(0) = rngArgs.ToString.Trim(CChar(" "))
				objFuncDef.mobjArgValues = New clsStringNumber(0) {}
				objFuncDef.mobjArgValues(0) = New clsStringNumber
				Return True
			End If
		End If

		' Counts ", " separators: "a, b, c" gives 3.
		nArgCount = 1
		nPosSta = rngArgs.nSta
		Do
			Dim nPosComma As Integer = msLine.IndexOf(", ", nPosSta, rngArgs.nEnd - nPosSta + 1)
			If nPosComma < 1 Then
				Exit Do
			End If
			nArgCount += 1
			nPosSta = nPosComma + 2
		Loop While True

		Dim comma() As Char
		' No ", " at all means plain commas separate the arguments. RemoveEmptyEntries drops empty
		' pieces, so "1,,2" yields two arguments.
		If nArgCount = 1 Then
			comma = {","c}
			objFuncDef.msArgs = rngArgs.ToString.Split(comma, System.StringSplitOptions.RemoveEmptyEntries)
			nArgCount = objFuncDef.msArgs.Length

			objFuncDef.mobjArgValues = New clsStringNumber(nArgCount - 1) {}
			For i1 As Integer = 0 To objFuncDef.mobjArgValues.Length - 1
				objFuncDef.mobjArgValues(i1) = New clsStringNumber
			Next
			Return True

		End If

		' Cuts the pieces at each ", " and trims spaces, in the same order in which they were
		' counted.
		objFuncDef.msArgs = New String(nArgCount - 1) {}
		objFuncDef.mobjArgValues = New clsStringNumber(nArgCount - 1) {}
		nPosSta = rngArgs.nSta
		nArgCount = 0
		Do
			Dim nPosComma As Integer = msLine.IndexOf(", ", nPosSta, rngArgs.nEnd - nPosSta)
			Dim sArg As String
			If nPosComma < 0 Then
				sArg = msLine.Substring(nPosSta, rngArgs.nEnd - nPosSta + 1)
			Else
				sArg = msLine.Substring(nPosSta, nPosComma - nPosSta)
			End If

			objFuncDef.msArgs(nArgCount) = sArg.Trim(CChar(" "))
			objFuncDef.mobjArgValues(nArgCount) = New clsStringNumber

			If nPosComma < 1 Then
				Exit Do
			End If
			nArgCount += 1
			nPosSta = nPosComma + 2
		Loop While True

		Return True

	End Function
	''' <summary>
	''' Evaluates each argument text through ParseMultiTerms_Buffer in the caller's function
	''' context, filling mobjArgValues in order. The first failing argument stops the call. A
	''' zero-argument call has nothing to evaluate.
	''' </summary>
	Private Function ResolveArgs(currentFunc As clsFunctionDef, objFuncDef As clsFunctionDef) As Boolean
		If objFuncDef.msArgs Is Nothing Then
			Return True
		End If
		Dim n As Boolean
		For i1 As Integer = 0 To objFuncDef.msArgs.Length - 1
			objFuncDef.mobjArgValues(i1) = New clsStringNumber()
			n = ParseMultiTerms_Buffer(currentFunc, objFuncDef.msArgs(i1), objFuncDef.mobjArgValues(i1))
			If n = False Then
				Return False
			End If
		Next
		Return True
	End Function

	Private Function ParseA_Ope_B2(ByRef strParseData As String, nParseSta As Integer, nParseEnd As Integer, ByRef objRet As clsStringNumber) As Boolean
		Dim i1, n As Integer
		Dim b As Boolean

		If nParseEnd < 0 Or nParseEnd < nParseSta Then
			nParseEnd = msLine.Length - 1
		End If

		'---------------------------------------------------------------------
		n = nParseSta
		Do

			i1 = msLine.IndexOfAny("-+*/m(){}[] ", n)
			If i1 < 0 Then
				objRet = New clsStringNumber
				b = objRet.SetStringNum2(strParseData.Substring(nParseSta, nParseEnd - nParseSta + 1))
				Return b
			ElseIf msLine.Chars(i1) = " "c Then ' skip space
				n = i1 + 1
			ElseIf i1 = 0 And msLine.Chars(0) = "-"c Then
				n = i1 + 1
			Else
				Select Case msLine.Chars(i1)
					Case "+"c
					Case "-"c
					Case ","c
				End Select
			End If
		Loop

	End Function

	''' <summary>
	''' Prints variables, functions or both, chosen by the first letter of the second word: "a" for
	''' both, "v" for variables, "f" for functions. Values follow msResultFormat when it is set.
	''' Functions print as name, parameter list and body text.
	''' </summary>
	Private Sub ExecuteFuncOrVariableListCommand()
		Dim sLineLo As String = msLine.ToLower()

		Dim n As Boolean
		' A split limit of 2 keeps anything after the second word attached to it, so "list all
		' extra" still gives two words.
		Dim sWords() As String = sLineLo.Trim(CChar(" ")).Split(New Char() {" "c, ControlChars.Tab}, 2, System.StringSplitOptions.RemoveEmptyEntries)
		If sWords.Length <> 2 Then
			Return
		End If

		If sWords(1).StartsWith("a") Or sWords(1).StartsWith("v") Then
			System.Console.WriteLine("constant variable list:")
			Dim lstSKey As List(Of String) = Nothing
			Dim lstValues As List(Of clsConstVarDef.clsSNumWithSavedValue) = Nothing
			n = mobjConstVarList.GetAllKeysAndValues(lstSKey, lstValues)
			' A Nothing key list is treated as an empty table.
			If lstSKey Is Nothing Then
				System.Console.WriteLine("   no definition.")
			Else
				Dim objConstDef As clsConstVarDef.clsSNumWithSavedValue
				Dim sNum As String
				For i1 As Integer = 0 To lstSKey.Count - 1
					objConstDef = lstValues(i1)
					If msResultFormat Is Nothing Or msResultFormat = "" Then
						sNum = objConstDef.SNum.ToString
					Else
						sNum = objConstDef.SNum.ToString(msResultFormat)
					End If
					System.Console.WriteLine("   {0} = {1}", lstSKey(i1), sNum)
				Next
			End If
		End If

		If sWords(1).StartsWith("a") Or sWords(1).StartsWith("f") Then
			System.Console.WriteLine("function definition list:")
			Dim lstkeySource As List(Of clsFunctionDef) = Nothing
			Dim lstValues As List(Of clsFunctionDef.clsContentWithSavedValue) = Nothing
			n = mobjFuncList.GetAllKeysAndValues(lstkeySource, lstValues)
			If lstkeySource Is Nothing Then
				System.Console.WriteLine("   no definition.")
			Else
				Dim sRet As String
				For i1 As Integer = 0 To lstkeySource.Count - 1
					' Produces lines such as "   box( x, y ) = x*y" or "   pi() = 314".
					sRet = "   " & lstkeySource(i1).msName & "("
					If lstkeySource(i1).msArgs IsNot Nothing Then
						sRet &= " "
						Dim nmax As Integer = lstkeySource(i1).msArgs.Length - 1
						For n2 As Integer = 0 To nmax
							sRet &= lstkeySource(i1).msArgs(n2)
							If n2 < nmax Then
								sRet &= ", "
							Else
								sRet &= " ) = "
							End If
						Next
					Else
						sRet &= ") = "
					End If
					sRet &= lstValues(i1).Content
					System.Console.WriteLine(sRet)
				Next
			End If
		End If

	End Sub
	''' <summary>
	''' Handles any line containing "=". The text before the first "=" is the name. A bracket in the
	''' name makes it a function definition for ParseFunctionCommand. Otherwise a variable is
	''' registered, updated, or removed when nothing follows "=". It returns False only when there
	''' is no "=", letting Main2 evaluate the line; every other outcome, errors included, returns
	''' True.
	''' </summary>
	Private Function ParseFuncOrVariableCommand() As Boolean
		Dim n As Boolean

		' Only the first "=" splits the line; any later "=" belongs to the value text.
		Dim nPosEqual As Integer = msLine.IndexOf("=")
		If nPosEqual < 0 Then
			Return False
		End If
		Dim nPosOpeEqual As Integer = nPosEqual
		If nPosEqual = 0 Then
			System.Console.WriteLine("canoot resigter no name variable or function . > {0} ", msLine)
			Return True
		End If

		Dim objConstVar As clsConstVarDef.clsSNumWithSavedValue
		Dim rngName As stRange
		Dim rngNameTrim As stRange

		Dim sTmp As String
		Dim sConstVarName As String
		Dim sOldValue As String
		Dim sNewValue As String

		Dim nPosNextParse As Integer
		Dim objOldConstVar As clsConstVarDef.clsSNumWithSavedValue
		Dim rngValue As stRange
		Dim rngLine As stRange

		' The name range covers everything before "="; SkipSpace2 trims it and fails when it holds
		' only blanks.
		rngName = New stRange(0, nPosEqual - 1, msLine)
		rngNameTrim = Nothing
		n = SkipSpace2(rngName, rngNameTrim)
		If n = False Then
			System.Console.WriteLine("Cant use 0-size variable name. ", msLine.Substring(nPosEqual))
			Return True
		End If
		sConstVarName = rngNameTrim.ToString
		' An operator character in the name is refused, while an opening bracket marks a function
		' definition such as "f(x) = x*2".
		nPosOpeEqual = msLine.IndexOfAny("(){}[]-+*/m^!", rngNameTrim.nSta, rngNameTrim.Length)
		If nPosOpeEqual >= 0 Then
			If msLine.Chars(nPosOpeEqual) <> "("c AndAlso msLine.Chars(nPosOpeEqual) <> "{"c AndAlso msLine.Chars(nPosOpeEqual) <> "["c Then
				System.Console.WriteLine("Cant use operator ""-+*/m^!"" Or bracket ""{{}}[]"" In func/varriable name. > {0} ", msLine.Substring(nPosOpeEqual))
				Return True
			End If

			n = ParseFunctionCommand(rngNameTrim, nPosEqual, nPosOpeEqual)
			Return True
		End If

		rngLine = New stRange(0, Me.msLine.Length - 1, msLine)
		Dim rngLineTrim As New stRange
		n = SkipSpace2(rngLine, rngLineTrim)

		Dim bUnregister As Boolean = False
		' An "=" at or after the last non-blank character means nothing follows it: "a =" removes
		' a.
		If nPosEqual >= rngLineTrim.nEnd Then
			bUnregister = True
		Else
			rngValue = New stRange(nPosEqual + 1, Me.msLine.Length - 1, msLine)
			Dim rngSkipTmp As New stRange
			n = SkipSpace2(rngValue, rngSkipTmp)
			If n = False Then
				bUnregister = True
			End If
		End If

		If bUnregister Then
			objConstVar = mobjConstVarList.Item(sConstVarName)
			If objConstVar Is Nothing Then
				System.Console.WriteLine("Constant variable ""{0}"" is Not resigered. ", sConstVarName)
				Return True
			End If
			' The old value is printed in the current display format before the entry is removed.
			If msResultFormat = "" Then
				sTmp = objConstVar.SNum.ToString
			Else
				sTmp = objConstVar.SNum.ToString(msResultFormat)
			End If
			mobjConstVarList.Remove(sConstVarName)
			System.Console.WriteLine("Constant variable ""{0}"" Is UN-resigered. value was {1}. ", sConstVarName, sTmp)
			Return True

		Else
			objConstVar = New clsConstVarDef.clsSNumWithSavedValue

			objConstVar.SNum = New clsStringNumber

			' The right side is evaluated once, now. The variable stores a number, not the
			' expression, so later changes to other variables do not change it.
			n = Me.ParseMultiTerms(Nothing, rngValue.nSta, rngValue.nEnd, objConstVar.SNum, nPosNextParse)
			If n = False Then
				System.Console.WriteLine("""{0}"" is not registered.", sConstVarName)
				Return True
			End If

			If msResultFormat = "" Then
				sNewValue = objConstVar.SNum.ToString
			Else
				sNewValue = objConstVar.SNum.ToString(msResultFormat)
			End If
		End If

		' On update, an unchanged value keeps the old SavedValue so that saving writes back the
		' original ini text. A changed value clears it so the new number is written.
		If mobjConstVarList.ContainsKey(sConstVarName) Then
			objOldConstVar = mobjConstVarList.Item(sConstVarName)
			If msResultFormat = "" Then
				sOldValue = objOldConstVar.SNum.ToString
			Else
				sOldValue = objOldConstVar.SNum.ToString(msResultFormat)
			End If

			If objConstVar.SNum <> objOldConstVar.SNum Then
				objConstVar.SavedValue = Nothing
			Else
				objConstVar.SavedValue = objOldConstVar.SavedValue
			End If
			mobjConstVarList.Item(sConstVarName) = objConstVar
			System.Console.WriteLine("Constant variable ""{0}"" Is updated to new value. value is from {1} to {2}.", sConstVarName, sOldValue, sNewValue)
		Else
			mobjConstVarList.Add(sConstVarName, objConstVar)
			System.Console.WriteLine("Constant variable ""{0}"" is registered. value is {1}. ", sConstVarName, sNewValue)
		End If

		Return True

	End Function
	''' <summary>
	''' Defines, updates or removes a function from a "name(params) = body" line. The text after "="
	''' is stored unevaluated, and an empty body removes the definition with the same name and
	''' argument count. When defining, parameter names must be identifiers and distinct. The
	''' function returns False only when the brackets cannot be matched.
	''' </summary>
	Private Function ParseFunctionCommand(rngFuncDefNameTrim As stRange, nPosEqual As Integer, nPosBracketStaInNameStr As Integer) As Boolean
		Dim n As Boolean

		Dim bIsFunctionErase As Boolean = False

		Dim nPosBracket1 As Integer

		Dim objOldContent As clsFunctionDef.clsContentWithSavedValue
		Dim objFuncDef As clsFunctionDef
		Dim objNewContent As clsFunctionDef.clsContentWithSavedValue

		' Everything after "=" is the body. A range past the end of the line, or one holding only
		' blanks, means removal.
		Dim rngEqual As New stRange(nPosEqual + 1, Me.msLine.Length - 1, msLine)
		Dim rngResult As New stRange
		If rngEqual.nSta > rngEqual.nEnd Then
			bIsFunctionErase = True

		Else
			n = SkipSpace2(rngEqual, rngResult)
			If n = False Then
				bIsFunctionErase = True
			End If
		End If

		Dim rngName As stRange
		Dim rngNameTrim As stRange
		Dim sFuncBody As String
		Dim stBracket1 As New stBracketInfo
		stBracket1.Init()
		' Lets the numbered-bracket name search accept a name that is not registered yet.
		If bIsFunctionErase = False Then
			stBracket1.bFuncRegister = True
		End If

		nPosBracket1 = nPosBracketStaInNameStr
		' Matching stays inside the trimmed name text, so the parameter list must close before
		' "=".
		n = GetEndBracketPos(Nothing, nPosBracket1, rngFuncDefNameTrim.nSta, rngFuncDefNameTrim.nEnd, stBracket1)
		If n = False Then
			Return False
		End If

		' The name runs from the start of the trimmed text to just before the opening bracket and
		' is then trimmed again.
		rngName = New stRange(rngFuncDefNameTrim.nSta, nPosBracket1 - 1, msLine)

		rngNameTrim = New stRange
		n = SkipSpace2(rngName, rngNameTrim)

		objFuncDef = New clsFunctionDef()
		objFuncDef.msName = rngNameTrim.ToString()

		Dim rngArgs As New stRange(stBracket1.nPosContent, stBracket1.nPosContentEnd, msLine)
		GetArgsWhenRegister(rngArgs, objFuncDef)

		' Names are checked only when defining. Removal needs only the argument count, because
		' matching ignores parameter names.
		If objFuncDef.msArgs Is Nothing = False Then
			If bIsFunctionErase = False Then
				For ifpos As Integer = 0 To objFuncDef.msArgs.Length - 1
					If clsFunctionDef.IsVarOrFuncNameLetters(objFuncDef.msArgs(ifpos)) = False Then
						' If variable or function name error....
						System.Console.WriteLine("bad argument variable name ""{0}"" in function ""{1}""(). only ""_"",""a-z"",""A-Z"",""0-9""( number in top is NG). > {2} ", objFuncDef.msArgs(ifpos), objFuncDef.msName, rngFuncDefNameTrim.ToString)

						Return True
					End If

					' Pairwise comparison: each name is checked against every later one, so "f(a,
					' b, a)" is refused at the first "a".
					If objFuncDef.msArgs.Length >= 2 Then
						If ifpos < objFuncDef.msArgs.Length - 1 Then
							For jfpos As Integer = ifpos + 1 To objFuncDef.msArgs.Length - 1
								If objFuncDef.msArgs(ifpos) = objFuncDef.msArgs(jfpos) Then
									System.Console.WriteLine("bad argument argument variable name,  arg{0}""{1}"" is same arg{2} . ", ifpos, objFuncDef.msArgs(ifpos), jfpos)
									Return True
								End If
							Next
						End If
					End If
				Next
			End If
		End If

		Dim sArgExpression As String = objFuncDef.GetFuncArgExpression
		' Looked up by signature, so the same name with the same argument count finds the existing
		' entry whatever its parameter names are.
		objOldContent = mobjFuncList(objFuncDef)
		If bIsFunctionErase = True Then
			If objOldContent Is Nothing Then
				System.Console.WriteLine("function ""{0}{1}"" is not un-registered because it is not registerd. ( argument count NG?) > . ", objFuncDef.msName, sArgExpression)
				Return True
			Else
				mobjFuncList.Remove(objFuncDef)
				System.Console.WriteLine("function ""{0}{1}"" is un-registered. Old Value was ""{2}"" . ", objFuncDef.msName, sArgExpression, objOldContent.Content)
				Return True
			End If
		End If

		'---------------------------------------------
		sFuncBody = rngEqual.ToString
		' The stored body is the raw text after "=", leading blanks included. SavedValue is
		' cleared so that saving writes this body.
		objNewContent = New clsFunctionDef.clsContentWithSavedValue
		objNewContent.Content = sFuncBody
		objNewContent.SavedValue = Nothing

		If objOldContent Is Nothing = False Then
			mobjFuncList(objFuncDef) = objNewContent
			System.Console.WriteLine("function ""{0}{1}"" is update-registered. old value was ""{2}"". new value is ""{3}"" . ", objFuncDef.msName, sArgExpression, objOldContent.Content, mobjFuncList.Item(objFuncDef).Content)

		Else
			mobjFuncList.Add(objFuncDef, objNewContent)
			System.Console.WriteLine("function ""{0}"" is registered . > {0}{1} = ""{2}"" .", objFuncDef.msName, sArgExpression, mobjFuncList.Item(objFuncDef).Content)
		End If

		Return True

	End Function
	''' <summary>
	''' Turns msLine from nPosValueSta to nPosValueEnd into a number. Blanks are trimmed and
	''' trailing "!" marks counted and stripped. A name is looked up among currentFunc's parameters,
	''' then among global variables, and anything else is parsed as a literal. Any factorial applies
	''' to the value found: "n!!" with parameter n = 6 gives 6*4*2 = 48.
	''' </summary>
	Private Function GetSNum_FromNumberOrVar(nPosValueSta As Integer, nPosValueEnd As Integer, currentFunc As clsFunctionDef, ByRef objResult As clsStringNumber) As Boolean

		Dim n As Boolean
		Dim cOpe As Char
		Dim nBangCount As Integer

		Dim rngNum As New stRange(nPosValueSta, nPosValueEnd, msLine)
		nBangCount = 0
		If rngNum.nEnd < rngNum.nSta Then
			System.Console.WriteLine("Program Error! not found any number/var/func in {0} ""{1}"" from posFrom:{2} to posTo:{3}. posTo > posFrom.", clsFunctionDef.GetFuncName(currentFunc), msLine, rngNum.nSta, rngNum.nEnd)
			Return False
		End If

		' Pulls an end index outside msLine back to its last character.
		If rngNum.nEnd < 0 Or rngNum.nEnd >= msLine.Length Then
			rngNum.nEnd = msLine.Length - 1
		End If

		Dim rngSkipStaNum As New stRange
		n = SkipSpace2(rngNum, rngSkipStaNum)
		If n = False Then
			System.Console.WriteLine("not found any number or variable/function name . > {0} ", clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(rngSkipStaNum.nSta))
			Return False
		End If

		' Strips "!" from the right and counts them; "5!!!" leaves "5" and a count of 3. Text made
		' only of "!" has no number.
		If msLine.Chars(rngSkipStaNum.nEnd) = "!"c Then
			Do
				rngSkipStaNum.nEnd -= 1
				nBangCount += 1
				If rngSkipStaNum.nEnd < rngSkipStaNum.nSta OrElse rngSkipStaNum.nEnd < 0 Then
					System.Console.WriteLine("not found any number before ""!"" . > {0} ", clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(rngSkipStaNum.nSta))
					Return False
				End If

			Loop While msLine.Chars(rngSkipStaNum.nEnd) = "!"c

		End If

		cOpe = msLine.Chars(rngSkipStaNum.nSta)
		Dim sNamecheck As String
		Dim objArgValue As clsStringNumber
		Dim objConstVar As clsConstVarDef.clsSNumWithSavedValue
		' A name must start with a letter or "_". If neither a parameter nor a variable matches,
		' the text is still tried as a literal below.
		If clsFunctionDef.IsFuncNameLetter(cOpe, 0) Then
			sNamecheck = msLine.Substring(rngSkipStaNum.nSta, rngSkipStaNum.Length)
			If currentFunc Is Nothing = False Then
				objArgValue = currentFunc.GetValueFromArgs(sNamecheck)
				If objArgValue Is Nothing = False Then
					objResult = objArgValue.Clone
					If nBangCount > 0 Then
						objResult = GetFactorial(objResult, nBangCount)
					End If
					Return True
				End If
			End If
			' The table's default Item yields Nothing for an unknown name, which moves on to
			' literal parsing.
			objConstVar = Me.mobjConstVarList(sNamecheck)
			If objConstVar Is Nothing = False Then
				objResult = objConstVar.SNum.Clone
				If nBangCount > 0 Then
					objResult = GetFactorial(objResult, nBangCount)
				End If
				Return True
			End If
		End If

		Dim sNum As String
		sNum = rngSkipStaNum.ToString
		' Parsing the literal is left to clsStringNumber.SetStringNum2; a False result is reported
		' as an unrecognized number.
		n = objResult.SetStringNum2(sNum)
		If n = False Then
			System.Console.WriteLine("Unrecognized number. > {0}", clsFunctionDef.GetFuncName(currentFunc) & sNum)
			Return False
		End If
		If nBangCount > 0 Then
			objResult = GetFactorial(objResult, nBangCount)
		End If
		Return True
	End Function

	''' <summary>
	''' Finds the closing bracket for the one at nBracketSta within nParseSta..nParseEnd and fills
	''' stBracketInfo. A "_" directly before or after the bracket marks a numbered bracket, handled
	''' by GetEndBracketPosWithNum. Plain brackets nest across all three kinds, and the one that
	''' closes the group must match its kind: "(a[b])" closes at index 5, while "(a]" is an error.
	''' </summary>
	Private Function GetEndBracketPos(currentFunc As clsFunctionDef, nBracketSta As Integer, _
										nParseSta As Integer, nParseEnd As Integer, ByRef stBracketInfo As stBracketInfo) As Boolean
		stBracketInfo.nPosBracket1 = nBracketSta

		Dim sBracketPair As String = Nothing
		Dim nBracketEndPos As Integer
		Dim nPos As Integer
		'-------------------------------------------------------------------------------------------------
		Dim bIsNumBraket As Boolean = False
		' The character before the bracket counts only when it lies inside the parse range.
		If nBracketSta > nParseSta Then
			If msLine(nBracketSta - 1) = "_"c Then
				bIsNumBraket = True
			End If
		End If
		If nBracketSta < msLine.Length - 1 Then
			If msLine(nBracketSta + 1) = "_"c Then
				bIsNumBraket = True
			End If
		End If

		'-------------------------------------------------------------------------------------------------
		If bIsNumBraket Then
			Return GetEndBracketPosWithNum(currentFunc, nBracketSta, nParseSta, nParseEnd, stBracketInfo)
		End If

		' //-----------------------------------------------------------------------------------------------
		sBracketPair = Nothing
		Select Case msLine(nBracketSta)
			Case "("c
				sBracketPair = "()"
			Case "{"c
				sBracketPair = "{}"
			Case "["c
				sBracketPair = "[]"
			Case Else
				System.Console.WriteLine("un-paired bracket : {0}. ", clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nBracketSta, nParseEnd - nBracketSta + 1))
				Return False
		End Select
		nBracketEndPos = nBracketSta + 1
		Dim nNestCount As Integer = 0

		Do
			' Searches only up to nParseEnd, so a closing bracket beyond the range is reported as
			' missing.
			nPos = msLine.IndexOfAny("(){}[]", nBracketEndPos, nParseEnd - nBracketEndPos + 1)
			If nPos < 0 Then
				System.Console.WriteLine("not found bracket ""{0}"": > {1}. ", sBracketPair.Chars(1), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nBracketSta, nParseEnd - nBracketSta + 1))
				Return False
			End If
			If msLine.Chars(nPos) = "("c Or msLine.Chars(nPos) = "{"c Or msLine.Chars(nPos) = "["c Then
				nNestCount += 1
			Else
				nNestCount -= 1
			End If

			If nNestCount < 0 Then
				If msLine.Chars(nPos) <> sBracketPair.Chars(1) Then
					System.Console.WriteLine("un matched bracket From ""{0}"" vs To ""{1}"": > {2}. ", sBracketPair.Chars(0), msLine.Chars(nPos), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nBracketSta, nParseEnd - nBracketSta + 1))
					Return False

				End If
				nBracketEndPos = nPos
				Exit Do
			End If
			nBracketEndPos = nPos + 1
		Loop While True

		' A plain bracket has a tag length of 1. The content lies strictly between the two
		' brackets, and parsing resumes right after the closing one.
		stBracketInfo.nPosContent = nBracketSta + 1
		stBracketInfo.nPosContentEnd = nBracketEndPos - 1
		stBracketInfo.nPosBracket2 = nBracketEndPos
		stBracketInfo.nBracketLength = 1
		stBracketInfo.nPosNextParse = nBracketEndPos + 1

		Return True

	End Function
	''' <summary>
	''' Handles numbered brackets. The opening tag is digits, "_" and a bracket ("12_(") or a
	''' bracket, "_" and digits ("(_12"), and the closing tag is "12_)" or ")_12". It finds the tag,
	''' derives both accepted closing tags from its number, finds the closing bracket by depth
	''' count, and checks that the characters around it form one of those tags.
	''' </summary>
	Private Function GetEndBracketPosWithNum(currentFunc As clsFunctionDef, nBracketSta As Integer, _
																	 nParseSta As Integer, nParseEnd As Integer, ByRef stBracketInfo As stBracketInfo) As Boolean
		Dim b As Boolean
		Dim bIsNumBraket As Boolean = False

		Dim cEndBracket As Char
		Dim nPosTagLast As Integer
		Dim nPosTagTop As Integer
		Dim n, nPosNameEnd, nPosFound As Integer

		If nBracketSta <= 0 Then
		Else
			' Leading form "<digits>_(": the last digit sits two characters before the bracket.
			If msLine(nBracketSta - 1) = "_"c Then
				nPosTagTop = nBracketSta - 2
				nPosTagLast = nPosTagTop
				If nPosTagTop < 0 Then
					System.Console.WriteLine("Top bracket _{0} is numbered-bracket, but has no number . > {1} ", msLine.Chars(nBracketSta), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nBracketSta, nParseEnd - nBracketSta + 1))
					Return False
				End If
				If Char.IsDigit(msLine.Chars(nPosTagTop)) = False Then
					System.Console.WriteLine("numbered bracket has no number . > {0} ", clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nBracketSta, nParseEnd - nBracketSta + 1))
					Return False
				End If
				bIsNumBraket = True
				' Extends the tag start leftwards over further digits, so for "x+12_(" the tag
				' starts at the "1".
				For n = nPosTagTop - 1 To 0 Step -1
					If Char.IsDigit(msLine.Chars(n)) = False Then
						Exit For
					End If
					nPosTagTop = n
				Next

			End If

			' Digits ending a function name are ambiguous: in "f12_(" the digits could belong to
			' the name or the tag. Starting with the longest name, the loop shortens the name
			' until it is registered under any argument count (or, when defining, any name) and
			' one derived closing tag appears later. If no split fits, the tag keeps all its
			' digits.
			If bIsNumBraket Then

				Dim objFuncDefCheck As New clsFunctionDef
				Dim sTmp As String
				Dim sEndBracketsIn() As String
				nPosNameEnd = nBracketSta - 3
				If nPosNameEnd >= 0 Then
					clsFunctionDef.ArgMatchOff = True
					Do
						If nPosNameEnd < nPosTagTop OrElse nPosNameEnd = nParseSta Then
							Exit Do
						End If

						b = False
						If stBracketInfo.bFuncRegister = False Then
							sTmp = msLine.Substring(nParseSta, nPosNameEnd - nParseSta + 1)
							objFuncDefCheck.msName = sTmp.Trim(CChar(" "))
							If mobjFuncList.ContainsKey(objFuncDefCheck) Then
								b = True
							End If
						Else

							b = True
						End If

						If b = True Then
							sTmp = msLine.Substring(nPosNameEnd + 1, nPosTagLast - nPosNameEnd)

							sEndBracketsIn = Nothing
							GetEndBracketPosWithNum_GetNumberedEndBrackets(sTmp, nBracketSta, sEndBracketsIn)

							nPosFound = msLine.IndexOf(sEndBracketsIn(0), nBracketSta + 1, nParseEnd - nBracketSta - 1 + 1)
							If nPosFound >= 0 Then
								nPosTagTop = nPosNameEnd + 1
								Exit Do
							End If

							nPosFound = msLine.IndexOf(sEndBracketsIn(1), nBracketSta + 1, nParseEnd - nBracketSta - 1 + 1)
							If nPosFound >= 0 Then
								nPosTagTop = nPosNameEnd + 1
								Exit Do
							End If
						End If

						nPosNameEnd -= 1
					Loop Until nPosNameEnd < 0 Or nPosNameEnd < nParseSta
					clsFunctionDef.ArgMatchOff = False
				End If

				' The opening tag starts at the first digit, so the tag length below covers
				' digits, "_" and bracket.
				stBracketInfo.nPosBracket1 = nPosTagTop
				' The tag length covers the digits, "_" and the bracket. For "12_(" with "(" at
				' index 5, nPosTagTop is 2 and the length is 5 - 2 + 1 = 4.
				stBracketInfo.nBracketLength = nBracketSta - nPosTagTop + 1
			End If
		End If

		If bIsNumBraket Then
		Else
			' Trailing form "(_<digits>": digits start two characters after the bracket and extend
			' rightwards.
			nPosTagTop = nBracketSta + 2
			nPosTagLast = nPosTagTop
			If nPosTagLast >= msLine.Length Then
				System.Console.WriteLine("last bracket ""{0}_"" is numbered bracket, but has no number . > {1} ", msLine.Chars(nBracketSta), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nBracketSta, nParseEnd - nBracketSta + 1))
				Return False

			End If
			If Char.IsDigit(msLine.Chars(nPosTagLast)) = False Then
				System.Console.WriteLine("numbered bracket has no number . > {0} ", clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nBracketSta, nParseEnd - nBracketSta + 1))
				Return False
			End If

			For n = nPosTagLast + 1 To msLine.Length - 1
				If Char.IsDigit(msLine.Chars(n)) = False Then
					Exit For
				End If
				nPosTagLast = n
			Next

			stBracketInfo.nPosBracket1 = nBracketSta
			' For "(_12" with the bracket at index 0, the length is 3 - 0 + 1 = 4.
			stBracketInfo.nBracketLength = nPosTagLast - nBracketSta + 1
		End If

		' Content starts right after the opening tag.
		stBracketInfo.nPosContent = stBracketInfo.nPosBracket1 + stBracketInfo.nBracketLength

		Dim sTag As String = msLine.Substring(nPosTagTop, nPosTagLast - nPosTagTop + 1)

		Dim sEndBrackets() As String = Nothing
		' For tag "12" and "(", the two accepted closing tags are "12_)" and ")_12".
		GetEndBracketPosWithNum_GetNumberedEndBrackets(sTag, nBracketSta, sEndBrackets)

		'-------------------------------------------------------------------------------------------------

		Dim nPosFrom As Integer = stBracketInfo.nPosContent
		Dim nNestCount As Integer = 0
		Dim nPosBracket As Integer

		cEndBracket = GetEndBracketPosWithNum_GetEndBracketSymbol(nBracketSta)
		Do

			' The same depth count as for plain brackets: inner groups balance out, and the first
			' unmatched closer must be of the tag's kind.
			nPosBracket = msLine.IndexOfAny("(){}[]", nPosFrom, nParseEnd - nPosFrom + 1)
			If nPosBracket < 0 Then
				System.Console.WriteLine("not found bracket ""{0}"" after ""{1}"" start-bracket. : > {2}. ", cEndBracket, msLine(nBracketSta), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nBracketSta, nParseEnd - nBracketSta + 1))
				Return False
			End If

			If msLine.Chars(nPosBracket) <> cEndBracket AndAlso (msLine.Chars(nPosBracket) = "("c OrElse msLine.Chars(nPosBracket) = "{"c OrElse msLine.Chars(nPosBracket) = "["c) Then
				nNestCount += 1
			Else
				nNestCount -= 1
			End If

			If nNestCount < 0 Then
				If msLine.Chars(nPosBracket) <> cEndBracket Then
					System.Console.WriteLine("un matched bracket From ""{0}"" vs To ""{1}"": > {2}. ", cEndBracket, msLine.Chars(nPosBracket), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nBracketSta, nParseEnd - nBracketSta + 1))
					Return False
				End If

				nPosFrom = nPosBracket
				Exit Do
			End If
			nPosFrom = nPosBracket + 1
		Loop While True

		b = False
		Dim sNumCheck As String
		' A closer too close to the end of the line to start a ")_12" tag can only be the end of a
		' "12_)" tag.
		If nPosFrom + stBracketInfo.nBracketLength - 1 > msLine.Length - 1 Then
			sNumCheck = msLine.Substring(nPosFrom - stBracketInfo.nBracketLength + 1, stBracketInfo.nBracketLength)
			If sNumCheck <> sEndBrackets(0) Then
				System.Console.WriteLine("not found numbered-end-bracket ""{0}"". > {1}. ", sEndBrackets(0), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nPosFrom - stBracketInfo.nBracketLength + 1))
				Return False
			End If
			stBracketInfo.nPosBracket2 = nPosFrom - stBracketInfo.nBracketLength + 1
			stBracketInfo.nPosContentEnd = stBracketInfo.nPosBracket2 - 1
			stBracketInfo.nPosNextParse = nPosFrom + stBracketInfo.nBracketLength

			Return True

		End If

		sNumCheck = msLine.Substring(nPosFrom, stBracketInfo.nBracketLength)
		' A ")_12" closing starts at the bracket, so parsing resumes after the whole tag. A "12_)"
		' closing ends at the bracket, so parsing resumes at nPosFrom + 1.
		If sNumCheck = sEndBrackets(1) Then
			stBracketInfo.nPosBracket2 = nPosFrom
			stBracketInfo.nPosContentEnd = stBracketInfo.nPosBracket2 - 1
			stBracketInfo.nPosNextParse = nPosFrom + stBracketInfo.nBracketLength
		Else
			' The "12_)" form needs room for the digits and "_" before the bracket.
			If nPosFrom - stBracketInfo.nBracketLength + 1 < 0 Then
				System.Console.WriteLine("not found numbered-end-bracket ""{0}"". > {1}. ", sEndBrackets(0), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nPosFrom - stBracketInfo.nBracketLength + 1))
				Return False
			End If
			sNumCheck = msLine.Substring(nPosFrom - stBracketInfo.nBracketLength + 1, stBracketInfo.nBracketLength)

			If sNumCheck <> sEndBrackets(0) Then
				System.Console.WriteLine("not found numbered-end-bracket ""{0}"". > {1}. ", sEndBrackets(0), clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nPosFrom - stBracketInfo.nBracketLength + 1))
				Return False
			End If
			stBracketInfo.nPosBracket2 = nPosFrom - stBracketInfo.nBracketLength + 1
			stBracketInfo.nPosContentEnd = stBracketInfo.nPosBracket2 - 1
			stBracketInfo.nPosNextParse = nPosFrom + 1
		End If

		Return True
	End Function
	''' <summary>
	''' Builds the two closing tags accepted for sNum. Index 0 is "&lt;num&gt;_&lt;close&gt;" and
	''' index 1 is "&lt;close&gt;_&lt;num&gt;"; "3" with "[" gives "3_]" and "]_3".
	''' </summary>
	Private Sub GetEndBracketPosWithNum_GetNumberedEndBrackets(ByRef sNum As String, nPosStartBracket As Integer, ByRef sEndBrackets() As String)
		Dim cEndBracket As Char = GetEndBracketPosWithNum_GetEndBracketSymbol(nPosStartBracket)
		sEndBrackets = New String(1) {}
		sEndBrackets(0) = sNum & "_" & cEndBracket
		sEndBrackets(1) = cEndBracket & "_" & sNum
	End Sub
	''' <summary>
	''' Maps the opening bracket at the position to its closer. Any other character maps to ")".
	''' </summary>
	Private Function GetEndBracketPosWithNum_GetEndBracketSymbol(nPosStartBracket As Integer) As Char
		Dim cRet As Char
		Select Case msLine(nPosStartBracket)
			Case "("c : cRet = ")"c
			Case "{"c : cRet = "}"c
			Case "["c : cRet = "]"c
			Case Else : cRet = ")"c
		End Select
		Return cRet
	End Function

	''' <summary>
	''' Returns in nPos2ndNum where the right operand begins: one past the operator, three past an
	''' "m" that starts "mod" (in any case), or two past "**". It fails when the operator is the
	''' last character of the range or of msLine, or when "m" does not start "mod" with at least one
	''' character after it.
	''' </summary>
	Private Function GetPos_AfterOperator(currentFunc As clsFunctionDef, nOperatorPos As Integer, nParseEnd As Integer, ByRef nPos2ndNum As Integer) As Boolean

		nPos2ndNum = nOperatorPos + 1
		If nPos2ndNum > nParseEnd Then
			System.Console.WriteLine("not found 2nd number after operator {0}. {1} ", msLine.Substring(nOperatorPos), clsFunctionDef.GetFuncNameOnTop(currentFunc))
			Return False
		End If
		If nOperatorPos >= msLine.Length - 1 Then
			System.Console.WriteLine("not found 2nd number after operator {0}. {1}", msLine.Substring(nOperatorPos), clsFunctionDef.GetFuncNameOnTop(currentFunc))
			Return False
		End If

		' "mod" needs three letters plus at least one more character, so an "m" in any of the last
		' three positions of msLine fails.
		If msLine.Chars(nOperatorPos) = "m"c Then
			If nOperatorPos >= msLine.Length - 1 - 2 Then
				System.Console.WriteLine("not found 2nd number after operator mod? {0}. {1}", msLine.Substring(nOperatorPos), clsFunctionDef.GetFuncNameOnTop(currentFunc))
				Return False
			End If
			If msLine.Substring(nOperatorPos, 3).ToLower = "mod" Then
				nPos2ndNum = nOperatorPos + 3
			Else
				System.Console.WriteLine("un-recognized operator( not mod?). >  {0} ", clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nOperatorPos))
				Return False
			End If

		ElseIf msLine.Chars(nOperatorPos) = "*"c AndAlso nOperatorPos < msLine.Length - 1 AndAlso msLine.Chars(nOperatorPos + 1) = "*"c Then
			nPos2ndNum = nOperatorPos + 2
		End If

		Return True
	End Function
	''' <summary>
	''' Sets rngOut to rngIn over msLine without its leading and trailing blanks (space, tab, CR
	''' and LF). It returns False when the range holds only blanks; rngOut.nSta then stays at
	''' rngIn.nSta.
	''' </summary>
	Private Function SkipSpace2(rngIn As stRange, ByRef rngOut As stRange) As Boolean
		Dim sBlank As String = " " & vbTab & vbCrLf
		rngOut = New stRange(rngIn, msLine)
		Do While rngOut.IsIn(rngOut.nSta) AndAlso sBlank.IndexOf(msLine.Chars(rngOut.nSta)) >= 0
			rngOut.nSta += 1
		Loop
		If Not rngOut.IsIn(rngOut.nSta) Then
			rngOut.nSta = rngIn.nSta
			Return False
		End If
		' The first loop proved that a non-blank exists, so this backward walk stops at it at the
		' latest. It also pulls an nEnd beyond msLine back inside.
		Do While Not rngOut.IsIn(rngOut.nEnd) OrElse sBlank.IndexOf(msLine.Chars(rngOut.nEnd)) >= 0
			rngOut.nEnd -= 1
		Loop
		Return True
	End Function
	''' <summary>
	''' Applies the operator at sParseData(nOperatorPos) for ParseA_Ope_B. "/" maps to
	''' clsStringNumber's "\" operator. "m" must spell "mod" with room after it, and a zero divisor
	''' is reported through the caught DivideByZeroException. Any other character sets the result to
	''' zero.
	''' </summary>
	Private Function Calc_A_Ope_B(ByRef objA As clsStringNumber, ByRef sParseData As String, nOperatorPos As Integer, ByRef objB As clsStringNumber, ByRef objRet As clsStringNumber) As Boolean

		Dim sOperateWord As String

		Try
			Select Case sParseData(nOperatorPos)
				Case "-"c
					objRet = objA - objB

				Case "+"c
					objRet = objA + objB

				Case "*"c
					objRet = objA * objB

				Case "/"c
					objRet = objA \ objB

				Case "m"c, "M"c
					If sParseData.Length - 1 - 2 <= nOperatorPos Then
						System.Console.WriteLine("Unrecognized operator. > {0}", sParseData.Substring(nOperatorPos))
						Return False
					End If
					sOperateWord = sParseData.Substring(nOperatorPos, 3).Trim(CChar(" ")).ToLower

					If sOperateWord = "mod" Then
						objRet = objA Mod objB

					Else
						System.Console.WriteLine("Unrecognized operator. > {0}", sOperateWord)
						Return False
					End If

				Case Else
					objRet.SetLong(0)
			End Select

		Catch ex As DivideByZeroException
			System.Console.WriteLine("zero divide done. near > ""{0}"". ", sParseData.Substring(nOperatorPos))
			Return False

		End Try

		Return True
	End Function
	''' <summary>
	''' Applies the operator at msLine(nPosOperator) for the v2 parser. "^", or "*" directly
	''' followed by "*", means power through GetPow. "/" maps to "\" and "m" to Mod, and any
	''' ArithmeticException, which includes DivideByZeroException, is reported as a zero divide. The
	''' "mod" spelling was already checked by GetPos_AfterOperator.
	''' </summary>
	Private Function Calc_A_Ope_Bv2(currentFunc As clsFunctionDef, objA As clsStringNumber, nPosOperator As Integer, objB As clsStringNumber, ByRef objRet As clsStringNumber) As Boolean

		Dim bPow As Boolean

		Select Case msLine.Chars(nPosOperator)
			Case "-"c
				objRet = objA - objB
			Case "+"c
				objRet = objA + objB
			Case "*"c, "^"c

				bPow = False
				' Seeing the second "*" here works because the caller passes the first "*" of
				' "**".
				If nPosOperator <= msLine.Length - 2 AndAlso msLine.Chars(nPosOperator + 1) = "*"c Then
					bPow = True
				End If
				If bPow = False And msLine.Chars(nPosOperator) = "^"c Then
					bPow = True
				End If
				If bPow = True Then
					objRet = GetPow(objA, objB)
				Else
					objRet = objA * objB
				End If

			Case "/"c, "m"c, "M"c
				Try
					If msLine.Chars(nPosOperator) = "/"c Then
						objRet = objA \ objB
					Else
						objRet = objA Mod objB
					End If
				Catch ex As ArithmeticException
					System.Console.WriteLine("zero divide done. near > ""{0}"". ", clsFunctionDef.GetFuncName(currentFunc) & msLine.Substring(nPosOperator))
					Return False
				End Try
			Case Else
				objRet.SetLong(0)
		End Select

		Return True

	End Function
	''' <summary>
	''' Raises objBase to objPow by repeated multiplication. A base of 1 or an exponent of zero or
	''' less gives 1, and exponents above 1000 are cut to 1000 with a warning. For 2^10, ten passes
	''' give 1024.
	''' </summary>
	Private Function GetPow(objBase As clsStringNumber, objPow As clsStringNumber) As clsStringNumber
		Dim objRet As New clsStringNumber(1)
		If objBase = 1 Or objPow <= 0 Then
		Else
			Dim objCount As clsStringNumber = objPow.Clone
			If objCount > 1000 Then
				System.Console.WriteLine("warning : Pow operation(num**num,num^num) is automatically limitted To 1000 loop.")
				objCount.SetLong(1000)
			End If
			Do While objCount > 0
				objRet *= objBase
				objCount -= 1
			Loop
		End If
		Return objRet
	End Function
	''' <summary>
	''' Multiplies objSNum, objSNum - nBangCount, objSNum - 2*nBangCount and so on while the factor
	''' stays above 1. Values of 1 or less give 1, and bases above 1000 are cut to 1000 with a
	''' warning. For 10 with seven "!", the factors are 10 and 3, giving 30.
	''' </summary>
	Private Function GetFactorial(objSNum As clsStringNumber, nBangCount As Integer) As clsStringNumber

		Dim objRet As New clsStringNumber(1)
		If objSNum <= 1 Then
		Else
			Dim objCount As clsStringNumber = objSNum.Clone
			If objCount > 1000 Then
				System.Console.WriteLine("warning : factorial(number!) operation is automatically limitted To 1000 loop.")
				objCount.SetLong(1000)
			End If
			Do While objCount > 1
				objRet *= objCount
				objCount -= nBangCount
			Loop
		End If
		Return objRet
	End Function

	''' <summary>
	''' Handles "save" commands split into at most three words. One word shows the write permission.
	''' Two words switch it, delete the files, show a setting or save data. Three words set the line
	''' length, the tab size or the "__result" switch. Saving data needs write permission and goes
	''' through ParseSaveCommand_SaveVarsAndFuncs.
	''' </summary>
	Private Function ParseSaveCommand() As Boolean
		Dim sLineLo As String = msLine.ToLower()

		Dim n, nValue As Integer
		Dim b As Boolean
		Dim bVars, bFuncs As Boolean
		Dim sTmp As String
		Dim sWords() As String = sLineLo.Trim(CChar(" ")).Split(New Char() {" "c, ControlChars.Tab}, 3, System.StringSplitOptions.RemoveEmptyEntries)

		If sWords.Length = 1 Then
			If clsIniRW.WritePermitted = True Then
				System.Console.WriteLine("Now save switch is ""on"". ")
				Return True
			Else
				System.Console.WriteLine("Now save switch is ""off"". ")
				Return True
			End If
		End If
		If sWords.Length = 2 Then
			If sWords(1) = "on" Then
				clsIniRW.WritePermitted = True
				System.Console.WriteLine("save switch is to ""on"". save to .ini are not passed.")
				Return True
			ElseIf sWords(1) = "off" Then
				clsIniRW.WritePermitted = False
				System.Console.WriteLine("save switch is to ""off"". any save to .ini are not blocked.")
				Return True
			ElseIf sWords(1) = "reset" Or sWords(1) = "r" Then
				clsIniRW.DeleteFiles()
				System.Console.WriteLine("delete aceppted.")
				Return True
			ElseIf sWords(1) = "linecharcount" Then
				System.Console.WriteLine("one line character max count is {0} . ", clsIniRW.LineStringCount)
				Return True
			ElseIf sWords(1) = "tab" Then
				System.Console.WriteLine("tab size is {0} . ", clsIniRW.TabStringCount)
				Return True
			ElseIf sWords(1) = "saveresult" Or sWords(1) = "resultvalue" Then
				sTmp = "Now variable ""__result"" "
				sTmp = sTmp & " to save to ini file is """
				If mbSaveResultValue = True Then
					sTmp = sTmp & "on"" . "

				Else
					sTmp = sTmp & "off"" . "
				End If
				System.Console.WriteLine(sTmp)
				Return True

			End If

		End If

		If sWords.Length = 3 Then
			If sWords(1) = "linecharcount" Then
				' A value that does not parse as an Integer leaves the setting unchanged.
				b = Integer.TryParse(sWords(2), nValue)
				If b = False Then
					System.Console.WriteLine("unrecognized number ""{0}"" for 1 line count . ", sWords(2))
					Return True
				End If
				n = clsIniRW.LineStringCount
				clsIniRW.LineStringCount = nValue
				System.Console.WriteLine("new  1 line count is {0}. Old value was {1}. ", clsIniRW.LineStringCount, n)
				Return True
			End If

			If sWords(1) = "tab" Then
				b = Integer.TryParse(sWords(2), nValue)
				If b = False Then
					System.Console.WriteLine("unrecognized number ""{0}"" for tab size . ", sWords(2))
					Return True
				End If
				n = clsIniRW.TabStringCount
				clsIniRW.TabStringCount = nValue
				System.Console.WriteLine("new  tab size is {0}. Old value was {1}. ", clsIniRW.TabStringCount, n)
				Return True
			End If

			If sWords(1) = "saveresult" Or sWords(1) = "resultvalue" Then
				If sWords(2) = "on" Then
					Me.mbSaveResultValue = True
					System.Console.WriteLine("Now swich that saves calculation result variable ""__result"" to ini file is  on . ")
				ElseIf sWords(2) = "off" Then
					mbSaveResultValue = False
					System.Console.WriteLine("Now swich that saves calculation result variable ""__result"" to ini file is  off . ")
				Else
					System.Console.WriteLine("input on/off after ""save result"" . ")
				End If
				Return True
			End If

		End If

		' Only the two-word data forms remain here: "a", "v", "f" and their long spellings.
		If sWords.Length <> 2 Then
			System.Console.WriteLine("unknown args .")
			Return False
		End If
		If clsIniRW.WritePermitted = False Then
			System.Console.WriteLine("Now Save If not permitted. Use ""save on"" command if you want save.")
			Return False
		End If

		bVars = False
		bFuncs = False
		If sWords(1) = "a" Or sWords(1) = "all" _
							Or sWords(1) = "v" Or sWords(1) = "variable" Or sWords(1) = "variables" Then

			bVars = True
		End If

		If sWords(1) = "a" Or sWords(1) = "all" _
							Or sWords(1) = "f" Or sWords(1) = "function" Or sWords(1) = "functions" Then
			bFuncs = True
		End If

		If bVars = False And bFuncs = False Then
			System.Console.WriteLine("unknown args on save command.")
			Return False

		End If

		b = ParseSaveCommand_SaveVarsAndFuncs(bVars, bFuncs)

		Return True
	End Function
	''' <summary>
	''' Gathers variables and/or functions into one clsIniRW.clsSaveSection and writes them with a
	''' single SaveSection call. Each entry writes its raw SavedValue when present. Otherwise
	''' variables write their number in msResultFormat and functions their body text. Function keys
	''' are the name plus GetFuncArgExpression, such as "box( x, y )".
	''' </summary>
	Private Function ParseSaveCommand_SaveVarsAndFuncs(bVars As Boolean, bFuncs As Boolean) As Boolean
		Dim n As Boolean

		Dim objIniSaver As New clsIniRW.clsSaveSection
		Dim nI As Integer
		Dim constValue As clsConstVarDef.clsSNumWithSavedValue
		Dim sName, sTmp As String
		Dim lstAllKeys As List(Of String)
		Dim lstKeys As List(Of String)
		Dim lstValues As List(Of String)

		Dim lstVars As List(Of clsConstVarDef.clsSNumWithSavedValue)

		If bVars Then
			lstAllKeys = Nothing
			lstVars = Nothing
			mobjConstVarList.GetAllKeysAndValues(lstAllKeys, lstVars)
			If lstAllKeys Is Nothing Then
				lstAllKeys = New List(Of String)(0)
				lstKeys = New List(Of String)(0)
				lstValues = New List(Of String)(0)
			Else
				lstKeys = New List(Of String)(lstAllKeys.Count)
				lstValues = New List(Of String)(lstAllKeys.Count)
				For i1 As Integer = 0 To lstAllKeys.Count - 1
					sName = lstAllKeys(i1)
					' "__result" is left out unless its save switch is on.
					If mbSaveResultValue = False AndAlso sName = msSConstVar_Result Then
						Continue For
					End If
					constValue = lstVars.Item(i1)
					' Loaded text is written back unchanged. Otherwise the number is written in
					' the current display format.
					If constValue.SavedValue IsNot Nothing Then
						sTmp = constValue.SavedValue
					Else
						If msResultFormat Is Nothing Or msResultFormat = "" Then
							sTmp = constValue.SNum.ToString
						Else
							sTmp = constValue.SNum.ToString(msResultFormat)
						End If
					End If
					lstKeys.Add(sName)
					lstValues.Add(sTmp)
				Next
			End If
			objIniSaver.AddSectionData(INI_SEC_VARIABLE, lstKeys, lstValues, False)

		End If

		If bFuncs Then
			Dim lstFuncDefs As List(Of clsFunctionDef)
			Dim objFuncContents As List(Of clsFunctionDef.clsContentWithSavedValue)
			lstFuncDefs = Nothing
			objFuncContents = Nothing
			mobjFuncList.GetAllKeysAndValues(lstFuncDefs, objFuncContents)
			If lstFuncDefs Is Nothing Then
				lstKeys = New List(Of String)(0)
				lstValues = New List(Of String)(0)
			Else
				lstKeys = New List(Of String)(lstFuncDefs.Count)
				lstValues = New List(Of String)(lstFuncDefs.Count)

				For nI = 0 To lstFuncDefs.Count - 1
					Dim objFuncDef As clsFunctionDef = lstFuncDefs(nI)
					sName = objFuncDef.msName & objFuncDef.GetFuncArgExpression

					lstKeys.Add(sName)
					Dim objContent As clsFunctionDef.clsContentWithSavedValue = objFuncContents(nI)
					If objContent.SavedValue IsNot Nothing Then
						sTmp = objContent.SavedValue
					Else
						sTmp = objContent.Content
					End If
					lstValues.Add(sTmp)
				Next
			End If
			objIniSaver.AddSectionData(INI_SEC_FUNCTION, lstKeys, lstValues, False)

		End If

		Dim bSaved As Boolean
		' A False result is reported as a probably cancelled save.
		bSaved = objIniSaver.SaveSection()
		If bSaved = False Then
			System.Console.WriteLine("saving variable oparation is canceled(may be). ")
			Return True
		End If

		Return n
	End Function
	''' <summary>
	''' Handles "load" with "a", "v", "f" or their long spellings by loading the chosen ini
	''' sections. "default" and "reset" only print a notice.
	''' </summary>
	Private Function ParseLoadCommand() As Boolean
		Dim sLine As String = msLine.ToLower()
		Dim n As Boolean
		Dim bVars, bFuncs As Boolean
		Dim sWords() As String = sLine.Trim(CChar(" ")).Split(New Char() {" "c, ControlChars.Tab}, 2, System.StringSplitOptions.RemoveEmptyEntries)
		If sWords.Length <> 2 Then
			System.Console.WriteLine("unknown args .")
			Return False
		End If
		If sWords(1) = "default" Or sWords(1) = "reset" Then
			System.Console.WriteLine("un coded..")
			Return True
		End If

		bVars = False
		bFuncs = False
		If sWords(1) = "a" Or sWords(1) = "all" _
							Or sWords(1) = "v" Or sWords(1) = "variable" Or sWords(1) = "variables" Then
			bVars = True
		End If

		If sWords(1) = "a" Or sWords(1) = "all" _
							Or sWords(1) = "f" Or sWords(1) = "function" Or sWords(1) = "functions" Then
			bFuncs = True
		End If
		If bVars = False And bFuncs = False Then
			System.Console.WriteLine("unknown args on save command.")
			Return False

		End If

		n = ParseLoadCommand_LoadVarsAndFuncs(bVars, bFuncs)
		Return True

	End Function
	''' <summary>
	''' Loads the requested sections, then replaces each chosen table with the loaded contents. A
	''' failed load leaves both tables untouched.
	''' </summary>
	Private Function ParseLoadCommand_LoadVarsAndFuncs(bVars As Boolean, bFuncs As Boolean) As Boolean
		Dim n As Boolean
		Dim objLoader As New clsIniRW.clsSaveSection_LoadSection
		Dim lstSectionDatas As List(Of clsIniRW.clsSaveSection.clsSectionData)

		If bVars Then
			objLoader.AddLoadSectionNameToLoad(INI_SEC_VARIABLE)
		End If

		If bFuncs Then
			objLoader.AddLoadSectionNameToLoad(INI_SEC_FUNCTION)
		End If
		lstSectionDatas = Nothing
		n = objLoader.LoadSections(lstSectionDatas)
		If n = False Then
			System.Console.WriteLine("loding variable oparation is canceled(may be). ")
			Return True
		End If

		If bVars Then
			GetVarsFromSecData(lstSectionDatas)
		End If
		If bFuncs Then
			GetFuncsFromSecData(lstSectionDatas)
		End If

		System.Console.WriteLine("load Done.")

		Return True
	End Function

	''' <summary>
	''' Replaces all variables with the ini variable section. The table is cleared first, even when
	''' the section is absent or empty. Each key is then added with its Values text parsed as the
	''' number and its ValuesRaw text kept as SavedValue.
	''' </summary>
	Private Sub GetVarsFromSecData(lstSecDatas As List(Of clsIniRW.clsSaveSection.clsSectionData))
		Dim n As Boolean
		Dim lstRawKey As List(Of String) = Nothing
		Dim lstRawValue As List(Of String) = Nothing
		Dim lstValuesRaw As List(Of String) = Nothing
		For Each objSecData As clsIniRW.clsSaveSection.clsSectionData In lstSecDatas
			If objSecData.SecNameRaw = INI_SEC_VARIABLE Then
				lstRawKey = objSecData.Keys
				lstRawValue = objSecData.Values
				lstValuesRaw = objSecData.ValuesRaw
				Exit For
			End If
		Next

		mobjConstVarList.Clear()
		If lstRawKey Is Nothing Then
			Return
		End If
		If lstRawKey.Count = 0 Then
			Return
		End If

		Dim objConstVar As clsConstVarDef.clsSNumWithSavedValue
		For i1 As Integer = 0 To lstRawKey.Count - 1
			objConstVar = New clsConstVarDef.clsSNumWithSavedValue
			objConstVar.SNum = New clsStringNumber
			n = objConstVar.SNum.SetStringNum2(lstRawValue(i1))
			objConstVar.SavedValue = lstValuesRaw(i1)
			mobjConstVarList.Add(lstRawKey(i1), objConstVar)
		Next
	End Sub
	''' <summary>
	''' Replaces all functions with the ini function section. Each key, such as "box( x, y )", is
	''' parsed by putting it into msLine and reusing GetEndBracketPos and GetArgsWhenRegister. Keys
	''' without a bracket or with unmatched brackets are skipped, and msLine is left holding the
	''' last key.
	''' </summary>
	Private Sub GetFuncsFromSecData(lstSecDatas As List(Of clsIniRW.clsSaveSection.clsSectionData))
		Dim n As Boolean
		Dim lstRawKey As List(Of String) = Nothing
		Dim lstRawValue As List(Of String) = Nothing
		Dim lstValuesRaw As List(Of String) = Nothing
		For Each objSecData As clsIniRW.clsSaveSection.clsSectionData In lstSecDatas
			If objSecData.SecNameRaw = INI_SEC_FUNCTION Then
				lstRawKey = objSecData.Keys
				lstRawValue = objSecData.Values
				lstValuesRaw = objSecData.ValuesRaw
				Exit For
			End If
		Next

		mobjFuncList.Clear()
		If lstRawKey Is Nothing Then
			Return
		End If
		If lstRawKey.Count = 0 Then
			Return
		End If

		Dim ic, nPosBracket As Integer
		Dim objFuncDef As clsFunctionDef
		Dim objContent As clsFunctionDef.clsContentWithSavedValue
		Dim rngArgs As stRange
		Dim stBracket1 As stBracketInfo

		For ic = 0 To lstRawKey.Count - 1
			objFuncDef = New clsFunctionDef
			stBracket1 = New stBracketInfo
			stBracket1.Init()
			' Marked as defining, so the numbered-bracket name search accepts names that are not
			' registered yet.
			stBracket1.bFuncRegister = True

			msLine = lstRawKey(ic)
			nPosBracket = msLine.IndexOfAny("({[")
			If nPosBracket < 0 Then
				Continue For
			End If

			n = GetEndBracketPos(Nothing, nPosBracket, 0, msLine.Length - 1, stBracket1)
			If n = False Then
				Continue For
			End If

			' The name is all text before the tag. GetFuncArgExpression writes no space before the
			' bracket, so "box( x, y )" gives "box".
			objFuncDef.msName = msLine.Substring(0, stBracket1.nPosBracket1)
			rngArgs = New stRange(stBracket1.nPosContent, stBracket1.nPosContentEnd, msLine)
			GetArgsWhenRegister(rngArgs, objFuncDef)

			objContent = New clsFunctionDef.clsContentWithSavedValue
			objContent.Content = lstRawValue(ic)
			objContent.SavedValue = lstValuesRaw(ic)
			mobjFuncList.Add(objFuncDef, objContent)
		Next

	End Sub

	''' <summary>
	''' Starts with writing disallowed and "__result" saving off, then reads the permission key; if
	''' it cannot be read, nothing else is loaded. Otherwise it loads the application, variable and
	''' function sections, applies the line length, tab size and "__result" switch from the
	''' application section, and replaces both tables with the saved data.
	''' </summary>
	Private Sub Init_GetIni()
		clsIniRW.Init(marSEC_PRIORITY)

		clsIniRW.WritePermitted = False
		mbSaveResultValue = False

		Dim n As Boolean
		Dim nI As Integer
		Dim b As Boolean
		Dim nTabCount As Integer
		Dim nLineCount As Integer
		Dim bSaveResult As Boolean
		Dim sTmp As String = ""
		Dim lstSectionDatas As List(Of clsIniRW.clsSaveSection.clsSectionData)
		Dim objLoader As clsIniRW.clsSaveSection_LoadSection
		Dim objSecData As clsIniRW.clsSaveSection.clsSectionData

		' data of inidata.ApplicationConfig

		n = clsIniRW.GetIniKey(INI_SEC_APP, INI_KEY_SAVEINI, sTmp, False, False)
		If n = False Then
			Return
		End If
		' Only a value that Boolean.TryParse accepts turns writing on. Anything else leaves it
		' off.
		b = Boolean.TryParse(sTmp, clsIniRW.WritePermitted)
		If b = False Then
			clsIniRW.WritePermitted = False
		End If


		objLoader = New clsIniRW.clsSaveSection_LoadSection
		objLoader.AddLoadSectionNameToLoad(INI_SEC_APP)
		objLoader.AddLoadSectionNameToLoad(INI_SEC_VARIABLE)
		objLoader.AddLoadSectionNameToLoad(INI_SEC_FUNCTION)

		lstSectionDatas = Nothing
		n = objLoader.LoadSections(lstSectionDatas)
		If n = False Then
			Return
		End If

		' Finds the application section by its name among the loaded sections.
		For nI = 0 To lstSectionDatas.Count - 1
			If lstSectionDatas(nI).SecNameRaw = INI_SEC_APP Then
				Exit For
			End If
		Next
		objSecData = lstSectionDatas(nI)

		If objSecData.Keys.Count > 0 Then
			For nKey As Integer = 0 To objSecData.Keys.Count - 1
				sTmp = objSecData.Values(nKey)
				' Unknown keys are ignored, and a value that fails to parse leaves its setting at
				' the current value.
				Select Case objSecData.Keys(nKey)
					Case INI_KEY_1LINE_CHRCOUNT
						b = Integer.TryParse(sTmp, nLineCount)
						If b = True Then
							clsIniRW.LineStringCount = nLineCount
						End If

					Case INI_KEY_TAB_CHRCOUNT
						b = Integer.TryParse(sTmp, nTabCount)
						If b = True Then
							clsIniRW.TabStringCount = nTabCount
						End If
					Case INI_KEY_SAVERESULT
						b = Boolean.TryParse(sTmp, bSaveResult)
						If b = True Then
							mbSaveResultValue = bSaveResult
						End If

				End Select
			Next
		End If

		' Both tables are cleared and refilled here, after Init has created them.
		GetVarsFromSecData(lstSectionDatas)
		GetFuncsFromSecData(lstSectionDatas)

	End Sub
	''' <summary>
	''' Runs at exit. When writing is permitted, it updates the four application keys and then saves
	''' all variables and functions. If updating the keys fails, variables and functions are not
	''' saved.
	''' </summary>
	Private Sub SaveAppDatasWhenEnd()
		Dim n As Boolean
		If clsIniRW.WritePermitted = False Then
			Return
		End If

		' data of inidata.ApplicationConfig
		Dim lstKey As New List(Of String)(4)
		Dim lstValue As New List(Of String)(4)
		' Reached only with writing permitted, so this key is always written as "True".
		lstKey.Add(INI_KEY_SAVEINI)
		lstValue.Add(clsIniRW.WritePermitted.ToString)
		lstKey.Add(INI_KEY_1LINE_CHRCOUNT)
		lstValue.Add(clsIniRW.LineStringCount.ToString)
		lstKey.Add(INI_KEY_TAB_CHRCOUNT)
		lstValue.Add(clsIniRW.TabStringCount.ToString)
		lstKey.Add(INI_KEY_SAVERESULT)
		lstValue.Add(Me.mbSaveResultValue.ToString)

		Dim objWriter As New clsIniRW.clsSaveSection_UpdateKey
		' The application section is updated key by key rather than rewritten as a whole.
		n = objWriter.UpdateIniKeys(INI_SEC_APP, lstKey, lstValue)
		If n = False Then
			Return
		End If

		' Saves variables and functions together through the same path as "save a".
		n = Me.ParseSaveCommand_SaveVarsAndFuncs(True, True)

	End Sub
End Class
