''' <summary>
''' Ordered list of layers plus a Hashtable from text key to layer. Add and the Insert methods
''' write the key first, so a duplicate or Nothing key throws before the layer reaches the list.
''' </summary>
Public Class DynamicLayerCollection
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' A key-to-layer table kept beside the inherited List, which alone holds the order. Layers
    ''' added with an explicit key are found under that key, not their own Key.
    ''' </summary>
    Private mKeys As New System.Collections.Hashtable

    Public Sub Add(ByVal DynamicLayer As DynamicLayer)
        ' Reads the layer's own Key, so a Nothing layer throws here before the table is touched.
        mKeys.Add(DynamicLayer.Key, DynamicLayer)
        MyBase.List.Add(DynamicLayer)
    End Sub

    Public Sub Add(ByVal Key As String, ByVal DynamicLayer As DynamicLayer)
        mKeys.Add(Key, DynamicLayer)
        ' If List.Add throws, the key is taken out again and the same exception rethrown, so table
        ' and list stay in step. Example: a Nothing layer passes Hashtable.Add, since values may
        ' be Nothing, then CollectionBase rejects it and the key is dropped.
        Try
            MyBase.List.Add(DynamicLayer)
        Catch
            mKeys.Remove(Key)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' List.RemoveAt triggers onRemove, which drops the key, so the checks below run only when
    ''' no list entry matched.
    ''' </summary>
    Public Shadows Sub Remove(ByVal DynamicLayer As DynamicLayer)
        Dim count As Integer
        For count = 0 To MyBase.List.Count - 1
            ' Equals decides the match here, while the Insert methods use Is on their anchor.
            If CType(MyBase.List.Item(count), DynamicLayer).Equals(DynamicLayer) Then
                MyBase.List.RemoveAt(count)
                Exit Sub
            End If
        Next
        If mKeys.ContainsValue(DynamicLayer.Key) Then
            mKeys.Remove(DynamicLayer.Key)
        Else
            ' Fallback for a layer found in the table but not the list. Hashtable Keys and Values
            ' enumerate in the same order, so the layer's position among the values picks its key.
            ' Example: values L1, L2 with the layer L2 give valueIndex 1, and the second key is
            ' removed.
            If mKeys.ContainsValue(DynamicLayer) Then
                Dim valueIndex As Integer = 0
                For Each ol As DynamicLayer In mKeys.Values
                    If ol.Equals(DynamicLayer) Then
                        Exit For
                    Else
                        valueIndex += 1
                    End If
                Next

                Dim keyIndex As Integer = 0
                For Each key As String In mKeys.Keys
                    If keyIndex = valueIndex Then
                        mKeys.Remove(key)
                        ' Exiting at once keeps the Keys enumerator from moving on after the table
                        ' changed, which would throw.
                        Exit Sub
                    End If
                    keyIndex += 1
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' An unknown key removes nothing.
    ''' </summary>
    Public Shadows Sub Remove(ByVal Key As String)
        Dim DynamicLayer As DynamicLayer
        ' An absent key gives Nothing, and a Nothing key throws ArgumentNullException.
        DynamicLayer = CType(mKeys.Item(Key), DynamicLayer)
        mKeys.Remove(Key)
        ' The key is dropped first, then the layer leaves the list.
        If DynamicLayer IsNot Nothing Then Me.Remove(DynamicLayer)
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As DynamicLayer
        Get
            ' An out-of-range index throws from the inner list.
            Return CType(MyBase.List.Item(index), DynamicLayer)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal Key As String) As DynamicLayer
        Get
            ' Returns Nothing for an unknown key.
            Return CType(mKeys.Item(Key), DynamicLayer)
        End Get
    End Property

    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return mKeys.ContainsKey(Key)
    End Function

    Public Function ContainsValue(ByVal DynamicLayer As DynamicLayer) As Boolean
        ' A linear scan of the table with Equals.
        Return mKeys.ContainsValue(DynamicLayer)
    End Function

    Public Sub InsertBefore(ByVal BeforeDynamicLayer As DynamicLayer, ByVal DynamicLayer As DynamicLayer)
        For count As Integer = 0 To MyBase.List.Count - 1
            ' With no matching anchor, no key is written and nothing is inserted.
            If MyBase.List.Item(count) Is BeforeDynamicLayer Then
                mKeys.Add(DynamicLayer.Key, DynamicLayer)
                ' The new layer takes the anchor's index and the anchor moves down. Example: A, B
                ' with anchor B at index 1 becomes A, X, B.
                MyBase.List.Insert(count, DynamicLayer)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeDynamicLayer As DynamicLayer, ByVal Key As String, ByVal DynamicLayer As DynamicLayer)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is BeforeDynamicLayer Then
                mKeys.Add(Key, DynamicLayer)
                MyBase.List.Insert(count, DynamicLayer)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal DynamicLayer As DynamicLayer)
        Dim BeforeDynamicLayer As DynamicLayer
        ' An unknown anchor key gives Nothing, which matches no entry because CollectionBase
        ' refuses Nothing items, so the call does nothing.
        BeforeDynamicLayer = CType(mKeys.Item(BeforeKey), DynamicLayer)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is BeforeDynamicLayer Then
                mKeys.Add(DynamicLayer.Key, DynamicLayer)
                MyBase.List.Insert(count, DynamicLayer)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal DynamicLayer As DynamicLayer)
        Dim BeforeDynamicLayer As DynamicLayer
        BeforeDynamicLayer = CType(mKeys.Item(BeforeKey), DynamicLayer)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is BeforeDynamicLayer Then
                mKeys.Add(Key, DynamicLayer)
                MyBase.List.Insert(count, DynamicLayer)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterDynamicLayer As DynamicLayer, ByVal DynamicLayer As DynamicLayer)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is AfterDynamicLayer Then
                mKeys.Add(DynamicLayer.Key, DynamicLayer)
                ' count + 1 puts the layer just after its anchor, and an anchor in last place
                ' gives Count, which appends. Example: A, B with anchor A at index 0 becomes A, X,
                ' B.
                MyBase.List.Insert(count + 1, DynamicLayer)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterDynamicLayer As DynamicLayer, ByVal Key As String, ByVal DynamicLayer As DynamicLayer)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is AfterDynamicLayer Then
                mKeys.Add(Key, DynamicLayer)
                MyBase.List.Insert(count + 1, DynamicLayer)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal DynamicLayer As DynamicLayer)
        Dim AfterDynamicLayer As DynamicLayer
        AfterDynamicLayer = CType(mKeys.Item(AfterKey), DynamicLayer)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is AfterDynamicLayer Then
                mKeys.Add(DynamicLayer.Key, DynamicLayer)
                MyBase.List.Insert(count + 1, DynamicLayer)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal DynamicLayer As DynamicLayer)
        Dim AfterDynamicLayer As DynamicLayer
        AfterDynamicLayer = CType(mKeys.Item(AfterKey), DynamicLayer)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is AfterDynamicLayer Then
                mKeys.Add(Key, DynamicLayer)
                MyBase.List.Insert(count + 1, DynamicLayer)
                Exit For
            End If
        Next
    End Sub

    Public ReadOnly Property Keys() As System.Collections.ICollection
        Get
            ' A live Hashtable view in table order, not layer order.
            Return mKeys.Keys
        End Get
    End Property

    Public ReadOnly Property Values() As System.Collections.ICollection
        Get
            Return mKeys.Values
        End Get
    End Property

    Protected Overrides Sub OnClearComplete()
        ' Empties the table after the inherited Clear so the old keys can be added again.
        mKeys.Clear()
    End Sub

    ''' <summary>
    ''' CollectionBase calls this before any list removal, including the public RemoveAt, so the key
    ''' goes with the layer. The fallback matches positions as in Remove.
    ''' </summary>
    Protected Overrides Sub onRemove(ByVal index As Integer, ByVal value As Object)
        If mKeys.ContainsValue(CType(value, DynamicLayer).Key) Then
            mKeys.Remove(CType(value, DynamicLayer).Key)
        Else
            If mKeys.ContainsValue(value) Then
                Dim valueIndex As Integer = 0
                For Each ol As DynamicLayer In mKeys.Values
                    If ol.Equals(value) Then
                        Exit For
                    Else
                        valueIndex += 1
                    End If
                Next

                Dim keyIndex As Integer = 0
                For Each key As String In mKeys.Keys
                    If keyIndex = valueIndex Then
                        mKeys.Remove(key)
                        Exit Sub
                    End If
                    keyIndex += 1
                Next
            End If
        End If
    End Sub

End Class
