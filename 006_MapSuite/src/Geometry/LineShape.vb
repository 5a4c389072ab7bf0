' Holds an open polyline as an ordered list of vertices and provides its measurements, spatial
' queries, edits and conversions. Length, DistanceTo, Intersects, GetClosestPointTo and
' GetCrossings check the argument's runtime type and pass it to a private routine for that shape.
' A StraightRectangle is first turned into a polygon, and point and multi-point distances are
' handed to the other shape with this line as argument. Segments are always consecutive vertex
' pairs, and unit handling splits on MapLengthUnits.DecimalDegrees: planar coordinates go through
' ConvertMeasureUnits, degree coordinates through the DecimalDegrees helpers. Rotate, Scale,
' Translate, Smooth and ReversePoints change the stored vertices in place, while Register,
' GetLineOnLine, ToMultiLineF and ToPolygon build new shapes.
Option Strict On
Option Explicit On 
Option Infer On

Imports GalriLix.Drawing

Namespace Geometry
    ''' <summary>
    ''' A polyline whose segments join vertex i to vertex i + 1; it is never treated as closed,
    ''' except that ToPolygon joins the last vertex back to the first.
    ''' </summary>
    Public Class LineShape
        Inherits BaseLineShape

#Region "Fields"

        ''' <summary>
        ''' Vertex list read by every member; most segment loops run from 0 to Count - 2, so a line
        ''' with fewer than two vertices has no segments and those loops do nothing.
        ''' </summary>
        Private mPoints As New Points
