' Keeps a history of map extents capped at eleven, tracking the latest and the one before it. Add
' skips rectangles without positive width, drops the oldest when full, and refreshes both tracked
' extents; Remove makes the removed entry the previous extent.
Imports MapSuite.Geometry
Friend Class MapExtents
    Inherits System.Collections.CollectionBase
    Private mPreviousExtent As RectangleR
    Private mLastExtent As RectangleR
    Public Sub Add(ByVal mapExtent As RectangleR)
        If mapExtent.Width > 0 Then
            ' Checked before adding, so the count stays at most eleven.
            If Me.List.Count = 11 Then
                Me.List.RemoveAt(0)
            End If
            Me.List.Add(mapExtent)
            mLastExtent = mapExtent
            If Me.List.Count > 1 Then
                mPreviousExtent = DirectCast(Me.List(Me.List.Count - 2), RectangleR)
            Else
                ' With one entry, previous and last are the same extent.
                mPreviousExtent = DirectCast(Me.List(0), RectangleR)
            End If
        End If
    End Sub

    Public Sub Remove(ByVal Index As Integer)
        mPreviousExtent = DirectCast(Me.List(Index), RectangleR)
        Me.List.RemoveAt(Index)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As RectangleR
        Get
            Return DirectCast(Me.List.Item(index), RectangleR)
        End Get
    End Property

    Public ReadOnly Property PreviousExtent() As RectangleR
        Get
            Return mPreviousExtent
        End Get
    End Property

    Public ReadOnly Property LastExtent() As RectangleR
        Get
            Return mLastExtent
        End Get
    End Property

End Class
