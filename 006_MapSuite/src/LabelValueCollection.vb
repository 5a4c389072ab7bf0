''' <summary>
''' Holds LabelValueRenderer.LabelValue entries in two places: the CollectionBase list, which fixes
''' their index order, and a Hashtable from string key to entry for lookup by name. Adds and inserts
''' write the key before touching the list, so a duplicate key leaves the list as it was. List
''' removals pass through OnRemove, which deletes the matching key, and Clear empties the hashtable
''' in OnClearComplete. Keys and Values come from the hashtable and so follow hash order, not list
''' order.
''' </summary>
Public Class LabelValueCollection
    Inherits System.Collections.CollectionBase
    Private mKeys As New System.Collections.Hashtable

    Public Sub Add(ByVal LabelValue As LabelValueRenderer.LabelValue)
        ' The key map is filled first, so a null or duplicate key makes Hashtable.Add throw before
        ' the entry is listed.
        mKeys.Add(LabelValue.Key, LabelValue)
        Me.List.Add(LabelValue)
    End Sub

    Public Sub Add(ByVal Key As String, ByVal LabelValue As LabelValueRenderer.LabelValue)
        mKeys.Add(Key, LabelValue)
        Me.List.Add(LabelValue)
    End Sub

    ''' <summary>
    ''' Finds the first entry equal by Equals and removes it by index. That RemoveAt fires OnRemove,
    ''' which deletes its key, so the lines after the loop run only when no entry matched.
    ''' </summary>
    Public Sub Remove(ByVal LabelValue As LabelValueRenderer.LabelValue)
        For i As Integer = 0 To Me.List.Count - 1
            If CType(Me.List.Item(i), LabelValueRenderer.LabelValue).Equals(LabelValue) = True Then
                Me.List.RemoveAt(i)
                Exit Sub
            End If
        Next
        If mKeys.ContainsValue(LabelValue.Key) = True Then
            mKeys.Remove(LabelValue.Key)
        ElseIf mKeys.ContainsValue(LabelValue) = True Then
            Dim index As Integer = 0
            For Each item As LabelValueRenderer.LabelValue In mKeys.Values
                If item.Equals(LabelValue) = True Then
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
        ' An unknown key yields Nothing, and then nothing is removed.
        Dim value As LabelValueRenderer.LabelValue = CType(mKeys.Item(Key), LabelValueRenderer.LabelValue)
        ' Because the key is already gone when OnRemove runs for the removal below, OnRemove's
        ' value search succeeds only if the same entry sits under a second key, and then it
        ' removes that key too.
        mKeys.Remove(Key)
        If value IsNot Nothing Then Me.Remove(CType(value, LabelValueRenderer.LabelValue))
    End Sub

    ''' <summary>
    ''' Positions follow the list, so they shift by one for every entry inserted or removed before
    ''' them.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As LabelValueRenderer.LabelValue
        Get
            Return CType(Me.List.Item(index), LabelValueRenderer.LabelValue)
        End Get
    End Property

    ''' <summary>
    ''' Yields Nothing for an unknown key, and Hashtable throws for a Nothing key.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As String) As LabelValueRenderer.LabelValue
        Get
            Return CType(mKeys.Item(Key), LabelValueRenderer.LabelValue)
        End Get
    End Property

    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return mKeys.ContainsKey(Key)
    End Function

    ''' <summary>
    ''' A linear scan of the stored entries using Equals.
    ''' </summary>
    Public Function ContainsValue(ByVal LabelValue As LabelValueRenderer.LabelValue) As Boolean
        Return mKeys.ContainsValue(LabelValue)
    End Function

    ''' <summary>
    ''' The anchor must be the same object (Is). With anchor B at index 1 in [A, B, C], X takes
    ''' index 1: [A, X, B, C]. With no match, neither structure is touched.
    ''' </summary>
    Public Sub InsertBefore(ByVal BeforeLabelValue As LabelValueRenderer.LabelValue, ByVal LabelValue As LabelValueRenderer.LabelValue)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is BeforeLabelValue Then
                mKeys.Add(LabelValue.Key, LabelValue)
                Me.List.Insert(i, LabelValue)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeLabelValue As LabelValueRenderer.LabelValue, ByVal Key As String, ByVal LabelValue As LabelValueRenderer.LabelValue)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is BeforeLabelValue Then
                mKeys.Add(Key, LabelValue)
                Me.List.Insert(i, LabelValue)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' If BeforeKey is unknown, Value is Nothing. CollectionBase refuses null items, so no list
    ''' entry matches and nothing is added.
    ''' </summary>
    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal LabelValue As LabelValueRenderer.LabelValue)
        Dim Value As LabelValueRenderer.LabelValue = CType(mKeys.Item(BeforeKey), LabelValueRenderer.LabelValue)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is Value Then
                mKeys.Add(LabelValue.Key, LabelValue)
                Me.List.Insert(i, LabelValue)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal LabelValue As LabelValueRenderer.LabelValue)
        Dim Value As LabelValueRenderer.LabelValue = CType(mKeys.Item(BeforeKey), LabelValueRenderer.LabelValue)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is Value Then
                mKeys.Add(Key, LabelValue)
                Me.List.Insert(i, LabelValue)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the anchor's index plus one: anchor B at index 1 in [A, B, C] yields [A, B, X, C]. An
    ''' anchor at the end appends X.
    ''' </summary>
    Public Sub InsertAfter(ByVal AfterLabelValue As LabelValueRenderer.LabelValue, ByVal LabelValue As LabelValueRenderer.LabelValue)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is AfterLabelValue Then
                mKeys.Add(LabelValue.Key, LabelValue)
                Me.List.Insert(i + 1, LabelValue)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterLabelValue As LabelValueRenderer.LabelValue, ByVal Key As String, ByVal LabelValue As LabelValueRenderer.LabelValue)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is AfterLabelValue Then
                mKeys.Add(Key, LabelValue)
                Me.List.Insert(i + 1, LabelValue)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' An unknown AfterKey leaves both the list and the hashtable unchanged, for the same reason as
    ''' in InsertBefore by key.
    ''' </summary>
    Public Sub InsertAfter(ByVal AfterKey As String, ByVal LabelValue As LabelValueRenderer.LabelValue)
        Dim Value As LabelValueRenderer.LabelValue = CType(mKeys.Item(AfterKey), LabelValueRenderer.LabelValue)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is Value Then
                mKeys.Add(LabelValue.Key, LabelValue)
                Me.List.Insert(i + 1, LabelValue)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal LabelValue As LabelValueRenderer.LabelValue)
        Dim Value As LabelValueRenderer.LabelValue = CType(mKeys.Item(AfterKey), LabelValueRenderer.LabelValue)
        For i As Integer = 0 To Me.List.Count - 1
            If Me.List.Item(i) Is Value Then
                mKeys.Add(Key, LabelValue)
                Me.List.Insert(i + 1, LabelValue)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the hashtable's key view, ordered by hash rather than by list position.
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
    ''' Runs once the list is emptied, so the key map is emptied with it.
    ''' </summary>
    Protected Overrides Sub OnClearComplete()
        mKeys.Clear()
    End Sub

    ''' <summary>
    ''' Fires before each list removal, so keys stay in step when RemoveAt is called directly or
    ''' through Remove. The ElseIf branch counts the entry's position among the values and removes
    ''' the key at that same position.
    ''' </summary>
    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        If mKeys.ContainsValue(CType(value, LabelValueRenderer.LabelValue).Key) = True Then
            mKeys.Remove(CType(value, LabelValueRenderer.LabelValue).Key)
        ElseIf mKeys.ContainsValue(value) = True Then
            Dim index2 As Integer = 0
            For Each item As LabelValueRenderer.LabelValue In mKeys.Values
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
