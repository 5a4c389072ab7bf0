' Answers spatial queries that match a layer's shapes against a search shape, plus a query by
' distance. Each private helper first narrows the candidates to record numbers whose bounds fall
' in the search shape's envelope, or to visible records only when asked. It then tests each
' candidate's geometry under the chosen containment mode and gathers the 1-based record numbers
' that match into an array, which is trimmed to its filled length at the end. Outside modes skip
' the envelope step and walk every record in the shape file, because records beyond the envelope
' are exactly the ones they may return. QueryByDistance turns the shape's envelope into a
' rectangle through Buffer and prefilters by it. It then hands the candidates to
' GetRecordNumbersByDistance, which picks a distance query by the layer's ShapeType.
Imports MapSuite.Geometry
Imports System.IO
Imports Microsoft.VisualBasic

Partial Public Class Layer
    Inherits BaseLayer
    Implements IDisposable

#Region "Private Functions for queries"


#Region "Spatial Queries"
    ''' <summary>
    ''' Matches polygon records against a set of search points. Contained keeps polygons that hold
    ''' every point, Intersecting keeps polygons that hold some points but not all, and Outside or
    ''' FullyOutside keep polygons that hold none of them. The result holds 1-based record numbers
    ''' in the order they were tested. None returns an empty array.
    ''' </summary>
    Private Function MultiPointToPolygonLayerSpatialQueryContainment(ByVal SearchingMultiPoint As MultiPoint, _
                                                                    ByVal SpatialQueryContainment As SpatialQueryContainment, _
                                                                    Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim PointCurrent As PointShape
        Dim RecordsToProcess() As Integer
        Dim Polygons(0) As Polygon
        Dim TempRecordNumbers() As Integer
        Dim i As Integer
        Dim RecordNumber(0) As Integer
        Dim IsMatch As Boolean = False
        Dim InsideCount, OutsideCount As Integer

        ' Candidates come from the envelope of the whole point set, so a polygon whose bounds miss
        ' that envelope is never tested by the inside-style modes.
        If VisibleRecordsOnly = False Then
            RecordsToProcess = GetRecordNumbersFromStraightRectangle(SearchingMultiPoint.Envelope, False, 0)
        Else
            RecordsToProcess = GetVisibleRecordNumbersFromStraightRectangle(SearchingMultiPoint.Envelope, 0)
        End If

        ' Sized for the worst case, where every candidate matches; i counts the slots actually
        ' filled, and the array is trimmed once the Select ends.
        ReDim TempRecordNumbers(RecordsToProcess.Length - 1)
        Select Case SpatialQueryContainment
            Case MapSuite.SpatialQueryContainment.None
            Case MapSuite.SpatialQueryContainment.Contained
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    ' RecordNumber is a one-element array reused for every record, so the polygon
                    ' fetch returns one polygon, read as Polygons(0).
                    RecordNumber(0) = RecordsToProcess(t)
                    Polygons = GetShapesPolygonForSpatialQuery(RecordNumber)

                    For Each PointCurrent In SearchingMultiPoint.Points
                        ' Every point must lie inside the polygon. The first point outside clears
                        ' IsMatch and stops the scan for this record.
                        If Polygons(0).Contains(PointCurrent) Then
                            IsMatch = True
                        Else
                            IsMatch = False
                            Exit For
                        End If
                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If

                Next

            Case MapSuite.SpatialQueryContainment.Intersecting
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    RecordNumber(0) = RecordsToProcess(t)
                    Polygons = GetShapesPolygonForSpatialQuery(RecordNumber)
                    For Each PointCurrent In SearchingMultiPoint.Points
                        If Polygons(0).Contains(PointCurrent) Then
                            InsideCount += 1
                        Else
                            OutsideCount += 1
                        End If
                    Next
                    ' A record counts only when the point set lies on both sides of its boundary:
                    ' at least one point inside and one outside. For example, with 3 points, 2
                    ' inside and 1 outside gives InsideCount 2 and OutsideCount 1, and the record is added.
                    If (InsideCount >= 1) And (OutsideCount >= 1) Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If
                    ' InsideCount and OutsideCount are declared for the whole function, so they must be cleared
                    ' before the next record or its counts would add to this one's.
                    InsideCount = 0 : OutsideCount = 0
                Next

            ' Both outside modes use the same test: a polygon is kept only when none of the search
            ' points falls inside it.
            Case MapSuite.SpatialQueryContainment.Outside, MapSuite.SpatialQueryContainment.FullyOutside
                ' The array is widened to the full record count because this branch scans the
                ' whole file, and the candidate list may hold fewer slots than there are matches.
                ReDim Preserve TempRecordNumbers(ShapeFileFunctions.RecordCount - 1)

                'needs to check every shape in the shape file
                For t As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    ' mIsVisible is keyed by 1-based record number, so t + 1 is the key. This
                    ' filter replaces the visible-records prefilter, which the full scan does not
                    ' use.
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(t + 1) Then Continue For
                    RecordNumber(0) = t + 1
                    Polygons = GetShapesPolygonForSpatialQuery(RecordNumber)

                    For Each PointCurrent In SearchingMultiPoint.Points
                        If Polygons(0).Contains(PointCurrent) Then
                            IsMatch = False
                            Exit For
                        Else
                            IsMatch = True
                        End If
                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = t + 1
                        i += 1
                    End If
                Next

            Case MapSuite.SpatialQueryContainment.Containing
            Case MapSuite.SpatialQueryContainment.ContainingCentroid
            Case MapSuite.SpatialQueryContainment.FullyContaining

        End Select

        ' Trims the result to the i matches found. For example, with 3 matches i is 3, and ReDim
        ' Preserve to index 2 keeps exactly those 3; with no match the upper bound is -1, which
        ' leaves an empty array.
        ReDim Preserve TempRecordNumbers(i - 1)

        MultiPointToPolygonLayerSpatialQueryContainment = TempRecordNumbers
    End Function

    ''' <summary>
    ''' Matches line records against an area shape, testing each line part of a record's multiline.
    ''' FullyContaining needs every part inside the area. Containing and Intersecting need at least
    ''' one part that meets the area, Containing by lying inside it or crossing it and Intersecting
    ''' by crossing it alone. ContainingCentroid needs one part whose envelope centre is inside the
    ''' area.
    ''' </summary>
    Private Function BaseAreaShapeToMultiLineLayerSpatialQueryContainment(ByVal SearchingBaseAreaShape As BaseAreaShape, _
                                                                    ByVal SpatialQueryContainment As SpatialQueryContainment, _
                                                                    Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim LineCurrent As LineShape
        Dim RecordsToProcess() As Integer
        Dim MultiLines(0) As MultiLine
        Dim TempRecordNumbers() As Integer
        Dim i As Integer
        Dim Temp(0) As Integer
        Dim IsMatch As Boolean = False

        ' The area's envelope bounds the candidates for every mode except Outside and
        ' FullyOutside, which scan the whole file.
        If VisibleRecordsOnly = False Then
            RecordsToProcess = GetRecordNumbersFromStraightRectangle(SearchingBaseAreaShape.Envelope, False, 0)
        Else
            RecordsToProcess = GetVisibleRecordNumbersFromStraightRectangle(SearchingBaseAreaShape.Envelope, 0)
        End If

        ReDim TempRecordNumbers(RecordsToProcess.Length - 1)
        Select Case SpatialQueryContainment
            Case MapSuite.SpatialQueryContainment.None
            ' The first part found outside the area clears IsMatch and ends the scan, so a record
            ' is kept only when all of its parts passed.
            Case MapSuite.SpatialQueryContainment.FullyContaining
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    Temp(0) = RecordsToProcess(t)
                    MultiLines = GetShapesMultiLine(Temp)

                    For Each LineCurrent In MultiLines(0).Lines
                        If SearchingBaseAreaShape.Contains(LineCurrent) Then
                            IsMatch = True
                        Else
                            IsMatch = False
                            Exit For
                        End If
                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If

                Next

            ' The first part that lies inside the area or crosses its edge sets IsMatch and ends
            ' the scan.
            Case MapSuite.SpatialQueryContainment.Containing
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    Temp(0) = RecordsToProcess(t)
                    MultiLines = GetShapesMultiLine(Temp)

                    For Each LineCurrent In MultiLines(0).Lines
                        If SearchingBaseAreaShape.Contains(LineCurrent) OrElse (LineCurrent.Intersects(SearchingBaseAreaShape)) Then
                            IsMatch = True
                            Exit For
                        Else
                            IsMatch = False
                        End If

                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If
                Next
            Case MapSuite.SpatialQueryContainment.ContainingCentroid
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    Temp(0) = RecordsToProcess(t)
                    MultiLines = GetShapesMultiLine(Temp)

                    For Each LineCurrent In MultiLines(0).Lines
                        ' Uses the centre of the part's bounding box as the test point, so a bent
                        ' line can pass or fail on a point that is not on the line itself.
                        If SearchingBaseAreaShape.Contains(LineCurrent.Envelope.Center) = True Then
                            IsMatch = True
                            Exit For
                        Else
                            IsMatch = False
                        End If
                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If
                Next


            ' One crossing part is enough to keep the record; the remaining parts are not checked.
            Case MapSuite.SpatialQueryContainment.Intersecting
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    Temp(0) = RecordsToProcess(t)
                    MultiLines = GetShapesMultiLine(Temp)

                    For Each LineCurrent In MultiLines(0).Lines
                        If LineCurrent.Intersects(SearchingBaseAreaShape) = True Then
                            IsMatch = True
                            Exit For
                        Else
                            IsMatch = False
                        End If

                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If
                Next
            Case MapSuite.SpatialQueryContainment.Outside
                'looks for any line pieces in shape that are outside of the shape
                ReDim Preserve TempRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                ' Each record is fetched by its 1-based number, t + 1, regardless of the candidate
                ' list.
                For t As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(t + 1) Then Continue For
                    Temp(0) = t + 1
                    MultiLines = GetShapesMultiLine(Temp)

                    For Each LineCurrent In MultiLines(0).Lines
                        If SearchingBaseAreaShape.Contains(LineCurrent) Then
                            IsMatch = True
                        Else
                            IsMatch = False
                            Exit For
                        End If
                    Next
                    ' A record is kept when any part leaves the area. For example, with parts A
                    ' inside and B outside, B clears IsMatch and stops the loop, so the record is
                    ' added.
                    If Not (IsMatch) Then
                        TempRecordNumbers(i) = t + 1
                        i += 1
                    End If
                Next

            Case MapSuite.SpatialQueryContainment.FullyOutside
                'checks to see if fully outside, meaning to this shape does not overlap
                ReDim Preserve TempRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                ' A record passes only when none of its parts is inside the area or crosses it,
                ' which is stricter than the Outside case above.
                For t As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(t + 1) Then Continue For
                    Temp(0) = t + 1
                    MultiLines = GetShapesMultiLine(Temp)

                    For Each LineCurrent In MultiLines(0).Lines
                        If SearchingBaseAreaShape.Contains(LineCurrent) OrElse (LineCurrent.Intersects(SearchingBaseAreaShape)) Then
                            IsMatch = False
                            Exit For
                        Else
                            IsMatch = True
                        End If
                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = t + 1
                        i += 1
                    End If
                Next
        End Select

        ReDim Preserve TempRecordNumbers(i - 1)

        BaseAreaShapeToMultiLineLayerSpatialQueryContainment = TempRecordNumbers
    End Function

    ''' <summary>
    ''' Matches line records against a single search line, relying only on Intersects. Intersecting
    ''' keeps records that have at least one part crossing the search line. Outside and FullyOutside
    ''' keep records that have no part crossing it.
    ''' </summary>
    Private Function LineShapeToMultiLineLayerSpatialQueryContainment(ByVal SearchingLineShape As LineShape, _
                                                                    ByVal SpatialQueryContainment As SpatialQueryContainment, _
                                                                    Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim LineCurrent As LineShape
        Dim RecordsToProcess() As Integer
        Dim MultiLines(0) As MultiLine
        Dim TempRecordNumbers() As Integer
        Dim i As Integer
        Dim Temp(0) As Integer
        Dim IsMatch As Boolean = False

        If VisibleRecordsOnly = False Then
            RecordsToProcess = GetRecordNumbersFromStraightRectangle(SearchingLineShape.Envelope, False, 0)
        Else
            RecordsToProcess = GetVisibleRecordNumbersFromStraightRectangle(SearchingLineShape.Envelope, 0)
        End If

        ReDim TempRecordNumbers(RecordsToProcess.Length - 1)
        Select Case SpatialQueryContainment
            Case MapSuite.SpatialQueryContainment.None
            Case MapSuite.SpatialQueryContainment.FullyContaining
            Case MapSuite.SpatialQueryContainment.Containing
            Case MapSuite.SpatialQueryContainment.ContainingCentroid

            ' The search line's envelope has already limited the candidates, so only records whose
            ' bounds overlap it are tested here.
            Case MapSuite.SpatialQueryContainment.Intersecting
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    Temp(0) = RecordsToProcess(t)
                    MultiLines = GetShapesMultiLine(Temp)
                    For Each LineCurrent In MultiLines(0).Lines
                        If LineCurrent.Intersects(SearchingLineShape) = True Then
                            IsMatch = True
                            Exit For
                        Else
                            IsMatch = False
                        End If
                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If
                Next

            ' Both outside modes keep records that have no part crossing the search line. They
            ' scan every record in the file, since records away from the envelope must be returned
            ' as well.
            Case MapSuite.SpatialQueryContainment.FullyOutside, MapSuite.SpatialQueryContainment.Outside
                ReDim Preserve TempRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                For t As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(t + 1) Then Continue For
                    Temp(0) = t + 1
                    MultiLines = GetShapesMultiLine(Temp)
                    For Each LineCurrent In MultiLines(0).Lines
                        ' The first crossing part rules the record out; a record is kept only when
                        ' every part was checked and none crossed.
                        If LineCurrent.Intersects(SearchingLineShape) = True Then
                            IsMatch = False
                            Exit For
                        Else
                            IsMatch = True
                        End If
                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = t + 1
                        i += 1
                    End If
                Next
        End Select

        ReDim Preserve TempRecordNumbers(i - 1)

        LineShapeToMultiLineLayerSpatialQueryContainment = TempRecordNumbers
    End Function

    ''' <summary>
    ''' Matches line records against a search multiline by testing each part of the record against
    ''' each search part. Intersecting keeps a record as soon as any pair of parts crosses, while
    ''' Outside and FullyOutside keep records where no pair crosses.
    ''' </summary>
    Private Function MultiLineToMultiLineLayerSpatialQueryContainment(ByVal SearchingMultiLine As MultiLine, _
                                                                    ByVal SpatialQueryContainment As SpatialQueryContainment, _
                                                                    Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim LineCurrent As LineShape
        Dim MultiLineCurrent As LineShape
        Dim RecordsToProcess() As Integer
        Dim MultiLines(0) As MultiLine
        Dim TempRecordNumbers() As Integer
        Dim i As Integer
        Dim Temp(0) As Integer
        Dim IsMatch As Boolean = False

        If VisibleRecordsOnly = False Then
            RecordsToProcess = GetRecordNumbersFromStraightRectangle(SearchingMultiLine.Envelope, False, 0)
        Else
            RecordsToProcess = GetVisibleRecordNumbersFromStraightRectangle(SearchingMultiLine.Envelope, 0)
        End If

        ReDim TempRecordNumbers(RecordsToProcess.Length - 1)
        Select Case SpatialQueryContainment
            Case MapSuite.SpatialQueryContainment.None
            Case MapSuite.SpatialQueryContainment.FullyContaining
            Case MapSuite.SpatialQueryContainment.Containing
            Case MapSuite.SpatialQueryContainment.ContainingCentroid

            Case MapSuite.SpatialQueryContainment.Intersecting
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    Temp(0) = RecordsToProcess(t)
                    MultiLines = GetShapesMultiLine(Temp)
                    ' The outer loop walks the record's parts and the inner loop walks the search
                    ' parts. The inner Exit For leaves only the inner loop, so IsMatch is checked
                    ' after it to leave the outer loop as well.
                    For Each LineCurrent In MultiLines(0).Lines
                        For Each MultiLineCurrent In SearchingMultiLine.Lines
                            If MultiLineCurrent.Intersects(LineCurrent) = True Then
                                IsMatch = True
                                Exit For
                            Else
                                IsMatch = False
                            End If
                        Next
                        If IsMatch = True Then
                            Exit For
                        End If
                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If
                Next

            ' Scans the whole file, because non-crossing records may lie anywhere, including
            ' outside the search envelope.
            Case MapSuite.SpatialQueryContainment.FullyOutside, MapSuite.SpatialQueryContainment.Outside
                ReDim Preserve TempRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                For t As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(t + 1) Then Continue For
                    Temp(0) = t + 1
                    MultiLines = GetShapesMultiLine(Temp)
                    For Each LineCurrent In MultiLines(0).Lines
                        For Each MultiLineCurrent In SearchingMultiLine.Lines
                            If MultiLineCurrent.Intersects(LineCurrent) = True Then
                                IsMatch = False
                                Exit For
                            Else
                                IsMatch = True
                            End If
                        Next
                        ' A crossing in the inner loop sets IsMatch to False, and this check stops
                        ' the outer loop too, so one crossing pair is enough to drop the record.
                        If IsMatch = False Then
                            Exit For
                        End If
                    Next
                    If IsMatch = True Then
                        TempRecordNumbers(i) = t + 1
                        i += 1
                    End If
                Next
        End Select

        ReDim Preserve TempRecordNumbers(i - 1)

        MultiLineToMultiLineLayerSpatialQueryContainment = TempRecordNumbers
    End Function

    ''' <summary>
    ''' Matches point records against an area shape, fetching one point per record. FullyContaining,
    ''' Containing and ContainingCentroid all reduce to whether that point lies in the area. Outside
    ''' and FullyOutside keep the points that are not in it.
    ''' </summary>
    Private Function BaseAreaShapeToPointLayerSpatialQueryContainment(ByVal SearchingBaseAreaShape As BaseAreaShape, _
                                                                    ByVal SpatialQueryContainment As SpatialQueryContainment, _
                                                                    Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim RecordsToProcess() As Integer
        Dim Points(0) As PointShape
        Dim TempRecordNumbers() As Integer
        Dim i As Integer
        Dim Temp(0) As Integer

        If VisibleRecordsOnly = False Then
            RecordsToProcess = GetRecordNumbersFromStraightRectangle(SearchingBaseAreaShape.Envelope, False, 0)
        Else
            RecordsToProcess = GetVisibleRecordNumbersFromStraightRectangle(SearchingBaseAreaShape.Envelope, 0)
        End If

        ReDim TempRecordNumbers(RecordsToProcess.Length - 1)
        Select Case SpatialQueryContainment
            Case MapSuite.SpatialQueryContainment.None

            Case MapSuite.SpatialQueryContainment.Contained

            ' A single point has no size, so containing it, containing its centroid and fully
            ' containing it all come to the same Contains test.
            Case MapSuite.SpatialQueryContainment.FullyContaining, MapSuite.SpatialQueryContainment.Containing, MapSuite.SpatialQueryContainment.ContainingCentroid
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    Temp(0) = RecordsToProcess(t)
                    Points = GetShapesPointShape(Temp)
                    If SearchingBaseAreaShape.Contains(Points(0)) Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If
                Next

            Case MapSuite.SpatialQueryContainment.Intersecting
            ' Scans every record, so points outside the area's envelope are included in the
            ' result.
            Case MapSuite.SpatialQueryContainment.FullyOutside, MapSuite.SpatialQueryContainment.Outside
                ReDim Preserve TempRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                For t As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(t + 1) Then Continue For
                    Temp(0) = t + 1
                    Points = GetShapesPointShape(Temp)
                    If Not SearchingBaseAreaShape.Contains(Points(0)) Then
                        TempRecordNumbers(i) = t + 1
                        i += 1
                    End If
                Next
        End Select

        ReDim Preserve TempRecordNumbers(i - 1)

        BaseAreaShapeToPointLayerSpatialQueryContainment = TempRecordNumbers
    End Function

    ''' <summary>
    ''' Matches multipoint records against an area shape. FullyContaining needs the whole multipoint
    ''' inside, Containing needs at least one of its points inside, and ContainingCentroid needs the
    ''' centre of its envelope inside. Outside and FullyOutside keep records that the area does not
    ''' wholly contain.
    ''' </summary>
    Private Function BaseAreaShapeToMultiPointLayerSpatialQueryContainment(ByVal SearchingBaseAreaShape As BaseAreaShape, _
                                                                  ByVal SpatialQueryContainment As SpatialQueryContainment, _
                                                                  Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim RecordsToProcess() As Integer
        Dim MultiPoints(0) As MultiPoint
        Dim TempRecordNumbers() As Integer
        Dim i As Integer
        Dim Temp(0) As Integer
        Dim Point As PointShape

        If VisibleRecordsOnly = False Then
            RecordsToProcess = GetRecordNumbersFromStraightRectangle(SearchingBaseAreaShape.Envelope, False, 0)
        Else
            ' With VisibleRecordsOnly set, the candidates here are all visible records rather than
            ' the visible ones within the area's envelope, so every visible record is tested.
            RecordsToProcess = GetVisibleRecordNumbers()
        End If

        ReDim TempRecordNumbers(RecordsToProcess.Length - 1)
        Select Case SpatialQueryContainment
            Case MapSuite.SpatialQueryContainment.None

            Case MapSuite.SpatialQueryContainment.Contained

            Case MapSuite.SpatialQueryContainment.FullyContaining
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    Temp(0) = RecordsToProcess(t)
                    MultiPoints = GetShapesMultiPoint(Temp)
                    If SearchingBaseAreaShape.Contains(MultiPoints(0)) Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If
                Next

            Case MapSuite.SpatialQueryContainment.Containing
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    Temp(0) = RecordsToProcess(t)
                    MultiPoints = GetShapesMultiPoint(Temp)
                    For Each Point In MultiPoints(0).Points
                        If SearchingBaseAreaShape.Contains(Point) Then
                            TempRecordNumbers(i) = RecordsToProcess(t)
                            i += 1
                            ' Leaves after the first contained point, so each record is added at
                            ' most once however many of its points are inside.
                            Exit For
                        End If
                    Next

                Next
            ' Tests the centre of the multipoint's bounding box, which need not be one of its
            ' points.
            Case MapSuite.SpatialQueryContainment.ContainingCentroid
                For t As Integer = 0 To RecordsToProcess.Length - 1
                    Temp(0) = RecordsToProcess(t)
                    MultiPoints = GetShapesMultiPoint(Temp)
                    If SearchingBaseAreaShape.Contains(MultiPoints(0).Envelope.Center) = True Then
                        TempRecordNumbers(i) = RecordsToProcess(t)
                        i += 1
                    End If
                Next

            Case MapSuite.SpatialQueryContainment.Intersecting
            Case MapSuite.SpatialQueryContainment.FullyOutside, MapSuite.SpatialQueryContainment.Outside
                ReDim Preserve TempRecordNumbers(ShapeFileFunctions.RecordCount - 1)
                For t As Integer = 0 To ShapeFileFunctions.RecordCount - 1
                    If VisibleRecordsOnly AndAlso Not mIsVisible.ContainsKey(t + 1) Then Continue For
                    Temp(0) = t + 1
                    MultiPoints = GetShapesMultiPoint(Temp)
                    ' Keeps any multipoint that the area does not wholly contain, so a record with
                    ' some points inside and some outside is returned as well.
                    If Not SearchingBaseAreaShape.Contains(MultiPoints(0)) Then
                        TempRecordNumbers(i) = t + 1
                        i += 1
                    End If
                Next
        End Select

        ReDim Preserve TempRecordNumbers(i - 1)

        BaseAreaShapeToMultiPointLayerSpatialQueryContainment = TempRecordNumbers
    End Function

#End Region

#End Region

#Region "Public Functions for queries"



    ''' <summary>
    ''' Returns the record numbers of shapes lying within Distance of FromBaseShape. It takes the
    ''' search shape's envelope, widens it with Buffer to get a rectangle prefilter, then runs the
    ''' exact distance test only on the records inside that rectangle. Distance is given in
    ''' DistanceUnit, and MapUnit is passed to Buffer along with it.
    ''' </summary>
    Public Function QueryByDistance(ByVal FromBaseShape As BaseShape, ByVal Distance As Double, ByVal DistanceUnit As MapLengthUnits, ByVal MapUnit As MapLengthUnits) As Integer()

        Dim rectangle As RectangleR
        ' Checked before any geometry work, so a query on a layer with no loaded shape file fails
        ' at once with this exception.
        If Not ShapeFileFunctions.ShapeFileLoaded Then Throw New Exception("Shape file not loaded.")
        Try


            ' Area and line shapes both expose an Envelope, and it is buffered the same way for
            ' either kind.
            If TypeOf FromBaseShape Is BaseAreaShape Then
                Dim aShape As BaseAreaShape = CType(FromBaseShape, BaseAreaShape)
                rectangle = aShape.Envelope.ToRectangleR.Buffer(MapUnit, Distance, DistanceUnit)
            ElseIf TypeOf FromBaseShape Is BaseLineShape Then
                Dim aShape As BaseLineShape = CType(FromBaseShape, BaseLineShape)
                rectangle = aShape.Envelope.ToRectangleR.Buffer(MapUnit, Distance, DistanceUnit)
            ElseIf TypeOf FromBaseShape Is BasePointShape Then
                If TypeOf FromBaseShape Is PointShape Then
                    Dim aShape As PointShape = CType(FromBaseShape, PointShape)
                    ' A single point has no envelope here, so a zero-size rectangle is built with
                    ' both corners on the point before it is buffered.
                    Dim aRect As New RectangleR
                    aRect.UpperLeftPoint = New PointR(aShape.X, aShape.Y)
                    aRect.LowerRightPoint = New PointR(aShape.X, aShape.Y)
                    rectangle = aRect.Buffer(MapUnit, Distance, DistanceUnit)
                ElseIf TypeOf FromBaseShape Is MultiPoint Then
                    Dim aMultiPoint As MultiPoint = CType(FromBaseShape, MultiPoint)
                    rectangle = aMultiPoint.Envelope.ToRectangleR.Buffer(MapUnit, Distance, DistanceUnit)
                End If
            End If

            ' The buffered rectangle is copied into a StraightRectangle, the type the
            ' record-number lookup accepts.
            Dim aStraightReactangle As New StraightRectangle
            aStraightReactangle.UpperLeftPoint = New PointShape(rectangle.UpperLeftPoint)
            aStraightReactangle.LowerRightPoint = New PointShape(rectangle.LowerRightPoint)
            ' Coarse filter: only records whose bounds fall in the buffered rectangle go on to the
            ' exact distance test.
            Dim IdsFromRec As Integer() = GetRecordNumbersFromStraightRectangle(aStraightReactangle, False, 0)
            ' The exact test gets the original shape and the original distance and unit, not the
            ' buffered rectangle.
            Dim IdsByDistance As Integer() = GetRecordNumbersByDistance(FromBaseShape, Distance, DistanceUnit, IdsFromRec)

            Return IdsByDistance
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region


#Region "Helper Functions"

    ''' <summary>
    ''' Chooses a distance query by the layer's ShapeType and runs it over the candidate record
    ''' numbers given. Polygon, polyline and point types each cover their plain, M and Z variants
    ''' with one query, and each query gets the same shape, distance and unit.
    ''' </summary>
    Private Function GetRecordNumbersByDistance(ByVal FromBaseShape As BaseShape, ByVal Distance As Double, ByVal Unit As MapLengthUnits, ByVal RecordNumbers As Integer()) As Integer()
        Dim results As Integer()
        Select Case ShapeType

            Case ShapeTypeEnum.Polygon, ShapeTypeEnum.PolygonM, ShapeTypeEnum.PolygonZ
                results = PolygonLayerByDistanceQuery(FromBaseShape, Distance, Unit, RecordNumbers)

            Case ShapeTypeEnum.PolyLine, ShapeTypeEnum.PolyLineM, ShapeTypeEnum.PolyLineZ
                results = PolyLineLayerByDistanceQuery(FromBaseShape, Distance, Unit, RecordNumbers)

            Case ShapeTypeEnum.Point, ShapeTypeEnum.PointM, ShapeTypeEnum.PointZ
                results = PointLayerByDistanceQuery(FromBaseShape, Distance, Unit, RecordNumbers)

            Case ShapeTypeEnum.MultiPoint
            Case ShapeTypeEnum.MultiPointM
        End Select

        Return results
    End Function


#End Region
    

End Class
