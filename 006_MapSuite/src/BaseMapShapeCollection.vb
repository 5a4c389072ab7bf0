''' <summary>
''' Ordered list of map shapes plus a Hashtable from text key to shape. Every add and insert
''' writes the key first, so a duplicate or Nothing key makes Hashtable.Add throw before the
''' shape is in the list.
''' </summary>
Public Class BaseMapShapeCollection
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' Maps each key to its shape, while the inherited List keeps the order. Keys and Values
    ''' enumerate in Hashtable order, not list order. A key is captured when the shape is added, so
    ''' changing a shape's Key later does not move its entry.
    ''' </summary>
    Private mKeys As New System.Collections.Hashtable

    Public Sub DeselectAll()
        ' Walks the key table rather than the list, so it reaches the shapes registered under a
        ' key, in no set order.
        For Each BaseMapShape As BaseMapShape In mKeys.Values
            BaseMapShape.Selected = False
        Next
    End Sub

    Public Sub SelectAll()
        For Each BaseMapShape As BaseMapShape In mKeys.Values
            BaseMapShape.Selected = True
        Next
    End Sub

    Public Sub Add(ByVal BaseMapShape As BaseMapShape)
        mKeys.Add(BaseMapShape.Key, BaseMapShape)
        MyBase.List.Add(BaseMapShape)
    End Sub

    ''' <summary>
    ''' The given key need not match the shape's own Key, and lookups by key use this one.
    ''' </summary>
    Public Sub Add(ByVal Key As String, ByVal BaseMapShape As BaseMapShape)
        mKeys.Add(Key, BaseMapShape)
        MyBase.List.Add(BaseMapShape)
    End Sub

    ''' <summary>
    ''' List.RemoveAt also runs onRemove, which updates the key table, so the checks below run
    ''' only when no entry matched.
    ''' </summary>
    Public Shadows Sub Remove(ByVal BaseMapShape As BaseMapShape)
        Dim count As Integer
        For count = 0 To MyBase.List.Count - 1
            ' Matches with Equals, while the Insert methods match anchors with Is. A shape class
            ' that overrides Equals can therefore be removed through an equal but different
            ' instance.
            If CType(MyBase.List.Item(count), BaseMapShape).Equals(BaseMapShape) Then
                MyBase.List.RemoveAt(count)
                Exit Sub
            End If
        Next
        If mKeys.ContainsValue(BaseMapShape.Key) Then
            mKeys.Remove(BaseMapShape.Key)
        Else
            ' Fallback for a shape that is in the table but not in the list. A Hashtable
            ' enumerates Keys and Values in matching order, so the shape's position among the
            ' values is the position of its key. Example: values enumerate as A, B, C and the
            ' shape is B, so valueIndex is 1 and the second key is removed.
            If mKeys.ContainsValue(BaseMapShape) Then
                Dim valueIndex As Integer = 0
                For Each ol As BaseMapShape In mKeys.Values
                    If ol.Equals(BaseMapShape) Then
                        Exit For
                    Else
                        valueIndex += 1
                    End If
                Next

                Dim keyIndex As Integer = 0
                For Each key As String In mKeys.Keys
                    If keyIndex = valueIndex Then
                        mKeys.Remove(key)
                        ' Leaving right after Remove matters, because moving the Keys enumerator
                        ' on after the table changed would throw.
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
        Dim BaseMapShape As BaseMapShape
        ' Hashtable returns Nothing for an absent key, and a Nothing key throws
        ' ArgumentNullException here.
        BaseMapShape = CType(mKeys.Item(Key), BaseMapShape)
        mKeys.Remove(Key)
        ' With the key already gone, this call takes the shape out of the list.
        If BaseMapShape IsNot Nothing Then Me.Remove(BaseMapShape)
    End Sub

    ''' <summary>
    ''' An index outside 0 to Count - 1 throws from the inner list.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As BaseMapShape
        Get
            Return CType(MyBase.List.Item(index), BaseMapShape)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal Key As String) As BaseMapShape
        Get
            ' Returns Nothing for an unknown key.
            Return CType(mKeys.Item(Key), BaseMapShape)
        End Get
    End Property

    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return mKeys.ContainsKey(Key)
    End Function

    Public Function ContainsValue(ByVal BaseMapShape As BaseMapShape) As Boolean
        ' A linear scan of the table using Equals on each stored shape.
        Return mKeys.ContainsValue(BaseMapShape)
    End Function

    Public Sub InsertBefore(ByVal BeforeBaseMapShape As BaseMapShape, ByVal BaseMapShape As BaseMapShape)
        For count As Integer = 0 To MyBase.List.Count - 1
            ' Anchors match by reference. When none matches, nothing is inserted and no key is
            ' written.
            If MyBase.List.Item(count) Is BeforeBaseMapShape Then
                mKeys.Add(BaseMapShape.Key, BaseMapShape)
                ' Inserting at the anchor's index pushes the anchor down one. Example: list A, B
                ' with anchor B at index 1 gives A, X, B.
                MyBase.List.Insert(count, BaseMapShape)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeBaseMapShape As BaseMapShape, ByVal Key As String, ByVal BaseMapShape As BaseMapShape)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is BeforeBaseMapShape Then
                mKeys.Add(Key, BaseMapShape)
                MyBase.List.Insert(count, BaseMapShape)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal BaseMapShape As BaseMapShape)
        Dim BeforeBaseMapShape As BaseMapShape
        ' An unknown anchor key yields Nothing. CollectionBase rejects Nothing entries, so the
        ' loop finds no match and the call does nothing.
        BeforeBaseMapShape = CType(mKeys.Item(BeforeKey), BaseMapShape)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is BeforeBaseMapShape Then
                mKeys.Add(BaseMapShape.Key, BaseMapShape)
                MyBase.List.Insert(count, BaseMapShape)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal BaseMapShape As BaseMapShape)
        Dim BeforeBaseMapShape As BaseMapShape
        BeforeBaseMapShape = CType(mKeys.Item(BeforeKey), BaseMapShape)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is BeforeBaseMapShape Then
                mKeys.Add(Key, BaseMapShape)
                MyBase.List.Insert(count, BaseMapShape)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterBaseMapShape As BaseMapShape, ByVal BaseMapShape As BaseMapShape)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is AfterBaseMapShape Then
                mKeys.Add(BaseMapShape.Key, BaseMapShape)
                ' Inserting at count + 1 places the shape right after the anchor, and for a
                ' last-place anchor that index equals Count, which appends. Example: list A, B
                ' with anchor A at index 0 gives A, X, B.
                MyBase.List.Insert(count + 1, BaseMapShape)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterBaseMapShape As BaseMapShape, ByVal Key As String, ByVal BaseMapShape As BaseMapShape)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is AfterBaseMapShape Then
                mKeys.Add(Key, BaseMapShape)
                MyBase.List.Insert(count + 1, BaseMapShape)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal BaseMapShape As BaseMapShape)
        Dim AfterBaseMapShape As BaseMapShape
        AfterBaseMapShape = CType(mKeys.Item(AfterKey), BaseMapShape)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is AfterBaseMapShape Then
                mKeys.Add(BaseMapShape.Key, BaseMapShape)
                MyBase.List.Insert(count + 1, BaseMapShape)
                Exit For
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal BaseMapShape As BaseMapShape)
        Dim AfterBaseMapShape As BaseMapShape
        AfterBaseMapShape = CType(mKeys.Item(AfterKey), BaseMapShape)
        For count As Integer = 0 To MyBase.List.Count - 1
            If MyBase.List.Item(count) Is AfterBaseMapShape Then
                mKeys.Add(Key, BaseMapShape)
                MyBase.List.Insert(count + 1, BaseMapShape)
                Exit For
            End If
        Next
    End Sub

    Public ReadOnly Property Keys() As System.Collections.ICollection
        Get
            ' A live view of the table that changes as shapes are added or removed.
            Return mKeys.Keys
        End Get
    End Property

    Public ReadOnly Property Values() As System.Collections.ICollection
        Get
            Return mKeys.Values
        End Get
    End Property

    Protected Overrides Sub OnClearComplete()
        ' Runs after the inherited Clear has emptied the list, keeping the table in step. Without
        ' it the old keys would still block re-adding them.
        mKeys.Clear()
    End Sub

    ''' <summary>
    ''' CollectionBase calls this before RemoveAt or List.Remove takes an item out, so the key entry
    ''' goes in the same step. The position-matching fallback works as in Remove.
    ''' </summary>
    Protected Overrides Sub onRemove(ByVal index As Integer, ByVal value As Object)
        If mKeys.ContainsValue(CType(value, BaseMapShape).Key) Then
            mKeys.Remove(CType(value, BaseMapShape).Key)
        Else
            If mKeys.ContainsValue(value) Then
                Dim valueIndex As Integer = 0
                For Each ol As BaseMapShape In mKeys.Values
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
