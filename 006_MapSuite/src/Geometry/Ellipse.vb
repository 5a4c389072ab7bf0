' Models an axis-aligned ellipse, stored as a center point plus its full width and height in the
' shape's own coordinate units. Constructors build those three values from radii, a diameter or
' corner points. The unit-aware constructors go through SetSize, which turns linear distances into
' degree spans when the shape lives in decimal degrees. Area, perimeter, centroid and some
' intersection and crossing tests work on a polygon approximation from BuildPolygon. Distance,
' closest-point, contains and intersects queries check the other shape's runtime type and route it
' to a matching private helper or to unqualified geometry functions. Envelope is recomputed from
' the center and size on every read, so edits to Center, Width or Height show up at once.
Imports MapSuite.Geometry

Namespace Geometry
Partial Public Class Ellipse
    Inherits BaseAreaShape
    ''' <summary>
    ''' Center of the ellipse. Envelope, BuildPolygon and the closest-point searches all read it.
    ''' </summary>
    Private mCenter As PointShape
    ''' <summary>
    ''' Full horizontal extent, which is twice the horizontal radius, in the shape's coordinate
    ''' units.
    ''' </summary>
    Private mWidth As Double
    ''' <summary>
    ''' Full vertical extent, which is twice the vertical radius, in the shape's coordinate units.
    ''' </summary>
    Private mHeight As Double

    ''' <summary>
    ''' Width and height stay at zero until they are set through the properties, as Register does
    ''' for the ellipse it builds.
    ''' </summary>
    Public Sub New()
        mCenter = New PointShape
    End Sub

    ''' <summary>
    ''' Radii are doubled because the fields hold full extents: radii 3 and 2 give width 6 and
    ''' height 4. The placeholder point made first is replaced by the caller's Center object itself,
    ''' so this ellipse and the caller share one PointShape.
    ''' </summary>
    Public Sub New(ByVal Center As PointShape, ByVal HorizontalRadius As Double, ByVal VerticalRadius As Double)
        mCenter = New PointShape
        mWidth = HorizontalRadius * 2
        mHeight = VerticalRadius * 2
        mCenter = Center
    End Sub

    ''' <summary>
    ''' SetSize receives Center as an argument because its degree conversion needs the center's
    ''' coordinates. mCenter is only pointed at Center afterwards.
    ''' </summary>
    Public Sub New(ByVal Center As PointShape, ByVal HorizontalRadius As Double, ByVal VerticalRadius As Double, _
             ByVal ShapeUnit As MapLengthUnits, ByVal SizeUnit As MapLengthUnits)
        mCenter = New PointShape
        SetSize(Center, HorizontalRadius * 2, VerticalRadius * 2, ShapeUnit, SizeUnit)
        mCenter = Center
    End Sub

    ''' <summary>
    ''' A circle stored as an ellipse with equal extents: radius 5 gives width and height 10.
    ''' </summary>
    Public Sub New(ByVal Center As PointShape, ByVal Radius As Double)
        mCenter = New PointShape
        mWidth = Radius * 2
        mHeight = Radius * 2
        mCenter = Center
    End Sub

    ''' <summary>
    ''' Circle version of the unit-aware constructor. The one radius is doubled for both axes before
    ''' SetSize converts it.
    ''' </summary>
    Public Sub New(ByVal Center As PointShape, ByVal Radius As Double, ByVal ShapeUnit As MapLengthUnits, ByVal RadiusUnit As MapLengthUnits)
        mCenter = New PointShape
        SetSize(Center, Radius * 2, Radius * 2, ShapeUnit, RadiusUnit)
        mCenter = Center
    End Sub

    ''' <summary>
    ''' Treats the point as the upper-left corner of the bounding square, with Y growing upward.
    ''' Upper-left (0,10) with diameter 4 gives center (2,8) and width and height 4.
    ''' </summary>
    Public Sub New(ByVal UpperLeftPoint As PointR, ByVal Diameter As Double)
        mCenter = New PointShape
        mCenter = New PointShape(UpperLeftPoint.X + Diameter / 2, UpperLeftPoint.Y - Diameter / 2)
        mWidth = Diameter
        mHeight = Diameter
    End Sub

    ''' <summary>
    ''' Derives the size from opposite corners of the bounding box, which assumes the upper-left
    ''' point has the smaller X and the larger Y. Corners (0,10) and (6,6) give width 6, height 4
    ''' and center (3,8). Swapped corners give negative extents.
    ''' </summary>
    Public Sub New(ByVal UpperLeftPoint As PointShape, ByVal LowerRightPoint As PointShape)
        mCenter = New PointShape
        mWidth = LowerRightPoint.X - UpperLeftPoint.X
        mHeight = UpperLeftPoint.Y - LowerRightPoint.Y
        mCenter = New PointShape(UpperLeftPoint.X + mWidth / 2, UpperLeftPoint.Y - mHeight / 2)
    End Sub

    ''' <summary>
    ''' Shadows the base loader only to return the typed result. DirectCast throws if the
    ''' deserialized shape is not an Ellipse.
    ''' </summary>
    Public Shadows Function FromXMLFile(ByVal PathAndFileName As String) As Ellipse
        Return DirectCast(MyBase.FromXMLFile(PathAndFileName), Ellipse)
    End Function

    ''' <summary>
    ''' Same typed wrapper as FromXMLFile, but for XML text.
    ''' </summary>
    Public Shadows Function FromXMLString(ByVal s As String) As Ellipse
        Return DirectCast(MyBase.FromXMLString(s), Ellipse)
    End Function

    ''' <summary>
    ''' Chooses between three cases. When the shape is not in degrees, width and height are plain
    ''' unit conversions from SizeUnit to ShapeUnit. When both are degrees, the values are copied.
    ''' When the shape is in degrees and the size is linear, the size is turned into longitude and
    ''' latitude spans.
    ''' </summary>
    Private Sub SetSize(ByVal Center As PointShape, ByVal Width As Double, ByVal Height As Double, ByVal ShapeUnit As MapLengthUnits, ByVal SizeUnit As MapLengthUnits)
        If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
            mWidth = ConvertMeasureUnits(Width, SizeUnit, ShapeUnit)
            mHeight = ConvertMeasureUnits(Height, SizeUnit, ShapeUnit)
        Else
            If SizeUnit = MapLengthUnits.DecimalDegrees Then
                mWidth = Width
                mHeight = Height
            Else
                Dim LongitudeDifference As Double
                Dim LatitudeDifference As Double
                ' Converts half of each extent, measured out from the center, and then doubles it.
                ' A longitude span depends on latitude, so the horizontal conversion is given
                ' Center.Y.
                LongitudeDifference = GetLongitudeDifferenceFromDistance(Width / 2, SizeUnit, Center.Y)
                LatitudeDifference = GetLatitudeDifferenceFromDistance(Height / 2, SizeUnit, Center.X)
                mWidth = LongitudeDifference * 2
                mHeight = LatitudeDifference * 2
            End If
        End If
    End Sub

    ''' <summary>
    ''' Width of the ellipse
    ''' </summary>
    Public Overloads Property Width() As Double
        Get
            ' Raw full width in shape units, not a radius.
            Return mWidth
        End Get
        Set(ByVal Value As Double)
            ' Changing the width keeps the center fixed, so Envelope and BuildPolygon grow or
            ' shrink the same amount on both sides.
            mWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Height of the ellipse
    ''' </summary>
    Public Overloads Property Height() As Double
        Get
            Return mHeight
        End Get
        Set(ByVal Value As Double)
            ' Like Width, the height changes symmetrically about Center.
            mHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' For linear shapes this is a plain unit conversion of mWidth. For degree shapes it measures
    ''' between the left and right edges of the envelope on the horizontal line through the center:
    ''' an envelope from (10,50) to (12,48) is measured from (10,49) to (12,49).
    ''' </summary>
    Public Overloads ReadOnly Property Width(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
        Get
            If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                Return ConvertMeasureUnits(mWidth, ShapeUnit, DisplayUnit)
            Else
                Return GetDistanceFromDecimalDegrees(Envelope.UpperLeftPoint.X, Envelope.UpperLeftPoint.Y - Envelope.Height / 2, Envelope.LowerRightPoint.X, Envelope.LowerRightPoint.Y + Envelope.Height / 2, DisplayUnit)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Vertical counterpart of Width(ShapeUnit, DisplayUnit). In degrees it measures between the
    ''' top and bottom edges of the envelope along the vertical line through the center.
    ''' </summary>
    Public Overloads ReadOnly Property Height(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
        Get
            If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                Return ConvertMeasureUnits(mHeight, ShapeUnit, DisplayUnit)
            Else
                Return GetDistanceFromDecimalDegrees(Envelope.UpperLeftPoint.X + Envelope.Width / 2, Envelope.UpperLeftPoint.Y, Envelope.LowerRightPoint.X - Envelope.Width / 2, Envelope.LowerRightPoint.Y, DisplayUnit)
            End If
        End Get
    End Property

    Public Property Center() As PointShape
        Get
            ' Returns the stored object itself, so changing its X or Y, or translating it, moves
            ' this ellipse.
            Return mCenter
        End Get
        Set(ByVal Value As PointShape)
            mCenter = Value
        End Set
    End Property

    ''' <summary>
    ''' Computed from the default polygon approximation rather than taken from mCenter, so it
    ''' carries the polygon's rounding.
    ''' </summary>
    Public Overrides ReadOnly Property Centroid(ByVal ShapeUnit As MapLengthUnits) As PointShape
        Get
            Return ToPolygon.Centroid(ShapeUnit)
        End Get
    End Property

    ''' <summary>
    ''' Area of the inscribed polygon from ToPolygon. Its vertices lie on the curve and its edges
    ''' are chords, so the value sits slightly under the true ellipse area.
    ''' </summary>
    Public Overrides ReadOnly Property Area(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayAreaUnit As MapAreaUnits) As Double
        Get
            Return ToPolygon.Area(ShapeUnit, DisplayAreaUnit)
        End Get
    End Property

    ''' <summary>
    ''' Perimeter of the polygon approximation, measured along its chords.
    ''' </summary>
    Public Overrides ReadOnly Property Perimeter(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
        Get
            Return ToPolygon.Perimeter(ShapeUnit, DisplayUnit)
        End Get
    End Property

    ''' <summary>
    ''' Built fresh on each read, with Y growing upward. Center (3,8), width 6 and height 4 give
    ''' upper-left (0,10) and lower-right (6,6).
    ''' </summary>
    Public Overrides ReadOnly Property Envelope() As StraightRectangle
        Get
            Dim UpperLeftPoint As PointShape
            Dim LowerRightPoint As PointShape
            Dim StraightRectangle As New StraightRectangle
            UpperLeftPoint = New PointShape(mCenter.X - mWidth / 2, mCenter.Y + mHeight / 2)
            StraightRectangle.UpperLeftPoint = UpperLeftPoint
            LowerRightPoint = New PointShape(mCenter.X + mWidth / 2, mCenter.Y - mHeight / 2)
            StraightRectangle.LowerRightPoint = LowerRightPoint
            Return StraightRectangle
        End Get
    End Property

    ''' <summary>
    ''' Lets code in the same assembly choose the resolution, such as the QUATERVERTEX count used by
    ''' the intersection and crossing helpers.
    ''' </summary>
    Friend Function ToPolygon(ByVal QuaterVertexCount As Integer) As Polygon
        Return BuildPolygon(QuaterVertexCount)
    End Function

    Public Function ToPolygon() As Polygon
        ' 96 x-steps per quarter of the ellipse. This is the resolution behind Centroid, Area,
        ' Perimeter and the first ToPolygonF overload.
        Dim QuaterVertexCount As Integer = 96
        Return BuildPolygon(QuaterVertexCount)
    End Function

    Public Function GetTangents(ByVal Ellipse As Ellipse) As Points
        ' Delegates to the shared two-ellipse tangent routine, with this ellipse passed first.
        Return GetTangentsFromTwoEllipses(Me, Ellipse)
    End Function

    ''' <summary>
    ''' Samples the ellipse boundary at evenly spaced x values, solving the ellipse equation for y
    ''' at each one. It walks left to top to right to bottom and back toward the left. With Y
    ''' growing upward this gives one clockwise ring.
    ''' </summary>
    Private Function BuildPolygon(ByVal QuaterVertexCount As Integer) As Polygon
        Dim a As Double
        Dim b As Double
        Dim cVar As Double
        Dim pVar As Double
        Dim XResolution As Double
        Dim x As Double
        Dim i As Integer
        Dim VertexCount As Integer
        Dim PointShape As PointShape
        Dim MultiPoint As MultiPoint
        Dim Polygon As Polygon

        MultiPoint = New MultiPoint
        Polygon = New Polygon
        VertexCount = QuaterVertexCount
        PointShape = New PointShape
        ' a and cVar are the horizontal semi-axis and b is the vertical one.
        a = mWidth / 2

        b = mHeight / 2
        cVar = mWidth / 2
        ' The ellipse equation (x-cx)²/a² + (y-cy)²/b² = 1 is rearranged into y² + p·y + q = 0
        ' with p = -2·cy. The loops below compute q for each x.
        pVar = -2 * mCenter.Y
        ' Step between sampled x values, which is the semi-axis divided by the count: a = 2 and a
        ' count of 96 give a step of about 0.0208.
        XResolution = cVar / VertexCount

        'Add TopLeftPoints
        x = mCenter.X - (cVar + XResolution)
        For i = 0 To VertexCount
            x = x + XResolution
            Dim qVar, sVar, zVar As Double
            ' q = cy² + b²(x-cx)²/a² - b². The discriminant p² - 4q then reduces to 4b²(1 -
            ' (x-cx)²/a²), which is negative only when x lies outside the ellipse.
            qVar = Math.Pow(mCenter.Y, 2) + Math.Pow(b, 2) * Math.Pow(x - mCenter.X, 2) / Math.Pow(a, 2) - Math.Pow(b, 2)
            sVar = Math.Pow(pVar, 2) - 4 * qVar
            ' The + root is the upper half, cy + b·√(1-(x-cx)²/a²). With center (0,0), a = 2, b =
            ' 1 and a step of 1, this loop yields (-2,0), (-1,0.866) and (0,1).
            zVar = (-pVar + Math.Sqrt(sVar)) / 2
            PointShape = New PointShape
            PointShape.X = x
            PointShape.Y = zVar
            ' A negative discriminant means the x value falls outside the ellipse, so no point
            ' exists there. AddPointShape filters points that would repeat the previous one.
            If sVar >= 0 And AddPointShape(MultiPoint, PointShape) Then
                MultiPoint.Points.Add(PointShape)
            End If
        Next

        'Add TopRightPoints
        x = mCenter.X
        For i = 0 To VertexCount
            x = x + XResolution
            Dim qVar, sVar, zVar As Double
            qVar = Math.Pow(mCenter.Y, 2) + Math.Pow(b, 2) * Math.Pow(x - mCenter.X, 2) / Math.Pow(a, 2) - Math.Pow(b, 2)
            sVar = Math.Pow(pVar, 2) - 4 * qVar
            zVar = (-pVar + Math.Sqrt(sVar)) / 2
            PointShape = New PointShape
            PointShape.X = x
            PointShape.Y = zVar
            If sVar >= 0 And AddPointShape(MultiPoint, PointShape) Then
                MultiPoint.Points.Add(PointShape)
            End If
        Next

        ' Adds the rightmost vertex (cx + a, cy) explicitly, using the same last-point guard.
        If AddPointShape(MultiPoint, PointShape) Then
            MultiPoint.Points.Add(New PointShape(Center.X + Width / 2, Center.Y))
        End If
        'Add BottomRightPoints
        x = mCenter.X + cVar
        For i = 0 To VertexCount
            x = x - XResolution
            Dim qVar, sVar, zVar As Double
            qVar = Math.Pow(mCenter.Y, 2) + Math.Pow(b, 2) * Math.Pow(x - mCenter.X, 2) / Math.Pow(a, 2) - Math.Pow(b, 2)
            sVar = Math.Pow(pVar, 2) - 4 * qVar
            zVar = (-pVar - Math.Sqrt(sVar)) / 2
            PointShape = New PointShape
            PointShape.X = x
            PointShape.Y = zVar
            If sVar >= 0 And AddPointShape(MultiPoint, PointShape) Then
                MultiPoint.Points.Add(PointShape)
            End If
        Next

        'Add BottomLeftPoints
        x = mCenter.X
        ' Stops at cx - a + step, so the ring ends one step before the leftmost point it began
        ' with. Its first candidate, cx - step, is identical to the last bottom-right point, so
        ' AddPointShape rejects it.
        For i = 0 To VertexCount - 2
            x = x - XResolution
            Dim qVar, sVar, zVar As Double
            qVar = Math.Pow(mCenter.Y, 2) + Math.Pow(b, 2) * Math.Pow(x - mCenter.X, 2) / Math.Pow(a, 2) - Math.Pow(b, 2)
            sVar = Math.Pow(pVar, 2) - 4 * qVar
            zVar = (-pVar - Math.Sqrt(sVar)) / 2

            PointShape = New PointShape
            PointShape.X = x
            PointShape.Y = zVar
            If sVar >= 0 And AddPointShape(MultiPoint, PointShape) Then
                MultiPoint.Points.Add(PointShape)
            End If
        Next

        Polygon.Parts.CustomAdd(MultiPoint, Parts.AddMultiPointType.FromToPolygon)
        Return Polygon
    End Function

    ''' <summary>
    ''' Returns True when the list is empty or when the candidate differs from the last stored point
    ''' in both X and Y. Otherwise the function ends without a Return and yields False. After (0,1),
    ''' the point (0,1) is rejected and (1,0.866) is accepted; a point that shares only X or only Y
    ''' is also rejected.
    ''' </summary>
    Private Function AddPointShape(ByVal MultiPoint As MultiPoint, ByVal PointShape As PointShape) As Boolean
        Dim Index As Integer = MultiPoint.Points.Count - 1
        If MultiPoint.Points.Count > 0 Then
            If PointShape.X <> MultiPoint.Points(Index).X And PointShape.Y <> MultiPoint.Points(Index).Y Then
                Return True
            End If
        Else
            Return True
        End If
    End Function

#Region "GetClosestPosition"

    ''' <summary>
    ''' Routes on the runtime type of the other shape, converting a StraightRectangle to a polygon
    ''' first. Any other type gives Nothing.
    ''' </summary>
    Public Overrides Function GetClosestPointTo(ByVal ShapesUnit As MapLengthUnits, ByVal BaseShape As BaseShape) As PointShape
        If TypeOf BaseShape Is Polygon Then
            Return GetClosestPointToPolygon(ShapesUnit, DirectCast(BaseShape, Polygon))
        ElseIf TypeOf BaseShape Is Ellipse Then
            Return GetClosestPointToEllipse(ShapesUnit, DirectCast(BaseShape, Ellipse))
        ElseIf TypeOf BaseShape Is StraightRectangle Then
            Return GetClosestPointToPolygon(ShapesUnit, DirectCast(BaseShape, StraightRectangle).ToPolygon())
        ElseIf TypeOf BaseShape Is LineShape Then
            Return GetClosestPointToLineShape(ShapesUnit, DirectCast(BaseShape, LineShape))
        ElseIf TypeOf BaseShape Is MultiLine Then
            Return GetClosestPointToMultiLine(ShapesUnit, DirectCast(BaseShape, MultiLine))
        ElseIf TypeOf BaseShape Is PointShape Then
            Return GetClosestPointToPointShape(ShapesUnit, DirectCast(BaseShape, PointShape))
        ElseIf TypeOf BaseShape Is MultiPoint Then
            Return GetClosestPointToMultiPoint(ShapesUnit, DirectCast(BaseShape, MultiPoint))
        End If
        Return Nothing
    End Function

    Private Function GetClosestPointToPointShape(ByVal ShapesUnit As MapLengthUnits, ByVal PointShape As PointShape) As PointShape
        ' A point inside the ellipse has no separate closest point, so Nothing is returned.
        ' Otherwise the nearest point on the ellipse to the given point comes from the shared
        ' helper.
        If Not Contains(PointShape) Then
            Return GetPointShapeFromShortestDistancePointShapeEllipse(Me, PointShape, ShapesUnit)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' When the other ellipse is contained or overlaps, no point is assigned and Nothing is
    ''' returned. Otherwise the result is the point on this ellipse nearest the other ellipse's
    ''' center.
    ''' </summary>
    Private Function GetClosestPointToEllipse(ByVal ShapesUnit As MapLengthUnits, ByVal Ellipse As Ellipse) As PointShape
        Dim ClosestPointShape As PointShape
        Dim Distance As Double
        Dim PointShape As PointShape
        Dim PointShapeOnEllipse As PointShape
        Dim TempClosestDistance As Double
        If ContainsEllipse(Ellipse) Then
            TempClosestDistance = 0 'Ellipse is inside  
        ElseIf Intersects(Ellipse) Or ContainsEllipse(Ellipse) Then
            TempClosestDistance = 0 'Ellipse touch or intersect
        Else
            PointShape = Ellipse.Center
            PointShapeOnEllipse = GetPointShapeFromShortestDistancePointShapeEllipse(Me, PointShape, ShapesUnit)
            If PointShapeOnEllipse IsNot Nothing Then
                Distance = PointShapeOnEllipse.DistanceTo(PointShapeOnEllipse, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                TempClosestDistance = Distance
                ClosestPointShape = PointShapeOnEllipse
            End If
        End If
        Return ClosestPointShape
    End Function

    ''' <summary>
    ''' Returns Nothing for a contained or overlapping polygon. Otherwise, for every edge including
    ''' the closing one, it takes the edge point nearest this ellipse's envelope center and finds
    ''' the ellipse point nearest that edge point. The pair with the smallest separation wins.
    ''' </summary>
    Private Function GetClosestPointToPolygon(ByVal ShapesUnit As MapLengthUnits, ByVal Polygon As Polygon) As PointShape
        Dim ClosestPointShape As PointShape
        Dim Distance As Double
        Dim _Centroid As PointShape
        Dim PointShapeOnEllispse As PointShape
        Dim MultiPoint As MultiPoint
        Dim PointShapeOnLine As PointShape
        Dim LinePoint1 As PointShape
        Dim LinePoint2 As PointShape
        Dim TempClosestDistance As Double
        Dim j As Integer
        If ContainsPolygon(Polygon) Then
            TempClosestDistance = 0 'Polygon is inside 
        ElseIf Intersects(Polygon) Or ContainsPolygon(Polygon) Then
            TempClosestDistance = 0 'Polygon touch or intersect
        Else
            _Centroid = Envelope.Center
            Dim i As Integer = 0
            For Each MultiPoint In Polygon.Parts
                For j = 0 To MultiPoint.Points.Count - 1
                    ' The final index pairs with vertex 0, so the closing edge of the ring is
                    ' tested too.
                    If j < MultiPoint.Points.Count - 1 Then
                        LinePoint1 = MultiPoint.Points(j)
                        LinePoint2 = MultiPoint.Points(j + 1)
                    Else
                        LinePoint1 = MultiPoint.Points(j)
                        LinePoint2 = MultiPoint.Points(0)
                    End If
                    PointShapeOnLine = GetNearestPointShapeFromPointShapeToLineSegment(LinePoint1, LinePoint2, _Centroid)
                    PointShapeOnEllispse = GetPointShapeFromShortestDistancePointShapeEllipse(Me, PointShapeOnLine, ShapesUnit)
                    If PointShapeOnEllispse IsNot Nothing Then
                        ' Distances are always measured in metres. They are only compared with one
                        ' another, never returned.
                        Distance = PointShapeOnEllispse.DistanceTo(PointShapeOnLine, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                        ' The very first edge of the first part seeds the running minimum, so
                        ' later edges only need the less-than test.
                        If j = 0 And i = 0 Then
                            TempClosestDistance = Distance
                            ClosestPointShape = PointShapeOnEllispse
                        End If
                        If Distance < TempClosestDistance Then
                            TempClosestDistance = Distance
                            ClosestPointShape = PointShapeOnEllispse
                        End If
                    End If
                Next j
                ' Counts parts so that only the first part's first edge seeds the minimum.
                i = i + 1
            Next MultiPoint
        End If
        Return ClosestPointShape
    End Function

    ''' <summary>
    ''' Open-line version of the polygon search, so there is no wrap from the last vertex back to
    ''' the first. It first seeds the result from the line's first vertex through the point
    ''' overload. A single-vertex line keeps that seed because the segment loop does not run.
    ''' </summary>
    Private Function GetClosestPointToLineShape(ByVal ShapesUnit As MapLengthUnits, ByVal LineShape As LineShape) As PointShape
        Dim ClosestPointShape As PointShape
        Dim Distance As Double
        Dim _Centroid As PointShape = Envelope.Center
        Dim PointShapeOnEllipse As PointShape
        Dim PointShapeOnLine As PointShape
        Dim TempClosestDistance As Double
        If Contains(LineShape) Then
            TempClosestDistance = 0 'LineShape is inside 
        ElseIf Intersects(LineShape) Then
            TempClosestDistance = 0 'LineShape touch or intersect
        Else
            TempClosestDistance = DistanceTo(LineShape.Points(0), ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
            ClosestPointShape = GetClosestPointTo(ShapesUnit, LineShape.Points(0))
            Dim PointShape1 As PointShape
            Dim PointShape2 As PointShape
            For i As Integer = 0 To LineShape.Points.Count - 2
                PointShape1 = LineShape.Points(i)
                PointShape2 = LineShape.Points(i + 1)
                PointShapeOnLine = GetNearestPointShapeFromPointShapeToLineSegment(PointShape1, PointShape2, _Centroid)
                PointShapeOnEllipse = GetPointShapeFromShortestDistancePointShapeEllipse(Me, PointShapeOnLine, ShapesUnit)
                If PointShapeOnEllipse IsNot Nothing Then
                    Distance = PointShapeOnEllipse.DistanceTo(PointShapeOnLine, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                    ' The first segment overwrites the vertex seed unconditionally. Later segments
                    ' replace it only when they are nearer.
                    If i = 0 Then
                        TempClosestDistance = Distance
                        ClosestPointShape = PointShapeOnEllipse
                    End If
                    If Distance < TempClosestDistance Then
                        TempClosestDistance = Distance
                        ClosestPointShape = PointShapeOnEllipse
                    End If
                End If
            Next
        End If
        Return ClosestPointShape
    End Function

    ''' <summary>
    ''' Returns Nothing when the multiline is inside or intersects the ellipse. Otherwise it runs
    ''' the single-line search on each line and keeps the point from the line with the smallest
    ''' DistanceTo. It reads Lines(0) first, so at least one line is expected.
    ''' </summary>
    Private Function GetClosestPointToMultiLine(ByVal ShapesUnit As MapLengthUnits, ByVal MultiLine As MultiLine) As PointShape
        Dim ClosestPointShape As PointShape
        Dim Distance As Double
        Dim TempClosestDistance As Double
        Dim PointShapeOnEllipse As PointShape
        If Not Contains(MultiLine) And Not Intersects(MultiLine) Then
            TempClosestDistance = DistanceTo(MultiLine.Lines(0), ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
            ClosestPointShape = GetClosestPointTo(ShapesUnit, MultiLine.Lines(0))
            For Each CurrentLineShape As LineShape In MultiLine.Lines
                Distance = DistanceTo(CurrentLineShape, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                PointShapeOnEllipse = GetClosestPointTo(ShapesUnit, CurrentLineShape)
                If Distance < TempClosestDistance Then
                    TempClosestDistance = Distance
                    ClosestPointShape = PointShapeOnEllipse
                End If
            Next
        End If
        Return ClosestPointShape
    End Function

    ''' <summary>
    ''' Same pattern as the multiline search, using each point's nearest point on the ellipse.
    ''' Points(0) is read first, so at least one point is expected.
    ''' </summary>
    Private Function GetClosestPointToMultiPoint(ByVal ShapesUnit As MapLengthUnits, ByVal MultiPoint As MultiPoint) As PointShape
        Dim ClosestPointShape As PointShape
        Dim Distance As Double
        Dim TempClosestDistance As Double
        Dim PointShapeOnEllipse As PointShape
        If Not Contains(MultiPoint) And Not Intersects(MultiPoint) Then
            TempClosestDistance = DistanceTo(MultiPoint.Points(0), ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
            ClosestPointShape = GetClosestPointTo(ShapesUnit, MultiPoint.Points(0))
            For Each CurrentPointShape As PointShape In MultiPoint.Points
                Distance = DistanceTo(CurrentPointShape, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                PointShapeOnEllipse = GetPointShapeFromShortestDistancePointShapeEllipse(Me, CurrentPointShape, ShapesUnit)
                If Distance < TempClosestDistance Then
                    TempClosestDistance = Distance
                    ClosestPointShape = PointShapeOnEllipse
                End If
            Next
        End If
        Return ClosestPointShape
    End Function
#End Region

#Region "GetDistance"

    ''' <summary>
    ''' Routes on the other shape's runtime type. A type not listed falls through with no Return and
    ''' yields 0.
    ''' </summary>
    Public Overrides ReadOnly Property DistanceTo(ByVal BaseShape As BaseShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            If TypeOf BaseShape Is Polygon Then
                Return DistanceToPolygon(DirectCast(BaseShape, Polygon), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is Ellipse Then
                Return DistanceToEllipse(DirectCast(BaseShape, Ellipse), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is StraightRectangle Then
                Return DistanceToStraightRectangle(DirectCast(BaseShape, StraightRectangle), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is LineShape Then
                Return DistanceToLineShape(DirectCast(BaseShape, LineShape), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is MultiLine Then
                Return DistanceToMultiLine(DirectCast(BaseShape, MultiLine), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is PointShape Then
                Return DistanceToPointShape(DirectCast(BaseShape, PointShape), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is MultiPoint Then
                Return DistanceToMultiPoint(DirectCast(BaseShape, MultiPoint), ShapesUnit, DisplayUnit, DistanceType)
            End If
        End Get
    End Property

    Private ReadOnly Property DistanceToPointShape(ByVal PointShape As PointShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Dim ClosestPointShape As PointShape
            ' Shortest uses the nearest point on the ellipse and any other type uses the farthest.
            ' The distance from that point to the given point is then always measured as a plain
            ' shortest point-to-point distance.
            If DistanceType = DistanceTypes.Shortest Then
                ClosestPointShape = GetPointShapeFromShortestDistancePointShapeEllipse(Me, PointShape, ShapesUnit)

            Else
                ClosestPointShape = GetPointShapeFromLongestDistancePointShapeEllipse(Me, PointShape, ShapesUnit)
            End If
            If ClosestPointShape IsNot Nothing Then
                Return ClosestPointShape.DistanceTo(PointShape, ShapesUnit, DisplayUnit, DistanceTypes.Shortest)
            End If
            ' When the helper finds no point on the ellipse, the distance is reported as 0.
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Each point's distance to this ellipse is computed by the point itself and then reduced by
    ''' minimum or maximum. Points(0) seeds the value, so for any other DistanceType the first
    ''' point's distance is returned.
    ''' </summary>
    Private ReadOnly Property DistanceToMultiPoint(ByVal MultiPoint As MultiPoint, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Dim TempDistance As Double
            Dim Distance As Double
            Distance = MultiPoint.Points(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            For Each FirstPointShape As PointShape In MultiPoint.Points
                TempDistance = FirstPointShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                If DistanceType = DistanceTypes.Shortest Then
                    If TempDistance < Distance Then
                        Distance = TempDistance
                    End If
                ElseIf DistanceType = DistanceTypes.Longest Then
                    If TempDistance > Distance Then
                        Distance = TempDistance
                    End If
                End If
            Next
            Return Distance
        End Get
    End Property

    Private ReadOnly Property DistanceToPolygon(ByVal Polygon As Polygon, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            ' Asks the polygon for its distance to this ellipse instead of computing it here.
            Return Polygon.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
        End Get
    End Property

    Private ReadOnly Property DistanceToLineShape(ByVal LineShape As LineShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            ' Asks the line for its distance to this ellipse.
            Return LineShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
        End Get
    End Property

    ''' <summary>
    ''' Picks the point on this ellipse tied to the other ellipse's center, and the point on the
    ''' other ellipse tied to this one's center, then measures between them. For circles of radius 1
    ''' centered at (0,0) and (5,0), nearest points (1,0) and (4,0) give 3. Any other DistanceType
    ''' leaves both points unset and returns 0.
    ''' </summary>
    Private ReadOnly Property DistanceToEllipse(ByVal Ellipse As Ellipse, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Dim ClosestPointShape1 As PointShape
            Dim ClosestPointShape2 As PointShape

            If DistanceType = DistanceTypes.Shortest Then
                ClosestPointShape1 = GetPointShapeFromShortestDistancePointShapeEllipse(Me, Ellipse.Envelope.Center, ShapesUnit)
                ClosestPointShape2 = GetPointShapeFromShortestDistancePointShapeEllipse(Ellipse, Envelope.Center, ShapesUnit)
            ElseIf DistanceType = DistanceTypes.Longest Then
                ClosestPointShape1 = GetPointShapeFromLongestDistancePointShapeEllipse(Me, Ellipse.Envelope.Center, ShapesUnit)
                ClosestPointShape2 = GetPointShapeFromLongestDistancePointShapeEllipse(Ellipse, Envelope.Center, ShapesUnit)
            End If
            If ClosestPointShape1 IsNot Nothing And ClosestPointShape2 IsNot Nothing Then
                Return ClosestPointShape1.DistanceTo(ClosestPointShape2, ShapesUnit, DisplayUnit, DistanceType)
            End If
            Return 0
        End Get
    End Property

    Private ReadOnly Property DistanceToStraightRectangle(ByVal StraightRectangle As StraightRectangle, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            ' Converts the rectangle to a polygon and lets that polygon measure its distance to
            ' this ellipse.
            Return StraightRectangle.ToPolygon.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
        End Get
    End Property

    ''' <summary>
    ''' An empty multiline, or a DistanceType that is neither Shortest nor Longest, returns 0.
    ''' Otherwise each line's distance to this ellipse is reduced by minimum or maximum.
    ''' </summary>
    Private ReadOnly Property DistanceToMultiLine(ByVal MultiLine As MultiLine, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Dim TempDistance As Double
            Dim Distance As Double
            If MultiLine.Lines.Count > 0 Then
                Select Case DistanceType
                    Case DistanceTypes.Shortest
                        Distance = MultiLine.Lines(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                        For Each CurrentLineShape As LineShape In MultiLine.Lines
                            TempDistance = CurrentLineShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                            If TempDistance < Distance Then
                                Distance = TempDistance
                            End If
                        Next
                    Case DistanceTypes.Longest
                        Distance = MultiLine.Lines(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                        For Each CurrentLineShape As LineShape In MultiLine.Lines
                            TempDistance = CurrentLineShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                            If TempDistance > Distance Then
                                Distance = TempDistance
                            End If
                        Next
                End Select
            End If
            Return Distance
        End Get
    End Property

#End Region

#Region "Modify"

    ''' <summary>
    ''' Turns a percentage into a factor: 10 gives 1.1, so a width of 6 becomes 6.6. The center does
    ''' not move.
    ''' </summary>
    Public Overrides Sub ScaleUp(ByVal Percentage As Single)
        Dim Multiplicator As Single
        Multiplicator = 1.0F + Percentage / 100.0F
        Scale(Multiplicator)
    End Sub

    ''' <summary>
    ''' 25 gives a factor of 0.75. A value of 100 collapses both extents to zero, and anything above
    ''' 100 makes them negative.
    ''' </summary>
    Public Overrides Sub ScaleDown(ByVal Percentage As Single)
        Dim Multiplicator As Single
        Multiplicator = 1.0F - Percentage / 100.0F
        Scale(Multiplicator)
    End Sub

    ''' <summary>
    ''' Scales both extents by the same factor, which is single precision. The center is untouched,
    ''' so the ellipse grows or shrinks about it.
    ''' </summary>
    Private Sub Scale(ByVal Multiplicator As Single)
        mWidth = mWidth * Multiplicator
        mHeight = mHeight * Multiplicator
    End Sub

    Public Overrides Sub Translate(ByVal XOffsetDistance As Double, ByVal YOffsetDistance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits)
        ' Only the center moves, in place, and width and height are not recalculated for the new
        ' position. Because Center may be the caller's own PointShape, that object moves as well.
        Center.Translate(XOffsetDistance, YOffsetDistance, ShapeUnit, DistanceUnit)
    End Sub

    Public Overrides Sub Translate(ByVal Distance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits, ByVal Degree As Double)
        ' Direction-and-distance form of the move. As with the offset form, only the shared center
        ' point changes.
        Center.Translate(Distance, ShapeUnit, DistanceUnit, Degree)
    End Sub

#End Region

#Region "Intersects"

    ''' <summary>
    ''' A type not listed returns False, through the function's default value.
    ''' </summary>
    Public Overrides Function Intersects(ByVal AreaShape As BaseAreaShape) As Boolean
        If TypeOf AreaShape Is Polygon Then
            Return IntersectsPolygon(DirectCast(AreaShape, Polygon))
        ElseIf TypeOf AreaShape Is Ellipse Then
            Return IntersectsEllipse(DirectCast(AreaShape, Ellipse))
        ElseIf TypeOf AreaShape Is StraightRectangle Then
            Return IntersectsStraightRectangle(DirectCast(AreaShape, StraightRectangle))
        End If
    End Function

    Public Overrides Function Intersects(ByVal MultiPoint As MultiPoint) As Boolean
        ' Point sets are handled by IntersectsMultiPoint.
        Return IntersectsMultiPoint(MultiPoint)
    End Function

    ''' <summary>
    ''' Other line types return False by default.
    ''' </summary>
    Public Overrides Function Intersects(ByVal BaseLineShape As BaseLineShape) As Boolean
        If TypeOf BaseLineShape Is LineShape Then
            Return IntersectsLineShape(DirectCast(BaseLineShape, LineShape))
        ElseIf TypeOf BaseLineShape Is MultiLine Then
            Return IntersectsMultiLine(DirectCast(BaseLineShape, MultiLine))
        End If
    End Function

    ''' <summary>
    ''' Counts how many points fall inside the ellipse. The result is True only when some but not
    ''' all are inside: with 3 points, 1 or 2 inside gives True, while 0 or 3 inside gives False.
    ''' </summary>
    Private Function IntersectsMultiPoint(ByVal MultiPoint As MultiPoint) As Boolean
        Dim NumberOfPointInside As Integer
        For Each PointShape As PointShape In MultiPoint.Points
            If ContainsPointShape(PointShape) Then
                NumberOfPointInside += 1
            End If
        Next
        If NumberOfPointInside <= MultiPoint.Points.Count - 1 And NumberOfPointInside > 0 Then
            Return True
        End If
    End Function

    Private Function IntersectsLineShape(ByVal LineShape As LineShape) As Boolean
        ' Asks the line to perform the line-against-ellipse test.
        Return LineShape.Intersects(Me)
    End Function

    ''' <summary>
    ''' True as soon as any one line intersects. An empty multiline gives False.
    ''' </summary>
    Private Function IntersectsMultiLine(ByVal MultiLine As MultiLine) As Boolean
        For Each Line As LineShape In MultiLine.Lines
            If Line.Intersects(Me) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Tests every polygon edge, including the closing edge from the last vertex to the first,
    ''' against the ellipse. It returns on the first edge that meets it.
    ''' </summary>
    Private Function IntersectsPolygon(ByVal Polygon As Polygon) As Boolean
        For Each MultiPoint As MultiPoint In Polygon.Parts
            For j As Integer = 0 To MultiPoint.Points.Count - 1
                Dim LinePoint1 As PointShape
                Dim LinePoint2 As PointShape
                If j < MultiPoint.Points.Count - 1 Then
                    LinePoint1 = MultiPoint.Points(j)
                    LinePoint2 = MultiPoint.Points(j + 1)
                Else
                    LinePoint1 = MultiPoint.Points(j)
                    LinePoint2 = MultiPoint.Points(0)
                End If
                If DoesLineSegmentIntersectEllipse(Me, LinePoint1, LinePoint2) Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    Private Function IntersectsEllipse(ByVal Ellipse As Ellipse) As Boolean
        ' Approximates this ellipse as a polygon at the QUATERVERTEX resolution and lets that
        ' polygon test against the other ellipse.
        Return Me.ToPolygon(QUATERVERTEX).Intersects(Ellipse)
    End Function

    Private Function IntersectsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As Boolean
        ' Converts the rectangle to a polygon and asks it to test against this ellipse.
        Return StraightRectangle.ToPolygon.Intersects(Me)
    End Function

#End Region

#Region "Contains"

    ''' <summary>
    ''' A type not listed returns False, through the function's default value.
    ''' </summary>
    Public Overrides Function Contains(ByVal BaseShape As BaseShape) As Boolean
        If TypeOf BaseShape Is Polygon Then
            Return ContainsPolygon(DirectCast(BaseShape, Polygon))
        ElseIf TypeOf BaseShape Is Ellipse Then
            Return ContainsEllipse(DirectCast(BaseShape, Ellipse))
        ElseIf TypeOf BaseShape Is StraightRectangle Then
            Return ContainsStraightRectangle(DirectCast(BaseShape, StraightRectangle))
        ElseIf TypeOf BaseShape Is LineShape Then
            Return ContainsLineShape(DirectCast(BaseShape, LineShape))
        ElseIf TypeOf BaseShape Is MultiLine Then
            Return ContainsMultiLine(DirectCast(BaseShape, MultiLine))
        ElseIf TypeOf BaseShape Is PointShape Then
            Return DoesEllipseContainsPointShape(Me, DirectCast(BaseShape, PointShape))
        ElseIf TypeOf BaseShape Is MultiPoint Then
            Return ContainsMultiPoint(DirectCast(BaseShape, MultiPoint))
        End If
    End Function

    ''' <summary>
    ''' Checks the polygon's envelope center first as a quick rejection, then every vertex. An
    ''' ellipse is convex, so vertices that are all inside mean the straight edges between them are
    ''' inside too.
    ''' </summary>
    Private Function ContainsPolygon(ByVal Polygon As Polygon) As Boolean
        If Not DoesEllipseContainsPointShape(Me, Polygon.Envelope.Center) Then
            Return False
        End If
        For Each MultiPoint As MultiPoint In Polygon.Parts
            For Each PointShape As PointShape In MultiPoint.Points
                If Not DoesEllipseContainsPointShape(Me, PointShape) Then
                    Return False
                End If
            Next
        Next
        Return True
    End Function

    Private Function ContainsEllipse(ByVal Ellipse As Ellipse) As Boolean
        Return DoesEllipseContainEllipse(Me, Ellipse)
    End Function

    Private Function ContainsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As Boolean
        ' Only the four corners are tested, because convexity puts the rest of the rectangle
        ' inside whenever all four are.
        If DoesEllipseContainsPointShape(Me, StraightRectangle.UpperLeftPoint) And DoesEllipseContainsPointShape(Me, StraightRectangle.UpperRightPoint) And DoesEllipseContainsPointShape(Me, StraightRectangle.LowerRightPoint) And DoesEllipseContainsPointShape(Me, StraightRectangle.LowerLeftPoint) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function ContainsLineShape(ByVal LineShape As LineShape) As Boolean
        ' Checking vertices is enough for the same convexity reason. A line with no points counts
        ' as contained.
        For Each PointShape As PointShape In LineShape.Points
            If Not DoesEllipseContainsPointShape(Me, PointShape) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function ContainsMultiLine(ByVal MultiLine As MultiLine) As Boolean
        ' Every line must be contained. An empty multiline counts as contained.
        For Each Line As LineShape In MultiLine.Lines
            If Not ContainsLineShape(Line) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function ContainsPointShape(ByVal PointShape As PointShape) As Boolean
        Return DoesEllipseContainsPointShape(Me, PointShape)
    End Function

    Private Function ContainsMultiPoint(ByVal MultiPoint As MultiPoint) As Boolean
        ' Returns False at the first point outside. An empty set stays True.
        Dim [Boolean] As Boolean = True
        For Each PointShape As PointShape In MultiPoint.Points
            If Not ContainsPointShape(PointShape) Then
                Return False
            End If
        Next
        Return [Boolean]
    End Function

#End Region

#Region "Register"

    ''' <summary>
    ''' Builds a new ellipse whose center keeps the same offset from FromPointShape that this
    ''' ellipse's center has, but measured from ToPointShape in ToUnit. This ellipse is left
    ''' unchanged.
    ''' </summary>
    Public Function Register(ByVal FromPointShape As PointShape, ByVal ToPointShape As PointShape, ByVal FromUnit As MapLengthUnits, ByVal ToUnit As MapLengthUnits) As Ellipse
        Dim CurrentX As Double
        Dim CurrentY As Double
        Dim NewY As Double
        Dim NewX As Double
        Dim NewPointShape As PointShape
        Dim NewEllipse As New Ellipse
        CurrentX = ToPointShape.X
        CurrentY = ToPointShape.Y
        Dim XOffset As Double
        Dim YOffset As Double
        If ToUnit = MapLengthUnits.DecimalDegrees Then

            ' For a degree target, the offsets from the anchor are treated as distances in
            ' FromUnit. They are then converted into longitude and latitude spans at the target
            ' anchor.
            XOffset = Center.X - FromPointShape.X
            YOffset = Center.Y - FromPointShape.Y

            NewX = GetLongitudeDifferenceFromDistance(XOffset, FromUnit, ToPointShape.Y)
            NewY = GetLatitudeDifferenceFromDistance(YOffset, FromUnit, ToPointShape.X)

            ' A longitude span that comes back as NaN or exactly 360, or a latitude span that
            ' comes back as NaN, is replaced by zero. The center then stays on the anchor along
            ' that axis.
            If Double.IsNaN(NewX) OrElse Math.Abs(NewX) = 360 Then NewX = 0
            If Double.IsNaN(NewY) Then NewY = 0

            NewPointShape = New PointShape(CurrentX + NewX, CurrentY + NewY)
            NewEllipse.Center = NewPointShape

            ' Full width and height are converted as whole distances at the new center. This
            ' differs from SetSize, which converts the halves.
            NewEllipse.Width = GetLongitudeDifferenceFromDistance(Width, FromUnit, NewEllipse.Center.Y)
            NewEllipse.Height = GetLatitudeDifferenceFromDistance(Height, FromUnit, NewEllipse.Center.X)

        Else

            ' For a linear target, the offsets are unit conversions. Converting from feet to
            ' metres, a center 100 and 50 units from the anchor, placed from anchor (10,20), lands
            ' at (40.48, 35.24).
            XOffset = ConvertMeasureUnits(Center.X - FromPointShape.X, FromUnit, ToUnit)
            YOffset = ConvertMeasureUnits(Center.Y - FromPointShape.Y, FromUnit, ToUnit)
            NewPointShape = New PointShape(CurrentX + XOffset, CurrentY + YOffset)
            NewEllipse.Center = NewPointShape
            ' The size goes through Width(FromUnit, ToUnit) and Height(FromUnit, ToUnit). These
            ' measure across the envelope when FromUnit is degrees and use a plain conversion
            ' otherwise.
            NewEllipse.Width = Me.Width(FromUnit, ToUnit)
            NewEllipse.Height = Me.Height(FromUnit, ToUnit)

        End If
        Return NewEllipse
    End Function

#End Region

#Region "Crossings"

    ''' <summary>
    ''' A type not listed returns Nothing.
    ''' </summary>
    Public Overrides Function GetCrossings(ByVal AreaShape As BaseAreaShape) As MultiPoint
        If TypeOf AreaShape Is Polygon Then
            Return GetCrossingsPolygon(DirectCast(AreaShape, Polygon))
        ElseIf TypeOf AreaShape Is Ellipse Then
            Return GetCrossingsEllipse(DirectCast(AreaShape, Ellipse))
        ElseIf TypeOf AreaShape Is StraightRectangle Then
            Return GetCrossingsStraightRectangle(DirectCast(AreaShape, StraightRectangle))
        End If
    End Function

    ''' <summary>
    ''' A line type not listed returns Nothing.
    ''' </summary>
    Public Overrides Function GetCrossings(ByVal BaseLineShape As BaseLineShape) As MultiPoint
        If TypeOf BaseLineShape Is LineShape Then
            Return GetCrossingsLineShape(DirectCast(BaseLineShape, LineShape))
        ElseIf TypeOf BaseLineShape Is MultiLine Then
            Return GetCrossingsMultiLine(DirectCast(BaseLineShape, MultiLine))
        End If
    End Function

    Private Function GetCrossingsLineShape(ByVal LineShape As LineShape) As MultiPoint
        ' Crossing points with a single line are computed by the line.
        Return LineShape.GetCrossings(Me)
    End Function

    Private Function GetCrossingsMultiLine(ByVal MultiLine As MultiLine) As MultiPoint
        ' Crossing points with a multiline are computed by the multiline.
        Return MultiLine.GetCrossings(Me)
    End Function

    ''' <summary>
    ''' Gathers the points where each polygon edge, including the closing edge, crosses the ellipse.
    ''' They are appended in the order the parts and edges are visited.
    ''' </summary>
    Private Function GetCrossingsPolygon(ByVal Polygon As Polygon) As MultiPoint
        Dim LinePoint1 As PointShape
        Dim LinePoint2 As PointShape
        Dim MultiPoint As New MultiPoint
        Dim PointShapes As MultiPoint
        For Each CurrentPartsObject As MultiPoint In Polygon.Parts
            For i As Integer = 0 To CurrentPartsObject.Points.Count - 1
                If i < CurrentPartsObject.Points.Count - 1 Then
                    LinePoint1 = CurrentPartsObject.Points(i)
                    LinePoint2 = CurrentPartsObject.Points(i + 1)
                Else
                    LinePoint1 = CurrentPartsObject.Points(i)
                    LinePoint2 = CurrentPartsObject.Points(0)
                End If
                PointShapes = GetMultiPointFromLineSegmentEllipseIntersection(Me, LinePoint1, LinePoint2)
                For Each PointShape As PointShape In PointShapes.Points
                    MultiPoint.Points.Add(PointShape)
                Next
            Next
        Next
        Return MultiPoint
    End Function

    Private Function GetCrossingsEllipse(ByVal Ellipse As Ellipse) As MultiPoint
        ' Whichever ellipse has the smaller width is flattened into a polygon at the QUATERVERTEX
        ' resolution, and the other is used as-is. Widths are compared as raw shape-unit values.
        If Width < Ellipse.Width Then
            Return Me.ToPolygon(QUATERVERTEX).GetCrossings(Ellipse)
        Else
            Return GetCrossingsPolygon(Ellipse.ToPolygon(QUATERVERTEX))
        End If
    End Function


    Private Function GetCrossingsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As MultiPoint
        ' Converts the rectangle to a polygon and reuses the edge-by-edge crossing search.
        Return GetCrossingsPolygon(StraightRectangle.ToPolygon)
    End Function

#End Region

#Region "Convert"

    ''' <summary>
    ''' Maps the default polygon approximation into screen coordinates for the given map extent and
    ''' pixel size. Each part becomes one MultiPointF, keeping the order of parts and vertices.
    ''' </summary>
    Public Function ToPolygonF(ByVal CurrentExtent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer) As PolygonF
        Dim Polygon As Polygon = ToPolygon()
        Dim PolygonF As PolygonF
        Dim PartIndex As Integer
        Dim PointIndex As Integer
        Dim MultiPointF As MultiPointF
        For Each MultiPoint As MultiPoint In Polygon.Parts
            ' The parts and points arrays grow one slot at a time with ReDim Preserve, so earlier
            ' entries are kept as each new one is added.
            ReDim Preserve PolygonF.Parts(PartIndex)
            MultiPointF = New MultiPointF
            PointIndex = 0
            For Each PointShape As PointShape In MultiPoint.Points
                ReDim Preserve MultiPointF.Points(PointIndex)
                ' Each vertex goes through ToCanvasCoordinates on its own, using the same extent
                ' and map size.
                MultiPointF.Points(PointIndex) = ToCanvasCoordinates(CurrentExtent, MapWidth, MapHeight, PointShape.X, PointShape.Y)
                PointIndex += 1
            Next
            PolygonF.Parts(PartIndex) = MultiPointF
            PartIndex += 1
        Next
        Return PolygonF
    End Function

    ''' <summary>
    ''' Same conversion as the first overload, but the caller picks the vertex steps per quarter. A
    ''' smaller count gives a coarser outline with fewer screen points.
    ''' </summary>
    Public Function ToPolygonF(ByVal CurrentExtent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer, ByVal QuaterVertexCount As Integer) As PolygonF
        Dim Polygon As Polygon = ToPolygon(QuaterVertexCount)
        Dim PolygonF As PolygonF
        Dim PartIndex As Integer
        Dim PointIndex As Integer
        Dim MultiPointF As MultiPointF
        For Each MultiPoint As MultiPoint In Polygon.Parts
            ReDim Preserve PolygonF.Parts(PartIndex)
            MultiPointF = New MultiPointF
            PointIndex = 0
            For Each PointShape As PointShape In MultiPoint.Points
                ReDim Preserve MultiPointF.Points(PointIndex)
                ' Vertices are converted one by one in ring order, so the screen polygon keeps the
                ' clockwise order that BuildPolygon produces.
                MultiPointF.Points(PointIndex) = ToCanvasCoordinates(CurrentExtent, MapWidth, MapHeight, PointShape.X, PointShape.Y)
                PointIndex += 1
            Next
            PolygonF.Parts(PartIndex) = MultiPointF
            PartIndex += 1
        Next
        Return PolygonF
    End Function

#End Region

End Class
End Namespace
