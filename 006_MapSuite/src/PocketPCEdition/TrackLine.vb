' Tracks a polyline as it is drawn on the map in screen pixels. AddVertex appends clicked points
' to a fixed array and extends a GraphicsPathX between consecutive vertices. Drawing builds a
' rubber-band copy that ends at the cursor. Complete or Abort raises its event and then ends the
' line, so the next AddVertex starts a new one. GetShape converts the stored pixels to world
' coordinates using mCurrentExtent and the map size.
Imports GalriLix.Drawing

Namespace PocketPCEdition
Public Class TrackLine
#Region " Variables "

    Protected mIsBeingFormed As Boolean = False
    Friend mCurrentX As Integer
    Friend mCurrentY As Integer
    Friend mIsBeingDrawn As Boolean = False
    Friend mLength As Double
    Friend mLastSegmentLength As Double
    Friend mRectangleBoundary As System.Drawing.Rectangle
    ''' <summary>
    ''' Indexed 0 to MAXVERTEX, giving 1001 vertex slots.
    ''' </summary>
    Friend mLinePointsConst(MAXVERTEX) As PointF
    Friend mInitX As Integer
    Friend mInitY As Integer
    Friend mTotalPoints As Integer
    Friend mFirstX As Integer
    Friend mFirstY As Integer
    Friend mMapWidth As Integer
    Friend mMapHeight As Integer
    Friend mPath As GraphicsPathX
    Friend mLinePoints() As PointF
    Friend mCurrentExtent As MapSuite.Geometry.RectangleR
    Private mLineSymbol As LineSymbol
    Private Const MAXVERTEX As Integer = 1000
#End Region

#Region " Events "

    Friend Event OnDrawingTrackLine(ByVal X As Integer, ByVal Y As Integer)
    Friend Event OnTrackLineFirstVertex(ByVal TrackLine As TrackLine)
    Friend Event OnFinishTrackingLineShape(ByVal Trackline As TrackLine)
    Friend Event OnAbortingTrackingLineShape(ByVal TrackLine As TrackLine)

#End Region

#Region " Construct Class "

    Public Sub New()

    End Sub

#End Region

#Region " Properties "
    Public Property LineSymbol() As LineSymbol
        Get
            Return mLineSymbol
        End Get
        Set(ByVal Value As LineSymbol)
            mLineSymbol = Value
        End Set
    End Property

    ''' <summary>
    ''' mLength is held in metres and converted on read; being Default, it can be read as
    ''' trackLine(unit).
    ''' </summary>
    Default Public ReadOnly Property [Length](ByVal Unit As MapSuite.Geometry.MapLengthUnits) As Double
        Get
            Return MapSuite.Geometry.Conversion.ConvertMeasureUnits(mLength, MapSuite.Geometry.MapLengthUnits.metres, Unit)
        End Get
    End Property

    Public ReadOnly Property LastSegmentLength(ByVal Unit As MapSuite.Geometry.MapLengthUnits) As Double
        Get
            Return MapSuite.Geometry.Conversion.ConvertMeasureUnits(mLastSegmentLength, MapSuite.Geometry.MapLengthUnits.metres, Unit)
        End Get
    End Property
#End Region

#Region " Methods "
    Public Function GetShape() As MapSuite.Geometry.LineShape
        Dim MyPolygonShape As New MapSuite.Geometry.LineShape
        ' With fewer than two vertices the function reaches its end without a Return and yields
        ' Nothing. With mTotalPoints = 3, the loop converts indexes 0 and 1.
        If mTotalPoints > 1 Then
            Dim i As Integer
            For i = 0 To mTotalPoints - 2
                Dim ptr As MapSuite.Geometry.PointR = MapSuite.Geometry.MapGeometry.ToWorldCoordinates(Me.mCurrentExtent, Me.mMapWidth, Me.mMapHeight, Me.mLinePointsConst(i), 0)
                Dim CurPoint As New MapSuite.Geometry.PointShape(ptr.X, ptr.Y)
                MyPolygonShape.Points.Add(CurPoint)
            Next
            Return MyPolygonShape
        End If
    End Function
    Friend Sub AddVertex(ByVal X As Integer, ByVal Y As Integer)
        Dim x2, y2 As Integer
        Try
            ' A line that has ended, or was never started, begins again at vertex 0.
            If mIsBeingFormed = False Then
                mTotalPoints = 0
            End If

            mIsBeingDrawn = True
            mIsBeingFormed = True

            If Me.mTotalPoints > 0 Then
                ' Reads the previous vertex before mInitX and mInitY are overwritten, so the new
                ' path segment can run from it to the new point.
                x2 = Me.mInitX
                y2 = Me.mInitY
            End If
            Me.mInitX = X
            Me.mInitY = Y

            If Me.mTotalPoints = 0 Then
                Me.mPath = New GraphicsPathX
                Me.mFirstX = Me.mInitX
                Me.mFirstY = Me.mInitY
                RaiseEvent OnTrackLineFirstVertex(Me)
            End If

            Me.mLinePointsConst(Me.mTotalPoints).X = X
            Me.mLinePointsConst(Me.mTotalPoints).Y = Y
            If Me.mTotalPoints > 0 Then
                Me.mPath.AddLine(New PointF(x2, y2), New PointF(Me.mInitX, Me.mInitY))
            End If

            Me.mTotalPoints = Me.mTotalPoints + 1
        Catch
            mIsBeingFormed = False
        End Try
    End Sub
    Friend Sub Drawing(ByVal X As Integer, ByVal Y As Integer)
        If mIsBeingFormed Then
            Dim i As Integer
            Dim MyPolygonShape As New MapSuite.Geometry.Polygon
            Dim CenteroidPoint As New MapSuite.Geometry.Points
            mCurrentX = X
            mCurrentY = Y
            If mTotalPoints > 1 Then
                ' ReDim n allocates indexes 0 to n, one slot more than the vertex count. After the
                ' loop, i equals mTotalPoints, so the cursor fills that last slot. For example,
                ' with two vertices, indexes 0 and 1 are copied and index 2 holds the cursor. With
                ' a single vertex, mLinePoints is left untouched.
                ReDim mLinePoints(mTotalPoints)
                For i = 0 To mTotalPoints - 1
                    mLinePoints(i).X = mLinePointsConst(i).X
                    mLinePoints(i).Y = mLinePointsConst(i).Y
                Next
                mLinePoints(i).X = mCurrentX
                mLinePoints(i).Y = mCurrentY
            End If

            If (Me.mTotalPoints > 0) Then
                RaiseEvent OnDrawingTrackLine(X, Y)
            End If
        End If
    End Sub

    Friend Sub Complete()
        ' The event is raised before the reset, so handlers still see the vertices and mLength.
        ' Assigning Nothing to a Double sets it to 0.
        RaiseEvent OnFinishTrackingLineShape(Me)
        mLength = Nothing
        mIsBeingFormed = False
        mIsBeingDrawn = False
    End Sub

    Friend Sub Abort()
        RaiseEvent OnAbortingTrackingLineShape(Me)
        mLength = Nothing
        mIsBeingFormed = False
        mIsBeingDrawn = False

    End Sub

#End Region


End Class
End Namespace
