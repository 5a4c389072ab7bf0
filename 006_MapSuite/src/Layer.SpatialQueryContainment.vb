' Answers spatial queries against a shape-file layer: given a search shape and a
' SpatialQueryContainment mode, each function returns the 1-based record numbers that meet that
' relation. The layer-type functions at the top choose a worker by the search shape's runtime
' type, turn a StraightRectangle into a Polygon first, and return an empty array for shape kinds
' they do not handle. Each worker narrows the candidates with an envelope lookup, limited to
' visible records when asked, then loads one record polygon at a time and tests it. Matches go
' into a buffer sized for the worst case, which is trimmed to the match count before returning.
' The Outside-style modes scan every record in the file, because matching records can lie beyond
' the search envelope.
#Region "Imports"
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports MapSuite.Geometry

#End Region

Partial Public Class Layer
    Inherits BaseLayer
    Implements IDisposable

#Region "Priviate MemberVariables"

#End Region

#Region "SpatialQuery"

    ''' <summary>
    ''' Picks the multi-line-layer worker by the search shape's type. Polygons and ellipses share
    ''' the area-shape path, and lines and multi-lines have their own. Point and multi-point search
    ''' shapes give an empty array.
    ''' </summary>
    Private Function PolyLineLayerSpatialQuery(ByVal SearchingBaseShape As BaseShape, ByVal SpatialQueryContainment As SpatialQueryContainment, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        ' Stays unassigned when the shape matches none of the listed types, so Nothing is returned
        ' in that case.
        Dim TempRecordNumbers() As Integer
        If TypeOf SearchingBaseShape Is Polygon Then
            Dim EnteredPolygon As Polygon = DirectCast(SearchingBaseShape, Polygon)
            TempRecordNumbers = BaseAreaShapeToMultiLineLayerSpatialQueryContainment(EnteredPolygon, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is Ellipse Then
            Dim EnteredEllipse As Ellipse = DirectCast(SearchingBaseShape, Ellipse)
            TempRecordNumbers = BaseAreaShapeToMultiLineLayerSpatialQueryContainment(EnteredEllipse, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is StraightRectangle Then
            Dim EnteredRectangle As StraightRectangle = DirectCast(SearchingBaseShape, StraightRectangle)
            ' Converting the rectangle lets one area-shape worker serve polygons, ellipses and
            ' rectangles alike.
            Dim EnteredPolygon As Polygon = EnteredRectangle.ToPolygon
            TempRecordNumbers = BaseAreaShapeToMultiLineLayerSpatialQueryContainment(EnteredPolygon, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is LineShape Then
            Dim EnteredLineShape As LineShape = DirectCast(SearchingBaseShape, LineShape)
            TempRecordNumbers = LineShapeToMultiLineLayerSpatialQueryContainment(EnteredLineShape, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is MultiLine Then
            Dim EnteredMultiLine As MultiLine = DirectCast(SearchingBaseShape, MultiLine)
            TempRecordNumbers = MultiLineToMultiLineLayerSpatialQueryContainment(EnteredMultiLine, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is PointShape Then
            Dim EnteredPointShape As PointShape = DirectCast(SearchingBaseShape, PointShape)
            ' ReDim Preserve on an unassigned array with upper bound -1 yields a zero-length
            ' array, so the caller gets an empty result rather than Nothing.
            ReDim Preserve TempRecordNumbers(-1)
        ElseIf TypeOf SearchingBaseShape Is MultiPoint Then
            Dim EnteredMultiPoint As MultiPoint = DirectCast(SearchingBaseShape, MultiPoint)
            ReDim Preserve TempRecordNumbers(-1)
        End If
        Return TempRecordNumbers
    End Function

    ''' <summary>
    ''' Same dispatch for a point layer, but only area search shapes (polygon, ellipse, rectangle)
    ''' reach a worker. Every other listed type returns an empty array.
    ''' </summary>
    Private Function PointLayerSpatialQuery(ByVal SearchingBaseShape As BaseShape, ByVal SpatialQueryContainment As SpatialQueryContainment, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim TempRecordNumbers() As Integer
        If TypeOf SearchingBaseShape Is Polygon Then
            Dim EnteredPolygon As Polygon = DirectCast(SearchingBaseShape, Polygon)
            TempRecordNumbers = BaseAreaShapeToPointLayerSpatialQueryContainment(EnteredPolygon, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is Ellipse Then
            Dim EnteredEllipse As Ellipse = DirectCast(SearchingBaseShape, Ellipse)
            TempRecordNumbers = BaseAreaShapeToPointLayerSpatialQueryContainment(EnteredEllipse, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is StraightRectangle Then
            Dim EnteredRectangle As StraightRectangle = DirectCast(SearchingBaseShape, StraightRectangle)
            Dim EnteredPolygon As Polygon = EnteredRectangle.ToPolygon
            TempRecordNumbers = BaseAreaShapeToPointLayerSpatialQueryContainment(EnteredPolygon, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is LineShape Then
            Dim EnteredLineShape As LineShape = DirectCast(SearchingBaseShape, LineShape)
            ' Line, multi-line, point and multi-point searches all end here or below with a
            ' zero-length array.
            ReDim Preserve TempRecordNumbers(-1)
        ElseIf TypeOf SearchingBaseShape Is MultiLine Then
            Dim EnteredMultiLine As MultiLine = DirectCast(SearchingBaseShape, MultiLine)
            ReDim Preserve TempRecordNumbers(-1)
        ElseIf TypeOf SearchingBaseShape Is PointShape Then
            Dim EnteredPointShape As PointShape = DirectCast(SearchingBaseShape, PointShape)
            ReDim Preserve TempRecordNumbers(-1)
        ElseIf TypeOf SearchingBaseShape Is MultiPoint Then
            Dim EnteredMultiPoint As MultiPoint = DirectCast(SearchingBaseShape, MultiPoint)
            ReDim Preserve TempRecordNumbers(-1)
        End If
        Return TempRecordNumbers
    End Function

    ''' <summary>
    ''' Multi-point-layer dispatch. As for the point layer, only area search shapes are evaluated,
    ''' and the rest yield zero-length arrays.
    ''' </summary>
    Private Function MultiPointLayerSpatialQuery(ByVal SearchingBaseShape As BaseShape, ByVal SpatialQueryContainment As SpatialQueryContainment, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim TempRecordNumbers() As Integer
        If TypeOf SearchingBaseShape Is Polygon Then
            Dim EnteredPolygon As Polygon = DirectCast(SearchingBaseShape, Polygon)
            TempRecordNumbers = BaseAreaShapeToMultiPointLayerSpatialQueryContainment(EnteredPolygon, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is Ellipse Then
            Dim EnteredEllipse As Ellipse = DirectCast(SearchingBaseShape, Ellipse)
            TempRecordNumbers = BaseAreaShapeToMultiPointLayerSpatialQueryContainment(EnteredEllipse, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is StraightRectangle Then
            Dim EnteredRectangle As StraightRectangle = DirectCast(SearchingBaseShape, StraightRectangle)
            Dim EnteredPolygon As Polygon = EnteredRectangle.ToPolygon
            TempRecordNumbers = BaseAreaShapeToMultiPointLayerSpatialQueryContainment(EnteredPolygon, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is LineShape Then
            Dim EnteredLineShape As LineShape = DirectCast(SearchingBaseShape, LineShape)
            ReDim Preserve TempRecordNumbers(-1)
        ElseIf TypeOf SearchingBaseShape Is MultiLine Then
            Dim EnteredMultiLine As MultiLine = DirectCast(SearchingBaseShape, MultiLine)
            ReDim Preserve TempRecordNumbers(-1)
        ElseIf TypeOf SearchingBaseShape Is PointShape Then
            Dim EnteredPointShape As PointShape = DirectCast(SearchingBaseShape, PointShape)
            ReDim Preserve TempRecordNumbers(-1)
        ElseIf TypeOf SearchingBaseShape Is MultiPoint Then
            Dim EnteredMultiPoint As MultiPoint = DirectCast(SearchingBaseShape, MultiPoint)
            ReDim Preserve TempRecordNumbers(-1)
        End If
        Return TempRecordNumbers
    End Function

#Region "Feature Level"

#Region "Polygon Layer"

    ''' <summary>
    ''' Tests each polygon record against an area search shape under the chosen mode. Contained,
    ''' Containing, ContainingCentroid, FullyContaining and Intersecting only look at records found
    ''' through the search envelope. Outside and FullyOutside walk every record number from 1 to
    ''' RecordCount. None returns an empty array.
    ''' </summary>
    Private Function BaseAreaShapeToPolygonLayerSpatialQueryContainment(ByVal SearchingBaseAreaShape As BaseAreaShape, ByVal SpatialQueryContainment As SpatialQueryContainment, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()

        Dim TempShape(0) As Polygon
        ' A one-element array reused for every candidate, so each call to
        ' GetShapesPolygonForSpatialQuery or GetBoundingBoxes loads exactly one record and its
        ' result is read at index 0.
        Dim TempRecordNumbers(0) As Integer
        Dim ShapeRecordNumbers() As Integer
        If VisibleRecordsOnly = False Then
            ' Candidate record numbers come from the search shape's envelope; with
            ' VisibleRecordsOnly the visible-record lookup is used instead.
            ShapeRecordNumbers = GetRecordNumbersFromStraightRectangle(SearchingBaseAreaShape.Envelope, False)
        Else
            ShapeRecordNumbers = GetVisibleRecordNumbersFromStraightRectangle(SearchingBaseAreaShape.Envelope)
        End If
        ' Sized for the case where every candidate matches. With zero candidates the upper bound
        ' is -1, which gives an empty array.
        Dim ResultRecordNumbers(ShapeRecordNumbers.Length - 1) As Integer

        ' Serves as both the next write position and the final match count used for trimming.
        Dim RecordIndex As Integer = 0
        Select Case SpatialQueryContainment
            ' Contained: a record matches when its polygon holds the whole search shape.
            Case SpatialQueryContainment.Contained
                For i As Integer = 0 To ShapeRecordNumbers.Length - 1
                    TempRecordNumbers(0) = ShapeRecordNumbers(i)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    If TempShape(0).Contains(SearchingBaseAreaShape) Then
                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                        RecordIndex += 1
                    End If
                Next

            Case SpatialQueryContainment.Containing
                For i As Integer = 0 To ShapeRecordNumbers.Length - 1
                    TempRecordNumbers(0) = ShapeRecordNumbers(i)

                    ' Cheap test first: if the search area holds the record's bounding box, the
                    ' record polygon is inside too, so it matches without its geometry being
                    ' loaded.
                    If SearchingBaseAreaShape.Contains(GetBoundingBoxes(TempRecordNumbers)(0)) Then
                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                        RecordIndex += 1
                    Else
                        TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                        ' Polygon search shapes get extra part-by-part checks beyond the three
                        ' whole-shape tests.
                        If TypeOf SearchingBaseAreaShape Is Polygon Then
                            Dim tempPolygon As Polygon = DirectCast(SearchingBaseAreaShape, Polygon)
                            If Not SearchingBaseAreaShape.Contains(TempShape(0)) Then
                                If Not SearchingBaseAreaShape.Intersects(TempShape(0)) Then
                                    If Not TempShape(0).Contains(SearchingBaseAreaShape) Then
                                        ' Reached only when the search shape and the record
                                        ' neither contain each other nor intersect. When both have
                                        ' several parts, the record still matches if any record
                                        ' part lies inside the search polygon or any search part
                                        ' lies inside the record. `And` evaluates both counts.
                                        If TempShape(0).Parts.Count > 1 And tempPolygon.Parts.Count > 1 Then
                                            ' GoTo leaves both part loops at the first part that
                                            ' matches.
                                            For Each part As Geometry.MultiPoint In TempShape(0).Parts
                                                If SearchingBaseAreaShape.Contains(part) Then
                                                    ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                                                    RecordIndex += 1
                                                    GoTo Label2
                                                End If
                                            Next
Label:
                                            For Each part As Geometry.MultiPoint In tempPolygon.Parts
                                                If TempShape(0).Contains(part) Then
                                                    ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                                                    RecordIndex += 1
                                                    GoTo Label2
                                                End If
                                            Next
Label2:
                                        ElseIf tempPolygon.Parts.Count > 1 Then
                                            For Each part As Geometry.MultiPoint In tempPolygon.Parts
                                                If TempShape(0).Contains(part) Then
                                                    ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                                                    RecordIndex += 1
                                                    GoTo Label3
                                                End If
                                            Next
Label3:
                                        ElseIf TempShape(0).Parts.Count > 1 Then
                                            For Each part As Geometry.MultiPoint In TempShape(0).Parts
                                                If tempPolygon.Contains(part) Then
                                                    ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                                                    RecordIndex += 1
                                                    GoTo Label4
                                                End If
                                            Next
Label4:
                                        End If
                                    Else
                                        ' The record polygon contains the search shape.
                                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                                        RecordIndex += 1
                                    End If
                                Else
                                    ' The shapes intersect.
                                    ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                                    RecordIndex += 1
                                End If
                            Else
                                ' The search shape contains the record polygon.
                                ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                                RecordIndex += 1
                            End If
                        Else
                            ' Non-polygon area shapes such as ellipses use the three whole-shape
                            ' tests only. `Or` evaluates the record-contains-search test even when
                            ' the first group is already true.
                            If (SearchingBaseAreaShape.Contains(TempShape(0)) OrElse _
                                    SearchingBaseAreaShape.Intersects(TempShape(0))) Or _
                                    TempShape(0).Contains(SearchingBaseAreaShape) Then
                                ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                                RecordIndex += 1
                            End If
                        End If
                    End If
                Next

            ' ContainingCentroid: the record's centroid, computed in the layer's Unit, must lie
            ' inside the search area, so a record that only partly overlaps can still match.
            Case SpatialQueryContainment.ContainingCentroid
                For i As Integer = 0 To ShapeRecordNumbers.Length - 1
                    TempRecordNumbers(0) = ShapeRecordNumbers(i)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    If SearchingBaseAreaShape.Contains(TempShape(0).Centroid(Me.Unit)) Then
                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                        RecordIndex += 1
                    End If
                Next

            ' FullyContaining: the whole record polygon must lie inside the search area. The
            ' bounding-box shortcut used by Containing is not applied here.
            Case SpatialQueryContainment.FullyContaining
                For i As Integer = 0 To ShapeRecordNumbers.Length - 1
                    TempRecordNumbers(0) = ShapeRecordNumbers(i)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    If SearchingBaseAreaShape.Contains(TempShape(0)) Then
                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                        RecordIndex += 1
                    End If
                Next

            ' Intersecting: a match only when the search area reports an intersection with the
            ' record polygon.
            Case SpatialQueryContainment.Intersecting
                For i As Integer = 0 To ShapeRecordNumbers.Length - 1
                    TempRecordNumbers(0) = ShapeRecordNumbers(i)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    If SearchingBaseAreaShape.Intersects(TempShape(0)) Then
                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                        RecordIndex += 1
                    End If
                Next

            Case SpatialQueryContainment.Outside
                ' The buffer grows from the candidate count to RecordCount because every record is
                ' a possible match. For example, 3 candidates and RecordCount 100 give 100 slots.
                ReDim Preserve ResultRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                For i As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    ' Visibility is keyed by the 1-based record number, so i + 1 is checked, and
                    ' hidden records are skipped before their geometry is loaded.
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(i + 1) Then Continue For
                    TempRecordNumbers(0) = (i + 1)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    ' Outside takes every record that is not wholly inside the search area, so
                    ' records that only partly overlap it qualify as well.
                    If Not SearchingBaseAreaShape.Contains(TempShape(0)) Then
                        ResultRecordNumbers(RecordIndex) = (i + 1)
                        RecordIndex += 1
                    End If
                Next

            Case SpatialQueryContainment.FullyOutside
                ReDim Preserve ResultRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                For i As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(i + 1) Then Continue For
                    TempRecordNumbers(0) = (i + 1)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    ' FullyOutside also drops records that intersect the search area, leaving only
                    ' records with no contact at all. `And` evaluates both tests.
                    If Not SearchingBaseAreaShape.Contains(TempShape(0)) And Not SearchingBaseAreaShape.Intersects(TempShape(0)) Then
                        ResultRecordNumbers(RecordIndex) = (i + 1)
                        RecordIndex += 1
                    End If
                Next

            ' No records are tested, so RecordIndex stays 0 and the trim below returns an empty
            ' array.
            Case SpatialQueryContainment.None
        End Select

        ' Trims to the matches. For example, 5 candidates with 2 matches leave RecordIndex at 2,
        ' giving upper bound 1 and a two-element result. No matches give upper bound -1, which is
        ' an empty array.
        ReDim Preserve ResultRecordNumbers(RecordIndex - 1)

        Return ResultRecordNumbers
    End Function

#End Region

#Region "Line Layer"

#Region "Convert To Polygon Layer"

    ''' <summary>
    ''' Tests polygon records against a single line. Only Contained, Intersecting and Outside fill
    ''' the result. Every other mode leaves RecordIndex at 0 and returns an empty array.
    ''' </summary>
    Private Function LineShapeToPolygonLayerSpatialQueryContainment(ByVal SearchingLineShape As LineShape, ByVal SpatialQueryContainment As SpatialQueryContainment, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()

        Dim TempShape(0) As Polygon
        Dim TempRecordNumbers(0) As Integer
        Dim ShapeRecordNumbers() As Integer
        If VisibleRecordsOnly = False Then
            ShapeRecordNumbers = GetRecordNumbersFromStraightRectangle(SearchingLineShape.Envelope, False)
        Else
            ShapeRecordNumbers = GetVisibleRecordNumbersFromStraightRectangle(SearchingLineShape.Envelope)
        End If
        Dim ResultRecordNumbers(ShapeRecordNumbers.Length - 1) As Integer

        Dim RecordIndex As Integer = 0
        Select Case SpatialQueryContainment
            Case SpatialQueryContainment.Contained
                For i As Integer = 0 To ShapeRecordNumbers.Length - 1
                    TempRecordNumbers(0) = ShapeRecordNumbers(i)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    ' Contained: the record polygon must hold the entire line.
                    If TempShape(0).Contains(SearchingLineShape) Then
                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                        RecordIndex += 1
                    End If
                Next

            Case SpatialQueryContainment.Containing

            Case SpatialQueryContainment.ContainingCentroid

            Case SpatialQueryContainment.FullyContaining

            Case SpatialQueryContainment.Intersecting
                For i As Integer = 0 To ShapeRecordNumbers.Length - 1
                    TempRecordNumbers(0) = ShapeRecordNumbers(i)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    ' Intersecting: the line must cross or touch the record polygon, as reported
                    ' by the line's Intersects.
                    If SearchingLineShape.Intersects(TempShape(0)) Then
                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                        RecordIndex += 1
                    End If
                Next

            Case SpatialQueryContainment.Outside
                ' Records beyond the line's envelope never reach the candidate list, so this
                ' mode scans every record in the file and grows the buffer to RecordCount.
                ReDim Preserve ResultRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                For i As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(i + 1) Then Continue For
                    TempRecordNumbers(0) = (i + 1)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    ' A record qualifies when the line does not intersect it.
                    If Not SearchingLineShape.Intersects(TempShape(0)) Then
                        ResultRecordNumbers(RecordIndex) = (i + 1)
                        RecordIndex += 1
                    End If
                Next

            Case SpatialQueryContainment.FullyOutside

            Case SpatialQueryContainment.None
        End Select

        ' Trims the worst-case buffer to the number of matches, with an empty array when none
        ' matched.
        ReDim Preserve ResultRecordNumbers(RecordIndex - 1)
        Return ResultRecordNumbers
    End Function

    ''' <summary>
    ''' Tests polygon records against a multi-line by checking its lines one at a time. Contained
    ''' and Intersecting need at least one line to satisfy the test. Outside needs every line to
    ''' miss the record.
    ''' </summary>
    Private Function MultiLineToPolygonLayerSpatialQueryContainment(ByVal SearchingMultiLine As MultiLine, ByVal SpatialQueryContainment As SpatialQueryContainment, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim TempShape(0) As Polygon
        Dim TempRecordNumbers(0) As Integer
        Dim ShapeRecordNumbers() As Integer
        ' Holds the per-record verdict. It is declared once for the whole function, and each
        ' record's line loop sets it before it is read.
        Dim IsInLine As Boolean = False
        If VisibleRecordsOnly = False Then
            ShapeRecordNumbers = GetRecordNumbersFromStraightRectangle(SearchingMultiLine.Envelope, False)
        Else
            ShapeRecordNumbers = GetVisibleRecordNumbersFromStraightRectangle(SearchingMultiLine.Envelope)
        End If
        Dim ResultRecordNumbers(ShapeRecordNumbers.Length - 1) As Integer

        Dim RecordIndex As Integer = 0
        Select Case SpatialQueryContainment
            Case SpatialQueryContainment.Contained
                For i As Integer = 0 To ShapeRecordNumbers.Length - 1
                    TempRecordNumbers(0) = ShapeRecordNumbers(i)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    For Each polyline As LineShape In SearchingMultiLine.Lines
                        ' A record counts as soon as any one line lies inside it. GoTo skips the
                        ' rest of the lines.
                        If TempShape(0).Contains(polyline) Then
                            IsInLine = True
                            GoTo Label
                        Else
                            IsInLine = False
                        End If
                    Next
Label:
                    If IsInLine Then
                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                        RecordIndex += 1
                    End If
                Next

            Case SpatialQueryContainment.Containing

            Case SpatialQueryContainment.ContainingCentroid

            Case SpatialQueryContainment.FullyContaining

            Case SpatialQueryContainment.Intersecting
                For i As Integer = 0 To ShapeRecordNumbers.Length - 1
                    TempRecordNumbers(0) = ShapeRecordNumbers(i)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    For Each polyline As LineShape In SearchingMultiLine.Lines
                        ' A single intersecting line is enough: the flag is set and GoTo Label2
                        ' skips the remaining lines.
                        If polyline.Intersects(TempShape(0)) Then
                            IsInLine = True
                            GoTo Label2
                        Else
                            IsInLine = False
                        End If
                    Next
Label2:
                    If IsInLine Then
                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                        RecordIndex += 1
                    End If
                Next

            Case SpatialQueryContainment.Outside
                ' As for a single line, every record in the file is scanned.
                ReDim Preserve ResultRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                For i As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(i + 1) Then Continue For
                    TempRecordNumbers(0) = (i + 1)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    ' Outside requires every line to miss the record. The first line that
                    ' intersects sets the flag to False and jumps straight to the test.
                    For Each polyline As LineShape In SearchingMultiLine.Lines
                        If Not polyline.Intersects(TempShape(0)) Then
                            IsInLine = True
                        Else
                            IsInLine = False
                            GoTo Label3
                        End If
                    Next
Label3:
                    If IsInLine Then
                        ResultRecordNumbers(RecordIndex) = (i + 1)
                        RecordIndex += 1
                    End If
                Next

            Case SpatialQueryContainment.FullyOutside

            Case SpatialQueryContainment.None
        End Select
        ' Trims the buffer to the matches. Zero matches give an empty array.
        ReDim Preserve ResultRecordNumbers(RecordIndex - 1)
        Return ResultRecordNumbers
    End Function

#End Region

    ''' <summary>
    ''' Tests polygon records against a single point. Only Contained and the two outside modes
    ''' produce results. The other modes return an empty array.
    ''' </summary>
    Private Function PointShapeToPolygonLayerSpatialQueryContainment(ByVal SearchingPointShape As PointShape, ByVal SpatialQueryContainment As SpatialQueryContainment, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim TempShape(0) As Polygon
        Dim TempRecordNumbers(0) As Integer
        Dim ShapeRecordNumbers() As Integer

        ' A zero-size rectangle with both corners at the point serves as the search envelope for
        ' the candidate lookup.
        Dim TempRectangle As New StraightRectangle(SearchingPointShape, SearchingPointShape)

        If VisibleRecordsOnly = False Then
            ShapeRecordNumbers = GetRecordNumbersFromStraightRectangle(TempRectangle, False)
        Else
            ShapeRecordNumbers = GetVisibleRecordNumbersFromStraightRectangle(TempRectangle)
        End If
        Dim ResultRecordNumbers(ShapeRecordNumbers.Length - 1) As Integer

        Dim RecordIndex As Integer = 0
        Select Case SpatialQueryContainment
            Case SpatialQueryContainment.Contained
                For i As Integer = 0 To ShapeRecordNumbers.Length - 1
                    TempRecordNumbers(0) = ShapeRecordNumbers(i)
                    TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                    ' Contained: the record polygon must hold the point.
                    If TempShape(0).Contains(SearchingPointShape) Then
                        ResultRecordNumbers(RecordIndex) = ShapeRecordNumbers(i)
                        RecordIndex += 1
                    End If
                Next

            Case SpatialQueryContainment.Containing

            Case SpatialQueryContainment.ContainingCentroid

            Case SpatialQueryContainment.FullyContaining

            Case SpatialQueryContainment.Intersecting

            ' A point has no area, so Outside and FullyOutside mean the same thing here: the
            ' record polygon does not contain the point.
            Case SpatialQueryContainment.Outside, SpatialQueryContainment.FullyOutside
                ReDim Preserve ResultRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                ' Two loops with the same test. The second loads a record only when its 1-based
                ' number is in mIsVisible.
                If VisibleRecordsOnly = False Then
                    For i As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                        TempRecordNumbers(0) = (i + 1)
                        TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                        If Not TempShape(0).Contains(SearchingPointShape) Then
                            ResultRecordNumbers(RecordIndex) = (i + 1)
                            RecordIndex += 1
                        End If
                    Next
                Else
                    For i As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                        ' The visibility table is keyed by the record number i + 1.
                        If mIsVisible.ContainsKey(i + 1) Then
                            TempRecordNumbers(0) = (i + 1)
                            TempShape = GetShapesPolygonForSpatialQuery(TempRecordNumbers)
                            If Not TempShape(0).Contains(SearchingPointShape) Then
                                ResultRecordNumbers(RecordIndex) = (i + 1)
                                RecordIndex += 1
                            End If
                        End If
                    Next
                End If

            Case SpatialQueryContainment.None
        End Select

        ' Trims to the match count. For example, RecordCount 10 with 7 records not containing the
        ' point gives a seven-element array.
        ReDim Preserve ResultRecordNumbers(RecordIndex - 1)
        Return ResultRecordNumbers
    End Function


#End Region

#End Region

#End Region

End Class
