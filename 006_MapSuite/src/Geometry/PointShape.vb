' Holds a single coordinate pair and the operations on it: construction, XML round-tripping,
' unit-aware registration, translation, bounding, canvas projection and distance to other shapes.
' Almost every calculation first checks whether the shape unit is MapLengthUnits.DecimalDegrees;
' if so it uses the DecimalDegrees helpers for geographic math, otherwise MapGeometry plus
' Conversion.ConvertMeasureUnits for planar math. DistanceTo is the public entry for measuring. It
' picks a private per-type property from the runtime type of the other shape, and some of those
' call back into DistanceTo or into the other shape's own DistanceTo. The shown methods read and
' change only the X and Y values of the point.
Option Explicit On 
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Geometry
    ''' <summary>
    ''' Specifies that the PointShape shape (x and y coordinate location in a shape) is represented as an MWBPointD. For binary compatibility with other systems such as SQL Server, 
    ''' this is the only choice supported for a PointShape layer. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PointShape
        Inherits BasePointShape
        ''' <summary>
        ''' Backing storage for the X and Y properties. Translate and the constructors change the
        ''' point in place through these values, so every holder of the same instance sees the move.
        ''' </summary>
        Private mX As Double
        Private mY As Double
        Private mStatus As Boolean
        Private mDragMode As Boolean
        Private mStartX As Double
        Private mStartY As Double
        ''' <summary>
        ''' Initializes a new instance of the PointShape class
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Every constructor chains to MyBase.New, which runs the BaseShape evaluation check
            ' and can throw before any coordinate is assigned.
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Initializes a new instance of the PointShape class
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal PointR As PointR)
            ' Copies the two coordinates out of the PointR, so later changes to this PointShape do
            ' not go back into that PointR value.
            MyBase.New()
            mX = PointR.X
            mY = PointR.Y
        End Sub
        ''' <summary>
        ''' Initializes a new instance of the PointShape class
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal X As Double, ByVal Y As Double)
            MyBase.New()
            mX = X
            mY = Y
        End Sub
        ''' <summary>
        ''' Initializes a new instance of the PointShape class
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Selected As Boolean)
            MyBase.New()
            mX = X
            mY = Y
            ' Goes through the inherited Selected property rather than a field, because the
            ' selection flag is private to BaseShape.
            Me.Selected = Selected
        End Sub

        ''' <summary>
        ''' De-serializes the xml to PointShape object
        ''' </summary>
        ''' <param name="PathAndFileName">Path and the file name to de-serialize the class from</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function FromXMLFile(ByVal PathAndFileName As String) As PointShape
            ' DirectCast raises InvalidCastException if the deserialized object is not a
            ' PointShape, so a file holding a different shape type fails here rather than
            ' returning Nothing.
            Return DirectCast(MyBase.FromXMLFile(PathAndFileName), PointShape)
        End Function

        ''' <summary>
        ''' De-serializes the xml to PointShape object
        ''' </summary>
        ''' <param name="s">The xml string to de-serialize from</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function FromXMLString(ByVal s As String) As PointShape
            ' Same cast rule as FromXMLFile: the XML must describe a PointShape, or the cast
            ' throws.
            Return DirectCast(MyBase.FromXMLString(s), PointShape)
        End Function

        ''' <summary>
        ''' Gets or sets the X value of the PointShape
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property X() As Double
            Get
                Return mX
            End Get
            Set(ByVal Value As Double)
                mX = Value
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the Y value of the PointShape
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Y() As Double
            Get
                Return mY
            End Get
            Set(ByVal Value As Double)
                mY = Value
            End Set
        End Property
        ''' <summary>
        ''' Converts this PointShape to a PointR
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToPointR() As PointR
            ' mX and the Y property read the same values the fields hold, so the PointR carries
            ' this point's current coordinates.
            Dim PointR As New PointR(mX, Y)
            Return PointR
        End Function

        ''' <summary>
        ''' Registers the PointShape from one unit to another given a FromPointShape and it's corresponding ToPointShape. The operation performed in a planar way and then 
        ''' back to the ground
        ''' </summary>
        ''' <param name="FromPointShape"></param>
        ''' <param name="ToPointShape"></param>
        ''' <param name="FromUnit"></param>
        ''' <param name="ToUnit"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Register(ByVal FromPointShape As PointShape, ByVal ToPointShape As PointShape, ByVal FromUnit As MapLengthUnits, ByVal ToUnit As MapLengthUnits) As PointShape
            ' Maps this point from one coordinate frame to another. Its offset from FromPointShape
            ' is measured in FromUnit and added to ToPointShape in ToUnit. Planar example with a
            ' conversion factor of 1: Me (110,205), From (100,200), To (500,600) gives offsets
            ' (10,5) and a result of (510,605). This point itself is never modified.
            Dim ToX As Double
            Dim ToY As Double
            Dim newX As Double
            Dim newY As Double
            Dim DX As Double
            Dim DY As Double
            Dim RegPointShape As New PointShape

            ToX = ToPointShape.X
            ToY = ToPointShape.Y

            ' For a geographic target, the planar offsets are turned into degree differences, with
            ' the target point's coordinates passed as the reference the helpers scale by.
            If ToUnit = MapLengthUnits.DecimalDegrees Then
                DX = Me.X - FromPointShape.X
                DY = Me.Y - FromPointShape.Y

                newX = DecimalDegrees.GetLongitudeDifferenceFromDistance(DX, FromUnit, ToPointShape.Y)
                newY = DecimalDegrees.GetLatitudeDifferenceFromDistance(DY, FromUnit, ToPointShape.X)

                ' A NaN result, or a longitude difference of exactly plus or minus 360 (a full
                ' turn), is reset to 0 so the registered point stays on the target's coordinate
                ' instead of becoming NaN or being pushed a whole revolution.
                If Double.IsNaN(newX) OrElse Math.Abs(newX) = 360 Then
                    newX = 0
                End If
                If Double.IsNaN(newY) Then
                    newY = 0
                End If

                RegPointShape = New PointShape(ToX + newX, ToY + newY)
            Else
                ' For a planar target, each offset only needs a unit conversion before it is added
                ' to the target coordinates.
                DX = Conversion.ConvertMeasureUnits(Me.X - FromPointShape.X, FromUnit, ToUnit)
                DY = Conversion.ConvertMeasureUnits(Me.Y - FromPointShape.Y, FromUnit, ToUnit)
                RegPointShape = New PointShape(ToX + DX, ToY + DY)
            End If

            Return RegPointShape
        End Function

        ''' <summary>
        ''' Builds a great-circle path to another point for geographic data.
        ''' BaseShape.GetShortestLineTo calls it when the shapes are in DecimalDegrees. It returns
        ''' Nothing unless both points lie inside the longitude -180..180, latitude -90..90 box, and
        ''' the caller then returns that Nothing as its result.
        ''' </summary>
        Friend Function GreatCircle(ByVal PointShape As PointShape) As MultiLine
            Dim MapBoundingBox As New StraightRectangle(-180, 90, 180, -90)
            'If the two points are within range
            If MapBoundingBox.Contains(PointShape) And MapBoundingBox.Contains(Me) Then
                ' The path itself comes from DecimalDegrees.GetGreatCircle, with the third
                ' argument passed as 1000.
                Return DecimalDegrees.GetGreatCircle(Me, PointShape, 1000)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Gets distance from this shape to the BaseShape. The method of measurement can be shortest or longest distance
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public Overrides ReadOnly Property DistanceTo(ByVal BaseShape As BaseShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                ' The first matching TypeOf test chooses the helper. If the argument is Nothing or
                ' matches none of the listed types, Distance keeps its default and the property
                ' returns 0.
                Dim Distance As Double
                If TypeOf BaseShape Is Polygon Then
                    Distance = DistanceToPolygon(DirectCast(BaseShape, Polygon), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is Ellipse Then
                    Distance = DistanceToEllipse(DirectCast(BaseShape, Ellipse), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is StraightRectangle Then
                    Distance = DistanceToStraightRectangle(DirectCast(BaseShape, StraightRectangle), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is LineShape Then
                    Distance = DistanceToLineShape(DirectCast(BaseShape, LineShape), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is MultiLine Then
                    Distance = DistanceToMultiLine(DirectCast(BaseShape, MultiLine), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is PointShape Then
                    ' Point-to-point distance has no shortest or longest choice, so DistanceType
                    ' is not passed on here.
                    Distance = DistanceToPointShape(DirectCast(BaseShape, PointShape), ShapesUnit, DisplayUnit)
                ElseIf TypeOf BaseShape Is MultiPoint Then
                    Distance = DistanceToMultiPoint(DirectCast(BaseShape, MultiPoint), ShapesUnit, DisplayUnit, DistanceType)
                End If
                Return Distance
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 when the point lies inside the polygon, for both Shortest and Longest.
        ''' Otherwise it measures the point against every edge of every part and keeps the minimum
        ''' and maximum of those per-edge distances. A polygon with no parts also yields 0, because
        ''' the Get ends without a Return.
        ''' </summary>
        Private ReadOnly Property DistanceToPolygon(ByVal Polygon As Polygon, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                'Checks if point is contained in polygon, if so, distance is 0
                Dim BPolygon As Polygon
                If DirectCast(Polygon, Polygon).Parts.Count > 0 Then
                    BPolygon = DirectCast(Polygon, Polygon)
                    If BPolygon.Contains(Me) Then
                        Return 0
                    Else
                        Dim i As Integer

                        Dim xLineBegin As PointShape
                        Dim xLineEnd As PointShape
                        Dim xDistance As Double
                        Dim xShortestDistance As Double
                        Dim xLongestDistance As Double
                        ' The running minimum and maximum are seeded from the first edge of the
                        ' first part, so that part must hold at least two points. That edge is
                        ' measured again inside the loop, which does not change the result.
                        If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                            'This method gets the shortest distance between the point and a line segment
                            xShortestDistance = MapGeometry.GetDistanceFromPointShapeToLineSegment(BPolygon.Parts(0).Points(0), BPolygon.Parts(0).Points(1), Me)
                            xLongestDistance = xShortestDistance
                            'Shortest distance to a line object
                            For Each xMultiPoint As MultiPoint In BPolygon.Parts
                                For i = 0 To xMultiPoint.Points.Count - 1
                                    ' Each part is treated as a closed ring. The last index pairs
                                    ' with point 0, so a four-point square gives edges 0-1, 1-2,
                                    ' 2-3 and 3-0, with no need for a repeated closing vertex.
                                    If i < xMultiPoint.Points.Count - 1 Then
                                        xLineBegin = xMultiPoint.Points(i)
                                        xLineEnd = xMultiPoint.Points(i + 1)
                                    Else
                                        xLineBegin = xMultiPoint.Points(i)
                                        xLineEnd = xMultiPoint.Points(0)
                                    End If
                                    'This method gets the shortest distance between the point and a line segment
                                    xDistance = MapGeometry.GetDistanceFromPointShapeToLineSegment(xLineBegin, xLineEnd, Me)
                                    If xDistance < xShortestDistance Then xShortestDistance = xDistance
                                    If xDistance > xLongestDistance Then xLongestDistance = xDistance
                                Next i
                            Next

                            ' Planar distances are in shape units until this point, so only the
                            ' chosen extreme is converted to DisplayUnit. A DistanceType other
                            ' than Shortest or Longest matches no Case and yields 0.
                            Select Case DistanceType
                                Case DistanceTypes.Shortest
                                    Return Conversion.ConvertMeasureUnits(xShortestDistance, ShapesUnit, DisplayUnit)
                                Case DistanceTypes.Longest
                                    Return Conversion.ConvertMeasureUnits(xLongestDistance, ShapesUnit, DisplayUnit)
                            End Select
                        Else
                            ' The geographic helper already returns values in DisplayUnit, so this
                            ' branch returns the extremes without calling Conversion.
                            xShortestDistance = DecimalDegrees.GetDistanceFromDecimalDegreesLine(BPolygon.Parts(0).Points(0), BPolygon.Parts(0).Points(1), Me, DisplayUnit)
                            xLongestDistance = xShortestDistance
                            For Each xMultiPoint As MultiPoint In BPolygon.Parts
                                For i = 0 To xMultiPoint.Points.Count - 1
                                    If i < xMultiPoint.Points.Count - 1 Then
                                        xLineBegin = xMultiPoint.Points(i)
                                        xLineEnd = xMultiPoint.Points(i + 1)
                                    Else
                                        xLineBegin = xMultiPoint.Points(i)
                                        xLineEnd = xMultiPoint.Points(0)
                                    End If
                                    'This method gets the shortest distance between the point and a line segment
                                    xDistance = DecimalDegrees.GetDistanceFromDecimalDegreesLine(xLineBegin, xLineEnd, Me, DisplayUnit)
                                    If xDistance < xShortestDistance Then xShortestDistance = xDistance
                                    If xDistance > xLongestDistance Then xLongestDistance = xDistance
                                Next i
                            Next
                            Select Case DistanceType
                                Case DistanceTypes.Shortest
                                    Return xShortestDistance
                                Case DistanceTypes.Longest
                                    Return xLongestDistance
                            End Select
                        End If

                    End If
                End If
            End Get
        End Property


        ''' <summary>
        ''' An ellipse is measured by first finding the nearest point on it (for Shortest) or the
        ''' farthest point (for any other DistanceType), then taking the point-to-point distance to
        ''' that point. If the helper returns Nothing, the distance is reported as 0.
        ''' </summary>
        Private ReadOnly Property DistanceToEllipse(ByVal Ellipse As Ellipse, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim ClosestPoint As PointShape
                If DistanceType = DistanceTypes.Shortest Then
                    ClosestPoint = MapGeometry.GetPointShapeFromShortestDistancePointShapeEllipse(DirectCast(Ellipse, Ellipse), Me, ShapesUnit)
                Else
                    ClosestPoint = MapGeometry.GetPointShapeFromLongestDistancePointShapeEllipse(DirectCast(Ellipse, Ellipse), Me, ShapesUnit)
                End If
                If Not ClosestPoint Is Nothing Then
                    Return DistanceToPointShape(ClosestPoint, ShapesUnit, DisplayUnit)
                Else
                    Return 0
                End If
            End Get
        End Property

        Private ReadOnly Property DistanceToStraightRectangle(ByVal StraightRectangle As StraightRectangle, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                ' A rectangle is measured as the polygon from its ToPolygon call. It goes back
                ' through DistanceTo, which sends it to DistanceToPolygon, so containment and edge
                ' rules match the polygon case.
                Return Me.DistanceTo(DirectCast(StraightRectangle, StraightRectangle).ToPolygon, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property


        ''' <summary>
        ''' Measures against an open polyline: every consecutive pair of points forms a segment, and
        ''' unlike the polygon case there is no closing segment from the last point back to the
        ''' first. A line with no points yields 0.
        ''' </summary>
        Private ReadOnly Property DistanceToLineShape(ByVal LineShape As LineShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim BLineShape As LineShape

                If DirectCast(LineShape, LineShape).Points.Count > 0 Then
                    BLineShape = DirectCast(LineShape, LineShape)
                    Dim xLineBegin As PointShape
                    Dim xLineEnd As PointShape
                    Dim xDistance As Double
                    Dim xShortestDistance As Double
                    Dim xLongestDistance As Double
                    Dim i As Integer
                    ' Requires at least two points. The first segment seeds both extremes, and the
                    ' loop from i = 1 to Count - 2 covers the remaining segments. For a two-point
                    ' line the loop does not run. Example for the point (0,0) and the line
                    ' (1,0)-(1,2)-(3,2): the first segment gives 1 and the second gives about
                    ' 2.236 (to its end (1,2)), so Shortest is 1 and Longest is about 2.236.
                    If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                        'This method gets the shortest distance between the point and a line segment
                        xShortestDistance = MapGeometry.GetDistanceFromPointShapeToLineSegment(BLineShape.Points(0), BLineShape.Points(1), Me)
                        xLongestDistance = xShortestDistance
                        'Shortest distance to a line object

                        For i = 1 To BLineShape.Points.Count - 2
                            xLineBegin = BLineShape.Points(i)
                            xLineEnd = BLineShape.Points(i + 1)
                            'This method gets the shortest distance between the point and a line segment
                            xDistance = MapGeometry.GetDistanceFromPointShapeToLineSegment(xLineBegin, xLineEnd, Me)
                            If xDistance < xShortestDistance Then xShortestDistance = xDistance
                            If xDistance > xLongestDistance Then xLongestDistance = xDistance
                        Next

                        ' As in the polygon case, the planar extremes are converted from
                        ' ShapesUnit to DisplayUnit only at the end.
                        Select Case DistanceType
                            Case DistanceTypes.Shortest
                                Return Conversion.ConvertMeasureUnits(xShortestDistance, ShapesUnit, DisplayUnit)
                            Case DistanceTypes.Longest
                                Return Conversion.ConvertMeasureUnits(xLongestDistance, ShapesUnit, DisplayUnit)
                        End Select
                    Else
                        ' Geographic branch: segment distances come back in DisplayUnit and are
                        ' returned as they are.
                        xShortestDistance = DecimalDegrees.GetDistanceFromDecimalDegreesLine(BLineShape.Points(0), BLineShape.Points(1), Me, DisplayUnit)
                        xLongestDistance = xShortestDistance
                        'Shortest distance to a line object
                        For i = 1 To BLineShape.Points.Count - 2
                            xLineBegin = BLineShape.Points(i)
                            xLineEnd = BLineShape.Points(i + 1)
                            'This method gets the shortest distance between the point and a line segment
                            xDistance = DecimalDegrees.GetDistanceFromDecimalDegreesLine(xLineBegin, xLineEnd, Me, DisplayUnit)
                            If xDistance < xShortestDistance Then xShortestDistance = xDistance
                            If xDistance > xLongestDistance Then xLongestDistance = xDistance
                        Next

                        Select Case DistanceType
                            Case DistanceTypes.Shortest
                                Return xShortestDistance
                            Case DistanceTypes.Longest
                                Return xLongestDistance
                        End Select

                    End If
                End If
            End Get
        End Property


        ''' <summary>
        ''' A multi-line is measured by asking each LineShape for its own DistanceTo this point,
        ''' then keeping the smallest or largest result. The measuring rules are therefore those of
        ''' the line's DistanceTo implementation. An empty multi-line, or a DistanceType other than
        ''' the two handled, yields 0.
        ''' </summary>
        Private ReadOnly Property DistanceToMultiLine(ByVal MultiLine As MultiLine, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim aDistance As Double
                Dim xDistance As Double
                Dim BMultiLine As MultiLine
                If DirectCast(MultiLine, MultiLine).Lines.Count > 0 Then
                    BMultiLine = DirectCast(MultiLine, MultiLine)
                    Dim xLineShape As LineShape
                    Select Case DistanceType
                        Case DistanceTypes.Shortest
                            ' The seed is Lines(0), and the For Each visits that line again, so
                            ' every line, including the first, is compared.
                            xDistance = BMultiLine.Lines(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                            For Each xLineShape In BMultiLine.Lines
                                aDistance = xLineShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                                If aDistance < xDistance Then xDistance = aDistance
                            Next
                        Case DistanceTypes.Longest
                            xDistance = BMultiLine.Lines(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                            For Each xLineShape In BMultiLine.Lines
                                aDistance = xLineShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                                If aDistance > xDistance Then xDistance = aDistance
                            Next
                    End Select
                    Return xDistance
                End If
            End Get
        End Property

        ''' <summary>
        ''' Planar distance is computed in shape units and then converted. Geographic distance is
        ''' asked for directly in DisplayUnit.
        ''' </summary>
        Private ReadOnly Property DistanceToPointShape(ByVal PointShape As PointShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
            Get
                Dim aPointShape As PointShape
                Dim xDistance As Double
                Dim bPointShape As PointShape
                aPointShape = DirectCast(PointShape, PointShape)
                bPointShape = Me
                If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                    xDistance = MapGeometry.GetDistanceBetweenTwoPointShapes(bPointShape, aPointShape)
                    xDistance = Conversion.ConvertMeasureUnits(xDistance, ShapesUnit, DisplayUnit)
                Else
                    xDistance = DecimalDegrees.GetDistanceFromDecimalDegrees(bPointShape, aPointShape, DisplayUnit)
                End If
                Return xDistance
            End Get
        End Property

        ''' <summary>
        ''' xDistance tracks the minimum and aDistance the maximum over all points. Example: the
        ''' point (0,0) against (3,4) and (6,8) gives Shortest 5 and Longest 10. An empty multipoint
        ''' yields 0.
        ''' </summary>
        Private ReadOnly Property DistanceToMultiPoint(ByVal MultiPoint As MultiPoint, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim BMultiPoint As MultiPoint
                Dim aDistance As Double
                Dim xDistance As Double
                Dim Distance As Double
                Dim aPointShape As PointShape
                Dim bPointShape As PointShape
                If DirectCast(MultiPoint, MultiPoint).Points.Count > 0 Then
                    BMultiPoint = CType(MultiPoint, MultiPoint)
                    If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                        bPointShape = Me
                        ' Both extremes start from the first point, and the For Each measures that
                        ' point again, so the result does not depend on the seed.
                        xDistance = MapGeometry.GetDistanceBetweenTwoPointShapes(bPointShape, BMultiPoint.Points(0))
                        aDistance = MapGeometry.GetDistanceBetweenTwoPointShapes(bPointShape, BMultiPoint.Points(0))
                        For Each aPointShape In BMultiPoint.Points
                            Distance = MapGeometry.GetDistanceBetweenTwoPointShapes(bPointShape, aPointShape)
                            If Distance < xDistance Then xDistance = Distance
                            If Distance > aDistance Then aDistance = Distance
                        Next
                        Select Case DistanceType
                            Case DistanceTypes.Shortest
                                Return Conversion.ConvertMeasureUnits(xDistance, ShapesUnit, DisplayUnit)
                            Case DistanceTypes.Longest
                                Return Conversion.ConvertMeasureUnits(aDistance, ShapesUnit, DisplayUnit)
                        End Select
                    Else
                        bPointShape = Me
                        ' Geographic case: the distances are already in DisplayUnit, so no
                        ' conversion is applied before returning.
                        xDistance = DecimalDegrees.GetDistanceFromDecimalDegrees(bPointShape, BMultiPoint.Points(0), DisplayUnit)
                        aDistance = DecimalDegrees.GetDistanceFromDecimalDegrees(bPointShape, BMultiPoint.Points(0), DisplayUnit)
                        For Each aPointShape In BMultiPoint.Points
                            Distance = DecimalDegrees.GetDistanceFromDecimalDegrees(bPointShape, aPointShape, DisplayUnit)
                            If Distance < xDistance Then xDistance = Distance
                            If Distance > aDistance Then aDistance = Distance
                        Next
                        Select Case DistanceType
                            Case DistanceTypes.Shortest
                                Return xDistance
                            Case DistanceTypes.Longest
                                Return aDistance
                        End Select
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Moves the point in place by separate X and Y offsets. Planar shapes convert each offset
        ''' from DistanceUnit to ShapeUnit and add it.
        ''' </summary>
        Public Overrides Sub Translate(ByVal XOffsetDistance As Double, ByVal YOffsetDistance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits)
            If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                'Increments the X and Y with the CurrentMeasureUnit
                X = X + Conversion.ConvertMeasureUnits(XOffsetDistance, DistanceUnit, ShapeUnit)
                Y = Y + Conversion.ConvertMeasureUnits(YOffsetDistance, DistanceUnit, ShapeUnit)
            Else
                ' A geographic point with a linear offset turns the offsets into longitude and
                ' latitude differences using the point's current coordinates. Both are computed
                ' before X or Y changes, so the second difference is not affected by the first
                ' move.
                If DistanceUnit <> MapLengthUnits.DecimalDegrees Then
                    Dim DeltaLat As Double
                    Dim DeltaLon As Double
                    DeltaLon = DecimalDegrees.GetLongitudeDifferenceFromDistance(XOffsetDistance, DistanceUnit, Y)
                    DeltaLat = DecimalDegrees.GetLatitudeDifferenceFromDistance(YOffsetDistance, DistanceUnit, X)

                    X = X + DeltaLon
                    Y = Y + DeltaLat
                Else
                    ' When both the shape and the offsets are in decimal degrees, the offsets are
                    ' already degree differences and are added directly.
                    X = X + XOffsetDistance
                    Y = Y + YOffsetDistance
                End If
            End If

        End Sub

        ''' <summary>
        ''' Moves the point in place by a distance along a direction in degrees. It first builds the
        ''' destination point, then adds the difference to X and Y, so after the call this point has
        ''' the destination's coordinates.
        ''' </summary>
        Public Overrides Sub Translate(ByVal Distance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits, ByVal Degree As Double)
            Dim MovedPoint As PointShape
            Dim ConvertedDistance As Double
            Dim DeltaX As Double
            Dim DeltaY As Double
            If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                ' Planar shapes convert the distance into shape units before the planar helper
                ' offsets the point.
                ConvertedDistance = Conversion.ConvertMeasureUnits(Distance, DistanceUnit, ShapeUnit)
                MovedPoint = MapGeometry.GetPointShapeFromDistanceAndDegree(Me, ConvertedDistance, CSng(Degree))
            Else
                If DistanceUnit <> MapLengthUnits.DecimalDegrees Then
                    ' Latitude and longitude are both computed from the original X and Y, because
                    ' MovedPoint is a new instance and this point is not touched until the end.
                    Dim lat As Double = DecimalDegrees.GetLatitudeFromDistanceAndDegree(X, Y, Distance, DistanceUnit, Degree)
                    Dim lon As Double = DecimalDegrees.GetLongitudeFromDistanceAndDegree(X, Y, Distance, DistanceUnit, Degree)
                    MovedPoint = New PointShape(lon, lat)
                Else
                    ' When the distance is itself given in decimal degrees, it is treated as a
                    ' planar length in degrees and passed to the planar helper without conversion.
                    MovedPoint = MapGeometry.GetPointShapeFromDistanceAndDegree(Me, Distance, CSng(Degree))
                End If
            End If
            'Increments the X and Y with the CurrentMeasureUnit
            DeltaX = MovedPoint.X - Me.X
            DeltaY = MovedPoint.Y - Me.Y
            Me.X = Me.X + DeltaX
            Me.Y = Me.Y + DeltaY
        End Sub

        '''<summary>
        ''' Gets a rectangle bounding this PointShape
        '''</summary>
        '''<value></value>
        '''<returns></returns>
        '''<remarks></remarks>
        Public Overrides ReadOnly Property Envelope() As Geometry.StraightRectangle
            Get
                ' A point's bounding rectangle has zero width and height, with both corners on the
                ' point.
                Return New StraightRectangle(Me.X, Me.Y, Me.X, Me.Y)
            End Get
        End Property

        ''' <summary>
        ''' Projects the point into pixel space for a map of MapWidth by MapHeight showing
        ''' CurrentExtent. The mapping is done by MapGeometry.ToCanvasCoordinates, and this point is
        ''' not changed.
        ''' </summary>
        Public Overloads Function ToPointF(ByVal CurrentExtent As RectangleR, ByVal MapWidth As Int32, ByVal MapHeight As Int32) As GalriLix.Drawing.PointF
            Return MapGeometry.ToCanvasCoordinates(CurrentExtent, MapWidth, MapHeight, Me.X, Me.Y)
        End Function

    End Class

End Namespace
