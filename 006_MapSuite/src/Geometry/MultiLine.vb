Namespace Geometry

    ''' <summary>
    ''' Represents a MultiLine shape.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class MultiLine
        Inherits BaseLineShape

#Region "Class Private Fields"
        ''' <summary>
        ''' The Lines Collections
        ''' </summary>
        ''' <remarks></remarks>
        Private mLines As Lines = New Lines
        ''' <summary>
        ''' The Envelope
        ''' </summary>
        ''' <remarks></remarks>
        Private mEnvelop As StraightRectangle = New StraightRectangle
#End Region

#Region "Class Constructors"
        ''' <summary>
        ''' Constructor of MultiLine.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Constructor of MultiLine.
        ''' </summary>
        ''' <param name="Lines">Another collection of lines.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Lines As Lines)
            MyBase.New()
            mLines = Lines
        End Sub
#End Region

#Region "Class Public Methods"
        ''' <summary>
        ''' Loads a MultiLine from a Xml file.
        ''' </summary>
        ''' <param name="PathAndFileName">A string containing the full path and filename to load the MultiLine from.</param>
        ''' <returns>A MultiLine loaded from Xml.</returns>
        ''' <remarks></remarks>
        Public Shadows Function FromXMLFile(ByVal PathAndFileName As String) As MultiLine
            ' Shadows hides the base method only for calls through a MultiLine reference. A call
            ' through a base-typed reference runs the base version.
            Return MyBase.FromXMLFile(PathAndFileName)
        End Function

        ''' <summary>
        ''' Loads a MultiLine from a raw XML string.
        ''' </summary>
        ''' <param name="s">A string containing raw XML to be loaded into a MultiLine.</param>
        ''' <returns></returns>
        ''' <remarks>Calling this method FromXMLString("") will result in an empty MultiLine being returned.</remarks>
        Public Shadows Function FromXMLString(ByVal s As String) As MultiLine
            ' As with FromXMLFile, the shadowing applies only through a MultiLine reference.
            Return MyBase.FromXMLString(s)
        End Function
#End Region

#Region "Class Public Properties"
        ''' <summary>
        ''' Gets or Sets the Lines Collections
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Lines() As Lines
            Get
                Return mLines
            End Get
            Set(ByVal Value As Lines)
                mLines = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets the Envelope.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Envelope() As StraightRectangle
            Get
                Dim Line As LineShape
                Dim TopLeftPoint As New PointShape
                Dim BottomRightPoint As New PointShape
                ' With no lines the box is not rebuilt, and whatever mEnvelop held before is
                ' returned: the previous result or the initial empty rectangle.
                If mLines.Count > 0 Then
                    TopLeftPoint.X = mLines(0).Envelope.UpperLeftPoint.X
                    TopLeftPoint.Y = mLines(0).Envelope.UpperLeftPoint.Y
                    BottomRightPoint.X = mLines(0).Envelope.LowerRightPoint.X
                    BottomRightPoint.Y = mLines(0).Envelope.LowerRightPoint.Y

                    For Each Line In Me.mLines
                        If Line.Envelope.UpperLeftPoint.X < TopLeftPoint.X Then
                            TopLeftPoint.X = Line.Envelope.UpperLeftPoint.X
                        End If
                        If Line.Envelope.UpperLeftPoint.Y > TopLeftPoint.Y Then
                            TopLeftPoint.Y = Line.Envelope.UpperLeftPoint.Y
                        End If
                        If Line.Envelope.LowerRightPoint.X > BottomRightPoint.X Then
                            BottomRightPoint.X = Line.Envelope.LowerRightPoint.X
                        End If
                        If Line.Envelope.LowerRightPoint.Y < BottomRightPoint.Y Then
                            BottomRightPoint.Y = Line.Envelope.LowerRightPoint.Y
                        End If
                    Next
                    ' A new rectangle, so an envelope returned earlier keeps its corners.
                    mEnvelop = New StraightRectangle
                    mEnvelop.UpperLeftPoint = TopLeftPoint
                    mEnvelop.LowerRightPoint = BottomRightPoint
                End If

                ' A zero-width box is widened by half its height on each side, so a vertical line
                ' from (5,0) to (5,10) gets X from 0 to 10. A single point also has zero height
                ' and stays a zero-size box.
                If mEnvelop.UpperLeftPoint.X = mEnvelop.LowerRightPoint.X Then
                    mEnvelop.UpperLeftPoint.X = mEnvelop.UpperLeftPoint.X - (mEnvelop.Height / 2)
                    mEnvelop.LowerRightPoint.X = mEnvelop.LowerRightPoint.X + (mEnvelop.Height / 2)
                End If
                ' A zero-height box is widened by half its width up and down. UpperLeftPoint.Y is
                ' the larger Y, as the loop above keeps it.
                If mEnvelop.UpperLeftPoint.Y = mEnvelop.LowerRightPoint.Y Then
                    mEnvelop.UpperLeftPoint.Y = mEnvelop.UpperLeftPoint.Y + (mEnvelop.Width / 2)
                    mEnvelop.LowerRightPoint.Y = mEnvelop.LowerRightPoint.Y - (mEnvelop.Width / 2)
                End If

                Return mEnvelop
            End Get
        End Property
#End Region

