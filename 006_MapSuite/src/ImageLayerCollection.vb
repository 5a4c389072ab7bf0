' Keeps ImageLayer objects in an ordered list and, alongside it, in a Hashtable keyed by string,
' so a layer can be read by position or by key. Each add or insert writes the key entry first and
' the list second, then raises NewImageLayer. A duplicate or Nothing key makes the Hashtable throw
' before the list changes. Removal goes through the CollectionBase list, whose OnRemove hook and
' the fallback in Remove work to drop the key entry. Clear empties the key table through
' OnClearComplete. Inserts find their anchor by reference identity, while Remove matches by
' Equals.
Option Strict On
Option Explicit On 

Imports System.Collections

Public Class ImageLayerCollection

    Inherits CollectionBase
    ''' <summary>
    ''' Maps each key to its layer. Its order is unrelated to list order, and a key may differ from
    ''' the layer's own Key when an overload with an explicit Key was used.
    ''' </summary>
    Private mKeys As New Hashtable


#Region "Event Declarations"
    ''' <summary>
    ''' Raised only when Remove(ImageLayer) finds a match, directly or through Remove(Key). It is
    ''' not raised by Clear or by a direct RemoveAt.
    ''' </summary>
    Event RemoveImageLayer(ByVal ImageLayer As ImageLayer)
    ''' <summary>
    ''' Raised once per successful Add or InsertBefore/InsertAfter, after both the key table and the
    ''' list hold the layer.
    ''' </summary>
    Event NewImageLayer(ByVal ImageLayer As ImageLayer)
#End Region

    Sub New()
    End Sub


