' Tracks a circle whose centre is the first tapped pixel and whose radius follows the pointer's
' horizontal distance from that centre. AddVertex and Drawing replace the base versions and raise
' this class's own events, so the base first-vertex and drawing events never fire for a circle.
' GetShape turns the square pixel boundary into a world-coordinate ellipse. Radius converts
' mRadius from metres, and this class never assigns mRadius.
Option Strict On
Option Explicit On
Imports MapSuite.Geometry

Namespace PocketPCEdition
    Public NotInheritable Class TrackCircle
        Inherits AreaTrackShape

        ''' <summary>
        ''' These are new fields for the start position, separate from the base class's private
        ''' ones, which this class cannot reach.
        ''' </summary>
        Friend mInitX As Integer
        Friend mInitY As Integer
        Friend mRadius As Double
        Friend Event OnDrawingTrackCircle(ByVal X As Integer, ByVal Y As Integer)
        Friend Event OnTrackCircleFirstVertex(ByVal AreaTrackShape As AreaTrackShape)

        Default Public ReadOnly Property Radius(ByVal Unit As MapLengthUnits) As Double
            Get
                Return Conversion.ConvertMeasureUnits(mRadius, MapLengthUnits.metres, Unit)
            End Get
        End Property

        Public Function GetShape() As Ellipse
            Dim Ellipse As New Ellipse
            ' The centre pixel is the boundary's midpoint, so X=70, Y=70, Width=60 gives
            ' (100,100).
            Dim PointFFromCenter As New GalriLix.Drawing.PointF(CSng((mRectangleBoundary.Width / 2) + mRectangleBoundary.Left), CSng((mRectangleBoundary.Height / 2) + mRectangleBoundary.Top))
            Dim PointRP1 As PointR = MapGeometry.ToWorldCoordinates(mCurrentExtent, _
            mMapWidth, mMapHeight, PointFFromCenter, 0)
            Dim dblWidth As Double
            Dim dblHeigth As Double
            Dim PointRP2 As PointR = MapGeometry.ToWorldCoordinates(mCurrentExtent, _
            mMapWidth, mMapHeight, mRectangleBoundary.X, mRectangleBoundary.Y, 0)
            ' Doubling the world distance from the centre to the upper-left corner gives the full
            ' width and height; the Y difference is taken corner minus centre, the reverse of the
            ' X difference.
            dblWidth = (PointRP1.X - PointRP2.X) * 2
            dblHeigth = (PointRP2.Y - PointRP1.Y) * 2
            Ellipse.Center.X = PointRP1.X
            Ellipse.Center.Y = PointRP1.Y
            Ellipse.Width = dblWidth
            Ellipse.Height = dblHeigth
            Return Ellipse
        End Function

        Friend Overloads Overrides Sub AddVertex(ByVal X As Integer, ByVal Y As Integer)
            mIsBeingFormed = True
            mIsBeingDrawn = True
            mRectangleBoundary = New Rectangle
            mInitX = X
            mInitY = Y
            mRectangleBoundary.X = X
            mRectangleBoundary.Y = Y
            ' A 2-by-2 box at the tap gives a non-zero width before any drag.
            mRectangleBoundary.Width = 2
            mRectangleBoundary.Height = 2
            ' The event is raised last, after the state is set, whereas the base class raises its
            ' event first.
            RaiseEvent OnTrackCircleFirstVertex(Me)
        End Sub
        Friend Overrides Sub Drawing(ByVal X As Integer, ByVal Y As Integer)
            If mIsBeingFormed = True Then
                mCurrentX = X
                mCurrentY = Y
                ' Only the horizontal distance from the centre sets the size; the vertical
                ' position only picks the branch. Example: centre (100,100) and point (130,90)
                ' give X=70, Y=70, Width=Height=60. If X equals the centre, the boundary is
                ' left unchanged.
                If X > mInitX And Y >= mInitY Then
                    mRectangleBoundary.X = mInitX - (X - mInitX)
                    mRectangleBoundary.Y = mInitY - (X - mInitX)
                    mRectangleBoundary.Width = (X - mInitX) * 2
                    mRectangleBoundary.Height = mRectangleBoundary.Width
                ElseIf X > mInitX And Y < mInitY Then
                    mRectangleBoundary.X = mInitX - (X - mInitX)
                    mRectangleBoundary.Y = mInitY - (X - mInitX)
                    mRectangleBoundary.Width = (X - mInitX) * 2
                    mRectangleBoundary.Height = mRectangleBoundary.Width
                ElseIf X < mInitX And Y >= mInitY Then
                    ' This works out to X itself, which keeps the square centred on the first
                    ' vertex.
                    mRectangleBoundary.X = mInitX - (mInitX - X)
                    mRectangleBoundary.Y = mInitY - (mInitX - X)
                    mRectangleBoundary.Width = (mInitX - X) * 2
                    mRectangleBoundary.Height = mRectangleBoundary.Width
                ElseIf X < mInitX And Y < mInitY Then
                    mRectangleBoundary.X = mInitX - (mInitX - X)
                    mRectangleBoundary.Y = mInitY - (mInitX - X)
                    mRectangleBoundary.Width = (mInitX - X) * 2
                    mRectangleBoundary.Height = mRectangleBoundary.Width
                End If
                ' After AddVertex the width is 2 and every branch keeps it positive, so this check
                ' passes whenever the shape is being formed.
                If mRectangleBoundary.Width > 0 Then
                    RaiseEvent OnDrawingTrackCircle(X, Y)
                End If
            End If
        End Sub

    End Class

End Namespace