#End Region

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The given collection is assigned directly, so passing Nothing replaces the empty default
        ''' list with Nothing.
        ''' </summary>
        Public Sub New(ByVal Points As Points)
            MyBase.New()
            mPoints = Points
        End Sub

        ''' <summary>
        ''' DirectCast throws InvalidCastException if the base reader produces a shape that is not a
        ''' LineShape; a Nothing result passes through unchanged.
        ''' </summary>
        Public Shadows Function FromXMLFile(ByVal PathAndFileName As String) As LineShape
            Return DirectCast(MyBase.FromXMLFile(PathAndFileName), LineShape)
        End Function

        ''' <summary>
        ''' Same cast rule as FromXMLFile, applied to XML held in a string.
        ''' </summary>
        Public Shadows Function FromXMLString(ByVal s As String) As LineShape
            Return DirectCast(MyBase.FromXMLString(s), LineShape)
        End Function

        Public Property Points() As Points
            Get
                Return mPoints
            End Get
            Set(ByVal Value As Points)
                mPoints = Value
            End Set
        End Property

        ''' <summary>
        ''' Bounding box of all vertices; an empty line returns a freshly constructed
        ''' StraightRectangle with no values set here.
        ''' </summary>
        Public Overrides ReadOnly Property Envelope() As StraightRectangle
            Get
                Dim ReturnSuperRectangle As New StraightRectangle
                Dim highestValueX, lowestValueX, highestValueY, lowestValueY As Double
                If mPoints.Count > 0 Then
                    ' Min and max are seeded from the first vertex rather than from zero, so
                    ' all-negative coordinates still give the right bounds.
                    highestValueX = mPoints(0).X : lowestValueX = mPoints(0).X : highestValueY = mPoints(0).Y : lowestValueY = mPoints(0).Y
                    For Each p As PointShape In mPoints
                        If highestValueX < p.X Then highestValueX = p.X
                        If lowestValueX > p.X Then lowestValueX = p.X
                        If highestValueY < p.Y Then highestValueY = p.Y
                        If lowestValueY > p.Y Then lowestValueY = p.Y
                    Next
                    With ReturnSuperRectangle
                        ' Upper-left takes the smallest X and the largest Y, so the rectangle
                        ' assumes Y grows upward, as with map coordinates.
                        .UpperLeftPoint.X = lowestValueX
                        .UpperLeftPoint.Y = highestValueY
                        .LowerRightPoint.X = highestValueX
                        .LowerRightPoint.Y = lowestValueY
                    End With
                    ' A zero-width box is padded sideways by half its Height on each side, so an
                    ' all-vertical line gets an envelope with area instead of a flat strip.
                    If ReturnSuperRectangle.UpperLeftPoint.X = ReturnSuperRectangle.LowerRightPoint.X Then 'Vertical line
                        ReturnSuperRectangle.UpperLeftPoint.X = ReturnSuperRectangle.UpperLeftPoint.X - ReturnSuperRectangle.Height / 2.0#
                        ReturnSuperRectangle.LowerRightPoint.X = ReturnSuperRectangle.LowerRightPoint.X + ReturnSuperRectangle.Height / 2.0#
                    End If
                    ' Likewise, a zero-height box is padded up and down by half its Width; this
                    ' check runs after the vertical one, so it reads the Width that step may have
                    ' changed.
                    If ReturnSuperRectangle.UpperLeftPoint.Y = ReturnSuperRectangle.LowerRightPoint.Y Then 'Horizontal line
                        ReturnSuperRectangle.UpperLeftPoint.Y = ReturnSuperRectangle.UpperLeftPoint.Y + ReturnSuperRectangle.Width / 2.0#
                        ReturnSuperRectangle.LowerRightPoint.Y = ReturnSuperRectangle.LowerRightPoint.Y - ReturnSuperRectangle.Width / 2.0#
                    End If
                End If
                Return ReturnSuperRectangle
            End Get
        End Property

        ''' <summary>
        ''' Default property, so line(ShapeUnit, DisplayUnit) also returns the length; it sums every
        ''' segment, and a line with fewer than two vertices gives 0.
        ''' </summary>
        Default Public Overrides ReadOnly Property Length(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
            Get
                Dim i As Integer = 0
                Dim P1, p2 As PointShape
                Dim CurrentDistance As Double
                Dim ReturnValue As Double

                ' Planar shapes are summed in their own units and converted once at the end; with
                ' segments (0,0)-(3,4) and (3,4)-(3,10), straight-line lengths 5 and 6 give 11
                ' before conversion.
                If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                    For i = 0 To Points.Count - 2
                        P1 = Points(i)
                        p2 = Points(i + 1)
                        CurrentDistance = GetDistanceBetweenTwoPointShapes(P1, p2)
                        ReturnValue += CurrentDistance
                    Next
                    ReturnValue = ConvertMeasureUnits(ReturnValue, ShapeUnit, DisplayUnit)
                Else
                    ' Degree coordinates shown in a ground unit are measured segment by segment
                    ' with the DecimalDegrees distance, already in DisplayUnit, so no conversion
                    ' follows.
                    If DisplayUnit <> MapLengthUnits.DecimalDegrees Then
                        For i = 0 To Points.Count - 2
                            P1 = Points(i)
                            p2 = Points(i + 1)
                            CurrentDistance = DecimalDegrees.GetDistanceFromDecimalDegrees(P1.X, P1.Y, p2.X, p2.Y, DisplayUnit)
                            ReturnValue += CurrentDistance
                        Next
                    Else
                        ' Degrees in and degrees out: segment lengths are taken straight from the
                        ' coordinates, with no conversion.
                        For i = 0 To Points.Count - 2
                            P1 = Points(i)
                            p2 = Points(i + 1)
                            CurrentDistance = GetDistanceBetweenTwoPointShapes(P1, p2)
                            ReturnValue += CurrentDistance
                        Next
                    End If
                End If
                Return ReturnValue
            End Get
        End Property

        ''' <summary>
        ''' Sends the target to the matching routine by runtime type; a rectangle is handled as its
        ''' polygon, and the result is a point on or at a vertex of this line.
        ''' </summary>
        Public Overrides Function GetClosestPointTo(ByVal ShapesUnit As MapLengthUnits, ByVal BaseShape As BaseShape) As PointShape
            If TypeOf BaseShape Is Polygon Then
                Return GetClosestPointToPolygon(ShapesUnit, DirectCast(BaseShape, Polygon))
            ElseIf TypeOf BaseShape Is Ellipse Then
                Return GetClosestPointToEllipse(ShapesUnit, DirectCast(BaseShape, Ellipse))
            ElseIf TypeOf BaseShape Is StraightRectangle Then
                Return GetClosestPointToPolygon(ShapesUnit, DirectCast(BaseShape, StraightRectangle).ToPolygon)
            ElseIf TypeOf BaseShape Is LineShape Then
                Return GetClosestPointToLineShape(ShapesUnit, DirectCast(BaseShape, LineShape))
            ElseIf TypeOf BaseShape Is MultiLine Then
                Return GetClosestPointToMultiLine(ShapesUnit, DirectCast(BaseShape, MultiLine))
            ElseIf TypeOf BaseShape Is PointShape Then
                Return GetClosestPointToPointShape(ShapesUnit, DirectCast(BaseShape, PointShape))
            ElseIf TypeOf BaseShape Is MultiPoint Then
                Return GetClosestPointToMultiPoint(ShapesUnit, DirectCast(BaseShape, MultiPoint))
            End If
            ' Any other shape type gives Nothing, the same value the routines return when the
            ' shapes touch.
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the point on this line nearest the given point by checking every segment; an
        ''' empty line returns Nothing.
        ''' </summary>
        Private Function GetClosestPointToPointShape(ByVal ShapesUnit As MapLengthUnits, ByVal PointShape As PointShape) As PointShape
            If Points.Count > 0 Then
                Dim ClosestPointShape As PointShape
                Dim CurrentDistance As Double
                Dim i As Integer
                Dim p1, p2 As PointShape
                Dim ShortestDistance As Double
                If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                    Dim CurrentNearestPoint As PointShape
                    ' The first segment seeds both the best distance and the best point, so the
                    ' loop only has to beat it and will at least return that segment's nearest
                    ' point.
                    ShortestDistance = GetDistanceFromPointShapeToLineSegment(Points(0), Points(1), PointShape)
                    ClosestPointShape = GetNearestPointShapeFromPointShapeToLineSegment(Points(0), Points(1), PointShape) ' First point
                    For i = 0 To Points.Count - 2
                        p1 = Points(i)
                        p2 = Points(i + 1)
                        CurrentDistance = GetDistanceFromPointShapeToLineSegment(p1, p2, PointShape)
                        ' Strict less-than keeps the earliest segment when two segments are
                        ' equally near.
                        If CurrentDistance < ShortestDistance Then
                            ShortestDistance = CurrentDistance
                            CurrentNearestPoint = GetNearestPointShapeFromPointShapeToLineSegment(p1, p2, PointShape)
                            ClosestPointShape = CurrentNearestPoint
                        End If
                    Next
                    Return ClosestPointShape
                Else ' Decimal Degrees
                    Dim CurrentNearestPoint As PointShape
                    ' For degree coordinates the distances are compared in metres along the
                    ' ground, and the nearest point comes from the degree-aware helper.
                    ShortestDistance = DecimalDegrees.GetDistanceFromDecimalDegreesLine(Points(0), Points(1), PointShape, MapLengthUnits.Metres)
                    ClosestPointShape = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(Points(0), Points(1), PointShape) ' First point
                    For i = 0 To Points.Count - 2
                        p1 = Points(i)
                        p2 = Points(i + 1)
                        CurrentDistance = DecimalDegrees.GetDistanceFromDecimalDegreesLine(p1, p2, PointShape, MapLengthUnits.Metres)
                        If CurrentDistance < ShortestDistance Then
                            ShortestDistance = CurrentDistance
                            CurrentNearestPoint = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(p1, p2, PointShape)
                            ClosestPointShape = CurrentNearestPoint
                        End If
                    Next
                    Return ClosestPointShape
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing when this line lies inside the polygon or touches it, since there is no
        ''' gap between them.
        ''' </summary>
        Private Function GetClosestPointToPolygon(ByVal ShapesUnit As MapLengthUnits, ByVal Polygon As Polygon) As PointShape
            Dim ReturnPoint As PointShape
            If Polygon.Contains(Me) Then
                Return Nothing
            Else
                If Intersects(Polygon) = True Then
                    Return Nothing
                Else
                    Dim CurrentDistance As Double
                    ' Seed: the distance from this line's first vertex to the polygon's first
                    ' vertex, with that vertex as the answer; every later pass only replaces it
                    ' with something strictly nearer.
                    Dim LastDistance As Double = Points(0).DistanceTo(Polygon.Parts(0).Points(0), ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
                    ReturnPoint = Points(0)
                    ' Pass 1 compares every vertex of this line with every vertex of every polygon
                    ' part.
                    For Each p As PointShape In Points
                        For Each MultiPoint As MultiPoint In Polygon.Parts
                            For Each p2 As PointShape In MultiPoint.Points
                                CurrentDistance = p.DistanceTo(p2, ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
                                If CurrentDistance < LastDistance Then
                                    LastDistance = CurrentDistance
                                    ReturnPoint = p
                                End If
                            Next
                        Next
                    Next
                    ' Pass 2 measures each vertex of this line against the whole polygon, which
                    ' also catches polygon edges between the polygon's vertices.
                    For Each p As PointShape In Points
                        CurrentDistance = p.DistanceTo(Polygon, ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
                        If CurrentDistance < LastDistance Then
                            LastDistance = CurrentDistance
                            ReturnPoint = p
                        End If
                    Next
                    ' Pass 3 works the other way, from each polygon vertex to this line, so a
                    ' polygon corner nearest the middle of one of our segments is found too.
                    For Each MultiPoint As MultiPoint In Polygon.Parts
                        For Each p As PointShape In MultiPoint.Points
                            CurrentDistance = p.DistanceTo(Me, ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
                            If CurrentDistance < LastDistance Then
                                LastDistance = CurrentDistance
                                ' That polygon vertex is not itself the answer; GetClosestPointTo
                                ' with a point finds the spot on this line nearest to it.
                                ReturnPoint = GetClosestPointTo(ShapesUnit, p)
                            End If
                        Next
                    Next
                End If
            End If
            Return ReturnPoint
        End Function

        ''' <summary>
        ''' Uses each segment's point nearest the ellipse centre as the candidate, then keeps the
        ''' candidate closest to the ellipse; returns Nothing on intersection or when no candidate
        ''' is set.
        ''' </summary>
        Private Function GetClosestPointToEllipse(ByVal ShapesUnit As MapLengthUnits, ByVal Ellipse As Ellipse) As PointShape
            Dim CurrentDistance As Double
            Dim LastDistance As Double
            Dim EllipseCenterPoint As PointShape = Ellipse.Envelope.Center
            Dim CurrentP As PointShape
            Dim ClosestPoint As PointShape
            Dim p1, p2 As PointShape
            ' A line touching the ellipse has no separating gap, so no point is returned.
            If Intersects(Ellipse) = True Then
                LastDistance = 0
                Return Nothing
            Else
                For i As Integer = 0 To Points.Count - 2
                    p1 = Points(i)
                    p2 = Points(i + 1)
                    ' The segment point nearest the ellipse centre stands in for the segment, so
                    ' only one point per segment is tried.
                    ClosestPoint = GetNearestPointShapeFromPointShapeToLineSegment(p1, p2, EllipseCenterPoint)
                    ' Finds the ellipse point nearest that candidate; a Nothing result skips the
                    ' segment.
                    CurrentP = GetPointShapeFromShortestDistancePointShapeEllipse(Ellipse, ClosestPoint, ShapesUnit)
                    If CurrentP IsNot Nothing Then
                        CurrentDistance = CurrentP.DistanceTo(ClosestPoint, ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
                        ' The first segment's distance is taken as the starting best, so later
                        ' segments need to beat it.
                        If i = 0 Then
                            LastDistance = CurrentDistance
                            GetClosestPointToEllipse = ClosestPoint
                        End If
                        If CurrentDistance < LastDistance Then
                            LastDistance = CurrentDistance
                            GetClosestPointToEllipse = ClosestPoint
                        End If
                    End If
                Next
            End If
        End Function
 
        ''' <summary>
        ''' Two passes share one best distance: first this line's vertices against the other line's
        ''' segments, then the other line's vertices against this line's segments.
        ''' </summary>
        Private Function GetClosestPointToLineShape(ByVal ShapesUnit As MapLengthUnits, ByVal LineShape As LineShape) As PointShape
            Dim ReturnPoint As PointShape
            If Intersects(LineShape) = True Then
                Return Nothing
            Else
                Dim CurrentDistance As Double
                ' Seed is the distance between the two first vertices, with this line's first
                ' vertex as the answer.
                Dim LastDistance As Double = Points(0).DistanceTo(LineShape.Points(0), ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
                Dim CurrentNearestPoint As PointShape
                ReturnPoint = Points(0)
                ' Pass 1 answers with one of this line's own vertices, because the nearest point
                ' found is on the other line.
                For i As Integer = 0 To LineShape.Points.Count - 2
                    Dim p1, p2 As PointShape
                    p1 = LineShape.Points(i)
                    p2 = LineShape.Points(i + 1)
                    For Each p As PointShape In Points
                        If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                            CurrentNearestPoint = GetNearestPointShapeFromPointShapeToLineSegment(p1, p2, p)
                        Else
                            ' Degree coordinates use the degree-aware projection onto the segment;
                            ' distances are then compared in metres either way.
                            CurrentNearestPoint = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(p1, p2, p)
                        End If
                        CurrentDistance = p.DistanceTo(CurrentNearestPoint, ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
                        If CurrentDistance < LastDistance Then
                            LastDistance = CurrentDistance
                            ReturnPoint = p
                        End If
                    Next
                Next
                ' Pass 2 projects each vertex of the other line onto this line's segments, so a
                ' point inside one of our segments can win.
                For i As Integer = 0 To Points.Count - 2
                    Dim p1, p2 As PointShape
                    p1 = Points(i)
                    p2 = Points(i + 1)
                    For Each p As PointShape In LineShape.Points
                        If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                            CurrentNearestPoint = GetNearestPointShapeFromPointShapeToLineSegment(p1, p2, p)
                        Else
                            CurrentNearestPoint = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(p1, p2, p)
                        End If
                        CurrentDistance = p.DistanceTo(CurrentNearestPoint, ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
                        If CurrentDistance < LastDistance Then
                            LastDistance = CurrentDistance
                            ' Here the projected point, which lies on this line, is the answer,
                            ' not the other line's vertex.
                            ReturnPoint = CurrentNearestPoint
                        End If
                    Next
                Next
            End If
            Return ReturnPoint
        End Function

        ''' <summary>
        ''' Picks the part nearest this line by DistanceTo and returns GetClosestPointTo for that
        ''' part; the closest point is worked out for every part even when it does not win.
        ''' </summary>
        Private Function GetClosestPointToMultiLine(ByVal ShapesUnit As MapLengthUnits, ByVal MultiLine As MultiLine) As PointShape
            Dim CurrentDistance As Double
            ' Reads Lines(0) up front, so a multi-line with no parts fails here rather than
            ' returning Nothing.
            Dim LastDistance As Double = DistanceTo(MultiLine.Lines(0), ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
            Dim ReturnPoint As PointShape = GetClosestPointTo(ShapesUnit, MultiLine.Lines(0))
            Dim ClosestPoint As PointShape
            For Each l As LineShape In MultiLine.Lines
                CurrentDistance = DistanceTo(l, ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
                ClosestPoint = GetClosestPointTo(ShapesUnit, l)
                ' Strict comparison keeps the first part on ties, matching the seed taken from
                ' Lines(0).
                If CurrentDistance < LastDistance Then
                    LastDistance = CurrentDistance
                    ReturnPoint = ClosestPoint
                End If
            Next
            Return ReturnPoint
        End Function

        ''' <summary>
        ''' Same scheme as the multi-line case, taking the member point nearest this line and
        ''' returning the point on this line nearest to it.
        ''' </summary>
        Private Function GetClosestPointToMultiPoint(ByVal ShapesUnit As MapLengthUnits, ByVal MultiPoint As MultiPoint) As PointShape
            Dim CurrentDistance As Double
            Dim LastDistance As Double = DistanceTo(MultiPoint.Points(0), ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
            Dim ReturnPoint As PointShape = GetClosestPointTo(ShapesUnit, MultiPoint.Points(0))
            Dim ClosestPoint As PointShape
            For Each p As PointShape In MultiPoint.Points
                CurrentDistance = DistanceTo(p, ShapesUnit, MapLengthUnits.Metres, DistanceTypes.Shortest)
                ClosestPoint = GetClosestPointTo(ShapesUnit, p)
                If CurrentDistance < LastDistance Then
                    LastDistance = CurrentDistance
                    ReturnPoint = ClosestPoint
                End If
            Next
            Return ReturnPoint
        End Function

        ''' <summary>
        ''' Dispatches on runtime type; a shape type not listed leaves the result at 0.
        ''' </summary>
        Public Overrides ReadOnly Property DistanceTo(ByVal BaseShape As BaseShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim ReturnValue As Double
                If TypeOf BaseShape Is Polygon Then
                    Dim p As New Polygon : p = DirectCast(BaseShape, Polygon)
                    ReturnValue = DistanceToPolygon(p, ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is Ellipse Then
                    Dim ee As New Ellipse : ee = DirectCast(BaseShape, Ellipse)
                    ReturnValue = DistanceToEllipse(ee, ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is StraightRectangle Then
                    Dim sr As New StraightRectangle : sr = DirectCast(BaseShape, StraightRectangle)
                    ReturnValue = DistanceToStraightRectangle(sr, ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is LineShape Then
                    Dim Ls As New LineShape : Ls = DirectCast(BaseShape, LineShape)
                    ReturnValue = DistanceToLineShape(Ls, ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is MultiLine Then
                    Dim mLin As New MultiLine : mLin = DirectCast(BaseShape, MultiLine)
                    ReturnValue = DistanceToMultiLine(mLin, ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is PointShape Then
                    Dim po As New PointShape : po = DirectCast(BaseShape, PointShape)
                    ReturnValue = DistanceToPointShape(po, ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is MultiPoint Then
                    Dim mp As New MultiPoint : mp = DirectCast(BaseShape, MultiPoint)
                    ReturnValue = DistanceToMultiPoint(mp, ShapesUnit, DisplayUnit, DistanceType)
                End If
                ' DistanceType selects the nearest or farthest separation inside each routine; the
                ' units are passed through unchanged.
                Return ReturnValue
            End Get
        End Property

        ''' <summary>
        ''' Asks the point for its distance to this line, so both directions give the same measure.
        ''' </summary>
        Private ReadOnly Property DistanceToPointShape(ByVal PointShape As PointShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Return PointShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' Delegates to the multi-point with this line as target, as for a single point.
        ''' </summary>
        Private ReadOnly Property DistanceToMultiPoint(ByVal MultiPoint As MultiPoint, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Return MultiPoint.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' Works out both the shortest and longest separations and returns the one DistanceType
        ''' asks for; an empty line or an unlisted DistanceType gives 0.
        ''' </summary>
        Private ReadOnly Property DistanceToLineShape(ByVal LineShape As LineShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim ShortestDistance As Double
                Dim LongestDistance As Double
                Dim CurrentLongestDistance As Double
                Dim CurrentShortestDistance As Double
                If Me.Points.Count > 0 Then
                    ' Touching lines have shortest distance 0; the longest still needs checking
                    ' from both sides.
                    If Me.Intersects(LineShape) = True Then
                        ShortestDistance = 0
                        ' Longest is the greatest vertex-to-line longest distance taken in both
                        ' directions, seeded from this line's first vertex.
                        LongestDistance = Me.Points(0).DistanceTo(LineShape, ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                        For Each p As PointShape In Points
                            CurrentLongestDistance = p.DistanceTo(LineShape, ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                            If CurrentLongestDistance > LongestDistance Then LongestDistance = CurrentLongestDistance
                        Next
                        For Each p As PointShape In LineShape.Points
                            CurrentLongestDistance = p.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                            If CurrentLongestDistance > LongestDistance Then LongestDistance = CurrentLongestDistance
                        Next
                    Else
                        ' With no contact, shortest and longest are seeded from the first vertex
                        ' and then widened by every vertex of both lines against the other line.
                        ShortestDistance = Me.Points(0).DistanceTo(LineShape, ShapesUnit, DisplayUnit, DistanceTypes.Shortest)
                        LongestDistance = Me.Points(0).DistanceTo(LineShape, ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                        For Each p As PointShape In Points
                            CurrentShortestDistance = p.DistanceTo(LineShape, ShapesUnit, DisplayUnit, DistanceTypes.Shortest)
                            CurrentLongestDistance = p.DistanceTo(LineShape, ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                            If CurrentShortestDistance < ShortestDistance Then ShortestDistance = CurrentShortestDistance
                            If CurrentLongestDistance > LongestDistance Then LongestDistance = CurrentLongestDistance
                        Next
                        ' Measuring from the other line's vertices finds the case where the gap is
                        ' at one of its vertices facing the middle of one of our segments.
                        For Each p As PointShape In LineShape.Points
                            CurrentShortestDistance = p.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceTypes.Shortest)
                            CurrentLongestDistance = p.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                            If CurrentShortestDistance < ShortestDistance Then ShortestDistance = CurrentShortestDistance
                            If CurrentLongestDistance > LongestDistance Then LongestDistance = CurrentLongestDistance
                        Next
                    End If
                End If
                ' Only Longest and Shortest are handled; any other value falls out of the Select
                ' and the property returns 0.
                Select Case DistanceType
                    Case DistanceTypes.Longest : Return LongestDistance
                    Case DistanceTypes.Shortest : Return ShortestDistance
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Shortest and longest separation from this line to the polygon, chosen by DistanceType.
        ''' </summary>
        Private ReadOnly Property DistanceToPolygon(ByVal Polygon As Polygon, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim ShortestDistance As Double
                Dim LongestDistance As Double
                Dim CurrentLongestDistance As Double
                Dim CurrentShortestDistance As Double
                ' A line inside the polygon reports 0 for both shortest and longest.
                If Polygon.Contains(Me) Then
                    ShortestDistance = 0.0
                    LongestDistance = 0.0
                Else
                    ' When the line crosses the boundary the shortest distance is 0, and longest
                    ' is the greatest vertex-to-vertex distance, starting from 0.
                    If Intersects(Polygon) = True Then
                        ShortestDistance = 0
                        For Each mp As MultiPoint In Polygon.Parts
                            For Each p As PointShape In mp.Points
                                For Each d As PointShape In Points
                                    CurrentLongestDistance = d.DistanceTo(p, ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                                    If CurrentLongestDistance > LongestDistance Then LongestDistance = CurrentLongestDistance
                                Next
                            Next
                        Next
                    Else
                        ' Shortest is seeded from the first vertex and lowered by every vertex of
                        ' this line against the polygon and every polygon vertex against this
                        ' line.
                        ShortestDistance = Points(0).DistanceTo(Polygon, ShapesUnit, DisplayUnit, DistanceTypes.Shortest)
                        LongestDistance = Points(0).DistanceTo(Polygon, ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                        For Each p As PointShape In Points
                            CurrentShortestDistance = p.DistanceTo(Polygon, ShapesUnit, DisplayUnit, DistanceTypes.Shortest)
                            If CurrentShortestDistance < ShortestDistance Then ShortestDistance = CurrentShortestDistance
                        Next
                        For Each mp As MultiPoint In Polygon.Parts
                            For Each p As PointShape In mp.Points
                                CurrentShortestDistance = p.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceTypes.Shortest)
                                If CurrentShortestDistance < ShortestDistance Then ShortestDistance = CurrentShortestDistance
                            Next
                        Next
                        ' Longest is raised by every pairing of a polygon vertex with a vertex of
                        ' this line, starting from the first vertex's longest distance to the
                        ' polygon.
                        For Each mp As MultiPoint In Polygon.Parts
                            For Each p As PointShape In mp.Points
                                For Each d As PointShape In Me.Points
                                    CurrentLongestDistance = d.DistanceTo(p, ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                                    If CurrentLongestDistance > LongestDistance Then LongestDistance = CurrentLongestDistance
                                Next
                            Next
                        Next
                    End If
                End If
                Select Case DistanceType
                    Case DistanceTypes.Longest : Return LongestDistance
                    Case DistanceTypes.Shortest : Return ShortestDistance
                End Select
            End Get
        End Property

        ''' <summary>
        ''' For each segment, the point nearest the ellipse centre is measured to the ellipse's
        ''' nearest or farthest point, and the minimum or maximum of those is returned; fewer than
        ''' two vertices give 0.
        ''' </summary>
        Private ReadOnly Property DistanceToEllipse(ByVal Ellipse As Ellipse, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim CurrentDistance As Double
                Dim EllipseCenterPoint As PointShape = Ellipse.Envelope.Center
                Dim CurrentP As PointShape
                Dim ClosestPoint As PointShape
                Dim p1, p2 As PointShape
                Dim LastDistance As Double
                For i As Integer = 0 To Points.Count - 2
                    p1 = Points(i)
                    p2 = Points(i + 1)
                    ' The segment is represented by its point nearest the ellipse centre, the same
                    ' candidate GetClosestPointToEllipse uses.
                    ClosestPoint = GetNearestPointShapeFromPointShapeToLineSegment(p1, p2, EllipseCenterPoint)
                    ' Shortest uses the nearest ellipse point to the candidate, any other
                    ' DistanceType the farthest.
                    If DistanceType = MapSuite.Geometry.DistanceTypes.Shortest Then
                        CurrentP = GetPointShapeFromShortestDistancePointShapeEllipse(Ellipse, ClosestPoint, ShapesUnit)
                    Else
                        CurrentP = GetPointShapeFromLongestDistancePointShapeEllipse(Ellipse, ClosestPoint, ShapesUnit)
                    End If
                    If CurrentP IsNot Nothing Then
                        ' The distance between candidate and ellipse point is always measured as
                        ' Shortest, because the near-or-far choice was already made when the
                        ' ellipse point was picked.
                        CurrentDistance = CurrentP.DistanceTo(ClosestPoint, ShapesUnit, DisplayUnit, MapSuite.Geometry.DistanceTypes.Shortest)
                        ' The first segment's value seeds the result, so the min or max comparison
                        ' below has a real starting value.
                        If i = 0 Then LastDistance = CurrentDistance
                        If DistanceType = MapSuite.Geometry.DistanceTypes.Shortest Then
                            If CurrentDistance < LastDistance Then LastDistance = CurrentDistance
                        Else
                            If CurrentDistance > LastDistance Then LastDistance = CurrentDistance
                        End If
                    End If
                Next
                Return LastDistance
            End Get
        End Property

        ''' <summary>
        ''' Converts the rectangle to a polygon and goes back through DistanceTo, so the polygon
        ''' rules apply unchanged.
        ''' </summary>
        Private ReadOnly Property DistanceToStraightRectangle(ByVal StraightRectangle As StraightRectangle, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Return DistanceTo(StraightRectangle.ToPolygon, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' Takes the minimum or maximum over the parts, each part measuring its distance to this
        ''' line; a multi-line with no parts gives 0.
        ''' </summary>
        Private ReadOnly Property DistanceToMultiLine(ByVal MultiLine As MultiLine, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim LastDistance As Double
                Dim CurrentDistance As Double
                If MultiLine.Lines.Count > 0 Then
                    Select Case DistanceType
                        Case MapSuite.Geometry.DistanceTypes.Shortest
                            ' Each LineShape part measures to this line through its own
                            ' DistanceTo, which leads back to DistanceToLineShape.
                            LastDistance = MultiLine.Lines(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                            For Each l As LineShape In MultiLine.Lines
                                CurrentDistance = l.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                                If CurrentDistance < LastDistance Then LastDistance = CurrentDistance
                            Next
                        Case MapSuite.Geometry.DistanceTypes.Longest
                            LastDistance = MultiLine.Lines(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                            For Each l As LineShape In MultiLine.Lines
                                CurrentDistance = l.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                                If CurrentDistance > LastDistance Then LastDistance = CurrentDistance
                            Next
                    End Select
                End If
                Return LastDistance
            End Get
        End Property

        ''' <summary>
        ''' True as soon as any pair of segments is reported as a complete crossing; fewer than two
        ''' vertices give False.
        ''' </summary>
        Public Overrides ReadOnly Property SelfIntersecting() As Boolean
            Get
                Dim B As Boolean
                For i As Integer = 0 To Points.Count - 2
                    Dim P1, P2 As PointShape
                    P1 = Points(i)
                    P2 = Points(i + 1)
                    ' The inner loop covers every segment again, including the current one and its
                    ' neighbours, so whether those pairs count is up to
                    ' DoesLineSegmentCompletelyIntersectLineSegment.
                    For j As Integer = 0 To Points.Count - 2
                        Dim p3, p4 As PointShape
                        p3 = Points(j)
                        p4 = Points(j + 1)
                        If DoesLineSegmentCompletelyIntersectLineSegment(P1, P2, p3, p4) = True Then
                            B = True
                            Exit For
                        End If
                    Next
                    ' Leaves the outer loop as well once a crossing is found, since one is enough.
                    If B = True Then Exit For
                Next
                Return B
            End Get
        End Property

        ''' <summary>
        ''' Dispatches on the area shape's type; an unlisted type gives False.
        ''' </summary>
        Public Overrides Function Intersects(ByVal AreaShape As BaseAreaShape) As Boolean
            Dim B As Boolean
            If TypeOf AreaShape Is Polygon Then
                B = IntersectsPolygon(DirectCast(AreaShape, Polygon))
            ElseIf TypeOf AreaShape Is Ellipse Then
                B = IntersectsEllipse(DirectCast(AreaShape, Ellipse))
            ElseIf TypeOf AreaShape Is StraightRectangle Then
                B = IntersectsStraightRectangle(DirectCast(AreaShape, StraightRectangle))
            End If
            Return B
        End Function

        ''' <summary>
        ''' Dispatches on the line shape's type; an unlisted type gives False.
        ''' </summary>
        Public Overrides Function Intersects(ByVal BaseLineShape As BaseLineShape) As Boolean
            Dim B As Boolean
            If TypeOf BaseLineShape Is LineShape Then
                B = IntersectsLineShape(DirectCast(BaseLineShape, LineShape))
            ElseIf TypeOf BaseLineShape Is MultiLine Then
                B = IntersectsMultiLine(DirectCast(BaseLineShape, MultiLine))
            End If
            Return B
        End Function


        ''' <summary>
        ''' Checks every segment of this line against every segment of the other and stops at the
        ''' first hit; either line having fewer than two vertices gives False.
        ''' </summary>
        Private Function IntersectsLineShape(ByVal LineShape As LineShape) As Boolean
            Dim B As Boolean
            For i As Integer = 0 To Points.Count - 2
                Dim P1, P2 As PointShape
                P1 = Points(i)
                P2 = Points(i + 1)
                For j As Integer = 0 To LineShape.Points.Count - 2
                    Dim p3, p4 As PointShape
                    p3 = LineShape.Points(j)
                    p4 = LineShape.Points(j + 1)
                    If DoesLineSegmentIntersectLineSegment(P1, P2, p3, p4) = True Then
                        B = True
                        Exit For
                    End If
                Next
                If B = True Then Exit For
            Next
            Return B
        End Function

        Private Function IntersectsMultiLine(ByVal MultiLine As MultiLine) As Boolean
            For Each l As LineShape In MultiLine.Lines
                ' Each part tests itself against this line, which brings LineShape parts back into
                ' IntersectsLineShape.
                If l.Intersects(Me) = True Then
                    Return True
                End If
            Next
            ' Nothing converts to False for a Boolean, so a multi-line with no touching part, or
            ' no parts at all, gives False.
            Return Nothing
        End Function

        ''' <summary>
        ''' Uses the polygon's own test, so line-versus-polygon and polygon-versus-line answers
        ''' agree.
        ''' </summary>
        Private Function IntersectsPolygon(ByVal Polygon As Polygon) As Boolean
            Return Polygon.Intersects(Me)
        End Function

        ''' <summary>
        ''' True if any segment meets the ellipse; with no hit, Nothing converts to False.
        ''' </summary>
        Private Function IntersectsEllipse(ByVal Ellipse As Ellipse) As Boolean
            For i As Integer = 0 To Points.Count - 2
                If DoesLineSegmentIntersectEllipse(Ellipse, Points(i), Points(i + 1)) = True Then
                    Return True
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Rectangle contact is decided by its polygon form, the same way as GetCrossings and
        ''' DistanceTo.
        ''' </summary>
        Private Function IntersectsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As Boolean
            Return (StraightRectangle.ToPolygon.Intersects(Me))
        End Function

        ''' <summary>
        ''' Turns every vertex about the pivot by rewriting its polar angle around the pivot while
        ''' keeping its radius.
        ''' </summary>
        Public Overrides Sub Rotate(ByVal PivotPointShape As PointShape, ByVal DegreeAngle As Single)
            Dim CurrentX As Double
            Dim Theta As Double
            Dim NewX As Double
            Dim NewY As Double
            Dim DistanceBetweenRotatingPointShapeAndPivotPointShape As Double
            Dim RadianOffset As Double
            ' The angle offset is converted once and added to each vertex's own angle.
            RadianOffset = DegreesToRadians(DegreeAngle)
            For Each p As PointShape In Points
                DistanceBetweenRotatingPointShapeAndPivotPointShape = GetDistanceBetweenTwoPointShapes(p, PivotPointShape)
                ' A vertex sitting on the pivot is skipped; it would not move anyway, and skipping
                ' it avoids 0/0 in the slope.
                If DistanceBetweenRotatingPointShapeAndPivotPointShape <> 0 Then
                    ' Slope from pivot to vertex; when the X values match, Double division gives
                    ' plus or minus Infinity, and Atan turns that into plus or minus pi/2, the
                    ' right angle for a vertex straight above or below.
                    CurrentX = (p.Y - PivotPointShape.Y) / (p.X - PivotPointShape.X)
                    Theta = Math.Atan(CurrentX)
                    ' Atan only returns angles in -pi/2..pi/2, so vertices left of the pivot get
                    ' pi added; example: pivot (0,0), vertex (-1,1) gives Atan(-1) = -pi/4,
                    ' corrected to 3pi/4.
                    If (Theta <= 0 Or p.Y < PivotPointShape.Y) AndAlso p.X < PivotPointShape.X Then Theta += Math.PI
                    ' New position at the same radius and the combined angle; with the vertex
                    ' above and a 90 degree offset, the radius sqrt(2) at 5pi/4 gives (-1,-1).
                    NewX = (DistanceBetweenRotatingPointShapeAndPivotPointShape * Math.Cos(RadianOffset + Theta)) + PivotPointShape.X
                    NewY = (DistanceBetweenRotatingPointShapeAndPivotPointShape * Math.Sin(RadianOffset + Theta)) + PivotPointShape.Y
                    p.X = NewX
                    p.Y = NewY
                End If
            Next
        End Sub

        ''' <summary>
        ''' A percentage becomes a factor: 50 gives 1.5, which pushes each vertex 50 percent farther
        ''' from the centroid.
        ''' </summary>
        Public Overrides Sub ScaleUp(ByVal Percentage As Single)
            Dim Multiplicator As Single = CSng(1.0F + (Percentage / 100.0F))
            Scale(Multiplicator)
        End Sub

        ''' <summary>
        ''' 50 gives 0.5, halving distances from the centroid; 100 collapses all vertices onto it,
        ''' and more than 100 flips them through it.
        ''' </summary>
        Public Overrides Sub ScaleDown(ByVal Percentage As Single)
            Dim Multiplicator As Single = CSng(1.0F - (Percentage / 100.0F))
            Scale(Multiplicator)
        End Sub

        ''' <summary>
        ''' Scales about the mean of the vertices, not the envelope centre; for (0,0) and (4,0) the
        ''' centre is (2,0), and a factor of 1.5 moves them to (-1,0) and (5,0).
        ''' </summary>
        Private Sub Scale(ByVal Multiplicator As Single)
            Dim i As Integer
            Dim m_X, m_Y As Double

            Dim tempValue As Double = 0
            Dim count As Integer = Points.Count

            For i = 0 To Points.Count - 1
                tempValue += Points(i).X
            Next
            ' An empty line divides 0 by 0 as Double, giving NaN without an exception; the loop
            ' below then has no vertices to change.
            m_X = tempValue / count

            tempValue = 0
            For i = 0 To Points.Count - 1
                tempValue += Points(i).Y
            Next
            m_Y = tempValue / count

            For Each vp As PointShape In Points
                ' Each vertex keeps its direction from the centre, with its distance multiplied by
                ' the factor.
                Dim x_new As Double = (vp.X - m_X) * Multiplicator + m_X
                Dim y_new As Double = (vp.Y - m_Y) * Multiplicator + m_Y
                vp.X = x_new
                vp.Y = y_new
            Next
        End Sub

        ''' <summary>
        ''' Moves the whole line by X and Y offsets given in DistanceUnit, by shifting the vertex
        ''' centroid and then rebuilding each vertex at the same offset from it.
        ''' </summary>
        Public Overrides Sub Translate(ByVal XOffsetDistance As Double, ByVal YOffsetDistance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits)
            Dim i As Integer
            Dim m_X, m_Y, XNewCenter, YNewCenter As Double
            Dim tempValue As Double = 0

            Dim count As Integer = Points.Count
            For i = 0 To Points.Count - 1
                tempValue += Points(i).X
            Next
            m_X = tempValue / count

            tempValue = 0
            For i = 0 To Points.Count - 1
                tempValue += Points(i).Y
            Next
            m_Y = tempValue / count

            ' For planar shapes the offsets are simply converted, so every vertex moves by the
            ' same amount; offsets of 10 and 5 in the shape's unit move (0,0) to (10,5).
            If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                XNewCenter = m_X + ConvertMeasureUnits(XOffsetDistance, DistanceUnit, ShapeUnit)
                YNewCenter = m_Y + ConvertMeasureUnits(YOffsetDistance, DistanceUnit, ShapeUnit)
            Else
                If DistanceUnit <> MapLengthUnits.DecimalDegrees Then
                    Dim LatitudeDifference As Double
                    Dim Longitudedifference As Double
                    ' For degree shapes a ground offset becomes a degree difference: the X offset
                    ' through GetLongitudeDifferenceFromDistance at the centroid's Y, the Y offset
                    ' through GetLatitudeDifferenceFromDistance with the centroid's X.
                    LatitudeDifference = DecimalDegrees.GetLongitudeDifferenceFromDistance(XOffsetDistance, DistanceUnit, m_Y)
                    Longitudedifference = DecimalDegrees.GetLatitudeDifferenceFromDistance(YOffsetDistance, DistanceUnit, m_X)
                    XNewCenter = m_X + LatitudeDifference
                    YNewCenter = m_Y + Longitudedifference
                Else
                    ' Degree offsets on degree coordinates are added as they are.
                    XNewCenter = m_X + XOffsetDistance
                    YNewCenter = m_Y + YOffsetDistance
                End If
            End If
            ' Each vertex keeps its offset from the old centroid, so the shape does not change and
            ' only its position does.
            Dim tempX, tempY As Double
            For Each p As PointShape In Points
                tempX = XNewCenter + (p.X - m_X)
                tempY = YNewCenter + (p.Y - m_Y)
                p.X = tempX
                p.Y = tempY
            Next
        End Sub

        ''' <summary>
        ''' Moves the line by Distance along the bearing Degree, measured from the vertex centroid;
        ''' the centroid is the reference, but since all vertices get the same shift it only sets
        ''' where the bearing is computed.
        ''' </summary>
        Public Overrides Sub Translate(ByVal Distance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits, ByVal Degree As Double)
            Dim m_X, m_Y As Double
            Dim tempValue As Double = 0

            Dim i As Integer
            Dim count As Integer = Points.Count
            For i = 0 To Points.Count - 1
                tempValue += Points(i).X
            Next
            m_X = tempValue / count

            tempValue = 0
            For i = 0 To Points.Count - 1
                tempValue += Points(i).Y
            Next
            m_Y = tempValue / count

            ' The centroid is where the bearing and distance start; for degree shapes this also
            ' sets the latitude the ground distance is worked out at.
            Dim RotationPivotPoint As New PointShape(m_X, m_Y)
            Dim CalculatedPointShapeByDistance As PointShape
            Dim DifferencX, DifferencY As Double
            Dim NewX, NewY As Double

            If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                Dim DistanceValue As Double
                DistanceValue = ConvertMeasureUnits(Distance, DistanceUnit, ShapeUnit)
                ' Planar shapes convert the distance to their own unit and find the target point
                ' by bearing and distance on the plane.
                CalculatedPointShapeByDistance = GetPointShapeFromDistanceAndDegree(RotationPivotPoint, DistanceValue, CSng(Degree))
            Else
                If DistanceUnit <> MapLengthUnits.DecimalDegrees Then
                    ' Degree shapes with a ground distance get the target latitude and longitude
                    ' from the DecimalDegrees helpers, starting at the centroid.
                    NewY = DecimalDegrees.GetLatitudeFromDistanceAndDegree(RotationPivotPoint.X, RotationPivotPoint.Y, Distance, DistanceUnit, Degree)
                    NewX = DecimalDegrees.GetLongitudeFromDistanceAndDegree(RotationPivotPoint.X, RotationPivotPoint.Y, Distance, DistanceUnit, Degree)
                    CalculatedPointShapeByDistance = New PointShape(NewX, NewY)
                Else
                    CalculatedPointShapeByDistance = GetPointShapeFromDistanceAndDegree(RotationPivotPoint, Distance, CSng(Degree))
                End If
            End If

            ' The gap between the target and the centroid is the shift added to every vertex
            ' below.
            DifferencX = CalculatedPointShapeByDistance.X - m_X
            DifferencY = CalculatedPointShapeByDistance.Y - m_Y

            Dim j As Integer
            For j = 0 To Points.Count - 1
                Points(j).X += DifferencX
                Points(j).Y += DifferencY
            Next
        End Sub

        ''' <summary>
        ''' Dispatches on the area shape's type; an unlisted type gives Nothing rather than an empty
        ''' MultiPoint.
        ''' </summary>
        Public Overrides Function GetCrossings(ByVal AreaShape As BaseAreaShape) As MultiPoint
            If TypeOf AreaShape Is Polygon Then
                Return GetCrossingsPolygon(DirectCast(AreaShape, Polygon))
            ElseIf TypeOf AreaShape Is Ellipse Then
                Return GetCrossingsEllipse(DirectCast(AreaShape, Ellipse))
            ElseIf TypeOf AreaShape Is StraightRectangle Then
                Return GetCrossingsStraightRectangle(DirectCast(AreaShape, StraightRectangle))
            End If
            ' Nothing here differs from the empty MultiPoint the routines return when nothing
            ' crosses, so callers need to handle both.
            Return Nothing
        End Function

        ''' <summary>
        ''' Same dispatch for line shapes; an unlisted type gives Nothing.
        ''' </summary>
        Public Overrides Function GetCrossings(ByVal BaseLineShape As BaseLineShape) As MultiPoint
            If TypeOf BaseLineShape Is LineShape Then
                Return GetCrossingsLineShape(DirectCast(BaseLineShape, LineShape))
            ElseIf TypeOf BaseLineShape Is MultiLine Then
                Return GetCrossingsMultiLine(DirectCast(BaseLineShape, MultiLine))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Collects every point where a segment of this line meets a segment of the other, in order
        ''' of this line's segments and then the other's.
        ''' </summary>
        Private Function GetCrossingsLineShape(ByVal LineShape As LineShape) As MultiPoint
            Dim ReturnPoints As New Points
            Dim ReturnMultiPoint As New MultiPoint
            Dim p As PointShape
            For i As Integer = 0 To mPoints.Count - 2
                For j As Integer = 0 To LineShape.Points.Count - 2
                    p = Nothing
                    ' A Nothing result means that pair of segments does not meet; only real
                    ' crossings are added.
                    p = GetPointShapeFromLineSegmentIntersection(mPoints(i), mPoints(i + 1), LineShape.Points(j), LineShape.Points(j + 1))
                    If p Is Nothing = False Then ReturnPoints.Add(p)
                Next
            Next
            ReturnMultiPoint.Points = ReturnPoints
            Return ReturnMultiPoint
        End Function

        ''' <summary>
        ''' Same pairing as GetCrossingsLineShape, run over every part of the multi-line for each
        ''' segment of this line.
        ''' </summary>
        Private Function GetCrossingsMultiLine(ByVal MultiLine As MultiLine) As MultiPoint
            Dim ReturnPoints As New Points
            Dim ReturnMultiPoint As New MultiPoint
            Dim p As PointShape
            For i As Integer = 0 To mPoints.Count - 2
                For Each l As LineShape In MultiLine.Lines
                    For j As Integer = 0 To l.Points.Count - 2
                        p = Nothing
                        p = GetPointShapeFromLineSegmentIntersection(mPoints(i), mPoints(i + 1), l.Points(j), l.Points(j + 1))
                        If p Is Nothing = False Then ReturnPoints.Add(p)
                    Next
                Next
            Next
            ReturnMultiPoint.Points = ReturnPoints
            Return ReturnMultiPoint
        End Function

        ''' <summary>
        ''' Crossings with the polygon's outline, where each part is a ring whose last vertex links
        ''' back to its first.
        ''' </summary>
        Private Function GetCrossingsPolygon(ByVal Polygon As Polygon) As MultiPoint
            Dim ReturnMultiPoint As New MultiPoint
            Dim p As PointShape
            ' With no vertices here or no parts in the polygon, an empty MultiPoint is returned.
            If Points.Count > 0 And Polygon.Parts.Count > 0 Then
                For i As Integer = 0 To mPoints.Count - 2
                    For Each multiPoint As MultiPoint In Polygon.Parts
                        For j As Integer = 0 To multiPoint.Points.Count - 1
                            p = Nothing
                            ' For a part with 4 vertices the edges checked are 0-1, 1-2, 2-3 and
                            ' then 3-0, which closes the ring.
                            If j < multiPoint.Points.Count - 1 Then
                                p = GetPointShapeFromLineSegmentIntersection(mPoints(i), mPoints(i + 1), multiPoint.Points(j), multiPoint.Points(j + 1))
                            Else
                                p = GetPointShapeFromLineSegmentIntersection(mPoints(i), mPoints(i + 1), multiPoint.Points(j), multiPoint.Points(0))
                            End If
                            If p Is Nothing = False Then ReturnMultiPoint.Points.Add(p)
                        Next
                    Next
                Next
            End If
            Return ReturnMultiPoint
        End Function

        ''' <summary>
        ''' Appends the ellipse crossings of each segment in turn, so the points follow the line's
        ''' direction.
        ''' </summary>
        Private Function GetCrossingsEllipse(ByVal Ellipse As Ellipse) As MultiPoint
            Dim ReturnMultiPoint As New MultiPoint
            For i As Integer = 0 To mPoints.Count - 2
                Dim m As MultiPoint = GetMultiPointFromLineSegmentEllipseIntersection(Ellipse, mPoints(i), mPoints(i + 1))
                For Each p As PointShape In m.Points
                    ReturnMultiPoint.Points.Add(p)
                Next
            Next
            Return ReturnMultiPoint
        End Function

        ''' <summary>
        ''' A rectangle's crossings are those of its polygon form.
        ''' </summary>
        Private Function GetCrossingsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As MultiPoint
            Return GetCrossingsPolygon(StraightRectangle.ToPolygon)
        End Function


        ''' <summary>
        ''' Builds a new line whose first vertex is placed relative to ToPointShape, using this
        ''' line's first vertex's offset from FromPointShape, and whose later vertices repeat this
        ''' line's steps converted from FromUnit to ToUnit; this line is not changed.
        ''' </summary>
        Public Function Register(ByVal FromPointShape As PointShape, ByVal ToPointShape As PointShape, ByVal FromUnit As MapLengthUnits, ByVal ToUnit As MapLengthUnits) As LineShape
            Dim ReturnLineShape As New LineShape
            Dim newtX, newtY As Double
            Dim DistanceX, DistanceY As Double
            Dim NewX, NewY As Double
            Dim p, LastPoint As PointShape
            newtX = (ToPointShape.X)
            newtY = (ToPointShape.Y)
            ' A degree target needs each ground step turned into a degree difference near the
            ' target location, not a plain unit conversion.
            If ToUnit = MapLengthUnits.DecimalDegrees Then
                For i As Integer = 0 To Me.Points.Count - 1
                    If i = 0 Then
                        ' The first vertex is placed by its offset from the reference point, not
                        ' from the previous vertex.
                        DistanceX = Me.Points(i).X - FromPointShape.X
                        DistanceY = Me.Points(i).Y - FromPointShape.Y
                        ' The X step becomes a longitude difference evaluated at the target's Y;
                        ' the Y step becomes a latitude difference with the target's X passed in.
                        NewX = DecimalDegrees.GetLongitudeDifferenceFromDistance(DistanceX, FromUnit, ToPointShape.Y)
                        NewY = DecimalDegrees.GetLatitudeDifferenceFromDistance(DistanceY, FromUnit, ToPointShape.X)
                        ' NaN from the conversion counts as no movement, and a step of exactly 360
                        ' degrees is treated as none, since it lands on the same meridian.
                        If Double.IsNaN(NewX) Then NewX = 0
                        If Math.Abs(NewX) = 360.0# Then NewX = 0
                        If Double.IsNaN(NewY) Then NewY = 0
                        p = New PointShape(newtX + NewX, newtY + NewY)
                        ReturnLineShape.Points.Add(p)
                    Else
                        ' Later vertices are built from the previous vertex's step, so each output
                        ' vertex is the last output vertex plus the converted step.
                        DistanceX = Me.Points(i).X - Me.Points(i - 1).X
                        DistanceY = Me.Points(i).Y - Me.Points(i - 1).Y
                        NewX = DecimalDegrees.GetLongitudeDifferenceFromDistance(DistanceX, FromUnit, ToPointShape.Y)
                        NewY = DecimalDegrees.GetLatitudeDifferenceFromDistance(DistanceY, FromUnit, ToPointShape.X)
                        If Double.IsNaN(NewX) Then NewX = 0
                        If Math.Abs(NewX) = 360.0# Then NewX = 0
                        If Double.IsNaN(NewY) Then NewY = 0
                        ' A later step that converts to zero in both axes adds no vertex, so the
                        ' result can have fewer points than this line.
                        If NewX <> 0 Or NewY <> 0 Then
                            LastPoint = ReturnLineShape.Points(ReturnLineShape.Points.Count - 1)
                            p = New PointShape(LastPoint.X + NewX, LastPoint.Y + NewY)
                            ReturnLineShape.Points.Add(p)
                        End If
                    End If
                Next
            Else
                ' Planar targets convert offsets with ConvertMeasureUnits; with From (100,200), To
                ' (5,5), vertices (110,200) and (110,230), and a conversion that leaves values
                ' unchanged, the result is (15,5) then (15,35).
                For i As Integer = 0 To Me.Points.Count - 1
                    If i = 0 Then
                        NewX = ConvertMeasureUnits(Me.Points(i).X - FromPointShape.X, FromUnit, ToUnit)
                        NewY = ConvertMeasureUnits(Me.Points(i).Y - FromPointShape.Y, FromUnit, ToUnit)
                        p = New PointShape(newtX + NewX, newtY + NewY)
                        ReturnLineShape.Points.Add(p)
                    Else
                        NewX = ConvertMeasureUnits(Me.Points(i).X - Me.Points(i - 1).X, FromUnit, ToUnit)
                        NewY = ConvertMeasureUnits(Me.Points(i).Y - Me.Points(i - 1).Y, FromUnit, ToUnit)
                        LastPoint = ReturnLineShape.Points(ReturnLineShape.Points.Count - 1)
                        p = New PointShape(LastPoint.X + NewX, LastPoint.Y + NewY)
                        ReturnLineShape.Points.Add(p)
                    End If
                Next
            End If
            Return ReturnLineShape
        End Function

        ''' <summary>
        ''' Returns the point Distance along the line from the chosen end, or Nothing when Distance
        ''' is greater than the length in DistanceUnit.
        ''' </summary>
        Public Overrides Function GetPointOnLine(ByVal FromVertex As FromVertex, ByVal Distance As Double, ByVal ShapesUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits) As PointShape
            Dim DistanceValue As Double
            ' Zero distance returns a copy of the starting end vertex without measuring the line.
            If Distance = 0 Then
                If FromVertex = MapSuite.Geometry.FromVertex.First Then
                    Return New PointShape(mPoints.Item(0).X, mPoints.Item(0).Y)
                Else
                    Return New PointShape(mPoints.Item(mPoints.Count - 1).X, mPoints.Item(mPoints.Count - 1).Y)
                End If
            End If
            Dim TempLength As Double = Length(ShapesUnit, DistanceUnit)
            ' A distance exactly equal to the length returns a copy of the far end, so the
            ' interpolation helper is never asked for the very end.
            If TempLength = Distance Then
                If FromVertex = MapSuite.Geometry.FromVertex.First Then
                    Return New PointShape(mPoints.Item(mPoints.Count - 1).X, mPoints.Item(mPoints.Count - 1).Y)
                Else
                    Return New PointShape(mPoints.Item(0).X, mPoints.Item(0).Y)
                End If
            ElseIf Distance <= TempLength Then
                ' The walk along the line works in the shape's own coordinate units, so the
                ' distance is converted into them first.
                If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                    DistanceValue = ConvertMeasureUnits(Distance, DistanceUnit, ShapesUnit)
                Else
                    If DistanceUnit <> MapLengthUnits.DecimalDegrees Then
                        ' For degree shapes a ground distance has no single degree value, so the
                        ' latitude and longitude differences near the first vertex are averaged as
                        ' an estimate.
                        Dim LongDistance As Double = DecimalDegrees.GetLatitudeDifferenceFromDistance(Distance, DistanceUnit, mPoints.Item(0).X)
                        Dim LatDistance As Double = DecimalDegrees.GetLongitudeDifferenceFromDistance(Distance, DistanceUnit, mPoints.Item(0).Y)
                        DistanceValue = (LongDistance + LatDistance) / 2.0#
                    Else
                        DistanceValue = Distance
                    End If
                End If
                If FromVertex = MapSuite.Geometry.FromVertex.First Then
                    Return GetPointShapeFromLineShapeBasedOnDistance(Me, DistanceValue)
                Else
                    ' Measuring from the last vertex is turned into the same distance from the
                    ' first: a length of 100 with 30 from the end becomes 70 from the start.
                    Return GetPointShapeFromLineShapeBasedOnDistance(Me, Length(ShapesUnit, ShapesUnit) - DistanceValue)
                End If
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Turns a percentage of the line's length into a distance and reuses the distance-based
        ''' GetPointOnLine; values outside 0..100 give Nothing.
        ''' </summary>
        Public Overrides Function GetPointOnLine(ByVal FromVertex As FromVertex, ByVal Percentage As Double) As PointShape
            Dim Distance As Double
            If Percentage = 0 Then
                If FromVertex = MapSuite.Geometry.FromVertex.First Then
                    Return New PointShape(mPoints.Item(0).X, mPoints.Item(0).Y)
                Else
                    Return New PointShape(mPoints.Item(mPoints.Count - 1).X, mPoints.Item(mPoints.Count - 1).Y)
                End If
            ElseIf Percentage = 100 Then
                ' 100 percent returns a copy of the end opposite the chosen vertex.
                If FromVertex = MapSuite.Geometry.FromVertex.First Then
                    Return New PointShape(mPoints.Item(mPoints.Count - 1).X, mPoints.Item(mPoints.Count - 1).Y)
                Else
                    Return New PointShape(mPoints.Item(0).X, mPoints.Item(0).Y)
                End If
            ElseIf Percentage > 0 And Percentage < 100 Then
                ' Length and distance are both taken in metres on the raw coordinates, so only the
                ' ratio counts; with a length of 200, 25 percent is 50 from the chosen end.
                Dim TempLength As Double = Length(MapLengthUnits.Metres, MapLengthUnits.Metres)
                Distance = ((Percentage / 100.0#) * TempLength)
                Return GetPointOnLine(FromVertex, Distance, MapLengthUnits.Metres, MapLengthUnits.Metres)
            Else
                Return Nothing
            End If
        End Function


        ''' <summary>
        ''' Returns the rest of the line from StartingDistance to the far end.
        ''' </summary>
        Public Overrides Function GetLineOnLine(ByVal FromVertex As FromVertex, ByVal StartingDistance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits) As BaseLineShape
            ' Twice the length is sure to reach beyond the end, so the end point lookup gives
            ' Nothing and the original end vertex is used instead.
            Dim ApproximatedEndingDistance As Double = Length(ShapeUnit, DistanceUnit) * 2.0#
            Return GetLineOnLine(FromVertex, StartingDistance, ApproximatedEndingDistance, ShapeUnit, DistanceUnit)
        End Function

        ''' <summary>
        ''' Builds the section of this line running from StartingDistance for Length, measured from
        ''' the chosen end, as a new LineShape.
        ''' </summary>
        Public Overrides Function GetLineOnLine(ByVal FromVertex As FromVertex, ByVal StartingDistance As Double, ByVal Length As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits) As BaseLineShape
            Dim EndDistance As Double = StartingDistance + Length
            Dim LastPoint As PointShape
            ' A zero or negative length gives Nothing.
            If StartingDistance < EndDistance Then
                Dim CurrentLengthAtPoint As Double
                Dim ReturnLineShape As New LineShape
                Dim FirstPoint As PointShape = GetPointOnLine(FromVertex, StartingDistance, ShapeUnit, DistanceUnit)
                LastPoint = GetPointOnLine(FromVertex, EndDistance, ShapeUnit, DistanceUnit)
                ' A start beyond the line gives Nothing, as there is no section to return.
                If FirstPoint IsNot Nothing Then
                    ReturnLineShape.Points.Add(FirstPoint)
                Else
                    Return Nothing
                End If
                If FromVertex = MapSuite.Geometry.FromVertex.First Then
                    For i As Integer = 1 To Me.Points.Count - 1
                        CurrentLengthAtPoint += Me.Points(i - 1).DistanceTo(Me.Points(i), ShapeUnit, DistanceUnit, DistanceTypes.Shortest)
                        ' Only vertices strictly between start and end are copied; with vertices
                        ' at running distances 0, 10, 20 and 30, start 5 and length 20 return
                        ' points at 5, 10, 20 and 25.
                        If StartingDistance < CurrentLengthAtPoint And EndDistance > CurrentLengthAtPoint Then
                            ReturnLineShape.Points.Add(New PointShape(Me.Points(i).X, Me.Points(i).Y))
                        ElseIf CurrentLengthAtPoint > EndDistance Then
                            Exit For
                        End If
                    Next
                Else
                    ' From the last vertex, running distances are added walking backwards, and the
                    ' earlier vertex of each step is the one copied.
                    For i As Integer = Me.Points.Count - 1 To 1 Step -1
                        CurrentLengthAtPoint += Me.Points(i).DistanceTo(Me.Points(i - 1), ShapeUnit, DistanceUnit, DistanceTypes.Shortest)
                        If StartingDistance < CurrentLengthAtPoint And EndDistance > CurrentLengthAtPoint Then
                            ReturnLineShape.Points.Add(New PointShape(Me.Points(i - 1).X, Me.Points(i - 1).Y))
                        ElseIf CurrentLengthAtPoint > EndDistance Then
                            Exit For
                        End If
                    Next
                End If
                ' When the end lies past the line, the section finishes at the original end
                ' vertex, and that vertex object is shared with this line, not copied.
                If LastPoint IsNot Nothing Then
                    ReturnLineShape.Points.Add(LastPoint)
                Else
                    If FromVertex = MapSuite.Geometry.FromVertex.First Then
                        ReturnLineShape.Points.Add(Me.Points(Me.Points.Count - 1))
                    Else
                        ReturnLineShape.Points.Add(Me.Points(0))
                    End If
                End If
                Return ReturnLineShape
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Maps Value within Lower..Upper to a position along the line, then steps OffsetDistance
        ''' from that position at the line's angle there plus OffsetDegree.
        ''' </summary>
        Friend Function GetPointShapeFromIntervalBasedOnValue(ByVal Upper As Double, ByVal Lower As Double, ByVal Value As Double, ByVal OffsetDegree As Double, ByVal OffsetDistance As Double) As PointShape
            Dim CalculatedAngle As Double = GetAngleFromIntervalBasedOnValue(Upper, Lower, Value)
            Dim i As Integer
            Dim fp, sp As PointShape
            Dim d As Double
            Dim LineLength As Double
            ' Line length here is the plain sum of segment lengths in coordinate units, with no
            ' unit conversion.
            For i = 0 To Points.Count - 2
                fp = Points(i)
                sp = Points(i + 1)
                d = GetDistanceBetweenTwoPointShapes(fp, sp)
                LineLength += d
            Next

            ' GetDistanceBasedOnLengthAndInterval turns Value's place in the interval into a
            ' distance along this length.
            Dim Distance As Double = GetDistanceBasedOnLengthAndInterval(LineLength, Upper, Lower, Value)
            ' Rounding both to 10 decimals lets a value at Upper match the length despite rounding
            ' error, so it is placed at the last vertex.
            If System.Math.Round(Distance, 10) = System.Math.Round(LineLength, 10) Then
                Dim FirstPoint As PointShape = Points(Points.Count - 1)
                Return GetPointShapeFromDistanceAndDegree(FirstPoint, OffsetDistance, CSng(CalculatedAngle + OffsetDegree))
            Else
                ' Negative distances and those past the end give Nothing.
                If Distance < LineLength And Distance >= 0 Then
                    Dim FirstPoint As PointShape = GetPointShapeFromLineShapeBasedOnDistance(Me, Distance)
                    Return GetPointShapeFromDistanceAndDegree(FirstPoint, OffsetDistance, CSng(CalculatedAngle + OffsetDegree))
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Finds the interval value whose position on the line is nearest the given point by
        ''' sampling Lower, Lower + 2, Lower + 4 and so on.
        ''' </summary>
        Friend Function GetValueFromIntervalAndPointShape(ByVal Upper As Double, ByVal Lower As Double, ByVal PointShape As PointShape) As Double
            ' The interval width is cut to whole numbers by CInt; Lower 0 and Upper 10 give 10, so
            ' the values sampled are 0, 2, 4, 6 and 8.
            Dim Length As Integer = CInt(Upper) - CInt(Lower)
            Dim KnownPointShape As PointShape
            Dim ShortestDistance As Double
            Dim CalculatedDistance As Double
            Dim CalculatedRoundedUpValue As Double
            Dim i As Integer
            ' Stepping by 2 makes the answer accurate only to the sampling grid; a width of 0 or
            ' less skips the loop and returns 0.
            For i = 0 To Length - 1 Step 2
                KnownPointShape = GetPointShapeFromIntervalBasedOnValue(Upper, Lower, Lower + i, 0, 0)
                If i = 0 Then
                    ShortestDistance = PointShape.DistanceTo(KnownPointShape, MapLengthUnits.Metres, MapLengthUnits.Metres, DistanceTypes.Shortest)
                    CalculatedRoundedUpValue = (Lower + i)
                Else
                    CalculatedDistance = PointShape.DistanceTo(KnownPointShape, MapLengthUnits.Metres, MapLengthUnits.Metres, DistanceTypes.Shortest)
                    If CalculatedDistance < ShortestDistance Then
                        ShortestDistance = CalculatedDistance
                        CalculatedRoundedUpValue = Lower + i
                    End If
                End If
            Next
            Return CalculatedRoundedUpValue
        End Function

        ''' <summary>
        ''' Returns the line's direction at the position Value maps to, using the same length and
        ''' distance as GetPointShapeFromIntervalBasedOnValue.
        ''' </summary>
        Private Function GetAngleFromIntervalBasedOnValue(ByVal Upper As Double, ByVal Lower As Double, ByVal Value As Double) As Double
            Dim i As Integer
            Dim fp, sp As PointShape
            Dim d As Double
            Dim LineLength As Double
            For i = 0 To Points.Count - 2
                fp = Points(i)
                sp = Points(i + 1)
                d = GetDistanceBetweenTwoPointShapes(fp, sp)
                LineLength += d
            Next
            Dim Distance As Double = GetDistanceBasedOnLengthAndInterval(LineLength, Upper, Lower, Value)
            ' Exactly at the end, the direction of the last segment is used, since no segment
            ' starts there.
            If Distance = LineLength Then
                Return GetAngleFromTwoPointRs(New PointR(Points(Points.Count - 2).X, Points(Points.Count - 2).Y), New PointR(Points(Points.Count - 1).X, Points(Points.Count - 1).Y))
            Else
                If Distance < LineLength And Distance >= 0 Then
                    Return GetAngleFromLineShapeBasedOnDistance(Me, Distance)
                Else
                    ' Nothing converts to 0 for a Double, so out-of-range values give an angle of
                    ' 0.
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Converts the vertices to canvas coordinates for the given extent and map size, as a
        ''' MultiLineF with one part.
        ''' </summary>
        Public Function ToMultiLineF(ByVal CurrentExtent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer) As MultiLineF
            Dim ReturnMultiLineF As New MultiLineF
            ReturnMultiLineF.Parts = New MultiPointF(0) {}
            Dim index As Integer
            Dim ReturnMultiPointF As New MultiPointF
            For Each p As PointShape In mPoints
                ' The point array grows by one on each vertex with ReDim Preserve, keeping the
                ' vertex order.
                ReDim Preserve ReturnMultiPointF.Points(index)
                ReturnMultiPointF.Points(index) = ToCanvasCoordinates(CurrentExtent, MapWidth, MapHeight, p.X, p.Y)
                index += 1
            Next
            ReturnMultiLineF.Parts(0) = ReturnMultiPointF
            Return ReturnMultiLineF
        End Function

        ''' <summary>
        ''' Runs the five-point smoothing pass Multiplicator times; each pass works on the previous
        ''' pass's result.
        ''' </summary>
        Public Sub Smooth(ByVal Multiplicator As Integer)
            For i As Integer = 1 To Multiplicator
                SmoothLine()
            Next i
        End Sub

        ''' <summary>
        ''' Replaces each interior vertex with the midpoint between itself and the mean of the five
        ''' vertices centred on it, keeping the two vertices at each end; the vertex count stays the
        ''' same.
        ''' </summary>
        Private Sub SmoothLine()
            Dim rows As Integer = 5
            Dim i As Integer

            Dim SmoothedLine As New LineShape
            ' The first two and last two vertices have no full five-vertex window, so they are
            ' carried over as they are.
            SmoothedLine.Points.Add(mPoints(0))
            SmoothedLine.Points.Add(mPoints(1))
            ' rows - 2 is 3, so i runs from 2 to Count - 3 and the window i - 2..i + 2 stays in
            ' range; fewer than five vertices skip the loop.
            For i = 2 To (mPoints.Count - (rows - 2))
                ' Every window reads the original vertices, not already smoothed ones, so the
                ' order of processing does not affect the result.
                Dim X1 As Double = mPoints(i - 2).X
                Dim Y1 As Double = mPoints(i - 2).Y
                Dim X2 As Double = mPoints(i - 1).X
                Dim Y2 As Double = mPoints(i - 1).Y
                Dim X3 As Double = mPoints(i).X
                Dim Y3 As Double = mPoints(i).Y
                Dim X4 As Double = mPoints(i + 1).X
                Dim Y4 As Double = mPoints(i + 1).Y
                Dim X5 As Double = mPoints(i + 2).X
                Dim Y5 As Double = mPoints(i + 2).Y

                ' Example: vertices (0,0), (1,0), (2,10), (3,0), (4,0) give a mean of (2,2) for
                ' vertex 2.
                Dim XAverage As Double = (X1 + X2 + X3 + X4 + X5) / 5.0#
                Dim YAverage As Double = (Y1 + Y2 + Y3 + Y4 + Y5) / 5.0#

                Dim NewDistancePoint As New PointShape(XAverage, YAverage)
                ' Halfway between (2,2) and (2,10) is (2,6), so a pass softens a spike instead of
                ' flattening it.
                Dim MidPoint As PointShape = GetMidPointShapeFromTwoPointShapes(NewDistancePoint, mPoints(i))
                SmoothedLine.Points.Add(MidPoint)
            Next
            SmoothedLine.Points.Add(mPoints(mPoints.Count - 2))
            SmoothedLine.Points.Add(mPoints(mPoints.Count - 1))
            ' The old collection is emptied before the new one replaces it, so anyone still
            ' holding the old Points collection sees an empty list.
            mPoints.Clear()
            mPoints = SmoothedLine.Points
        End Sub

        ''' <summary>
        ''' Reverses the vertex order by building a new collection of the same vertex objects and
        ''' replacing the old one.
        ''' </summary>
        Public Overrides Sub ReversePoints()
            Dim p As PointShape
            Dim ReversedPoints As New Points
            Dim i As Integer
            For i = mPoints.Count - 1 To 0 Step -1
                p = mPoints(i)
                ReversedPoints.Add(p)
            Next
            ' Clearing the old collection empties any outside reference to it, as in SmoothLine.
            Me.Points.Clear()
            Me.Points = ReversedPoints
        End Sub

        ''' <summary>
        ''' Copies the vertices into a single-part polygon; a self-intersecting result gives
        ''' Nothing.
        ''' </summary>
        Public Overrides Function ToPolygon() As Polygon
            Dim ReturnPolygon As New Polygon
            Dim ReturnNewMultiPoint As New MultiPoint
            ' If the line is already closed, its repeated last vertex is removed from this line
            ' itself, so calling ToPolygon changes the line: (0,0), (1,0), (1,1), (0,0) is left
            ' with three vertices.
            If Me.Points(0).X = Me.Points(Points.Count - 1).X And Me.Points(0).Y = Me.Points(Points.Count - 1).Y Then
                Me.Points.RemoveAt(Points.Count - 1)
            End If
            For Each p As PointShape In Me.Points
                ' The polygon gets new PointShape copies, so later edits to either shape do not
                ' affect the other.
                ReturnNewMultiPoint.Points.Add(New PointShape(p.X, p.Y))
            Next
            ReturnPolygon.Parts.Add(ReturnNewMultiPoint)
            If ReturnPolygon.SelfIntersecting = False Then Return ReturnPolygon
            Return Nothing
        End Function

    End Class
End Namespace