#Region "Public Methods"
    ''' <summary>
    ''' Uses the layer's own Key. If that key already exists, Hashtable.Add throws, and the list and
    ''' events are left untouched.
    ''' </summary>
    Public Sub Add(ByVal ImageLayer As ImageLayer)

        mKeys.Add(ImageLayer.Key, ImageLayer)
        List.Add(ImageLayer)
        RaiseEvent NewImageLayer(ImageLayer)

    End Sub


    ''' <summary>
    ''' Stores the layer under the given Key, which may differ from ImageLayer.Key. The Remove
    ''' fallback later searches by value for entries like these.
    ''' </summary>
    Public Sub Add(ByVal Key As String, ByVal ImageLayer As ImageLayer)

        mKeys.Add(Key, ImageLayer)
        List.Add(ImageLayer)
        RaiseEvent NewImageLayer(ImageLayer)

    End Sub

    Public Sub Remove(ByVal ImageLayer As ImageLayer)

        Dim tmpIndex, i, tmpKeyIndex As Integer
        Dim tmpCurrentImageLayer As ImageLayer
        Dim tmpCurrentKey As String

        For tmpIndex = 0 To List.Count - 1

            ' Matches by Equals and removes only the first match. RemoveAt runs OnRemove, which
            ' drops the key entry, so the cleanup below runs only when no layer matched.
            If DirectCast(List.Item(tmpIndex), ImageLayer).Equals(ImageLayer) Then
                List.RemoveAt(tmpIndex)
                RaiseEvent RemoveImageLayer(ImageLayer)
                Exit Sub
            End If

        Next

        'If key is ImageLayer.key
        If mKeys.ContainsKey(ImageLayer.Key) AndAlso mKeys(ImageLayer.Key) Is ImageLayer Then
            mKeys.Remove(ImageLayer.Key)
        ElseIf mKeys.ContainsValue(ImageLayer) Then
            'For the ImageLayer's key has changed from the indexer
            i = 0
            ' Hashtable enumerates Values and Keys in the same order, so i here names the key at
            ' the same position in the next loop. For example, if values run P, Q, R and the layer
            ' is Q, then i = 1 and the second key is removed.
            For Each tmpCurrentImageLayer In mKeys.Values

                If tmpCurrentImageLayer.Equals(ImageLayer) Then
                    Exit For
                End If
                i = i + 1
            Next
            For Each tmpCurrentKey In mKeys.Keys
                If tmpKeyIndex = i Then
                    ' Removing inside For Each works only because Exit For follows at once;
                    ' another enumerator step after the change would throw.
                    mKeys.Remove(tmpCurrentKey)
                    Exit For
                End If
                tmpKeyIndex = tmpKeyIndex + 1
            Next
        End If

    End Sub

    Public Sub Remove(ByVal Key As String)

        Dim tmpImageLayer As ImageLayer

        ' A missing key gives Nothing rather than an exception, so an unknown key is a silent
        ' no-op.
        tmpImageLayer = DirectCast(mKeys.Item(Key), ImageLayer)
        If tmpImageLayer Is Nothing Then Exit Sub
        ' The key entry is dropped before Remove(ImageLayer) runs, so that method's key cleanup
        ' has nothing left to find for this entry.
        mKeys.Remove(Key)
        Remove(tmpImageLayer)

    End Sub

    ''' <summary>
    ''' Reads list order, which the InsertBefore/InsertAfter overloads control. An index outside 0
    ''' to Count - 1 throws.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As ImageLayer
        Get
            Return DirectCast(List.Item(index), ImageLayer)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an unknown key.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As String) As ImageLayer
        Get
            Return DirectCast(mKeys.Item(Key), ImageLayer)
        End Get
    End Property

    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return mKeys.ContainsKey(Key)
    End Function

    ''' <summary>
    ''' Scans every value with Equals, so the cost grows with the number of keyed layers.
    ''' </summary>
    Public Function ContainsValue(ByVal ImageLayer As ImageLayer) As Boolean
        Return mKeys.ContainsValue(ImageLayer)
    End Function

    ''' <summary>
    ''' The anchor is matched with Is, not Equals. Inserting at i pushes the anchor down one place:
    ''' with A, B, C and anchor B, the result is A, X, B, C.
    ''' </summary>
    Public Sub InsertBefore(ByVal BeforeImageLayer As ImageLayer, ByVal ImageLayer As ImageLayer)

        Dim i As Integer

        For i = 0 To List.Count - 1
            If List.Item(i) Is BeforeImageLayer Then
                mKeys.Add(ImageLayer.Key, ImageLayer)
                List.Insert(i, ImageLayer)
                RaiseEvent NewImageLayer(ImageLayer)
                Exit For
            End If
        Next

        ' When no layer matches, nothing is inserted or keyed and no event is raised.

    End Sub

    Public Sub InsertBefore(ByVal BeforeImageLayer As ImageLayer, ByVal Key As String, ByVal ImageLayer As ImageLayer)

        Dim i As Integer

        For i = 0 To List.Count - 1
            If List.Item(i) Is BeforeImageLayer Then
                mKeys.Add(Key, ImageLayer)
                List.Insert(i, ImageLayer)
                RaiseEvent NewImageLayer(ImageLayer)
                Exit For
            End If
        Next

    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal ImageLayer As ImageLayer)

        Dim tmpImageLayer As ImageLayer
        Dim i As Integer

        ' An unknown BeforeKey gives Nothing, which matches no list element, so nothing is
        ' inserted.
        tmpImageLayer = DirectCast(mKeys.Item(BeforeKey), ImageLayer)

        For i = 0 To List.Count - 1
            If List.Item(i) Is tmpImageLayer Then
                mKeys.Add(ImageLayer.Key, ImageLayer)
                List.Insert(i, ImageLayer)
                RaiseEvent NewImageLayer(ImageLayer)
                Exit For
            End If
        Next

    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal ImageLayer As ImageLayer)

        Dim tmpImageLayer As ImageLayer
        Dim i As Integer

        tmpImageLayer = DirectCast(mKeys.Item(BeforeKey), ImageLayer)

        For i = 0 To List.Count - 1
            If List.Item(i) Is tmpImageLayer Then
                mKeys.Add(Key, ImageLayer)
                List.Insert(i, ImageLayer)
                RaiseEvent NewImageLayer(ImageLayer)
                Exit For
            End If
        Next

    End Sub

    Public Sub InsertAfter(ByVal AfterImageLayer As ImageLayer, ByVal ImageLayer As ImageLayer)

        Dim i As Integer

        For i = 0 To List.Count - 1
            If List.Item(i) Is AfterImageLayer Then
                mKeys.Add(ImageLayer.Key, ImageLayer)
                ' Inserting at i + 1 places the layer right after the anchor: with A, B, C and
                ' anchor B, the result is A, B, X, C.
                List.Insert(i + 1, ImageLayer)
                RaiseEvent NewImageLayer(ImageLayer)
                Exit For
            End If
        Next

    End Sub

    Public Sub InsertAfter(ByVal AfterImageLayer As ImageLayer, ByVal Key As String, ByVal ImageLayer As ImageLayer)

        Dim i As Integer

        For i = 0 To List.Count - 1
            If List.Item(i) Is AfterImageLayer Then
                mKeys.Add(Key, ImageLayer)
                List.Insert(i + 1, ImageLayer)
                RaiseEvent NewImageLayer(ImageLayer)
                Exit For
            End If
        Next

    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal ImageLayer As ImageLayer)

        Dim tmpImageLayer As ImageLayer
        Dim i As Integer

        ' As with InsertBefore, an unknown AfterKey gives Nothing and leads to no insert.
        tmpImageLayer = DirectCast(mKeys.Item(AfterKey), ImageLayer)

        For i = 0 To List.Count - 1
            If List.Item(i) Is tmpImageLayer Then
                mKeys.Add(ImageLayer.Key, ImageLayer)
                List.Insert(i + 1, ImageLayer)
                RaiseEvent NewImageLayer(ImageLayer)
                Exit For
            End If
        Next

    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal ImageLayer As ImageLayer)

        Dim tmpImageLayer As ImageLayer
        Dim i As Integer

        tmpImageLayer = DirectCast(mKeys.Item(AfterKey), ImageLayer)

        For i = 0 To List.Count - 1
            If List.Item(i) Is tmpImageLayer Then
                mKeys.Add(Key, ImageLayer)
                List.Insert(i + 1, ImageLayer)
                RaiseEvent NewImageLayer(ImageLayer)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the Hashtable's own key collection, enumerated in hash order, not layer order.
    ''' </summary>
    Public ReadOnly Property Keys() As ICollection
        Get
            Return mKeys.Keys
        End Get
    End Property

    Public ReadOnly Property Values() As ICollection
        Get
            Return mKeys.Values
        End Get
    End Property

    ''' <summary>
    ''' Keeps the key table empty whenever the list is cleared. No RemoveImageLayer events fire for
    ''' the cleared layers.
    ''' </summary>
    Protected Overrides Sub OnClearComplete()
        mKeys.Clear()
    End Sub

#End Region

#Region "protected Methods"
    ''' <summary>
    ''' CollectionBase calls this before removing the item at index through any path, including
    ''' RemoveAt and Remove(ImageLayer). It keeps mKeys in step with the list.
    ''' </summary>
    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)

        Dim tmpCurrentKey As String
        Dim tmpCurrentImageLayer As ImageLayer
        Dim i, tmpKeyIndex As Integer

        If mKeys.ContainsValue(DirectCast(value, ImageLayer).Key) Then
            mKeys.Remove(DirectCast(value, ImageLayer).Key)
        ElseIf mKeys.ContainsValue(value) Then
            'For the ImageLayer's key has changed from the indexer
            i = 0
            ' Uses the same position matching between Values and Keys as in Remove, for a layer
            ' stored under a key other than its own.
            For Each tmpCurrentImageLayer In mKeys.Values

                If tmpCurrentImageLayer.Equals(value) Then
                    Exit For
                End If
                i = i + 1
            Next
            For Each tmpCurrentKey In mKeys.Keys
                If tmpKeyIndex = i Then
                    mKeys.Remove(tmpCurrentKey)
                    Exit For
                End If
                tmpKeyIndex = tmpKeyIndex + 1
            Next
        End If


    End Sub
#End Region

End Class
