''' <summary>
''' Three near-identical collections each hold renderer items in an ordered CollectionBase list and
''' also in a string-keyed Hashtable, so an entry can be reached by position or by key. Add and the
''' InsertBefore/InsertAfter overloads write the key map first and the list second, so a rejected
''' key leaves the list unchanged. Removals go through the inherited list, whose OnRemove hook
''' clears the matching map entry. OnClearComplete empties the map after Clear. The stored key is
''' either the item's own Key or one the caller supplies, so removal code falls back to locating an
''' entry by value when the item's Key does not find it.
''' </summary>
Public Class SymbolClassBreakCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Maps each key to its item and must hold the same items as the inherited list; its
    ''' enumeration follows Hashtable bucket order, not insertion or list order.
    ''' </summary>
    Private mKeys As Hashtable

    Public Sub New()
        mKeys = New Hashtable
    End Sub

    Public Sub Add(ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        ' Hashtable.Add throws on a duplicate or Nothing key before the item is in List.
        mKeys.Add(SymbolClassBreak.Key, SymbolClassBreak)
        List.Add(SymbolClassBreak)
    End Sub

    ''' <summary>
    ''' The caller's key is stored instead of the item's Key property, so lookups and Remove(Key)
    ''' need this key, and removing the item itself reaches the map entry only by scanning values.
    ''' </summary>
    Public Sub Add(ByVal Key As String, ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        mKeys.Add(Key, SymbolClassBreak)
        List.Add(SymbolClassBreak)
    End Sub

    ''' <summary>
    ''' Removes only the first list entry for which Equals is true. The key cleanup below runs only
    ''' when no entry matched.
    ''' </summary>
    Public Sub Remove(ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        ' Matching uses Equals, whereas the insert methods find their anchor by reference with Is.
        For i As Integer = 0 To List.Count - 1
            If CType(List.Item(i), SymbolClassBreakRenderer.ClassBreak).Equals(SymbolClassBreak) Then
                ' RemoveAt calls OnRemove before the entry leaves List, so the key cleanup has
                ' already run and the step below is skipped.
                List.RemoveAt(i) : Return
            End If
        Next
        ' Tries the item's own Key first; if that key holds a different item, or the item was
        ' stored under a caller-given key, the ElseIf finds it by value instead.
        If mKeys.ContainsKey(SymbolClassBreak.Key) AndAlso mKeys(SymbolClassBreak.Key).Equals(SymbolClassBreak) Then
            mKeys.Remove(SymbolClassBreak.Key)
        ElseIf mKeys.ContainsValue(SymbolClassBreak) Then
            ' Counts the values that precede the match; with values enumerated as A, B, C and B
            ' sought, iValue ends at 1.
            Dim iValue As Integer
            For Each vLoadingRenderer As SymbolClassBreakRenderer.ClassBreak In mKeys.Values
                If vLoadingRenderer.Equals(SymbolClassBreak) Then Exit For
                iValue += 1
            Next
            Dim iKey As Integer
            ' Removes the key at the same enumeration position as the matched value, relying on a
            ' Hashtable listing Keys and Values in matching order; with iValue 1 the second key
            ' goes.
            For Each sKey As String In mKeys.Keys
                If iKey = iValue Then
                    ' Returning right after Remove stops the For Each before it advances over the
                    ' changed table, which would throw.
                    mKeys.Remove(sKey) : Return
                End If
                iKey += 1
            Next
        End If
    End Sub


    Public Sub Remove(ByVal Key As String)
        ' An unknown key gives Nothing from the Hashtable indexer, so nothing else happens; a
        ' Nothing key throws.
        Dim vLoadingRenderer As SymbolClassBreakRenderer.ClassBreak = mKeys(Key)
        ' The map entry is dropped first, so the nested Remove only has to take the item out of
        ' the list.
        mKeys.Remove(Key)
        If vLoadingRenderer IsNot Nothing Then Remove(vLoadingRenderer)
    End Sub

    ''' <summary>
    ''' An index outside 0 to Count - 1 throws from the inherited list.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As SymbolClassBreakRenderer.ClassBreak
        Get
            Return CType(List.Item(index), SymbolClassBreakRenderer.ClassBreak)
        End Get
    End Property

    ''' <summary>
    ''' Gives Nothing for an unknown key instead of throwing, as the Hashtable indexer does.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Key As String) As SymbolClassBreakRenderer.ClassBreak
        Get
            Return CType(mKeys.Item(Key), SymbolClassBreakRenderer.ClassBreak)
        End Get
    End Property

    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return mKeys.ContainsKey(Key)
    End Function

    Public Function ContainsValue(ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak) As Boolean
        ' Compares every map value with Equals, so the cost grows with the number of entries.
        Return mKeys.ContainsValue(SymbolClassBreak)
    End Function

    Public Sub InsertBefore(ByVal BeforeSymbolClassBreak As SymbolClassBreakRenderer.ClassBreak, ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        For i As Integer = 0 To List.Count - 1
            ' If the anchor is not in the list, nothing is added and no error is raised; a
            ' duplicate key throws from mKeys.Add before List.Insert, leaving the list as it was.
            If List.Item(i) Is BeforeSymbolClassBreak Then mKeys.Add(SymbolClassBreak.Key, SymbolClassBreak) : List.Insert(i, SymbolClassBreak) : Exit For
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeSymbolClassBreak As SymbolClassBreakRenderer.ClassBreak, ByVal Key As String, ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is BeforeSymbolClassBreak Then mKeys.Add(Key, SymbolClassBreak) : List.Insert(i, SymbolClassBreak) : Exit For
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        ' An unknown BeforeKey yields Nothing, which matches no entry because CollectionBase
        ' rejects Nothing items, so the insert is skipped.
        Dim vSymbolClassBreak As SymbolClassBreakRenderer.ClassBreak = mKeys(BeforeKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolClassBreak Then mKeys.Add(SymbolClassBreak.Key, SymbolClassBreak) : List.Insert(i, SymbolClassBreak) : Exit For
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        Dim vSymbolClassBreak As SymbolClassBreakRenderer.ClassBreak = mKeys(BeforeKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolClassBreak Then mKeys.Add(Key, SymbolClassBreak) : List.Insert(i, SymbolClassBreak) : Exit For
        Next
    End Sub


    Public Sub InsertAfter(ByVal AfterSymbolClassBreak As SymbolClassBreakRenderer.ClassBreak, ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        For i As Integer = 0 To List.Count - 1
            ' Inserting at i + 1 puts the item right after the anchor; when the anchor is last, i
            ' + 1 equals Count and the item is appended.
            If List.Item(i) Is AfterSymbolClassBreak Then mKeys.Add(SymbolClassBreak.Key, SymbolClassBreak) : List.Insert(i + 1, SymbolClassBreak) : Exit For
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterSymbolClassBreak As SymbolClassBreakRenderer.ClassBreak, ByVal Key As String, ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is AfterSymbolClassBreak Then mKeys.Add(Key, SymbolClassBreak) : List.Insert(i + 1, SymbolClassBreak) : Exit For
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        Dim vSymbolClassBreak As SymbolClassBreakRenderer.ClassBreak = mKeys(AfterKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolClassBreak Then mKeys.Add(SymbolClassBreak.Key, SymbolClassBreak) : List.Insert(i + 1, SymbolClassBreak) : Exit For
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal SymbolClassBreak As SymbolClassBreakRenderer.ClassBreak)
        Dim vSymbolClassBreak As SymbolClassBreakRenderer.ClassBreak = mKeys(AfterKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolClassBreak Then mKeys.Add(Key, SymbolClassBreak) : List.Insert(i + 1, SymbolClassBreak) : Exit For
        Next
    End Sub

    ''' <summary>
    ''' A live view of the map's keys in Hashtable order; use the integer indexer for list order.
    ''' </summary>
    Public ReadOnly Property Keys() As ICollection
        Get
            Return mKeys.Keys()
        End Get
    End Property

    Public ReadOnly Property Values() As ICollection
        Get
            Return mKeys.Values()
        End Get
    End Property

    ''' <summary>
    ''' Clear empties the list without calling OnRemove for each item, so the map is emptied here to
    ''' stay in step.
    ''' </summary>
    Protected Overrides Sub OnClearComplete()
        mKeys.Clear()
    End Sub

    ''' <summary>
    ''' Runs before the item leaves the list, for List.RemoveAt, List.Remove and the removals made
    ''' by both Remove overloads.
    ''' </summary>
    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        If mKeys.ContainsValue(CType(value, SymbolClassBreakRenderer.ClassBreak).Key) Then
            mKeys.Remove(CType(value, SymbolClassBreakRenderer.ClassBreak).Key)
        ElseIf mKeys.ContainsValue(value) Then
            Dim iValue As Integer
            For Each vLoadingRenderer As SymbolClassBreakRenderer.ClassBreak In mKeys.Values
                If vLoadingRenderer.Equals(value) Then Exit For
                iValue += 1
            Next
            Dim iKey As Integer
            For Each sKey As String In mKeys.Keys
                If iKey = iValue Then
                    ' Leaving at once after the removal keeps the enumeration from continuing over
                    ' a modified table.
                    mKeys.Remove(sKey) : Return
                End If
                iKey += 1
            Next
        End If
    End Sub
