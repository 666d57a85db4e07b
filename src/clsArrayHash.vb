''' <summary>
''' Stores values under keys in two levels: a supplied key-reduction function maps each key to a
''' bucket key, a dictionary holds one list per bucket, and each list stays sorted by a full-key
''' comparer so lookups binary-search within the bucket. Add, Remove, Item, ContainsKey and
''' ContainedKey all take the same path: bucket key, dictionary lookup, then a binary search with a
''' probe pair that carries only the key. Buckets are created on the first Add that needs them and
''' dropped when Remove takes their last entry. A separate comparer, replaceable later, orders the
''' merged output of GetAllKeysAndValues.
''' </summary>
Friend Class clsArrayHash(Of TKey, TValue)

#Region "Member Variables"
	Private mobjDicComparer As IEqualityComparerPlusHashMaker
	''' <summary>
	''' Used only to order and de-duplicate the merged key list; it may differ from the comparer
	''' that orders each bucket.
	''' </summary>
	Private mobjListFullKeyComparer As Global.System.Collections.Generic.IComparer(Of TKey)
	Private mobjKeyValuePairFullKeyComparer As Global.System.Collections.Generic.IComparer(Of clsKeyValuePair)
	''' <summary>
	''' Each list is kept sorted by the full-key comparer, and Remove never leaves an emptied list
	''' in the dictionary.
	''' </summary>
	Private mDictionary As Global.System.Collections.Generic.Dictionary(Of TKey, Global.System.Collections.Generic.List(Of clsKeyValuePair))
#End Region

	''' <summary>
	''' nItemCount is only the initial dictionary capacity; the same comparer object both reduces
	''' keys and hashes and compares the reduced keys.
	''' </summary>
	Public Sub New(nItemCount As Integer, pDicKeyComparer As IEqualityComparerPlusHashMaker, pFullKeyComparer As Global.System.Collections.Generic.IComparer(Of TKey))
		mobjDicComparer = pDicKeyComparer
		mobjListFullKeyComparer = pFullKeyComparer
		' Pairs compare by key alone, so probe pairs built with a default value still find stored
		' entries.
		mobjKeyValuePairFullKeyComparer = New clsKeyValuePair.clsKeyValuePairComparer(pFullKeyComparer)
		mDictionary = New System.Collections.Generic.Dictionary(Of TKey, System.Collections.Generic.List(Of clsKeyValuePair))(nItemCount, mobjDicComparer)
	End Sub

	Friend Sub Add(key As TKey, value As TValue)
		Dim objList As System.Collections.Generic.List(Of clsKeyValuePair)
		Dim nIndex As Integer
		Dim objDicKey As TKey = mobjDicComparer.GetDicKey(key)
		Dim objNew As clsKeyValuePair

		If Not mDictionary.ContainsKey(objDicKey) Then
			objList = New System.Collections.Generic.List(Of clsKeyValuePair)
			mDictionary.Add(objDicKey, objList)
		Else
			objList = mDictionary(objDicKey)
		End If

		objNew = New clsKeyValuePair(key, value)

		' An equal full key replaces the stored pair, so Add overwrites rather than duplicating.
		nIndex = objList.BinarySearch(objNew, mobjKeyValuePairFullKeyComparer)

		If nIndex >= 0 Then
			objList(nIndex) = objNew
		Else
			' A miss returns the bitwise complement of the insertion point; for example -3 becomes
			' 2, which keeps the list sorted.
			objList.Insert(Not nIndex, objNew)
		End If
	End Sub

	Friend Sub Remove(ByVal key As TKey)
		Dim objDictKey As TKey
		Dim objList As System.Collections.Generic.List(Of clsKeyValuePair)
		Dim objValue As clsKeyValuePair
		Dim nIndex As Integer

		objDictKey = mobjDicComparer.GetDicKey(key)
		If Not mDictionary.ContainsKey(objDictKey) Then Return

		objList = mDictionary(objDictKey)
		If objList Is Nothing Then Return

		objValue = New clsKeyValuePair(key, Nothing)
		nIndex = objList.BinarySearch(objValue, mobjKeyValuePairFullKeyComparer)
		If nIndex < 0 Then Return

		objList.RemoveAt(nIndex)
		' Dropping the emptied bucket keeps the dictionary free of lists with no entries.
		If objList.Count = 0 Then
			mDictionary.Remove(objDictKey)
			objList.Clear()
			objList = Nothing
		End If
	End Sub

	''' <summary>
	''' Reading an absent key yields the default of TValue, which cannot be told apart from a stored
	''' default value.
	''' </summary>
	Default Friend Property Item(key As TKey) As TValue
		Get
			Dim objDictKey As TKey
			Dim objList As System.Collections.Generic.List(Of clsKeyValuePair)
			Dim objValue As clsKeyValuePair
			Dim nIndex As Integer

			objDictKey = mobjDicComparer.GetDicKey(key)
			If Not mDictionary.ContainsKey(objDictKey) Then Return Nothing

			objList = mDictionary(objDictKey)
			If objList Is Nothing Then Return Nothing

			objValue = New clsKeyValuePair(key, Nothing)
			nIndex = objList.BinarySearch(objValue, mobjKeyValuePairFullKeyComparer)
			If nIndex < 0 Then Return Nothing

			objValue = objList.Item(nIndex)
			If objValue Is Nothing Then Return Nothing

			Return objValue.Value
		End Get
		Set(value As TValue)
			Dim objDictKey As TKey
			Dim objList As System.Collections.Generic.List(Of clsKeyValuePair)
			Dim objValue As clsKeyValuePair
			Dim nIndex As Integer

			' Setting only changes an existing entry; a key not already added is silently ignored,
			' so new entries must go through Add.
			objDictKey = mobjDicComparer.GetDicKey(key)
			If Not mDictionary.ContainsKey(objDictKey) Then Return

			objList = mDictionary(objDictKey)

			objValue = New clsKeyValuePair(key, Nothing)
			nIndex = objList.BinarySearch(objValue, mobjKeyValuePairFullKeyComparer)
			If nIndex < 0 Then Return

			If objList.Item(nIndex) Is Nothing Then
				objValue.Value = value
				objList(nIndex) = objValue
			Else
				objList.Item(nIndex).Value = value
			End If
		End Set
	End Property

	Friend Sub Clear()
		mDictionary.Clear()
	End Sub

	''' <summary>
	''' Merges every bucket into two parallel lists sorted by the list comparer; a key equal to one
	''' already present is skipped, keeping the first value met. Lists passed in must already be
	''' sorted by that comparer. If the hash is empty they are returned untouched, possibly as
	''' Nothing. Always returns True.
	''' </summary>
	Friend Function GetAllKeysAndValues(ByRef objRetKeys As Global.System.Collections.Generic.List(Of TKey), ByRef objRetValues As Global.System.Collections.Generic.List(Of TValue)) As Boolean
		Dim objList As System.Collections.Generic.List(Of clsKeyValuePair)
		Dim objKey As TKey
		Dim objKeyValuePair As clsKeyValuePair
		Dim nIndex As Integer

		For Each objKey In mDictionary.Keys
			If objRetKeys Is Nothing Then objRetKeys = New Global.System.Collections.Generic.List(Of TKey)
			If objRetValues Is Nothing Then objRetValues = New Global.System.Collections.Generic.List(Of TValue)

			If Not mDictionary.ContainsKey(objKey) Then Continue For

			objList = mDictionary(objKey)

			For Each objKeyValuePair In objList
				nIndex = objRetKeys.BinarySearch(objKeyValuePair.Key, mobjListFullKeyComparer)
				If nIndex < 0 Then
					objRetKeys.Insert(Not nIndex, objKeyValuePair.Key)
					objRetValues.Insert(Not nIndex, objKeyValuePair.Value)
				End If
			Next
		Next

		Return True
	End Function

	''' <summary>
	''' Returns the stored key instance that matches, which may be a different object from the
	''' argument, or the default of TKey when the key is absent.
	''' </summary>
	Friend Function ContainedKey(key As TKey) As TKey
		Dim objDictKey As TKey
		Dim objList As System.Collections.Generic.List(Of clsKeyValuePair)
		Dim objValue As clsKeyValuePair
		Dim nIndex As Integer

		objDictKey = mobjDicComparer.GetDicKey(key)
		If Not mDictionary.ContainsKey(objDictKey) Then Return Nothing

		objList = mDictionary(objDictKey)
		If objList Is Nothing Then Return Nothing

		objValue = New clsKeyValuePair(key, Nothing)
		nIndex = objList.BinarySearch(objValue, mobjKeyValuePairFullKeyComparer)
		If nIndex < 0 Then Return Nothing

		objValue = objList.Item(nIndex)
		Return objValue.Key
	End Function

	Friend Function ContainsKey(key As TKey) As Boolean
		Dim objDictKey As TKey
		Dim objList As System.Collections.Generic.List(Of clsKeyValuePair)
		Dim objValue As clsKeyValuePair
		Dim nIndex As Integer

		objDictKey = mobjDicComparer.GetDicKey(key)
		If Not mDictionary.ContainsKey(objDictKey) Then Return False

		objList = mDictionary(objDictKey)
		If objList Is Nothing Then Return False

		objValue = New clsKeyValuePair(key, Nothing)
		nIndex = objList.BinarySearch(objValue, mobjKeyValuePairFullKeyComparer)
		If nIndex < 0 Then Return False

		Return True
	End Function

	''' <summary>
	''' Affects only GetAllKeysAndValues; bucket ordering keeps the comparer given to the
	''' constructor.
	''' </summary>
	Friend Sub SetListFullKeyComparer(pFunc As Global.System.Collections.Generic.IComparer(Of TKey))
		mobjListFullKeyComparer = pFunc
	End Sub

#Region "Internal Classes"
	Friend Class clsKeyValuePair

		Public Sub New(key As TKey, value As TValue)
			Me.Key = key
			Me.Value = value
		End Sub

		Friend Key As TKey
		Friend Value As TValue

		Friend Class clsKeyValuePairComparer
			Implements Global.System.Collections.Generic.IComparer(Of clsKeyValuePair)

			Private mFullKeyComparer As Global.System.Collections.Generic.IComparer(Of TKey)

			Public Sub New(pFullKeyComparer As Global.System.Collections.Generic.IComparer(Of TKey))
				mFullKeyComparer = pFullKeyComparer
			End Sub

			Public Function Compare(other1 As clsKeyValuePair, other2 As clsKeyValuePair) As Integer Implements Global.System.Collections.Generic.IComparer(Of clsKeyValuePair).Compare
				Return mFullKeyComparer.Compare(other1.Key, other2.Key)
			End Function
		End Class
	End Class
#End Region

	''' <summary>
	''' Keys that are equal under the full-key comparer must reduce to the same bucket key, or
	''' lookups may search the wrong list.
	''' </summary>
	Friend Interface IEqualityComparerPlusHashMaker
		Inherits Global.System.Collections.Generic.IEqualityComparer(Of TKey)

		Function GetDicKey(objSourceKey As TKey) As TKey
	End Interface
End Class
