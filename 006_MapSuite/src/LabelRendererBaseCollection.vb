''' <summary>
''' Keeps label renderers in two structures at once. The CollectionBase list sets index order, and a
''' Hashtable maps string keys to renderers for lookup by name. Each add or insert writes the key
''' first and the list second, so a key clash throws before the list changes. Removals from the list
''' pass through OnRemove, which drops the matching hashtable entry, and Clear empties the hashtable
''' through OnClearComplete. Keys and Values come from the hashtable, so they follow hash order
''' rather than list order.
''' </summary>
Public Class LabelRendererBaseCollection
    Inherits System.Collections.CollectionBase
    Private mKeys As New System.Collections.Hashtable

    Public Sub Add(ByVal LabelRendererBase As LabelRendererBase)
        ' A null or repeated key throws before the renderer is appended to the list.
        mKeys.Add(LabelRendererBase.Key, LabelRendererBase)
        Me.List.Add(LabelRendererBase)
    End Sub

    Public Sub Add(ByVal Key As String, ByVal LabelRendererBase As LabelRendererBase)
        mKeys.Add(Key, LabelRendererBase)
        Me.List.Add(LabelRendererBase)
    End Sub

    ''' <summary>
    ''' Matches with Equals rather than Is and removes only the first match. RemoveAt fires
    ''' OnRemove, which clears the key, so the code after the loop runs only when no list entry
    ''' matched.
    ''' </summary>
    Public Sub Remove(ByVal LabelRendererBase As LabelRendererBase)
        For i As Integer = 0 To Me.List.Count - 1
            If CType(Me.List.Item(i), MapSuite.LabelRendererBase).Equals(LabelRendererBase) = True Then
                Me.List.RemoveAt(i)
                Exit Sub
            End If
        Next
        If mKeys.ContainsValue(LabelRendererBase.Key) = True Then
            mKeys.Remove(LabelRendererBase.Key)
        ElseIf mKeys.ContainsValue(LabelRendererBase) = True Then
            Dim index As Integer = 0
            For Each item As LabelRendererBase In mKeys.Values
                If item.Equals(LabelRendererBase) = True Then
                    Exit For
                End If
                index += 1
            Next
            Dim count As Integer = 0
            For Each item As String In mKeys.Keys
                If count = index Then
                    mKeys.Remove(item)
                    Exit For
                End If
                count += 1
            Next
        End If
    End Sub

    Public Sub Remove(ByVal Key As String)
        ' With an unknown key, value is Nothing and nothing is removed.
        Dim value As LabelRendererBase = CType(mKeys.Item(Key), LabelRendererBase)
        ' The key is removed first, so when the list removal below fires OnRemove, the renderer is
        ' found by value only if it is also stored under another key, and that key is dropped too.
        mKeys.Remove(Key)
        If value IsNot Nothing Then Me.Remove(CType(value, LabelRendererBase))
    End Sub

    ''' <summary>
    ''' Index order is the list order built by Add and the Insert methods, not hashtable order.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As LabelRendererBase
        Get
            Return CType(Me.List.Item(index), LabelRendererBase)
        End Get
    End Property

    ''' <summary>
    ''' An unknown key returns Nothing rather than throwing, while a Nothing key makes Hashtable
    ''' throw.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As String) As LabelRendererBase
        Get
            Return CType(mKeys.Item(Key), LabelRendererBase)
        End Get
    End Property

    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return mKeys.ContainsKey(Key)
    End Function

    ''' <summary>
    ''' Scans the stored renderers with Equals, one by one, rather than using a hash lookup.
    ''' </summary>
    Public Function ContainsValue(ByVal LabelRendererBase As LabelRendererBase) As Boolean
        Return mKeys.ContainsValue(LabelRendererBase)
    End Function

    ''' <summary>
    ''' The anchor is found by reference (Is). With anchor B at index 1 in [A, B, C], the new
    ''' renderer X goes to index 1, giving [A, X, B, C]. If no entry is the anchor, neither the list
    ''' nor the hashtable changes.
    ''' </summary>
    Public Sub InsertBefore(ByVal BeforeLabelRendererBase As LabelRendererBase, ByVal LabelRendererBase As LabelRendererBase)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is BeforeLabelRendererBase Then
                mKeys.Add(LabelRendererBase.Key, LabelRendererBase)
                Me.List.Insert(i, LabelRendererBase)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeLabelRendererBase As LabelRendererBase, ByVal Key As String, ByVal LabelRendererBase As LabelRendererBase)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is BeforeLabelRendererBase Then
                mKeys.Add(Key, LabelRendererBase)
                Me.List.Insert(i, LabelRendererBase)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' An unknown BeforeKey gives Nothing. CollectionBase rejects null items, so no list entry can
    ''' be Nothing and nothing is inserted.
    ''' </summary>
    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal LabelRendererBase As LabelRendererBase)
        Dim Value As LabelRendererBase = CType(mKeys.Item(BeforeKey), LabelRendererBase)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is Value Then
                mKeys.Add(LabelRendererBase.Key, LabelRendererBase)
                Me.List.Insert(i, LabelRendererBase)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal LabelRendererBase As LabelRendererBase)
        Dim Value As LabelRendererBase = CType(mKeys.Item(BeforeKey), LabelRendererBase)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is Value Then
                mKeys.Add(Key, LabelRendererBase)
                Me.List.Insert(i, LabelRendererBase)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Inserts at the anchor's index plus one, so anchor B at index 1 in [A, B, C] gives [A, B, X,
    ''' C]. An anchor in the last slot makes this an append.
    ''' </summary>
    Public Sub InsertAfter(ByVal AfterLabelRendererBase As LabelRendererBase, ByVal LabelRendererBase As LabelRendererBase)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is AfterLabelRendererBase Then
                mKeys.Add(LabelRendererBase.Key, LabelRendererBase)
                Me.List.Insert(i + 1, LabelRendererBase)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterLabelRendererBase As LabelRendererBase, ByVal Key As String, ByVal LabelRendererBase As LabelRendererBase)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is AfterLabelRendererBase Then
                mKeys.Add(Key, LabelRendererBase)
                Me.List.Insert(i + 1, LabelRendererBase)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal LabelRendererBase As LabelRendererBase)
        Dim Value As LabelRendererBase = CType(mKeys.Item(AfterKey), LabelRendererBase)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is Value Then
                mKeys.Add(LabelRendererBase.Key, LabelRendererBase)
                Me.List.Insert(i + 1, LabelRendererBase)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal LabelRendererBase As LabelRendererBase)
        Dim Value As LabelRendererBase = CType(mKeys.Item(AfterKey), LabelRendererBase)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is Value Then
                mKeys.Add(Key, LabelRendererBase)
                Me.List.Insert(i + 1, LabelRendererBase)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the hashtable's own key view, in hash order, not in the order of the list.
    ''' </summary>
    Public ReadOnly Property Keys() As System.Collections.ICollection
        Get
            Return mKeys.Keys
        End Get
    End Property

    Public ReadOnly Property Values() As System.Collections.ICollection
        Get
            Return mKeys.Values
        End Get
    End Property

    ''' <summary>
    ''' Runs after the list is emptied, so no key outlives its renderer.
    ''' </summary>
    Protected Overrides Sub OnClearComplete()
        mKeys.Clear()
    End Sub

    ''' <summary>
    ''' CollectionBase calls this before each list removal, including the RemoveAt in Remove. The
    ''' ElseIf branch finds the renderer's position among the values and deletes the key at the same
    ''' position in Keys, relying on the matching enumeration order.
    ''' </summary>
    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        If mKeys.ContainsValue(CType(value, LabelRendererBase).Key) = True Then
            mKeys.Remove(CType(value, LabelRendererBase).Key)
        ElseIf mKeys.ContainsValue(value) = True Then
            Dim index2 As Integer = 0
            For Each item As LabelRendererBase In mKeys.Values
                If item.Equals(value) = True Then
                    Exit For
                End If
                index2 += 1
            Next
            Dim count As Integer = 0
            For Each item As String In mKeys.Keys
                If count = index2 Then
                    mKeys.Remove(item)
                    Exit For
                End If
                count += 1
            Next
        End If
    End Sub
End Class
