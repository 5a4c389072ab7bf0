' Tracks a rectangle dragged out with the base class's AddVertex and Drawing. GetShape maps the
' pixel box's upper-left and lower-right corners to world coordinates to form a StraightRectangle.
' ZoomTool exposes a flag that only code inside this assembly can set.
Option Strict On
Option Explicit On
Imports MapSuite.Geometry

Namespace PocketPCEdition
    Public NotInheritable Class TrackRectangle
        Inherits AreaTrackShape

        Friend mZoomTool As Boolean

        Public ReadOnly Property ZoomTool() As Boolean
            Get
                Return mZoomTool
            End Get
        End Property

        Public Function GetShape() As StraightRectangle
            Dim Rectangle As New StraightRectangle
            Dim PointRUpperLeft As New PointR
            Dim PointRLowerRight As New PointR
            ' Right and Bottom are X+Width and Y+Height, so these corners depend on the upper-left
            ' origin that Drawing sets when it normalises the box.
            PointRUpperLeft = MapGeometry.ToWorldCoordinates(mCurrentExtent, mMapWidth, mMapHeight, mRectangleBoundary.Left, mRectangleBoundary.Top, 0)
            PointRLowerRight = MapGeometry.ToWorldCoordinates(mCurrentExtent, mMapWidth, mMapHeight, mRectangleBoundary.Right, mRectangleBoundary.Bottom, 0)
            Rectangle.UpperLeftPoint.X = PointRUpperLeft.X
            Rectangle.UpperLeftPoint.Y = PointRUpperLeft.Y
            Rectangle.LowerRightPoint.X = PointRLowerRight.X
            Rectangle.LowerRightPoint.Y = PointRLowerRight.Y
            Return Rectangle
        End Function

    End Class

End Namespace
