' Base class for shapes dragged out on the map in screen pixels. AddVertex anchors the start
' pixel. While the shape is being formed, Drawing keeps mRectangleBoundary spanning the start
' pixel and the current pixel. Complete or Abort ends the shape and resets area, perimeter and
' both flags. Subclasses convert the pixel boundary to world coordinates through mCurrentExtent,
' mMapWidth and mMapHeight, which this class never sets, and the events report each stage to a
' listener.
Option Strict On
Option Explicit On
Imports MapSuite.Geometry

Namespace PocketPCEdition
    Public MustInherit Class AreaTrackShape
        Private mInitX As Integer
        Private mInitY As Integer
        Friend mCurrentX As Integer
        Friend mCurrentY As Integer
        Friend mMapWidth As Integer
        Friend mMapHeight As Integer
        ''' <summary>
        ''' These are held in square metres and metres, which is what Area and Perimeter assume;
        ''' this class only ever resets them to zero.
        ''' </summary>
        Friend mArea As Double
        Friend mPerimeter As Double
        Protected mIsBeingFormed As Boolean = False
        Private mAreaSymbol As AreaSymbol
        Friend mIsBeingDrawn As Boolean = False
        Friend mRectangleBoundary As Rectangle
        Friend mCurrentExtent As RectangleR
        Friend Event OnDrawingTrackShape(ByVal X As Integer, ByVal Y As Integer)
        Friend Event OnTrackShapeFirstVertex(ByVal AreaTrackShape As AreaTrackShape)
        Friend Event OnFinishTrackingShape(ByVal AreaTrackShape As AreaTrackShape)
        Friend Event OnAbortingTrackingShape(ByVal AreaTrackShape As AreaTrackShape)
        Friend mCurrentPolygon As New MapSuite.Geometry.Polygon

        Default Public Overridable ReadOnly Property Area(ByVal AreaUnit As MapAreaUnits) As Double
            Get
                Return Conversion.ConvertMeasureUnits(mArea, MapAreaUnits.squaremetres, AreaUnit)
            End Get
        End Property

        Public Overridable ReadOnly Property Perimeter(ByVal Unit As MapLengthUnits) As Double
            Get
                Return Conversion.ConvertMeasureUnits(mPerimeter, MapLengthUnits.metres, Unit)
            End Get
        End Property

        Public Property AreaSymbol() As AreaSymbol
            Get
                Return mAreaSymbol
            End Get
            Set(ByVal Value As AreaSymbol)
                mAreaSymbol = Value
            End Set
        End Property

        Friend Overridable Sub AddVertex(ByVal X As Integer, ByVal Y As Integer)
            ' The event is raised before any state changes, so a handler still sees the previous
            ' flags and boundary.
            RaiseEvent OnTrackShapeFirstVertex(Me)
            mIsBeingFormed = True
            mIsBeingDrawn = True
            ' A fresh boundary has zero width and height, so no drawing event fires until Drawing
            ' gives it a width.
            mRectangleBoundary = New Rectangle
            mRectangleBoundary.X = X
            mRectangleBoundary.Y = Y
            mInitX = X
            mInitY = Y
        End Sub
        Friend Overridable Sub Drawing(ByVal X As Integer, ByVal Y As Integer)
            If mIsBeingFormed = True Then
                mCurrentX = X
                mCurrentY = Y
                ' This makes X and Y the upper-left corner and keeps both sizes positive. A start
                ' of (50,40) and a pointer at (20,60) give X=20, Y=40, Width=30, Height=20. If the
                ' pointer shares the start's X or Y, no branch runs and the previous box stays.
                If X > mInitX And Y > mInitY Then
                    mRectangleBoundary.X = mInitX
                    mRectangleBoundary.Y = mInitY
                    mRectangleBoundary.Width = X - mRectangleBoundary.X
                    mRectangleBoundary.Height = Y - mInitY
                ElseIf X > mInitX And Y < mInitY Then
                    mRectangleBoundary.X = mInitX
                    mRectangleBoundary.Y = Y
                    mRectangleBoundary.Width = X - mRectangleBoundary.X
                    mRectangleBoundary.Height = mInitY - Y
                ElseIf X < mInitX And Y > mInitY Then
                    mRectangleBoundary.X = X
                    mRectangleBoundary.Y = mInitY
                    mRectangleBoundary.Width = mInitX - X
                    mRectangleBoundary.Height = Y - mRectangleBoundary.Y
                ElseIf X < mInitX And Y < mInitY Then
                    mRectangleBoundary.X = X
                    mRectangleBoundary.Y = Y
                    mRectangleBoundary.Width = mInitX - X
                    mRectangleBoundary.Height = mInitY - Y
                End If
                If mRectangleBoundary.Width > 0 Then
                    RaiseEvent OnDrawingTrackShape(X, Y)
                End If
            End If
        End Sub
        Friend Sub Complete()
            ' The event fires before the reset, so handlers can still read the final area and
            ' perimeter; the boundary is kept either way.
            RaiseEvent OnFinishTrackingShape(Me)
            mArea = 0
            mPerimeter = 0
            mIsBeingFormed = False
            mIsBeingDrawn = False
        End Sub
        Friend Sub Abort()
            RaiseEvent OnAbortingTrackingShape(Me)
            mArea = 0
            mPerimeter = 0
            mIsBeingFormed = False
            mIsBeingDrawn = False
        End Sub
    End Class

End Namespace