#Region "Class Overridden Properties"
        ''' <summary>
        ''' Gets the Length. In a MultiLine, it's the sum of the "Length" of each Line
        ''' </summary>
        ''' <remarks></remarks>
        Default Public Overrides Overloads ReadOnly Property Length(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
            Get
                Dim Line As LineShape
                Dim CurrentLength As Double
                Dim TotalLength As Double
                ' With no lines the length is 0. Length is the Default property, so it can also be
                ' read as multiLine(ShapeUnit, DisplayUnit).
                For Each Line In Me.Lines
                    CurrentLength = Line.Length(ShapeUnit, DisplayUnit)
                    TotalLength += CurrentLength
                Next
                Return TotalLength
            End Get
        End Property
#End Region

#Region "Class Overridden Public Methods"
        ''' <summary>
        ''' Get closest point from the current Line to 
        ''' a BaseShape in specific MapLengthUnits.
        ''' </summary>
        ''' <param name="ShapesUnit">BaseShape Length Type.</param>
        ''' <param name="BaseShape">BaseShape to get the closest point to.</param>
        ''' <returns>PointShape</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetClosestPointTo(ByVal ShapesUnit As MapLengthUnits, ByVal BaseShape As MapSuite.Geometry.BaseShape) As MapSuite.Geometry.PointShape
            ' Shape types not listed match no branch, and the function returns Nothing. A
            ' StraightRectangle is handled as its polygon.
            If TypeOf (BaseShape) Is Polygon Then
                Return GetClosestPointToPolygon(ShapesUnit, CType(BaseShape, Polygon))
            ElseIf TypeOf (BaseShape) Is Ellipse Then
                Return GetClosestPointToEllipse(ShapesUnit, CType(BaseShape, Ellipse))
            ElseIf TypeOf (BaseShape) Is StraightRectangle Then
                Return GetClosestPointToPolygon(ShapesUnit, CType(BaseShape, StraightRectangle).ToPolygon)
            ElseIf TypeOf (BaseShape) Is LineShape Then
                Return GetClosestPointToLineShape(ShapesUnit, CType(BaseShape, LineShape))
            ElseIf TypeOf (BaseShape) Is MultiLine Then
                Return GetClosestPointToMultiLine(ShapesUnit, CType(BaseShape, MultiLine))
            ElseIf TypeOf (BaseShape) Is PointShape Then
                Return GetClosestPointToPointShape(ShapesUnit, CType(BaseShape, PointShape))
            ElseIf TypeOf (BaseShape) Is MultiPoint Then
                Return GetClosestPointToMultiPoint(ShapesUnit, CType(BaseShape, MultiPoint))
            End If
        End Function

        ''' <summary>
        ''' Gets the closest point on the current MultiLine from the current MultiLine to a PointShape.
        ''' </summary>
        ''' <param name="ShapesUnit">PointShape units.</param>
        ''' <param name="PointShape">PointShape.</param>
        ''' <returns>Closest PointShape from the current MultiLine.</returns>
        ''' <remarks></remarks>
        Private Function GetClosestPointToPointShape(ByVal ShapesUnit As MapLengthUnits, ByVal PointShape As PointShape) As PointShape
            ' Returns Nothing when there are no lines. The search is seeded with the first segment
            ' of the first line, so that line needs at least two points.
            If Me.Lines.Count > 0 Then
                ' For decimal degrees, both the distance and the nearest point come from the
                ' DecimalDegrees helpers, with distances compared in metres. Otherwise the
                ' MapGeometry segment helpers are used.
                If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                    Dim ShortestDistance As Double = MapGeometry.GetDistanceFromPointShapeToLineSegment(Me.Lines(0).Points(0), Me.Lines(0).Points(1), PointShape)
                    Dim ClosestPoint As PointShape = MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment(Me.Lines(0).Points(0), Me.Lines(0).Points(1), PointShape)
                    Dim LineShape1 As LineShape
                    For Each LineShape1 In Me.Lines
                        Dim I As Integer
                        For I = 0 To LineShape1.Points.Count - 2
                            Dim P1 As PointShape = LineShape1.Points(I)
                            Dim P2 As PointShape = LineShape1.Points(I + 1)
                            Dim Dist As Double
                            Dist = MapGeometry.GetDistanceFromPointShapeToLineSegment(P1, P2, PointShape)
                            ' Strict less-than keeps the earliest segment on a tie.
                            If Dist < ShortestDistance Then
                                ShortestDistance = Dist
                                ClosestPoint = MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment(P1, P2, PointShape)
                            End If
                        Next
                    Next
                    Return ClosestPoint
                Else
                    Dim ShortestDistance As Double = DecimalDegrees.GetDistanceFromDecimalDegreesLine(Me.Lines(0).Points(0), Me.Lines(0).Points(1), PointShape, MapLengthUnits.metres)
                    Dim ClosestPoint As PointShape = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(Me.Lines(0).Points(0), Me.Lines(0).Points(1), PointShape)
                    Dim LineShape1 As LineShape
                    For Each LineShape1 In Me.Lines
                        Dim I As Integer
                        For I = 0 To LineShape1.Points.Count - 2
                            Dim P1 As PointShape = LineShape1.Points(I)
                            Dim P2 As PointShape = LineShape1.Points(I + 1)
                            Dim Dist As Double
                            Dist = DecimalDegrees.GetDistanceFromDecimalDegreesLine(P1, P2, PointShape, MapLengthUnits.metres)
                            If Dist < ShortestDistance Then
                                ShortestDistance = Dist
                                ClosestPoint = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(P1, P2, PointShape)
                            End If
                        Next
                    Next
                    Return ClosestPoint
                End If
            End If
        End Function

        ''' <summary>
        ''' Gets the closest point on the current MultiLine from the current MultiLine to a Polygon.
        ''' </summary>
        ''' <param name="ShapesUnit">Polygon units.</param>
        ''' <param name="Polygon">Polygon.</param>
        ''' <returns>Closest PointShape from the current MultiLine.</returns>
        ''' <remarks></remarks>
        Private Function GetClosestPointToPolygon(ByVal ShapesUnit As MapLengthUnits, ByVal Polygon As Polygon) As PointShape
            ' Nothing means there is no single closest point, because the MultiLine lies inside
            ' the polygon or touches it.
            If Polygon.Contains(Me) Then
                Return Nothing
            ElseIf Intersects(Polygon) Then
                Return Nothing
            End If
            ' Seeded with the distance between the first vertex of each shape, so both need a
            ' first line or part with at least one point. All distances are compared in metres.
            Dim ShortestDistance As Double = Me.Lines(0).Points(0).DistanceTo(Polygon.Parts(0).Points(0), ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
            Dim ClosestPoint As PointShape = Me.Lines(0).Points(0)
            Dim LineShape1 As LineShape
            Dim Point1 As PointShape
            Dim PointShape1 As MultiPoint
            ' First pass: every vertex of this MultiLine against every polygon vertex.
            For Each LineShape1 In Me.Lines
                For Each Point1 In LineShape1.Points
                    For Each PointShape1 In Polygon.Parts
                        For Each PointShape2 As PointShape In PointShape1.Points
                            Dim Dist As Double = Point1.DistanceTo(PointShape2, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                            If Dist < ShortestDistance Then
                                ShortestDistance = Dist
                                ClosestPoint = Point1
                            End If
                        Next
                    Next
                Next
            Next
            Dim LineShape2 As LineShape
            Dim PointShape3 As MultiPoint
            ' Second pass: each vertex of this MultiLine against the whole polygon, which can find
            ' a nearer spot on a polygon edge.
            For Each LineShape2 In Me.Lines
                For Each Point1 In LineShape2.Points
                    Dim Dist As Double = Point1.DistanceTo(Polygon, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                    If Dist < ShortestDistance Then
                        ShortestDistance = Dist
                        ClosestPoint = Point1
                    End If
                Next
            Next
            ' Third pass: each polygon vertex against the whole MultiLine. When one wins, the
            ' closest point is looked up on this MultiLine, so the result can lie between
            ' vertices.
            For Each PointShape3 In Polygon.Parts
                For Each Point3 As PointShape In PointShape3.Points
                    Dim Dist As Double = Point3.DistanceTo(Me, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                    If Dist < ShortestDistance Then
                        ShortestDistance = Dist
                        ClosestPoint = Me.GetClosestPointTo(ShapesUnit, Point3)
                    End If
                Next
            Next
            Return ClosestPoint
        End Function

        ''' <summary>
        ''' Gets the closest point on the current MultiLine from the current MultiLine to an Ellipse.
        ''' </summary>
        ''' <param name="ShapesUnit">Ellipse units.</param>
        ''' <param name="Ellipse">Ellipse.</param>
        ''' <returns>Closest PointShape from the current MultiLine.</returns>
        ''' <remarks></remarks>
        Private Function GetClosestPointToEllipse(ByVal ShapesUnit As MapLengthUnits, ByVal Ellipse As Ellipse) As PointShape
            Dim ShortestDistance As Double
            Dim EllipseCenter As PointShape = Ellipse.Envelope.Center
            Dim ClosestPointOnLine As PointShape
            Dim ClosestPointInEllipse As PointShape
            Dim LineIndex As Integer = 0
            Dim I As Integer = 0
            ' When the MultiLine touches or lies inside the ellipse, the function result is never
            ' assigned, so Nothing is returned.
            If Me.Intersects(Ellipse) Or Ellipse.Contains(Me) Then
                ShortestDistance = 0
            Else
                Dim LineShape1 As LineShape
                For Each LineShape1 In Me.Lines
                    Dim P1 As PointShape
                    Dim P2 As PointShape
                    For I = 0 To LineShape1.Points.Count - 2
                        P1 = LineShape1.Points(I)
                        P2 = LineShape1.Points(I + 1)
                        ' For each segment, the point nearest the ellipse center is found first,
                        ' then the ellipse point nearest to that. Their distance ranks the
                        ' segment, and the segment point is the result.
                        ClosestPointOnLine = MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment(P1, P2, EllipseCenter)
                        ClosestPointInEllipse = MapGeometry.GetPointShapeFromShortestDistancePointShapeEllipse(Ellipse, ClosestPointOnLine, ShapesUnit)
                        ' Segments for which no ellipse point is found are skipped.
                        If ClosestPointInEllipse IsNot Nothing Then
                            Dim Dist As Double = ClosestPointInEllipse.DistanceTo(ClosestPointOnLine, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                            ' Only the first segment of the first line seeds the result. LineIndex
                            ' counts lines so that the seed is set once.
                            If I = 0 And LineIndex = 0 Then
                                ShortestDistance = Dist
                                GetClosestPointToEllipse = ClosestPointOnLine
                            End If
                            If Dist < ShortestDistance Then
                                ShortestDistance = Dist
                                GetClosestPointToEllipse = ClosestPointOnLine
                            End If
                        End If
                    Next
                    LineIndex += 1
                Next
            End If
        End Function

        ''' <summary>
        ''' Gets the closest point on the current MultiLine from the current MultiLine to a LineShape.
        ''' </summary>
        ''' <param name="ShapesUnit">LineShape units.</param>
        ''' <param name="LineShape">LineShape.</param>
        ''' <returns>Closest PointShape from the current MultiLine.</returns>
        ''' <remarks></remarks>
        Private Function GetClosestPointToLineShape(ByVal ShapesUnit As MapLengthUnits, ByVal LineShape As LineShape) As PointShape
            ' Nothing is returned when the two shapes intersect, as there is no single closest
            ' point.
            If Me.Intersects(LineShape) Then
                Return Nothing
            Else
                Dim ShortestDistance As Double = 0
                Dim ClosestPoint As PointShape
                ' Seeded with the distance between the first vertices, so both shapes need a first
                ' point. Distances are compared in metres.
                ShortestDistance = Me.Lines(0).Points(0).DistanceTo(LineShape.Points(0), ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                ClosestPoint = Me.Lines(0).Points(0)
                Dim LineShape1 As LineShape
                Dim P1 As PointShape
                Dim P2 As PointShape
                ' First pass: each vertex of LineShape is projected onto each segment of this
                ' MultiLine, and the projected point is the candidate.
                For Each LineShape1 In Me.Lines
                    Dim I As Integer
                    For I = 0 To LineShape1.Points.Count - 2
                        P1 = LineShape1.Points(I)
                        P2 = LineShape1.Points(I + 1)
                        Dim J As Integer
                        For J = 0 To LineShape.Points.Count - 1
                            Dim P3 As PointShape = LineShape.Points(J)
                            Dim CP As PointShape
                            If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                                CP = MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment(P1, P2, P3)
                            Else
                                CP = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(P1, P2, P3)
                            End If
                            Dim Dist As Double
                            Dist = P3.DistanceTo(CP, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                            If Dist < ShortestDistance Then
                                ShortestDistance = Dist
                                ClosestPoint = CP
                            End If
                        Next
                    Next
                Next
                Dim PointShape1 As PointShape
                Dim LineShape2 As LineShape
                ' Second pass: each vertex of this MultiLine is projected onto each segment of
                ' LineShape. Here the vertex itself is the candidate, since it lies on this
                ' MultiLine.
                For Each LineShape2 In Me.Lines
                    Dim I As Integer
                    For Each PointShape1 In LineShape2.Points
                        For I = 0 To LineShape.Points.Count - 2
                            Dim P3 As PointShape = LineShape.Points(I)
                            Dim P4 As PointShape = LineShape.Points(I + 1)
                            Dim CP As PointShape
                            If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                                CP = MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment(P3, P4, PointShape1)
                            Else
                                CP = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(P3, P4, PointShape1)
                            End If
                            Dim Dist As Double
                            Dist = PointShape1.DistanceTo(CP, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                            If Dist < ShortestDistance Then
                                ShortestDistance = Dist
                                ClosestPoint = PointShape1
                            End If
                        Next
                    Next
                Next
                Return ClosestPoint
            End If
        End Function

        ''' <summary>
        ''' Gets the closest point on the current MultiLine from the current MultiLine to a MultiLine.
        ''' </summary>
        ''' <param name="ShapesUnit">MultiLine units.</param>
        ''' <param name="MultiLine">MultiLine.</param>
        ''' <returns>Closest PointShape from the current MultiLine.</returns>
        ''' <remarks></remarks>
        Private Function GetClosestPointToMultiLine(ByVal ShapesUnit As MapLengthUnits, ByVal MultiLine As MultiLine) As PointShape
            ' Each line of the other MultiLine is tried through the LineShape search, and the
            ' point from the nearest line is kept. A line that intersects this one gives Nothing
            ' as its point. The other MultiLine needs at least one line.
            Dim ShortestDistance As Double
            Dim ClosestPoint As PointShape
            ShortestDistance = Me.DistanceTo(MultiLine.Lines(0), ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
            ClosestPoint = Me.GetClosestPointTo(ShapesUnit, MultiLine.Lines(0))
            Dim LineShape1 As LineShape
            For Each LineShape1 In MultiLine.Lines
                Dim Dist As Double
                Dist = Me.DistanceTo(LineShape1, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                Dim CP As PointShape
                CP = Me.GetClosestPointTo(ShapesUnit, LineShape1)
                If Dist < ShortestDistance Then
                    ShortestDistance = Dist
                    ClosestPoint = CP
                End If
            Next
            Return ClosestPoint
        End Function

        ''' <summary>
        ''' Gets the closest point on the current MultiLine from the current MultiLine to a MultiPoint.
        ''' </summary>
        ''' <param name="ShapesUnit">PointShape unit.</param>
        ''' <param name="MultiPoint">MultiPoint.</param>
        ''' <returns>Closest PointShape from the current MultiLine.</returns>
        ''' <remarks></remarks>
        Private Function GetClosestPointToMultiPoint(ByVal ShapesUnit As MapLengthUnits, ByVal MultiPoint As MultiPoint) As PointShape
            ' Each member point is tried in turn, and the closest point for the nearest one is
            ' kept. The MultiPoint needs at least one point.
            Dim ShortestDistance As Double
            Dim ClosestPoint As PointShape
            ShortestDistance = Me.DistanceTo(MultiPoint.Points(0), ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
            ClosestPoint = Me.GetClosestPointTo(ShapesUnit, MultiPoint.Points(0))
            Dim PointShape1 As PointShape
            For Each PointShape1 In MultiPoint.Points
                Dim Dist As Double
                Dist = Me.DistanceTo(PointShape1, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                Dim CP As PointShape
                CP = Me.GetClosestPointTo(ShapesUnit, PointShape1)
                If Dist < ShortestDistance Then
                    ShortestDistance = Dist
                    ClosestPoint = CP
                End If
            Next
            Return ClosestPoint
        End Function

        ''' <summary>
        ''' Gets the distance to a BaseShape.
        ''' </summary>
        ''' <param name="BaseShape">BaseShape.</param>
        ''' <param name="ShapesUnit">MultiLine units.</param>
        ''' <param name="DisplayUnit">DisplayUnit to convert into.</param>
        ''' <param name="DistanceType">DistanceType.</param>
        ''' <returns>Distance to a BaseShape.</returns>
        ''' <remarks></remarks>
        Public Overrides Overloads ReadOnly Property DistanceTo(ByVal BaseShape As MapSuite.Geometry.BaseShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As MapSuite.Geometry.DistanceTypes) As Double
            Get
                ' Unlisted shape types return 0. Every branch except MultiLine hands the work to
                ' the other shape's DistanceTo with this MultiLine as the argument, so the result
                ' follows that class's rules.
                If TypeOf (BaseShape) Is Polygon Then
                    Return DistanceToPolygon(CType(BaseShape, Polygon), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf (BaseShape) Is Ellipse Then
                    Return DistanceToEllipse(CType(BaseShape, Ellipse), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf (BaseShape) Is StraightRectangle Then
                    Return DistanceToStraightRectangle(CType(BaseShape, StraightRectangle), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf (BaseShape) Is LineShape Then
                    Return DistanceToLineShape(CType(BaseShape, LineShape), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf (BaseShape) Is MultiLine Then
                    Return DistanceToMultiLine(CType(BaseShape, MultiLine), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf (BaseShape) Is PointShape Then
                    Return DistanceToPointShape(CType(BaseShape, PointShape), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf (BaseShape) Is MultiPoint Then
                    Return DistanceToMultiPoint(CType(BaseShape, MultiPoint), ShapesUnit, DisplayUnit, DistanceType)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets the distance to a PointShape. 
        ''' </summary>
        ''' <param name="PointShape">Point to get the distance to.</param>
        ''' <param name="ShapesUnit">PointShape units.</param>
        ''' <param name="DisplayUnit">DisplayUnit to convert into.</param>
        ''' <param name="DistanceType">DistanceType.</param>
        ''' <returns>Distance to a PointShape. </returns>
        ''' <remarks></remarks>
        Private Overloads ReadOnly Property DistanceToPointShape(ByVal PointShape As PointShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As MapSuite.Geometry.DistanceTypes) As Double
            Get
                Return PointShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' Gets the distance to a MultiPoint.
        ''' </summary>
        ''' <param name="MultiPoint">Multipoint to get the distance to.</param>
        ''' <param name="ShapesUnit">Multipoint units.</param>
        ''' <param name="DisplayUnit">DisplayUnit to convert into.</param>
        ''' <param name="DistanceType">DistanceType.</param>
        ''' <returns>Distance to a MultiPoint.</returns>
        ''' <remarks></remarks>
        Private Overloads ReadOnly Property DistanceToMultiPoint(ByVal MultiPoint As MultiPoint, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As MapSuite.Geometry.DistanceTypes) As Double
            Get
                Return MultiPoint.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' Gets the distance to a Polygon.
        ''' </summary>
        ''' <param name="Polygon">Polygon to get the distance to.</param>
        ''' <param name="ShapesUnit">Polygon units.</param>
        ''' <param name="DisplayUnit">DisplayUnit to convert into.</param>
        ''' <param name="DistanceType">DistanceType.</param>
        ''' <returns>Distance to a Polygon.</returns>
        ''' <remarks></remarks>
        Private Overloads ReadOnly Property DistanceToPolygon(ByVal Polygon As Polygon, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As MapSuite.Geometry.DistanceTypes) As Double
            Get
                Return Polygon.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' Gets the distance to a LineShape.
        ''' </summary>
        ''' <param name="LineShape">LineShape to get the distance to.</param>
        ''' <param name="ShapesUnit">LineShape units.</param>
        ''' <param name="DisplayUnit">DisplayUnit to convert into.</param>
        ''' <param name="DistanceType">DistanceType.</param>
        ''' <returns>Distance to a LineShape.</returns>
        ''' <remarks></remarks>
        Private Overloads ReadOnly Property DistanceToLineShape(ByVal LineShape As LineShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As MapSuite.Geometry.DistanceTypes) As Double
            Get
                Return LineShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' Gets the distance to an Ellipse.
        ''' </summary>
        ''' <param name="Ellipse">Ellipse to get the distance to.</param>
        ''' <param name="ShapesUnit">Ellipse units.</param>
        ''' <param name="DisplayUnit">DisplayUnit to convert into.</param>
        ''' <param name="DistanceType">DistanceType.</param>
        ''' <returns>Distance to an Ellipse.</returns>
        ''' <remarks></remarks>
        Private Overloads ReadOnly Property DistanceToEllipse(ByVal Ellipse As Ellipse, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As MapSuite.Geometry.DistanceTypes) As Double
            Get
                Return Ellipse.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' Gets the distance to a StraightRectangle.
        ''' </summary>
        ''' <param name="StraightRectangle">StraightRectangle to get the distance to.</param>
        ''' <param name="ShapesUnit">StraightRectangle units.</param>
        ''' <param name="DisplayUnit">DisplayUnit to convert into.</param>
        ''' <param name="DistanceType">DistanceType.</param>
        ''' <returns>Distance to a StraightRectangle.</returns>
        ''' <remarks></remarks>
        Private Overloads ReadOnly Property DistanceToStraightRectangle(ByVal StraightRectangle As StraightRectangle, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As MapSuite.Geometry.DistanceTypes) As Double
            Get
                ' The rectangle is measured as its polygon.
                Return StraightRectangle.ToPolygon.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' Gets the distance to a MultiLine.
        ''' </summary>
        ''' <param name="MultiLine">MultiLine to get the distance to.</param>
        ''' <param name="ShapesUnit">MultiLine units.</param>
        ''' <param name="DisplayUnit">DisplayUnit to convert into.</param>
        ''' <param name="DistanceType">DistanceType.</param>
        ''' <returns>Distance to a MultiLine.</returns>
        ''' <remarks></remarks>
        Private Overloads ReadOnly Property DistanceToMultiLine(ByVal MultiLine As MultiLine, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As MapSuite.Geometry.DistanceTypes) As Double
            Get
                Dim currentDistance As Double
                Dim totalDistance As Double
                ' Shortest takes the minimum and Longest the maximum of the distances from each
                ' line of the other MultiLine to this one. With no lines, or any other
                ' DistanceType, the result is 0.
                If MultiLine.Lines.Count > 0 Then
                    Select Case DistanceType
                        Case DistanceTypes.Shortest
                            totalDistance = MultiLine.Lines(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                            Dim LineShape1 As LineShape
                            For Each LineShape1 In MultiLine.Lines
                                currentDistance = LineShape1.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                                If currentDistance < totalDistance Then
                                    totalDistance = currentDistance
                                End If
                            Next
                        Case DistanceTypes.Longest
                            totalDistance = MultiLine.Lines(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                            Dim LineShape1 As LineShape
                            For Each LineShape1 In MultiLine.Lines
                                currentDistance = LineShape1.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                                If currentDistance > totalDistance Then
                                    totalDistance = currentDistance
                                End If
                            Next
                    End Select
                End If
                Return totalDistance
            End Get
        End Property

        ''' <summary>
        ''' Realigns a multiline in relationship to another point shape.
        ''' You would usually use this method to create a near-copy of
        ''' the feature at another location. 
        ''' </summary>
        ''' <param name="FromPointShape">Original (from) location.</param>
        ''' <param name="ToPointShape">New (to) location. This would be the center point.</param>
        ''' <param name="FromUnit">Unit for the FromPointShape parameter.</param>
        ''' <param name="ToUnit">Unit for the ToPointShape and ResultPolygon parameters.</param>
        ''' <remarks></remarks>
        Public Function Register(ByVal FromPointShape As PointShape, ByVal ToPointShape As PointShape, ByVal FromUnit As MapLengthUnits, ByVal ToUnit As MapLengthUnits) As MultiLine
            ' Builds a new MultiLine and leaves this one unchanged. The first vertex of each line
            ' is placed by its offset from FromPointShape, applied at ToPointShape. Every later
            ' vertex is placed by its offset from the previous source vertex, applied to the
            ' previous result vertex.
            Dim ResultMultiLine As New MultiLine
            Dim OX As Double = ToPointShape.X
            Dim OY As Double = ToPointShape.Y
            ' For decimal degrees, offsets are read as distances in FromUnit and turned into
            ' degree differences at ToPointShape.
            If ToUnit = MapLengthUnits.DecimalDegrees Then
                For Each LineShape1 As LineShape In Me.Lines
                    Dim CurrentResultLine As New LineShape
                    For I As Integer = 0 To LineShape1.Points.Count - 1
                        If I = 0 Then
                            Dim XDiff As Double = LineShape1.Points(I).X - FromPointShape.X
                            Dim YDiff As Double = LineShape1.Points(I).Y - FromPointShape.Y
                            Dim LngDiff As Double = DecimalDegrees.GetLongitudeDifferenceFromDistance(XDiff, FromUnit, ToPointShape.Y)
                            Dim LatDiff As Double = DecimalDegrees.GetLatitudeDifferenceFromDistance(YDiff, FromUnit, ToPointShape.X)
                            ' A NaN result, or a full 360 degrees of longitude, counts as no
                            ' change.
                            If Double.IsNaN(LngDiff) OrElse Math.Abs(LngDiff) = 360 Then LngDiff = 0
                            If Double.IsNaN(LatDiff) Then LatDiff = 0
                            ' The first point of the line shape (center) is added even if it is the same as the origin
                            Dim PointShape1 As New PointShape(OX + LngDiff, OY + LatDiff)
                            CurrentResultLine.Points.Add(PointShape1)
                        Else
                            Dim XDiff As Double = LineShape1.Points(I).X - LineShape1.Points(I - 1).X
                            Dim YDiff As Double = LineShape1.Points(I).Y - LineShape1.Points(I - 1).Y
                            Dim LngDiff As Double = DecimalDegrees.GetLongitudeDifferenceFromDistance(XDiff, FromUnit, ToPointShape.Y)
                            Dim LatDiff As Double = DecimalDegrees.GetLatitudeDifferenceFromDistance(YDiff, FromUnit, ToPointShape.X)
                            If Double.IsNaN(LngDiff) OrElse Math.Abs(LngDiff) = 360 Then LngDiff = 0
                            If Double.IsNaN(LatDiff) Then LatDiff = 0
                            ' A later vertex with zero offset from its predecessor, such as a
                            ' repeated vertex, is dropped, so the result can have fewer points
                            ' than the source.
                            If LngDiff <> 0 Or LatDiff <> 0 Then
                                ' Later points chain from the last point already added, so
                                ' rounding in each step carries into all following points.
                                Dim PointShape1 As New PointShape(CurrentResultLine.Points(CurrentResultLine.Points.Count - 1).X + LngDiff, CurrentResultLine.Points(CurrentResultLine.Points.Count - 1).Y + LatDiff)
                                CurrentResultLine.Points.Add(PointShape1)
                            End If
                        End If
                    Next
                    ResultMultiLine.Lines.Add(CurrentResultLine)
                Next
            Else
                ' In other units the offsets are converted from FromUnit to ToUnit and no points
                ' are dropped. Example with no unit change: FromPointShape (100,200), ToPointShape
                ' (10,20) and a line (101,202), (104,206) give (11,22), (14,26).
                For Each LineShape1 As LineShape In Me.Lines
                    Dim CurrentResultLine As New LineShape
                    For I As Integer = 0 To LineShape1.Points.Count - 1
                        If I = 0 Then
                            Dim XDiff As Double = Conversion.ConvertMeasureUnits(LineShape1.Points(I).X - FromPointShape.X, FromUnit, ToUnit)
                            Dim YDiff As Double = Conversion.ConvertMeasureUnits(LineShape1.Points(I).Y - FromPointShape.Y, FromUnit, ToUnit)
                            Dim PointShape1 As New PointShape(OX + XDiff, OY + YDiff)
                            CurrentResultLine.Points.Add(PointShape1)
                        Else
                            Dim XDiff As Double = Conversion.ConvertMeasureUnits(LineShape1.Points(I).X - LineShape1.Points(I - 1).X, FromUnit, ToUnit)
                            Dim YDiff As Double = Conversion.ConvertMeasureUnits(LineShape1.Points(I).Y - LineShape1.Points(I - 1).Y, FromUnit, ToUnit)
                            Dim PointShape1 As New PointShape(CurrentResultLine.Points(CurrentResultLine.Points.Count - 1).X + XDiff, CurrentResultLine.Points(CurrentResultLine.Points.Count - 1).Y + YDiff)
                            CurrentResultLine.Points.Add(PointShape1)
                        End If
                    Next
                    ResultMultiLine.Lines.Add(CurrentResultLine)
                Next
            End If
            Return ResultMultiLine
        End Function

        ''' <summary>
        ''' Gets the Crossing MultiPoint with a BaseAreaShape.
        ''' </summary>
        ''' <param name="AreaShape">AreaShape.</param>
        ''' <returns>Crossing MultiPoint.</returns>
        ''' <remarks></remarks>
        Public Overrides Overloads Function GetCrossings(ByVal AreaShape As MapSuite.Geometry.BaseAreaShape) As MultiPoint
            ' Other area types match no branch and return Nothing.
            If TypeOf (AreaShape) Is Polygon Then
                Return GetCrossingsPolygon(CType(AreaShape, Polygon))
            ElseIf TypeOf (AreaShape) Is Ellipse Then
                Return GetCrossingsEllipse(CType(AreaShape, Ellipse))
            ElseIf TypeOf (AreaShape) Is StraightRectangle Then
                Return GetCrossingsStraightRectangle(CType(AreaShape, StraightRectangle))
            End If
        End Function

        ''' <summary>
        ''' Gets the Crossings Multipoint with another BaseLineShape.
        ''' </summary>
        ''' <param name="BaseLineShape">Base line.</param>
        ''' <returns>Crossing MultiPoint.</returns>
        ''' <remarks></remarks>
        Public Overrides Overloads Function GetCrossings(ByVal BaseLineShape As MapSuite.Geometry.BaseLineShape) As MultiPoint
            ' Other line types match no branch and return Nothing.
            If TypeOf (BaseLineShape) Is LineShape Then
                Return GetCrossingsLineShape(CType(BaseLineShape, LineShape))
            ElseIf TypeOf (BaseLineShape) Is MultiLine Then
                Return GetCrossingsMultiLine(CType(BaseLineShape, MultiLine))
            End If
        End Function

        ''' <summary>
        ''' Gets the Crossings Multipoint with a LineShape.
        ''' </summary>
        ''' <param name="LineShape">LineShape</param>
        ''' <returns>Crossing Multipoint.</returns>
        ''' <remarks></remarks>
        Private Function GetCrossingsLineShape(ByVal LineShape As LineShape) As MultiPoint
            ' Crossings with a single LineShape are computed by that LineShape.
            Return LineShape.GetCrossings(Me)
        End Function

        ''' <summary>
        ''' Gets the Crossing Multipoint with a MultiLine.
        ''' </summary>
        ''' <param name="MultiLine">MultiLine.</param>
        ''' <returns>Crossing Multipoint.</returns>
        ''' <remarks></remarks>
        Private Function GetCrossingsMultiLine(ByVal MultiLine As MultiLine) As MultiPoint
            ' Every segment of this MultiLine is tested against every segment of the other.
            ' Crossings are collected in that order and are not de-duplicated.
            Dim Points As New Points
            Dim MultiPoint As New MultiPoint
            For Each LineShape1 As LineShape In Me.Lines
                For I As Integer = 0 To LineShape1.Points.Count - 2
                    For Each LineShape2 As LineShape In MultiLine.Lines
                        For J As Integer = 0 To LineShape2.Points.Count - 2
                            Dim PointShape As PointShape = Nothing
                            PointShape = MapGeometry.GetPointShapeFromLineSegmentIntersection(LineShape1.Points(I), LineShape1.Points(I + 1), LineShape2.Points(J), LineShape2.Points(J + 1))
                            If PointShape IsNot Nothing Then
                                Points.Add(PointShape)
                            End If
                        Next
                    Next
                Next
            Next
            MultiPoint.Points = Points
            Return MultiPoint
        End Function

        ''' <summary>
        ''' Gets the Crossings MultiPoint with a Polygon.
        ''' </summary>
        ''' <param name="Polygon">Polygon.</param>
        ''' <returns>Crossings MultiPoint.</returns>
        ''' <remarks></remarks>
        Private Function GetCrossingsPolygon(ByVal Polygon As Polygon) As MultiPoint
            Dim MultiPoint As New MultiPoint
            ' With no lines or no parts, an empty MultiPoint is returned, not Nothing.
            If Me.Lines.Count > 0 And Polygon.Parts.Count > 0 Then
                For Each LineShape2 As LineShape In Me.Lines
                    For I As Integer = 0 To LineShape2.Points.Count - 2
                        For Each PointShape2 As MultiPoint In Polygon.Parts
                            ' J runs over every vertex of the ring. At the last vertex the edge
                            ' closes back to vertex 0, so each ring is treated as closed. If a
                            ' ring already repeats its first vertex, that closing edge has zero
                            ' length.
                            For J As Integer = 0 To PointShape2.Points.Count - 1
                                Dim PointShape As PointShape = Nothing
                                If J < PointShape2.Points.Count - 1 Then
                                    PointShape = MapGeometry.GetPointShapeFromLineSegmentIntersection(LineShape2.Points(I), LineShape2.Points(I + 1), PointShape2.Points(J), PointShape2.Points(J + 1))
                                Else
                                    PointShape = MapGeometry.GetPointShapeFromLineSegmentIntersection(LineShape2.Points(I), LineShape2.Points(I + 1), PointShape2.Points(J), PointShape2.Points(0))
                                End If
                                If PointShape IsNot Nothing Then
                                    MultiPoint.Points.Add(PointShape)
                                End If
                            Next
                        Next
                    Next
                Next
            End If
            Return MultiPoint
        End Function

        ''' <summary>
        ''' Gets the Crossings Multipoint with an Ellipse.
        ''' </summary>
        ''' <param name="Ellipse">Ellipse.</param>
        ''' <returns>Crossing Multipoint.</returns>
        ''' <remarks></remarks>
        Private Function GetCrossingsEllipse(ByVal Ellipse As Ellipse) As MultiPoint
            Dim MultiPoint As New MultiPoint
            Dim MultiPoint2 As MultiPoint
            For Each LineShape2 As LineShape In Me.Lines
                For I As Integer = 0 To LineShape2.Points.Count - 2
                    ' A segment can meet the ellipse in more than one point. All of them are kept,
                    ' in segment order.
                    MultiPoint2 = MapGeometry.GetMultiPointFromLineSegmentEllipseIntersection(Ellipse, LineShape2.Points(I), LineShape2.Points(I + 1))
                    For Each PointShape2 As PointShape In MultiPoint2.Points
                        MultiPoint.Points.Add(PointShape2)
                    Next
                Next
            Next
            Return MultiPoint
        End Function

        ''' <summary>
        ''' Gets the Crossings Multipoint with a StraightRectangle.
        ''' </summary>
        ''' <param name="StraightRectangle">StraightRectangle.</param>
        ''' <returns>Crossing Multipoint.</returns>
        ''' <remarks></remarks>
        Private Function GetCrossingsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As MultiPoint
            Return GetCrossingsPolygon(StraightRectangle.ToPolygon)
        End Function

        ''' <summary>
        ''' Gets whether the MultiLine is Self Intersecting.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property SelfIntersecting() As Boolean
            Get
                Dim SelfIntersects As Boolean
                ' First pass: each pair of distinct lines is tested once, since J starts at I + 1.
                ' Exit For leaves only the inner loop, so the flag is checked again to leave the
                ' outer one.
                For I As Integer = 0 To Me.Lines.Count - 2
                    Dim mLine As LineShape = Me.Lines(I)
                    For J As Integer = I + 1 To Me.Lines.Count - 1
                        If mLine.Intersects(Me.Lines(J)) Then
                            SelfIntersects = True
                            Exit For
                        End If
                    Next
                    If SelfIntersects Then
                        Exit For
                    End If
                Next
                'Else we need to conduct a more granular analysis, whereby we need to look
                'at all the line segments for each single line.  This will check to make 
                'sure two lines don't completely overlap.
                If Not SelfIntersects Then
                    Dim L As LineShape
                    Dim I As Integer
                    Dim p1, p2, p3, p4 As PointShape
                    For Each L In Me.Lines
                        For I = 0 To L.Points.Count - 2
                            p1 = L.Points(I)
                            p2 = L.Points(I + 1)
                            For J As Integer = 0 To L.Points.Count - 2
                                p3 = L.Points(J)
                                p4 = L.Points(J + 1)
                                'we need to stop if they intersect in general, or if two lines completely overlap
                                If MapGeometry.DoesLineSegmentCompletelyIntersectLineSegment(p1, p2, p3, p4) Then
                                    SelfIntersects = True
                                    Exit For
                                End If
                            Next
                            'only indicate up now if they were violated
                            If SelfIntersects Then
                                Exit For
                            End If
                        Next
                        'only indicate up now if they were violated
                        If SelfIntersects Then
                            Exit For
                        End If
                    Next
                End If
                Return SelfIntersects
            End Get
        End Property

        ''' <summary>
        ''' Determines if the current MultiLine intersects with the BaseAreaShape.
        ''' </summary>
        ''' <param name="BaseAreaShape">BaseArea to check the intersection.</param>
        ''' <returns>Whether the current MultiLine intersects with the BaseAreaShape.</returns>
        ''' <remarks></remarks>
        Public Overrides Overloads Function Intersects(ByVal BaseAreaShape As MapSuite.Geometry.BaseAreaShape) As Boolean
            ' Other area types match no branch and return False.
            If TypeOf (BaseAreaShape) Is Polygon Then
                Return IntersectsPolygon(CType(BaseAreaShape, Polygon))
            ElseIf TypeOf (BaseAreaShape) Is Ellipse Then
                Return IntersectsEllipse(CType(BaseAreaShape, Ellipse))
            ElseIf TypeOf (BaseAreaShape) Is StraightRectangle Then
                Return IntersectsStraightRectangle(CType(BaseAreaShape, StraightRectangle))
            End If
        End Function

        ''' <summary>
        ''' Determines if the current MultiLine intersects with the BaseLineShape.
        ''' </summary>
        ''' <param name="BaseLineShape">BaseLine to check the intersection.</param>
        ''' <returns>Whether the current MultiLine intersects with the BaseLineShape.</returns>
        ''' <remarks></remarks>
        Public Overrides Overloads Function Intersects(ByVal BaseLineShape As MapSuite.Geometry.BaseLineShape) As Boolean
            ' Other line types match no branch and return False.
            If TypeOf (BaseLineShape) Is LineShape Then
                Return IntersectsLineShape(CType(BaseLineShape, LineShape))
            ElseIf TypeOf (BaseLineShape) Is MultiLine Then
                Return IntersectsMultiLine(CType(BaseLineShape, MultiLine))
            End If
        End Function

        ''' <summary>
        ''' Determines if the current MultiLine intersects with the LineShape.
        ''' </summary>
        ''' <param name="LineShape">LineShape to check the intersection.</param>
        ''' <returns>Whether the current MultiLine intersects with the LineShape.</returns>
        ''' <remarks></remarks>
        Private Function IntersectsLineShape(ByVal LineShape As LineShape) As Boolean
            ' True as soon as any line of this MultiLine intersects LineShape. An empty MultiLine
            ' returns False.
            For Each Line As LineShape In Me.Lines
                If Line.Intersects(LineShape) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Determines if the current MultiLine intersects with the MutliLine.
        ''' </summary>
        ''' <param name="MultiLine">MutliLine to check the intersection.</param>
        ''' <returns>Whether the current MultiLine intersects with the MutliLine.</returns>
        ''' <remarks></remarks>
        Private Function IntersectsMultiLine(ByVal MultiLine As MultiLine) As Boolean
            ' Each line of the other MultiLine is tested against this whole MultiLine. An empty
            ' one gives False.
            For Each Line As LineShape In MultiLine.Lines
                If Line.Intersects(Me) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Determines if the current MultiLine intersects with the Polygon.
        ''' </summary>
        ''' <param name="Polygon">Polygon to check the intersection.</param>
        ''' <returns>Whether the current MultiLine intersects with the Polygon.</returns>
        ''' <remarks></remarks>
        Private Function IntersectsPolygon(ByVal Polygon As Polygon) As Boolean
            Return Polygon.Intersects(Me)
        End Function

        ''' <summary>
        ''' Determines if the current MultiLine intersects with the Ellipse.
        ''' </summary>
        ''' <param name="Ellipse">Ellipse to check the intersection.</param>
        ''' <returns>Whether the current MultiLine intersects with the Ellipse.</returns>
        ''' <remarks></remarks>
        Private Function IntersectsEllipse(ByVal Ellipse As Ellipse) As Boolean
            Return Ellipse.Intersects(Me)
        End Function

        ''' <summary>
        ''' Determines if the current MultiLine intersects with the StraightRectangle.
        ''' </summary>
        ''' <param name="StraightRectangle">StraightRectangle to check the intersection.</param>
        ''' <returns>Whether the current MultiLine intersects with the StraightRectangle.</returns>
        ''' <remarks></remarks>
        Private Function IntersectsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As Boolean
            Return StraightRectangle.ToPolygon.Intersects(Me)
        End Function

        ''' <summary>
        ''' Translates the BaseShape based on XOffsetDistance and YOffsetDistance.
        ''' </summary>
        ''' <param name="XOffsetDistance">Distance to translate in the X.</param>
        ''' <param name="YOffsetDistance">Distance to translate in the Y.</param>
        ''' <param name="ShapeUnit">Unit of the MultiLine.</param>
        ''' <param name="DistanceUnit">DistanceUnit to translate with.</param>
        ''' <remarks></remarks>
        Public Overrides Overloads Sub Translate(ByVal XOffsetDistance As Double, ByVal YOffsetDistance As Double, ByVal ShapeUnit As Geometry.MapLengthUnits, ByVal DistanceUnit As Geometry.MapLengthUnits)
            ' Each line is translated in place with the same offsets and units.
            For Each Line As LineShape In mLines
                Line.Translate(XOffsetDistance, YOffsetDistance, ShapeUnit, DistanceUnit)
            Next
        End Sub

        ''' <summary>
        ''' Translate the BaseShape based on the Distance and Degree given.
        ''' </summary>
        ''' <param name="Distance">How far to translate.</param>
        ''' <param name="ShapeUnit">Unit of the MultiLine.</param>
        ''' <param name="DistanceUnit">DistanceUnit to translate with.</param>
        ''' <param name="Degree">Degree to translate.</param>
        ''' <remarks></remarks>
        Public Overrides Overloads Sub Translate(ByVal Distance As Double, ByVal ShapeUnit As Geometry.MapLengthUnits, ByVal DistanceUnit As Geometry.MapLengthUnits, ByVal Degree As Double)
            For Each Line As LineShape In mLines
                Line.Translate(Distance, ShapeUnit, DistanceUnit, Degree)
            Next
        End Sub

        ''' <summary>
        ''' Rotate the BaseShape using the pivotPointShape, with the degreeAngle given.
        ''' </summary>
        ''' <param name="PivotPointShape">Pivoting point</param>
        ''' <param name="DegreeAngle">Degree to rotate.</param>
        ''' <remarks></remarks>
        Public Overrides Sub Rotate(ByVal PivotPointShape As PointShape, ByVal DegreeAngle As Single)
            ' DegreeAngle is converted once, and every vertex of every line is turned about the
            ' same pivot.
            Dim Radian As Double = Conversion.DegreesToRadians(DegreeAngle)
            For Each Line As LineShape In Me.Lines
                For Each Point As PointShape In Line.Points
                    Dim mDistance As Double = MapGeometry.GetDistanceBetweenTwoPointShapes(Point, PivotPointShape)

                    ' A point on the pivot stays where it is. Skipping it also avoids dividing
                    ' zero by zero in the slope.
                    If mDistance <> 0 Then

                        Dim PrimitiveSlope As Double = (Point.Y - PivotPointShape.Y) / (Point.X - PivotPointShape.X)
                        Dim sAngle As Double = Math.Atan(PrimitiveSlope)
                        ' Math.Atan only returns angles between -90 and 90 degrees, so points left
                        ' of the pivot get 180 degrees added. Example: a point one unit left of
                        ' and one unit above the pivot has slope -1. Atan gives -45 degrees, and
                        ' the corrected angle is 135 degrees.
                        If (sAngle < 0 Or Point.Y <= PivotPointShape.Y) AndAlso Point.X < PivotPointShape.X Then
                            sAngle = Math.PI + sAngle
                        End If

                        ' The new position keeps the distance to the pivot and adds the rotation
                        ' to the angle, so a positive DegreeAngle turns counterclockwise when Y
                        ' grows upward. Points are changed in place.
                        Dim xAppend As Double = (mDistance * Math.Cos(Radian + sAngle)) + PivotPointShape.X
                        Dim yAppend As Double = (mDistance * Math.Sin(Radian + sAngle)) + PivotPointShape.Y
                        Point.X = xAppend
                        Point.Y = yAppend
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Scale up the BaseShape to the percentage desired from its center.
        ''' </summary>
        ''' <param name="Percentage">Percentage desired.</param>
        ''' <remarks></remarks>
        Public Overrides Sub ScaleUp(ByVal Percentage As Single)
            ' 20 percent gives a factor of 1.2.
            Dim Multiplicator As Single = 1 + (Percentage / 100)
            Scale(Multiplicator)
        End Sub

        ''' <summary>
        ''' Scale down the BaseShape to the percentage desired from its center.
        ''' </summary>
        ''' <param name="Percentage">Percentage desired.</param>
        ''' <remarks></remarks>
        Public Overrides Sub ScaleDown(ByVal Percentage As Single)
            ' 20 percent gives a factor of 0.8. 100 collapses every point onto the center, and
            ' more than 100 mirrors the shape through it.
            Dim Multiplicator As Single = 1 - (Percentage / 100)
            Scale(Multiplicator)
        End Sub

        ''' <summary>
        ''' Scale the Basehape using a multiplicator.
        ''' </summary>
        ''' <param name="Multiplicator">Multiplicator to scale with.</param>
        ''' <remarks></remarks>
        Private Sub Scale(ByVal Multiplicator As Single)
            ' The center is the mean of all vertices across all lines, not the envelope center, so
            ' a line with many vertices pulls it toward itself. Example: points (0,0), (2,0) and
            ' (4,6) give a center of (2,2). A factor of 1.5 then moves (4,6) to (5,8).
            Dim CenterXPoint As Double
            Dim CenterYPoint As Double
            Dim J As Integer
            Dim Total As Integer
            Dim LineShape1 As LineShape
            For Each LineShape1 In Me.Lines
                Dim Count As Integer = LineShape1.Points.Count
                Total += Count
                For J = 0 To Count - 1
                    CenterXPoint += LineShape1.Points(J).X
                    CenterYPoint += LineShape1.Points(J).Y
                Next
            Next
            ' With no points Total is zero and the center becomes NaN, but there is then nothing
            ' to move.
            CenterXPoint = CenterXPoint / Total
            CenterYPoint = CenterYPoint / Total
            Dim PointShape1 As PointShape
            Dim X1 As Double
            Dim Y1 As Double
            For Each LineShape2 As LineShape In Me.Lines
                For Each PointShape1 In LineShape2.Points
                    ' Each point moves away from or toward the center by the factor. Multiplicator
                    ' is a Single, so the factor carries only Single precision.
                    X1 = (PointShape1.X - CenterXPoint) * Multiplicator + CenterXPoint
                    Y1 = (PointShape1.Y - CenterYPoint) * Multiplicator + CenterYPoint
                    PointShape1.X = X1
                    PointShape1.Y = Y1
                Next
            Next
        End Sub

        ''' <summary>
        ''' Convert this MultiLine into a MultiLineF
        ''' </summary>
        ''' <param name="CurrentExtent">Extent to aid conversion to MultiLineF</param>
        ''' <param name="MapWidth">Width of the current view's rectangle.</param>
        ''' <param name="MapHeight">Height of the current view's rectangle.</param>
        ''' <returns>MultiLineF instance.</returns>
        ''' <remarks></remarks>
        Public Function ToMultiLineF(ByVal CurrentExtent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer) As MultiLineF
            Dim I As Integer
            Dim ResultMultiLineF As MultiLineF
            For Each Line1 As LineShape In Me.Lines
                ' Parts and each part's Points grow by one slot per item with ReDim Preserve,
                ' giving one part per line and one screen point per vertex in the same order. With
                ' no lines, Parts is never dimensioned.
                ReDim Preserve ResultMultiLineF.Parts(I)
                Dim PartMultiPointF As New MultiPointF
                Dim J As Integer = 0
                For Each PointShape1 As PointShape In Line1.Points
                    ReDim Preserve PartMultiPointF.Points(J)
                    ' Each point is mapped through CurrentExtent onto a MapWidth by MapHeight
                    ' canvas.
                    PartMultiPointF.Points(J) = MapGeometry.ToCanvasCoordinates(CurrentExtent, MapWidth, MapHeight, PointShape1.X, PointShape1.Y)
                    J += 1
                Next
                ResultMultiLineF.Parts(I) = PartMultiPointF
                I += 1
            Next
            Return ResultMultiLineF
        End Function

        ''' <summary>
        ''' Gets a PointShape on a LineShape using the FromVertex given, a specific distance and unit.
        ''' </summary>
        ''' <param name="FromVertex">FromVertex enumerator that indicates the First or Last vertex as starting point.</param>
        ''' <param name="Distance">Specific distance to search for.</param>
        ''' <param name="ShapesUnit">LineShape units.</param>
        ''' <param name="DistanceUnit">DistanceUnit that will be used to convert to the correct LineShape unit value.</param>
        ''' <returns>PointShape if one was found, otherwise Nothing.</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetPointOnLine(ByVal FromVertex As MapSuite.Geometry.FromVertex, ByVal Distance As Double, ByVal ShapesUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits) As MapSuite.Geometry.PointShape
            If Distance = 0 Then
                If FromVertex = MapSuite.Geometry.FromVertex.First Then
                    Return New PointShape(Me.Lines(0).Points(0).X, Me.Lines(0).Points(0).Y)
                Else
                    Dim SegmentCount As Integer = Me.Lines.Count
                    Dim ItemCount As Integer = Me.Lines(SegmentCount - 1).Points.Count
                    Return New PointShape(Me.Lines(SegmentCount - 1).Points(ItemCount - 1).X, Me.Lines(SegmentCount - 1).Points(ItemCount - 1).Y)
                End If
            End If

            ' Length uses the same unit pair as Distance, so the two can be compared directly.
            Dim MultiLineDistance As Double = Me.Length(ShapesUnit, DistanceUnit)

            ' The equality test is exact. A Distance equal to the total returns a copy of the
            ' opposite end, and any larger Distance returns Nothing.
            If Distance = MultiLineDistance Then
                If FromVertex = MapSuite.Geometry.FromVertex.First Then
                    Dim SegmentCount As Integer = Me.Lines.Count
                    Dim ItemCount As Integer = Me.Lines(SegmentCount - 1).Points.Count
                    Return New PointShape(Me.Lines(SegmentCount - 1).Points(ItemCount - 1).X, Me.Lines(SegmentCount - 1).Points(ItemCount - 1).Y)
                Else
                    Return New PointShape(Me.Lines(0).Points(0).X, Me.Lines(0).Points(0).Y)
                End If
            ElseIf Distance > MultiLineDistance Then
                Return Nothing
            End If

            Dim Startpos As Double = 0

            Dim HelpML As MultiLine
            Dim HelpVert As MapSuite.Geometry.FromVertex

            If FromVertex = MapSuite.Geometry.FromVertex.First Then
                HelpML = Me
                HelpVert = MapSuite.Geometry.FromVertex.First
            Else
                'create a temporary multiline, which is inverted to the current one
                HelpML = New MultiLine
                For F As Integer = Me.Lines.Count - 1 To 0 Step -1
                    HelpML.Lines.Add(Me.Lines(F))
                Next
                ' The lines are in reverse order but their points are not reversed, so each line
                ' is measured from its own Last vertex; together this walks the MultiLine
                ' backwards from its final point.
                HelpVert = MapSuite.Geometry.FromVertex.Last
            End If

            ' Startpos is the cumulative length up to the end of the current line. The first line
            ' whose cumulative end reaches Distance holds the point, and the distance inside it is
            ' Distance minus the length of the lines before it. Example: lines of 3 and 5,
            ' Distance 6 from First: 6 is past 3 but within 8, so the point lies 3 into the second
            ' line.
            For Each currentLine As LineShape In HelpML.Lines
                Dim RunningDistance As Double = currentLine.Length(ShapesUnit, DistanceUnit)
                Startpos += RunningDistance
                If Distance <= Startpos Then
                    Dim InnerBreakDistance As Double = Startpos - RunningDistance
                    Dim NewDistance As Double = Distance - InnerBreakDistance
                    Return currentLine.GetPointOnLine(HelpVert, NewDistance, ShapesUnit, DistanceUnit)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Gets a PointShape on a LineShape using the FromVertex given and a specific percentage.
        ''' </summary>
        ''' <param name="FromVertex">FromVertex enumerator that indicates the First or Last vertex as starting point.</param>
        ''' <param name="Percentage">Specific percentage to search for.</param>
        ''' <returns>PointShape if one was found, otherwise Nothing.</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetPointOnLine(ByVal FromVertex As MapSuite.Geometry.FromVertex, ByVal Percentage As Double) As MapSuite.Geometry.PointShape
            ' Lines(SegmentCount - 1) is read before the percentage is tested, so every call needs
            ' at least one line. ItemCount counts the points of the final line.
            Dim SegmentCount As Integer = Me.Lines.Count
            Dim ItemCount As Integer = Me.Lines(SegmentCount - 1).Points.Count
            If Percentage = 0 Then
                If FromVertex = MapSuite.Geometry.FromVertex.First Then
                    Return New PointShape(Me.Lines(0).Points(0).X, Me.Lines(0).Points(0).Y)
                Else
                    Return New PointShape(Me.Lines(SegmentCount - 1).Points(ItemCount - 1).X, Me.Lines(SegmentCount - 1).Points(ItemCount - 1).Y)
                End If
            ElseIf Percentage = 100 Then
                If FromVertex = MapSuite.Geometry.FromVertex.First Then
                    Return New PointShape(Me.Lines(SegmentCount - 1).Points(ItemCount - 1).X, Me.Lines(SegmentCount - 1).Points(ItemCount - 1).Y)
                Else
                    Return New PointShape(Me.Lines(0).Points(0).X, Me.Lines(0).Points(0).Y)
                End If
            ElseIf Percentage > 0 And Percentage < 100 Then
                Dim totalLength As Double = Me.Length(MapLengthUnits.metres, MapLengthUnits.metres)
                Dim distance As Double = (Percentage / 100) * totalLength
                Return GetPointOnLine(FromVertex, distance, MapLengthUnits.metres, MapLengthUnits.metres)
            End If
        End Function

        ''' <summary>
        ''' Gets a BaseShape that is part of a LineShape using the FromVertex given, a specific starting
        ''' distance and a specific unit.
        ''' </summary>
        ''' <param name="FromVertex">FromVertex enumerator that indicates the First or Last vertex as starting point.</param>
        ''' <param name="StartingDistance">Starting distance.</param>
        ''' <param name="ShapeUnit">Unit of the BaseShape.</param>
        ''' <param name="DistanceUnit">DistanceUnit that will be used to convert to the correct BaseShape unit value.</param>
        ''' <returns>BaseShape if we found one. Returns Nothing if not found.</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetLineOnLine(ByVal FromVertex As MapSuite.Geometry.FromVertex, ByVal StartingDistance As Double, ByVal ShapeUnit As Geometry.MapLengthUnits, ByVal DistanceUnit As Geometry.MapLengthUnits) As Geometry.BaseLineShape
            ' Twice the total length puts the end beyond every line's cumulative end, so the
            ' result runs from StartingDistance to the far end. Example: total 10 and start 4 give
            ' an end of 24.
            Dim Length As Double = Me.Length(ShapeUnit, DistanceUnit) * 2
            Return GetLineOnLine(FromVertex, StartingDistance, Length, ShapeUnit, DistanceUnit)
        End Function

        ''' <summary>
        ''' Gets a BaseShape that is part of a LineShape using the FromVertex given, a specific starting
        ''' distance and a specific unit.
        ''' </summary>
        ''' <param name="FromVertex">FromVertex enumerator that indicates the First or Last vertex as starting point.</param>
        ''' <param name="StartingDistance">Starting distance.</param>
        ''' <param name="Length">Length of the resulting BaseShape.</param>
        ''' <param name="ShapeUnit">Unit of the BaseShape.</param>
        ''' <param name="DistanceUnit">DistanceUnit that will be used to convert to the correct BaseShape unit value.</param>
        ''' <returns>BaseShape if we found one. Returns Nothing if not found.</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetLineOnLine(ByVal FromVertex As MapSuite.Geometry.FromVertex, ByVal StartingDistance As Double, ByVal Length As Double, ByVal ShapeUnit As Geometry.MapLengthUnits, ByVal DistanceUnit As Geometry.MapLengthUnits) As Geometry.BaseLineShape
            'Determine the total running length
            Dim CumulStartDist As Double
            ' Both distances are measured along the whole MultiLine in DistanceUnit.
            Dim EndingDistance As Double = StartingDistance + Length
            Dim Ml As New MultiLine

            If FromVertex = MapSuite.Geometry.FromVertex.First Then
                For I As Integer = 0 To Me.Lines.Count - 1
                    AddLineShapeForLineOnLine(Ml, CumulStartDist, Me.Lines(I), FromVertex, StartingDistance, EndingDistance, ShapeUnit, DistanceUnit)
                Next
            Else
                ' With FromVertex.Last the lines are visited from the last one back, and
                ' FromVertex is passed to each LineShape, so every line is cut measuring from its
                ' own last vertex. Lines the range misses are left out, so a request outside the
                ' MultiLine gives an empty MultiLine, not Nothing.
                For I As Integer = Me.Lines.Count - 1 To 0 Step -1
                    AddLineShapeForLineOnLine(Ml, CumulStartDist, Me.Lines(I), FromVertex, StartingDistance, EndingDistance, ShapeUnit, DistanceUnit)
                Next
            End If

            'Return the final base line (polyline or multiline)
            Return Ml
        End Function

        ''' <summary>
        ''' Adds to ResultMultiLine the part of one LineShape that falls inside
        ''' StartingDistance..EndingDistance. CumulDistEnd is passed ByRef and carries the running
        ''' length from call to call, so the caller must start it at zero and visit the lines in
        ''' travel order. Example with lines of length 3 and 5, start 2 and end 6: the first line
        ''' spans 0..3 and gives its part from 2 to its end. The second spans 3..8 and gives its
        ''' first 3 units.
        ''' </summary>
        Private Sub AddLineShapeForLineOnLine(ByRef ResultMultiLine As MultiLine, ByRef CumulDistEnd As Double, ByVal LineShape As LineShape, ByVal FromVertex As MapSuite.Geometry.FromVertex, ByVal StartingDistance As Double, ByVal EndingDistance As Double, ByVal ShapesUnit As Geometry.MapLengthUnits, ByVal DistanceUnit As Geometry.MapLengthUnits)
            ' Each line's length uses the same unit pair as the distances, so all comparisons
            ' share one unit.
            Dim CurrentDistance As Double = LineShape.Length(ShapesUnit, DistanceUnit)
            CumulDistEnd = CumulDistEnd + CurrentDistance
            Dim CumulDistStart As Double = CumulDistEnd - CurrentDistance

            ' The range starts in this line and runs past its end. Passing the whole line length
            ' as the inner length is enough to reach the end, because the inner start is never
            ' negative here. A StartingDistance equal to CumulDistEnd does not match this line; it
            ' matches the next one, whose start it equals.
            If (StartingDistance >= CumulDistStart) And (StartingDistance < CumulDistEnd) AndAlso EndingDistance > CumulDistEnd Then
                'Starting distance is within this line so take it from there.

                Dim InnerBreakDistance As Double = StartingDistance - CumulDistStart
                Dim InnerDistance As Double = CurrentDistance
                Dim LineShape1 As LineShape = LineShape.GetLineOnLine(FromVertex, InnerBreakDistance, InnerDistance, ShapesUnit, DistanceUnit)
                ResultMultiLine.Lines.Add(LineShape1)
            ElseIf StartingDistance < CumulDistStart AndAlso EndingDistance > CumulDistEnd Then
                'This section needs to be added to the multiline completely, since the entire part
                'of the user's request starts before this line does, and ends after it does
                Dim InnerBreakDistance As Double = 0
                ' Doubling the line length makes the requested piece run past the line's end from
                ' its start, so the whole line is taken.
                Dim InnerDistance As Double = CurrentDistance * 2
                Dim LineShape1 As LineShape = LineShape.GetLineOnLine(FromVertex, InnerBreakDistance, InnerDistance, ShapesUnit, DistanceUnit)
                ResultMultiLine.Lines.Add(LineShape1)
            ElseIf EndingDistance > CumulDistStart AndAlso EndingDistance <= CumulDistEnd AndAlso StartingDistance < CumulDistStart Then
                'Ending distance is within this line so we need to add all lines up until there.

                Dim InnerBreakDistance As Double = 0
                ' The range started before this line and ends inside it, so only the first part up
                ' to EndingDistance is kept and the inner start is zero.
                Dim InnerDistance As Double = EndingDistance - CumulDistStart
                Dim LineShape1 As LineShape = LineShape.GetLineOnLine(FromVertex, InnerBreakDistance, InnerDistance - InnerBreakDistance, ShapesUnit, DistanceUnit)
                ResultMultiLine.Lines.Add(LineShape1)
            ElseIf StartingDistance >= CumulDistStart AndAlso StartingDistance < CumulDistEnd AndAlso EndingDistance > CumulDistStart AndAlso EndingDistance <= CumulDistEnd Then
                'The requested range starts and ends within this line shape,
                'so only the part between the two distances is added
                Dim InnerBreakDistance As Double = StartingDistance - CumulDistStart
                Dim InnerDistance As Double = EndingDistance - CumulDistStart
                ' The inner length is the span between the two distances. Example: in a line
                ' starting at 3, start 4 and end 6 give a break of 1 and a length of 2.
                Dim LineShape1 As LineShape = LineShape.GetLineOnLine(FromVertex, InnerBreakDistance, InnerDistance - InnerBreakDistance, ShapesUnit, DistanceUnit)
                ResultMultiLine.Lines.Add(LineShape1)
            End If
        End Sub

        ''' <summary>
        ''' Reverses the current points in the MultiLine.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub ReversePoints()
            Dim NewLines As New Lines
            ' Reversing each line's points and also the order of the lines makes the final vertex
            ' of the last line the new first vertex, so travel runs end to start.
            For I As Integer = Me.Lines.Count - 1 To 0 Step -1
                Me.Lines(I).ReversePoints()
                NewLines.Add(Me.Lines(I))
            Next
            Me.Lines.Clear()
            Me.Lines = NewLines
        End Sub

        ''' <summary>
        ''' Returns a Polygon delimited by the Lines.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Overloads Function ToPolygon() As Polygon
            ' Each line becomes one ring, taken from the first part of its own polygon. Nothing is
            ' returned when the MultiLine or the built polygon is self-intersecting.
            If Not Me.SelfIntersecting Then
                Dim P As Polygon
                Dim L As LineShape
                Dim ResultPolygon As New Polygon
                For Each L In Me.Lines
                    P = L.ToPolygon
                    ResultPolygon.Parts.Add(P.Parts(0))
                Next
                If Not ResultPolygon.SelfIntersecting Then
                    Return ResultPolygon
                End If
            End If
        End Function
#End Region

    End Class
End Namespace
