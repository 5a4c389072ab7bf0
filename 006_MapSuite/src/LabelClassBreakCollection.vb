''' <summary>
''' Classes that function as a class break label.
''' </summary>
Public Class LabelClassBreakCollection
	Inherits System.Collections.CollectionBase

	''' <summary>
	''' Maps each key string to its break. Every Add and Insert writes here alongside the inherited
	''' List, so both stores hold the same breaks; list order comes from the List, not from this
	''' map.
	''' </summary>
	Private mKeys As New Hashtable

	Default Public ReadOnly Property Item(ByVal index As Integer) As LabelClassBreakRenderer.ClassBreak
		Get
			' Index order is the list order built by Add, InsertBefore and InsertAfter.
			Return CType(List(index), LabelClassBreakRenderer.ClassBreak)
		End Get
	End Property

	Default Public ReadOnly Property Item(ByVal Key As String) As LabelClassBreakRenderer.ClassBreak
		Get
			' Hashtable.Item returns Nothing for an unknown key, so this yields Nothing rather
			' than throwing.
			Return CType(mKeys.Item(Key), LabelClassBreakRenderer.ClassBreak)
		End Get
	End Property

	Public Function ContainsKey(ByVal Key As String) As Boolean
		Return mKeys.ContainsKey(Key)
	End Function

	Public Function ContainsValue(ByVal LabelClassBreak As LabelClassBreakRenderer) As Boolean
		Return mKeys.ContainsValue(LabelClassBreak)
	End Function

	Public Overloads Sub Add(ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		' The key is mapped before the break is put in the list, so a duplicate or Nothing key
		' makes Hashtable.Add throw with neither store changed.
		mKeys.Add(LabelClassBreak.Key, LabelClassBreak)
		List.Add(LabelClassBreak)
	End Sub

	''' <summary>
	''' Uses the caller's key instead of the break's own Key, so the map key and the break's Key can
	''' differ.
	''' </summary>
	Public Overloads Sub Add(ByVal Key As String, ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		mKeys.Add(Key, LabelClassBreak)
		List.Add(LabelClassBreak)
	End Sub

	Public Overloads Sub Remove(ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		Dim I As Integer
		For I = 0 To List.Count - 1
			' Matching is by Equals, and only the first match is removed.
			If CType(List.Item(I), LabelClassBreakRenderer.ClassBreak).Equals(LabelClassBreak) Then
				' CollectionBase runs OnRemove before the entry leaves the list, so the map entry
				' is handled there.
				List.RemoveAt(I)
				Exit Sub
			End If
		Next

		' Reached only when no listed item equalled the break.
		If mKeys.ContainsValue(LabelClassBreak.Key) Then
			mKeys.Remove(LabelClassBreak.Key)
		ElseIf mKeys.ContainsValue(LabelClassBreak) Then
			Dim J As Integer
			Dim E As IEnumerator
			' Finds the break's position J among the map's values. The key at the same position is
			' then removed, which relies on a Hashtable enumerating Keys and Values in matching
			' order.
			E = mKeys.Values.GetEnumerator
			Do While E.MoveNext
				Dim O As LabelClassBreakRenderer.ClassBreak
				O = CType(E.Current, LabelClassBreakRenderer.ClassBreak)
				If O.Equals(LabelClassBreak) Then
					Exit Do
				End If
				J += 1
			Loop
			Dim K As String
			Dim N As Integer
			Dim D As IEnumerator
			D = mKeys.Keys.GetEnumerator
			Do While D.MoveNext
				K = D.Current
				If N = J Then
					mKeys.Remove(K)
					Exit Sub
				End If
				N += 1
			Loop
		End If
	End Sub

	Public Overloads Sub Remove(ByVal Key As String)
		Dim ClassBreak As LabelClassBreakRenderer.ClassBreak
		' An unknown key yields Nothing, and then nothing is removed.
		ClassBreak = CType(mKeys.Item(Key), LabelClassBreakRenderer.ClassBreak)
		' Hashtable.Remove ignores a missing key, so this line is harmless when the key is
		' unknown.
		mKeys.Remove(Key)
		If ClassBreak IsNot Nothing Then Remove(ClassBreak)
	End Sub

	''' <summary>
	''' The anchor is matched by reference (Is), not Equals. If the anchor is not listed, neither
	''' store changes. Example: for the list [A,B], InsertBefore(B,C) finds I=1 and inserts there,
	''' giving [A,C,B].
	''' </summary>
	Public Overloads Sub InsertBefore(ByVal BeforeLabelClassBreak As LabelClassBreakRenderer.ClassBreak, ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		Dim I As Integer
		For I = 0 To List.Count - 1
			If List.Item(I) Is BeforeLabelClassBreak Then
				' The map add comes first, so a duplicate key throws before the break is listed.
				mKeys.Add(LabelClassBreak.Key, LabelClassBreak)
				List.Insert(I, LabelClassBreak)
				Exit For
			End If
		Next
	End Sub
	Public Overloads Sub InsertBefore(ByVal BeforeLabelClassBreak As LabelClassBreakRenderer.ClassBreak, ByVal Key As String, ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		Dim I As Integer
		For I = 0 To List.Count - 1
			If List.Item(I) Is BeforeLabelClassBreak Then
				mKeys.Add(Key, LabelClassBreak)
				List.Insert(I, LabelClassBreak)
				Exit For
			End If
		Next
	End Sub
	Public Overloads Sub InsertBefore(ByVal BeforeKey As String, ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		Dim BeforeLabelClassBreak As LabelClassBreakRenderer.ClassBreak
		' The anchor is found through the map and then located by reference in the list.
		BeforeLabelClassBreak = CType(mKeys.Item(BeforeKey), LabelClassBreakRenderer.ClassBreak)
		Dim I As Integer
		For I = 0 To List.Count - 1
			If List.Item(I) Is BeforeLabelClassBreak Then
				mKeys.Add(LabelClassBreak.Key, LabelClassBreak)
				List.Insert(I, LabelClassBreak)
				Exit For
			End If
		Next
	End Sub
	Public Overloads Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		Dim BeforeLabelClassBreak As LabelClassBreakRenderer.ClassBreak
		BeforeLabelClassBreak = CType(mKeys.Item(BeforeKey), LabelClassBreakRenderer.ClassBreak)
		Dim I As Integer
		For I = 0 To List.Count - 1
			If List.Item(I) Is BeforeLabelClassBreak Then
				mKeys.Add(Key, LabelClassBreak)
				List.Insert(I, LabelClassBreak)
				Exit For
			End If
		Next
	End Sub
	''' <summary>
	''' Inserts at I+1. For [A,B], InsertAfter(A,C) gives I=0, so the break goes in at 1 and the
	''' list becomes [A,C,B]. An anchor in last place makes this an append.
	''' </summary>
	Public Overloads Sub InsertAfter(ByVal AfterLabelClassBreak As LabelClassBreakRenderer.ClassBreak, ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		Dim I As Integer
		For I = 0 To List.Count - 1
			If List.Item(I) Is AfterLabelClassBreak Then
				mKeys.Add(LabelClassBreak.Key, LabelClassBreak)
				List.Insert(I + 1, LabelClassBreak)
				Exit For
			End If
		Next
	End Sub
	Public Overloads Sub InsertAfter(ByVal AfterLabelClassBreak As LabelClassBreakRenderer.ClassBreak, ByVal Key As String, ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		Dim I As Integer
		For I = 0 To List.Count - 1
			If List.Item(I) Is AfterLabelClassBreak Then
				mKeys.Add(Key, LabelClassBreak)
				List.Insert(I + 1, LabelClassBreak)
				Exit For
			End If
		Next
	End Sub
	Public Overloads Sub InsertAfter(ByVal AfterKey As String, ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		Dim AfterLabelClassBreak As LabelClassBreakRenderer.ClassBreak
		' An unknown AfterKey gives Nothing as the anchor, and the loop then compares list items
		' against Nothing.
		AfterLabelClassBreak = CType(mKeys.Item(AfterKey), LabelClassBreakRenderer.ClassBreak)
		Dim I As Integer
		For I = 0 To List.Count - 1
			If List.Item(I) Is AfterLabelClassBreak Then
				mKeys.Add(LabelClassBreak.Key, LabelClassBreak)
				List.Insert(I + 1, LabelClassBreak)
				Exit For
			End If
		Next
	End Sub
	Public Overloads Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal LabelClassBreak As LabelClassBreakRenderer.ClassBreak)
		Dim AfterLabelClassBreak As LabelClassBreakRenderer.ClassBreak
		AfterLabelClassBreak = CType(mKeys.Item(AfterKey), LabelClassBreakRenderer.ClassBreak)
		Dim I As Integer
		For I = 0 To List.Count - 1
			If List.Item(I) Is AfterLabelClassBreak Then
				mKeys.Add(Key, LabelClassBreak)
				List.Insert(I + 1, LabelClassBreak)
				Exit For
			End If
		Next
	End Sub

	Public ReadOnly Property Keys() As System.Collections.ICollection
		Get
			' Returns the Hashtable's own key collection, in hash order rather than list order.
			Return mKeys.Keys
		End Get
	End Property

	Public ReadOnly Property Values() As System.Collections.ICollection
		Get
			Return mKeys.Values
		End Get
	End Property

	Protected Overrides Sub OnClearComplete()
		' Clearing the inherited list empties only the List, so the map is emptied here to keep
		' the two stores in step.
		mKeys.Clear()
	End Sub

	''' <summary>
	''' Runs for every removal made through the List, including RemoveAt from Remove and removals
	''' made by index.
	''' </summary>
	Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
		If mKeys.ContainsValue(CType(value, LabelClassBreakRenderer.ClassBreak).Key) Then
			mKeys.Remove(CType(value, LabelClassBreakRenderer.ClassBreak).Key)
		ElseIf mKeys.ContainsValue(value) Then
			Dim I As Integer
			Dim J As Integer
			Dim E As IEnumerator
			' Counts the value's position J among the map values. For values enumerated as X,Y,Z
			' with value Y, J=1, so the second walk removes the second key.
			E = mKeys.Values.GetEnumerator
			Do While E.MoveNext
				Dim LabelClassBreak As LabelClassBreakRenderer.ClassBreak
				LabelClassBreak = CType(E.Current, LabelClassBreakRenderer.ClassBreak)
				If LabelClassBreak.Equals(value) Then
					Exit Do
				End If
				J += 1
			Loop
			Dim Key As String
			Dim D As IEnumerator
			D = mKeys.Keys.GetEnumerator
			Do While D.MoveNext
				Key = D.Current
				If I = J Then
					mKeys.Remove(Key)
					Exit Sub
				End If
				I += 1
			Loop
		End If
	End Sub
End Class
