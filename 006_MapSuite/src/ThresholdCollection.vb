Imports MapSuite.Geometry

''' <summary>Represents collection of Threshold objects.</summary>
''' <remarks></remarks>
<Serializable()> _
Public Class ThresholdCollection
    Inherits CollectionBase
    ''' <summary>
    ''' Key lookup kept beside the ordered list that CollectionBase holds. List order decides
    ''' Item(index); the table serves Item(key), Keys, Values and the Contains checks.
    ''' </summary>
    Private mKeys As New Hashtable

    '---------------------------------------------------------------
    ' Sub:		Add--Add object to collection.
    '     Item--Access item by ordinal.
    '    Keys--Keys are strings.
    'Values--Get values collection.
    '  Remove--Remove object from collection.
    '---------------------------------------------------------------

    ' Add items to the ThresholdCollection object.
    Public Overloads Sub Add(ByVal Threshold As Threshold)
        ' The key is added first, so a duplicate or Nothing key makes Hashtable.Add throw
        ' before the list grows.
        mKeys.Add(Threshold.Key, Threshold)
        List.Add(Threshold)
    End Sub

    ''' <summary>
    ''' Stores the threshold under the given key instead of its own Key.
    ''' </summary>
    Public Overloads Sub Add(ByVal Key As String, ByVal Threshold As Threshold)
        mKeys.Add(Key, Threshold)
        Try
            List.Add(Threshold)
        Catch
            mKeys.Remove(Key)
            Throw
        End Try
    End Sub

    ' Remove items.
    Public Overloads Sub Remove(ByVal Threshold As Threshold)
        Dim i As Integer
        ' Remove from ArrayList.
        For i = 0 To List.Count - 1
            ' Matched with Equals, and only the first match is removed.
            If CType(List.Item(i), Threshold).Equals(Threshold) Then
                ' RemoveAt goes through CollectionBase, so OnRemove drops this entry's key
                ' before it leaves the list and the cleanup below is not needed.
                List.RemoveAt(i)
                Return
            End If
        Next

        If mKeys.ContainsValue(Threshold.Key) Then
            mKeys.Remove(Threshold.Key)
        ElseIf mKeys.ContainsValue(Threshold) Then
            ' The table maps key to threshold, so removing an entry by value works by
            ' position. This finds the value's position in Values, then removes the key at the
            ' same position in Keys. Hashtable enumerates both in the same bucket order while
            ' it is unchanged. For example, if values enumerate as A, B, C and B is the
            ' target, count is 1 and the second key is removed.
            Dim currentThreshold As Threshold
            Dim count As Integer = 0
            For Each currentThreshold In mKeys.Values
                If currentThreshold.Equals(Threshold) Then
                    Exit For
                End If
                count += 1
            Next

            Dim keyIndex As Integer = 0
            Dim key As String
            For Each key In mKeys.Keys
                If keyIndex = count Then
                    mKeys.Remove(key)
                    ' Return stops after one key. A threshold stored under two keys keeps the
                    ' later one.
                    Return
                End If
                keyIndex += 1
            Next
        End If
    End Sub

    Public Overloads Sub Remove(ByVal Key As String)
        ' Looked up before the key is removed, since afterwards the key finds nothing. A
        ' missing key yields Nothing, and then nothing is removed.
        Dim testThreshold As Threshold = CType(mKeys(Key), Threshold)
        mKeys.Remove(Key)
        If testThreshold IsNot Nothing Then Remove(testThreshold)
    End Sub

    'Get By Index (ordinal).
    Default Public ReadOnly Property Item(ByVal index As Integer) As Threshold
        Get
            ' Follows list order, including insert positions. An index outside 0 to Count - 1
            ' throws.
            Return CType(List(index), Threshold)
        End Get
    End Property
    'Get by key.
    Default Public ReadOnly Property Item(ByVal Key As String) As Threshold
        Get
            ' An unknown key returns Nothing instead of throwing.
            Return CType(mKeys(Key), Threshold)
        End Get
    End Property

    ' Contains(key).
    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return mKeys.ContainsKey(Key)
    End Function

    ' Contains(Threshold).
    Public Function ContainsValue(ByVal Threshold As Threshold) As Boolean
        ' Scans every value, so the cost grows with the number of keys.
        Return mKeys.ContainsValue(Threshold)
    End Function

    ' Insert Threshold before another Threshold.
    Overloads Sub InsertBefore(ByVal BeforeThreshold As Threshold, ByVal Threshold As Threshold)
        Dim i As Integer
        ' Matches by reference with Is, unlike Remove, which uses Equals. If BeforeThreshold
        ' is not in the list, nothing is inserted and no key is added.
        For i = 0 To List.Count - 1
            If List.Item(i) Is BeforeThreshold Then
                ' Added before the insert, so a duplicate key throws before the new threshold
                ' is in the list.
                mKeys.Add(Threshold.Key, Threshold)
                List.Insert(i, Threshold)
                Exit For
            End If
        Next
    End Sub

    Overloads Sub InsertBefore(ByVal BeforeThreshold As Threshold, ByVal Key As String, ByVal Threshold As Threshold)
        Dim i As Integer
        For i = 0 To List.Count - 1
            If List.Item(i) Is BeforeThreshold Then
                mKeys.Add(Key, Threshold)
                List.Insert(i, Threshold)
                Exit For
            End If
        Next
    End Sub

    Overloads Sub InsertBefore(ByVal BeforeKey As String, ByVal Threshold As Threshold)
        ' An unknown BeforeKey gives Nothing. Nothing matches no entry, because CollectionBase
        ' refuses Nothing items, so the call does nothing.
        Dim BeforeThreshold As Threshold = CType(mKeys(BeforeKey), Threshold)
        Dim i As Integer
        For i = 0 To List.Count - 1
            If List.Item(i) Is BeforeThreshold Then
                mKeys.Add(Threshold.Key, Threshold)
                List.Insert(i, Threshold)
                Exit For
            End If
        Next
    End Sub

    Overloads Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal Threshold As Threshold)
        Dim BeforeThreshold As Threshold = CType(mKeys(BeforeKey), Threshold)
        Dim i As Integer
        For i = 0 To List.Count - 1
            If List.Item(i) Is BeforeThreshold Then
                mKeys.Add(Key, Threshold)
                List.Insert(i, Threshold)
                Exit For
            End If
        Next
    End Sub

    ' Insert Threshold after another Threshold.
    Overloads Sub InsertAfter(ByVal AfterThreshold As Threshold, ByVal Threshold As Threshold)
        Dim i As Integer
        For i = 0 To List.Count - 1
            If List.Item(i) Is AfterThreshold Then
                ' When AfterThreshold is last, i + 1 equals Count and Insert appends.
                mKeys.Add(Threshold.Key, Threshold)
                List.Insert(i + 1, Threshold)
                Exit For
            End If
        Next
    End Sub

    Overloads Sub InsertAfter(ByVal AfterThreshold As Threshold, ByVal Key As String, ByVal Threshold As Threshold)
        Dim i As Integer
        For i = 0 To List.Count - 1
            If List.Item(i) Is AfterThreshold Then
                mKeys.Add(Key, Threshold)
                List.Insert(i + 1, Threshold)
                Exit For
            End If
        Next
    End Sub

    Overloads Sub InsertAfter(ByVal AfterKey As String, ByVal Threshold As Threshold)
        ' An unknown AfterKey gives Nothing and the call does nothing, as with InsertBefore.
        Dim AfterThreshold As Threshold = CType(mKeys(AfterKey), Threshold)
        Dim i As Integer
        For i = 0 To List.Count - 1
            If List.Item(i) Is AfterThreshold Then
                mKeys.Add(Threshold.Key, Threshold)
                List.Insert(i + 1, Threshold)
                Exit For
            End If
        Next
    End Sub

    Overloads Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal Threshold As Threshold)
        Dim AfterThreshold As Threshold = CType(mKeys(AfterKey), Threshold)
        Dim i As Integer
        For i = 0 To List.Count - 1
            If List.Item(i) Is AfterThreshold Then
                mKeys.Add(Key, Threshold)
                List.Insert(i + 1, Threshold)
                Exit For
            End If
        Next
    End Sub

    ' Get key collection.
    Public ReadOnly Property Keys() As ICollection
        Get
            ' Hashtable order, not list order.
            Return mKeys.Keys
        End Get
    End Property

    ' Get values collection.
    Public ReadOnly Property Values() As ICollection
        Get
            Return mKeys.Values
        End Get
    End Property

    ' Clear Item from HashTable when ArrayList is cleared.
    Protected Overrides Sub OnClearComplete()
        ' Clear does not call OnRemove for each item, so the key table is emptied here.
        mKeys.Clear()
    End Sub

    ' Clear Item from HashTable when Item is removed from ArrayList.
    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        If mKeys.ContainsValue(CType(value, Threshold).Key) Then
            mKeys.Remove(CType(value, Threshold).Key)
        ElseIf mKeys.ContainsValue(value) Then
            ' Same positional lookup as in Remove(Threshold). The value's index in Values
            ' selects the key at that index in Keys.
            Dim currentThreshold As Threshold
            Dim count As Integer = 0
            For Each currentThreshold In mKeys.Values
                If currentThreshold.Equals(value) Then
                    Exit For
                End If
                count += 1
            Next

            Dim keyIndex As Integer = 0
            Dim key As String
            For Each key In mKeys.Keys
                If keyIndex = count Then
                    mKeys.Remove(key)
                    Return
                End If
                keyIndex += 1
            Next
        End If
    End Sub

End Class
