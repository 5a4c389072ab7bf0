' Tracks an ellipse drawn as a free-form box, using the base class's AddVertex and Drawing
' unchanged. GetShape maps the box's centre pixel and upper-left pixel to world coordinates and
' doubles their differences to get width and height. The two radius properties convert stored
' metre values that this class never assigns.
Option Strict On
Option Explicit On
Imports MapSuite.Geometry

Namespace PocketPCEdition
    Public NotInheritable Class TrackEllipse
        Inherits AreaTrackShape

        Friend mHorizontalRadius As Double
        Friend mVerticalRadius As Double

        Default Public ReadOnly Property HorizontalRadius(ByVal Unit As MapLengthUnits) As Double
            Get
                Return Conversion.ConvertMeasureUnits(mHorizontalRadius, MapLengthUnits.metres, Unit)
            End Get
        End Property

        Public ReadOnly Property VericalRadius(ByVal Unit As MapLengthUnits) As Double
            Get
                Return Conversion.ConvertMeasureUnits(mVerticalRadius, MapLengthUnits.metres, Unit)
            End Get
        End Property

        Public Function GetShape() As Ellipse
            Dim Ellipse As New Ellipse
            Dim PointFFromCenter As New GalriLix.Drawing.PointF(CSng((mRectangleBoundary.Width / 2) + mRectangleBoundary.Left), CSng((mRectangleBoundary.Height / 2) + mRectangleBoundary.Top))
            Dim PointRP1 As PointR = MapGeometry.ToWorldCoordinates(mCurrentExtent, _
            mMapWidth, mMapHeight, PointFFromCenter, 0)
            Dim dblWidth As Double
            Dim dblHeigth As Double
            Dim PointRP2 As PointR = MapGeometry.ToWorldCoordinates(mCurrentExtent, _
            mMapWidth, mMapHeight, mRectangleBoundary.X, mRectangleBoundary.Y, 0)
            ' A box with X=10, Y=20, Width=40, Height=30 puts the centre pixel at (30,35); the
            ' world offsets from (10,20) are then doubled.
            dblWidth = (PointRP1.X - PointRP2.X) * 2
            dblHeigth = (PointRP2.Y - PointRP1.Y) * 2
            Ellipse.Center.X = PointRP1.X
            Ellipse.Center.Y = PointRP1.Y
            Ellipse.Width = dblWidth
            Ellipse.Height = dblHeigth
            Return Ellipse
        End Function
    End Class

End Namespace
