' Tracks a polygon built one tap at a time. AddVertex stores each tap in a fixed array and adds a
' path line from the previous tap. Drawing builds a rubber-band copy of the taps plus the current
' pointer, and GetShape converts the stored taps into a world-coordinate polygon. A tap that comes
' after the shape has stopped forming starts a new polygon from vertex zero. Area and Perimeter
' report zero until at least two vertices exist.
Option Explicit On
Option Strict On
Imports System.Drawing
Imports MapSuite.Geometry

Namespace PocketPCEdition
    Public NotInheritable Class TrackPolygon
        Inherits AreaTrackShape

        ''' <summary>
        ''' The array is sized by MAXVERTEX, so it holds 1001 vertices. A tap beyond that throws
        ''' inside AddVertex's Try, which stops forming so the next tap starts over.
        ''' </summary>
        Friend mPolyPointsConst(MAXVERTEX) As GalriLix.Drawing.PointF
        Friend mInitX As Integer
        Friend mInitY As Integer
        ''' <summary>
        ''' This counts the taps stored in mPolyPointsConst and is also the index the next tap is
        ''' written to.
        ''' </summary>
        Friend mTotalPoints As Integer
        Friend mFirstX As Integer
        Friend mFirstY As Integer
        Friend mPath As GalriLix.Drawing.GraphicsPathX
        Friend mPolyPoints() As GalriLix.Drawing.PointF
        Friend Event OnDrawingTrackPolygon(ByVal X As Integer, ByVal Y As Integer)
        Friend Event OnTrackPolygonFirstVertex(ByVal AreaTrackShape As AreaTrackShape)
        Private Const MAXVERTEX As Integer = 1000
        Public Function GetShape() As Polygon
            Dim Polygon As New Polygon
            Dim Points As New MultiPoint
            Dim PointR As PointR
            Dim PointShape As PointShape
            ' At least three taps are needed. The loop stops at mTotalPoints-2, so four taps yield
            ' three world points. When there are too few taps or the result self-intersects, the
            ' function reaches its end and returns Nothing.
            If mTotalPoints > 2 Then
                For I As Integer = 0 To mTotalPoints - 2
                    PointR = MapGeometry.ToWorldCoordinates(mCurrentExtent, mMapWidth, _
                    mMapHeight, mPolyPointsConst(I), 0)
                    PointShape = New PointShape(PointR.X, PointR.Y)
                    Points.Points.Add(PointShape)
                Next
                Polygon.Parts.Add(Points)
                If Polygon.SelfIntersecting = False Then
                    Return Polygon
                End If
            End If
        End Function

        Public Overrides ReadOnly Property Perimeter(ByVal Unit As MapLengthUnits) As Double
            Get
                Dim dblPerimeter As Double
                If mTotalPoints > 1 Then
                    dblPerimeter = Conversion.ConvertMeasureUnits(mPerimeter, MapLengthUnits.metres, Unit)
                End If
                Return dblPerimeter
            End Get
        End Property

        Public Overrides ReadOnly Property Area(ByVal AreaUnit As MapAreaUnits) As Double
            Get
                Dim dblArea As Double
                If mTotalPoints > 1 Then
                    dblArea = Conversion.ConvertMeasureUnits(mArea, MapAreaUnits.squaremetres, AreaUnit)
                End If
                Return dblArea
            End Get
        End Property

        Friend Overloads Overrides Sub AddVertex(ByVal X As Integer, ByVal Y As Integer)
            Dim InitX As Integer
            Dim InitY As Integer
            Try
                If mIsBeingFormed = False Then
                    mTotalPoints = 0
                End If
                mIsBeingDrawn = True
                mIsBeingFormed = True
                ' The previous tap is saved before mInitX and mInitY are overwritten, so the path
                ' line can join it to the new tap.
                If mTotalPoints > 0 Then
                    InitX = mInitX
                    InitY = mInitY
                End If
                mInitX = X
                mInitY = Y
                If mTotalPoints = 0 Then
                    ' A new path is made only on the first tap, which discards the lines of any
                    ' earlier polygon.
                    mPath = New GalriLix.Drawing.GraphicsPathX
                    mFirstX = mInitX
                    mFirstY = mInitY
                    RaiseEvent OnTrackPolygonFirstVertex(Me)
                End If
                mPolyPointsConst(mTotalPoints).X = X
                mPolyPointsConst(mTotalPoints).Y = Y
                If mTotalPoints > 0 Then
                    mPath.AddLine(New GalriLix.Drawing.PointF(InitX, InitY), _
                    New GalriLix.Drawing.PointF(mInitX, mInitY))
                End If
                mTotalPoints = mTotalPoints + 1
            Catch
                mIsBeingFormed = False
            End Try
        End Sub
        Friend Overrides Sub Drawing(ByVal X As Integer, ByVal Y As Integer)
            If mIsBeingFormed = True Then
                Dim Polygon As New Polygon
                Dim P As New Points
                mCurrentX = X
                mCurrentY = Y
                Dim I As Integer
                If mTotalPoints > 1 Then
                    ReDim mPolyPoints(mTotalPoints)
                    mCurrentPolygon.Parts.Clear()
                    For I = 0 To mTotalPoints - 1
                        mPolyPoints(I).X = mPolyPointsConst(I).X
                        mPolyPoints(I).Y = mPolyPointsConst(I).Y
                    Next
                    mPolyPoints(I).X = mCurrentX
                    mPolyPoints(I).Y = mCurrentY
                End If
                If mTotalPoints > 0 Then
                    RaiseEvent OnDrawingTrackPolygon(X, Y)
                End If

            End If
        End Sub

    End Class

End Namespace