End Class

''' <summary>
''' A keyed, ordered list of SymbolValueRenderer.Value items, built exactly like
''' SymbolClassBreakCollection: map first on insert, list hooks keep the map in step on removal and
''' clear.
''' </summary>
Public Class SymbolValueCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Holds the same items as the inherited list, keyed by string, in Hashtable order.
    ''' </summary>
    Private mKeys As Hashtable

    Public Sub New()
        mKeys = New Hashtable
    End Sub

    Public Sub Add(ByVal SymbolValue As SymbolValueRenderer.Value)
        mKeys.Add(SymbolValue.Key, SymbolValue)
        List.Add(SymbolValue)
    End Sub

    Public Sub Add(ByVal Key As String, ByVal SymbolValue As SymbolValueRenderer.Value)
        ' The given key replaces the item's Key in the map; a duplicate or Nothing key throws
        ' before List.Add.
        mKeys.Add(Key, SymbolValue)
        List.Add(SymbolValue)
    End Sub
    Public Sub Remove(ByVal SymbolValue As SymbolValueRenderer.Value)
        For i As Integer = 0 To List.Count - 1
            If CType(List.Item(i), SymbolValueRenderer.Value).Equals(SymbolValue) Then
                ' RemoveAt triggers OnRemove, which drops the map entry, so Return skips the
                ' fallback below.
                List.RemoveAt(i) : Return
            End If
        Next
        If mKeys.ContainsKey(SymbolValue.Key) AndAlso mKeys(SymbolValue.Key).Equals(SymbolValue) Then
            mKeys.Remove(SymbolValue.Key)
        ElseIf mKeys.ContainsValue(SymbolValue) Then
            Dim iValue As Integer
            ' Finds the matched value's position; e.g. values X, Y sought Y gives iValue 1, and
            ' the second key is then removed.
            For Each vLoadingRenderer As SymbolValueRenderer.Value In mKeys.Values
                If vLoadingRenderer.Equals(SymbolValue) Then Exit For
                iValue += 1
            Next
            Dim iKey As Integer
            For Each sKey As String In mKeys.Keys
                If iKey = iValue Then
                    mKeys.Remove(sKey) : Return
                End If
                iKey += 1
            Next
        End If
    End Sub


    Public Sub Remove(ByVal Key As String)
        Dim vLoadingRenderer As SymbolValueRenderer.Value = mKeys(Key)
        mKeys.Remove(Key)
        ' By now the key is gone from the map, so this call only needs to remove the item from the
        ' list.
        If vLoadingRenderer IsNot Nothing Then Remove(vLoadingRenderer)
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As SymbolValueRenderer.Value
        Get
            Return CType(List.Item(index), SymbolValueRenderer.Value)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal Key As String) As SymbolValueRenderer.Value
        Get
            Return CType(mKeys.Item(Key), SymbolValueRenderer.Value)
        End Get
    End Property

    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return mKeys.ContainsKey(Key)
    End Function

    Public Function ContainsValue(ByVal SymbolValue As SymbolValueRenderer.Value) As Boolean
        Return mKeys.ContainsValue(SymbolValue)
    End Function

    Public Sub InsertBefore(ByVal BeforeSymbolValue As SymbolValueRenderer.Value, ByVal SymbolValue As SymbolValueRenderer.Value)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is BeforeSymbolValue Then mKeys.Add(SymbolValue.Key, SymbolValue) : List.Insert(i, SymbolValue) : Exit For
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeSymbolValue As SymbolValueRenderer.Value, ByVal Key As String, ByVal SymbolValue As SymbolValueRenderer.Value)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is BeforeSymbolValue Then mKeys.Add(Key, SymbolValue) : List.Insert(i, SymbolValue) : Exit For
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal SymbolValue As SymbolValueRenderer.Value)
        ' The anchor is looked up by key, then found in the list by reference; an unknown key
        ' inserts nothing.
        Dim vSymbolValue As SymbolValueRenderer.Value = mKeys(BeforeKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolValue Then mKeys.Add(SymbolValue.Key, SymbolValue) : List.Insert(i, SymbolValue) : Exit For
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal SymbolValue As SymbolValueRenderer.Value)
        Dim vSymbolValue As SymbolValueRenderer.Value = mKeys(BeforeKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolValue Then mKeys.Add(Key, SymbolValue) : List.Insert(i, SymbolValue) : Exit For
        Next
    End Sub


    Public Sub InsertAfter(ByVal AfterSymbolValue As SymbolValueRenderer.Value, ByVal SymbolValue As SymbolValueRenderer.Value)
        For i As Integer = 0 To List.Count - 1
            ' The item lands at i + 1, directly after the anchor, or at the end when the anchor is
            ' last.
            If List.Item(i) Is AfterSymbolValue Then mKeys.Add(SymbolValue.Key, SymbolValue) : List.Insert(i + 1, SymbolValue) : Exit For
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterSymbolValue As SymbolValueRenderer.Value, ByVal Key As String, ByVal SymbolValue As SymbolValueRenderer.Value)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is AfterSymbolValue Then mKeys.Add(Key, SymbolValue) : List.Insert(i + 1, SymbolValue) : Exit For
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal SymbolValue As SymbolValueRenderer.Value)
        Dim vSymbolValue As SymbolValueRenderer.Value = mKeys(AfterKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolValue Then mKeys.Add(SymbolValue.Key, SymbolValue) : List.Insert(i + 1, SymbolValue) : Exit For
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal SymbolValue As SymbolValueRenderer.Value)
        Dim vSymbolValue As SymbolValueRenderer.Value = mKeys(AfterKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolValue Then mKeys.Add(Key, SymbolValue) : List.Insert(i + 1, SymbolValue) : Exit For
        Next
    End Sub

    Public ReadOnly Property Keys() As ICollection
        Get
            ' Key order here is the Hashtable's and need not match list order.
            Return mKeys.Keys()
        End Get
    End Property

    Public ReadOnly Property Values() As ICollection
        Get
            Return mKeys.Values()
        End Get
    End Property

    Protected Overrides Sub OnClearComplete()
        ' Keeps the map empty after Clear, which does not call OnRemove per item.
        mKeys.Clear()
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        If mKeys.ContainsValue(CType(value, SymbolValueRenderer.Value).Key) Then
            mKeys.Remove(CType(value, SymbolValueRenderer.Value).Key)
        ElseIf mKeys.ContainsValue(value) Then
            Dim iValue As Integer
            For Each vLoadingRenderer As SymbolValueRenderer.Value In mKeys.Values
                If vLoadingRenderer.Equals(value) Then Exit For
                iValue += 1
            Next
            Dim iKey As Integer
            For Each sKey As String In mKeys.Keys
                If iKey = iValue Then
                    mKeys.Remove(sKey) : Return
                End If
                iKey += 1
            Next
        End If
    End Sub
End Class

''' <summary>
''' The same keyed, ordered list design applied to SymbolRendererBase items, with identical add,
''' insert and removal rules.
''' </summary>
Public Class SymbolRendererBaseCollection
    Inherits CollectionBase

    Private mKeys As Hashtable

    Public Sub New()
        mKeys = New Hashtable
    End Sub

    Public Sub Add(ByVal SymbolRendererBase As SymbolRendererBase)
        ' A duplicate or Nothing Key throws here, so the list is only changed once the map accepts
        ' the key.
        mKeys.Add(SymbolRendererBase.Key, SymbolRendererBase)
        List.Add(SymbolRendererBase)
    End Sub

    Public Sub Add(ByVal Key As String, ByVal SymbolRendererBase As SymbolRendererBase)
        mKeys.Add(Key, SymbolRendererBase)
        List.Add(SymbolRendererBase)
    End Sub
    Public Sub Remove(ByVal SymbolRendererBase As SymbolRendererBase)
        For i As Integer = 0 To List.Count - 1
            ' Only the first entry for which Equals is true is removed.
            If CType(List.Item(i), SymbolRendererBase).Equals(SymbolRendererBase) Then
                List.RemoveAt(i) : Return
            End If
        Next
        ' Falls back to the value scan when the item's Key holds a different item or the item was
        ' stored under another key.
        If mKeys.ContainsKey(SymbolRendererBase.Key) AndAlso mKeys(SymbolRendererBase.Key).Equals(SymbolRendererBase) Then
            mKeys.Remove(SymbolRendererBase.Key)
        ElseIf mKeys.ContainsValue(SymbolRendererBase) Then
            Dim iValue As Integer
            For Each vLoadingRenderer As SymbolRendererBase In mKeys.Values
                If vLoadingRenderer.Equals(SymbolRendererBase) Then Exit For
                iValue += 1
            Next
            Dim iKey As Integer
            For Each sKey As String In mKeys.Keys
                If iKey = iValue Then
                    mKeys.Remove(sKey) : Return
                End If
                iKey += 1
            Next
        End If
    End Sub


    Public Sub Remove(ByVal Key As String)
        Dim vLoadingRenderer As SymbolRendererBase = mKeys(Key)
        mKeys.Remove(Key)
        ' The nested Remove finds the item in the list and takes it out; its map entry was already
        ' dropped above.
        If vLoadingRenderer IsNot Nothing Then Remove(vLoadingRenderer)
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As SymbolRendererBase
        Get
            Return CType(List.Item(index), SymbolRendererBase)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal Key As String) As SymbolRendererBase
        Get
            ' Returns Nothing when the key is unknown.
            Return CType(mKeys.Item(Key), SymbolRendererBase)
        End Get
    End Property

    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return mKeys.ContainsKey(Key)
    End Function

    Public Function ContainsValue(ByVal SymbolRendererBase As SymbolRendererBase) As Boolean
        Return mKeys.ContainsValue(SymbolRendererBase)
    End Function

    Public Sub InsertBefore(ByVal BeforeSymbolRendererBase As SymbolRendererBase, ByVal SymbolRendererBase As SymbolRendererBase)
        For i As Integer = 0 To List.Count - 1
            ' Anchor found by reference; if absent, the call silently does nothing.
            If List.Item(i) Is BeforeSymbolRendererBase Then mKeys.Add(SymbolRendererBase.Key, SymbolRendererBase) : List.Insert(i, SymbolRendererBase) : Exit For
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeSymbolRendererBase As SymbolRendererBase, ByVal Key As String, ByVal SymbolRendererBase As SymbolRendererBase)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is BeforeSymbolRendererBase Then mKeys.Add(Key, SymbolRendererBase) : List.Insert(i, SymbolRendererBase) : Exit For
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal SymbolRendererBase As SymbolRendererBase)
        ' A missing BeforeKey gives Nothing, which no list entry matches, so nothing is inserted.
        Dim vSymbolRendererBase As SymbolRendererBase = mKeys(BeforeKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolRendererBase Then mKeys.Add(SymbolRendererBase.Key, SymbolRendererBase) : List.Insert(i, SymbolRendererBase) : Exit For
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal SymbolRendererBase As SymbolRendererBase)
        Dim vSymbolRendererBase As SymbolRendererBase = mKeys(BeforeKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolRendererBase Then mKeys.Add(Key, SymbolRendererBase) : List.Insert(i, SymbolRendererBase) : Exit For
        Next
    End Sub


    Public Sub InsertAfter(ByVal AfterSymbolRendererBase As SymbolRendererBase, ByVal SymbolRendererBase As SymbolRendererBase)
        For i As Integer = 0 To List.Count - 1
            ' Inserting at i + 1 places the item just after the anchor.
            If List.Item(i) Is AfterSymbolRendererBase Then mKeys.Add(SymbolRendererBase.Key, SymbolRendererBase) : List.Insert(i + 1, SymbolRendererBase) : Exit For
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterSymbolRendererBase As SymbolRendererBase, ByVal Key As String, ByVal SymbolRendererBase As SymbolRendererBase)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is AfterSymbolRendererBase Then mKeys.Add(Key, SymbolRendererBase) : List.Insert(i + 1, SymbolRendererBase) : Exit For
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal SymbolRendererBase As SymbolRendererBase)
        Dim vSymbolRendererBase As SymbolRendererBase = mKeys(AfterKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolRendererBase Then mKeys.Add(SymbolRendererBase.Key, SymbolRendererBase) : List.Insert(i + 1, SymbolRendererBase) : Exit For
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal SymbolRendererBase As SymbolRendererBase)
        Dim vSymbolRendererBase As SymbolRendererBase = mKeys(AfterKey)
        For i As Integer = 0 To List.Count - 1
            If List.Item(i) Is vSymbolRendererBase Then mKeys.Add(Key, SymbolRendererBase) : List.Insert(i + 1, SymbolRendererBase) : Exit For
        Next
    End Sub

    Public ReadOnly Property Keys() As ICollection
        Get
            Return mKeys.Keys()
        End Get
    End Property

    ''' <summary>
    ''' Values come back in Hashtable order, not list order.
    ''' </summary>
    Public ReadOnly Property Values() As ICollection
        Get
            Return mKeys.Values()
        End Get
    End Property

    Protected Overrides Sub OnClearComplete()
        ' Clear skips OnRemove, so the map is cleared here instead.
        mKeys.Clear()
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        If mKeys.ContainsValue(CType(value, SymbolRendererBase).Key) Then
            mKeys.Remove(CType(value, SymbolRendererBase).Key)
        ElseIf mKeys.ContainsValue(value) Then
            Dim iValue As Integer
            ' Counts values before the match, then the key loop below removes the key at that same
            ' position.
            For Each vLoadingRenderer As SymbolRendererBase In mKeys.Values
                If vLoadingRenderer.Equals(value) Then Exit For
                iValue += 1
            Next
            Dim iKey As Integer
            For Each sKey As String In mKeys.Keys
                If iKey = iValue Then
                    ' Return right after removal ends the enumeration before it can advance over
                    ' the changed table.
                    mKeys.Remove(sKey) : Return
                End If
                iKey += 1
            Next
        End If
    End Sub
End Class
