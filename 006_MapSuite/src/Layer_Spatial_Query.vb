' Filters a list of candidate record numbers down to those whose shapes lie closer than a given
' distance to a query shape. Three private dispatchers differ in which record geometry their
' workers load: polygons, multilines or points. Each dispatcher checks the query shape's runtime
' type and hands off to a worker for that pair of shape kinds. Every worker walks the candidates
' in order, loads one record's geometry at a time and compares it to the query shape with the
' Shortest distance type. Matching record numbers are returned in their input order.
' RemoveDoNotDrawFromResults separately removes the numbers held in mDoNotDraw from a result
' array, and the Rendering namespace is imported only when POCKETPC is not defined.
Imports MapSuite.Geometry
Imports MapSuite.SRS
#If Not POCKETPC Then
Imports MapSuite.Rendering
#End If
Imports MapSuite.Caching

Partial Public Class Layer
       Inherits BaseLayer
       Implements IDisposable

       ''' <summary>
       ''' Picks the worker for records loaded as polygons. Polygon and Ellipse are passed on as
       ''' area shapes, and lines, multilines, points and multipoints each get their own worker. A
       ''' query shape of any other type matches no branch, so the function returns Nothing rather
       ''' than an empty array and callers must allow for that. The Unit argument becomes each
       ''' worker's DistanceUnit, the unit in which Distance is expressed.
       ''' </summary>
       Private Function PolygonLayerByDistanceQuery(ByVal FromBaseShape As BaseShape, _
                                                  ByVal Distance As Double, _
                                                  ByVal Unit As MapLengthUnits, _
                                                  ByVal RecordNumbers() As Integer) As Integer()
           ' The type tests run in this order and the first match wins, so at most one worker runs
           ' per call.
           If TypeOf FromBaseShape Is Polygon Then
               Dim FromPolygon As Polygon = CType(FromBaseShape, Polygon)
               Return AreaShapeToPolygonLayerDistance(FromPolygon, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is Ellipse Then
               Dim FromEllipse As Ellipse = CType(FromBaseShape, Ellipse)
               Return AreaShapeToPolygonLayerDistance(FromEllipse, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is StraightRectangle Then
               ' The rectangle is converted with ToPolygon so it can share the area-shape worker.
               ' Only the converted polygon is passed on.
               Dim FromPolygon As Polygon = CType(FromBaseShape, StraightRectangle).ToPolygon
               Return AreaShapeToPolygonLayerDistance(FromPolygon, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is LineShape Then
               Dim FromPolyLine As LineShape = CType(FromBaseShape, LineShape)
               Return LineShapeToPolygonLayerDistance(FromPolyLine, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is MultiLine Then
               Dim FromMultiPolyLine As MultiLine = CType(FromBaseShape, MultiLine)
               ' A multiline gets its own worker, which tests its lines one at a time against each
               ' record polygon.
               Return MultiLineToPolygonLayerDistance(FromMultiPolyLine, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is PointShape Then
               Dim FromPointShape As PointShape = CType(FromBaseShape, PointShape)
               Return PointShapeToPolygonLayerDistance(FromPointShape, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is MultiPoint Then
               Dim FromMultiPoint As MultiPoint = CType(FromBaseShape, MultiPoint)
               Return MultiPointToPolygonLayerDistance(FromMultiPoint, Distance, Unit, RecordNumbers)
           End If
       End Function

       ''' <summary>
       ''' Same dispatch as the polygon version, but its workers load each record as a MultiLine and
       ''' measure the record's component lines. An unmatched query type again falls through and
       ''' returns Nothing.
       ''' </summary>
       Private Function PolyLineLayerByDistanceQuery(ByVal FromBaseShape As BaseShape, _
                                         ByVal Distance As Double, _
                                         ByVal Unit As MapLengthUnits, _
                                         ByVal RecordNumbers() As Integer) As Integer()
           If TypeOf FromBaseShape Is Polygon Then
               Dim FromPolygon As Polygon = CType(FromBaseShape, Polygon)
               Return AreaShapeToPolyLineLayerDistance(FromPolygon, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is Ellipse Then
               Dim FromEllipse As Ellipse = CType(FromBaseShape, Ellipse)
               Return AreaShapeToPolyLineLayerDistance(FromEllipse, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is StraightRectangle Then
               ' Converted to a Polygon here as well, so rectangles follow exactly the area-shape
               ' path, including its bounding-box shortcut.
               Dim FromPolygon As Polygon = CType(FromBaseShape, StraightRectangle).ToPolygon
               Return AreaShapeToPolyLineLayerDistance(FromPolygon, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is LineShape Then
               Dim FromPolyLine As LineShape = CType(FromBaseShape, LineShape)
               Return LineShapeToPolyLineLayerDistance(FromPolyLine, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is MultiLine Then
               Dim FromMultiPolyLine As MultiLine = CType(FromBaseShape, MultiLine)
               Return MultiLineToPolyLineLayerDistance(FromMultiPolyLine, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is PointShape Then
               Dim FromPointShape As PointShape = CType(FromBaseShape, PointShape)
               Return PointShapeToPolyLineLayerDistance(FromPointShape, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is MultiPoint Then
               Dim FromMultiPoint As MultiPoint = CType(FromBaseShape, MultiPoint)
               Return MultiPointToPolyLineLayerDistance(FromMultiPoint, Distance, Unit, RecordNumbers)
           End If
       End Function

       ''' <summary>
       ''' Dispatch for records loaded as single points. Area shapes go to
       ''' BaseAreaShapeToPointLayerDistance, which has no bounding-box shortcut. An unmatched query
       ''' type returns Nothing.
       ''' </summary>
       Private Function PointLayerByDistanceQuery(ByVal FromBaseShape As BaseShape, _
                                         ByVal Distance As Double, _
                                         ByVal Unit As MapLengthUnits, _
                                         ByVal RecordNumbers() As Integer) As Integer()
           If TypeOf FromBaseShape Is Polygon Then
               Dim FromPolygon As Polygon = CType(FromBaseShape, Polygon)
               Return BaseAreaShapeToPointLayerDistance(FromPolygon, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is Ellipse Then
               Dim FromEllipse As Ellipse = CType(FromBaseShape, Ellipse)
               Return BaseAreaShapeToPointLayerDistance(FromEllipse, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is StraightRectangle Then
               ' As in the other dispatchers, the rectangle reaches the area worker as the polygon
               ' from ToPolygon.
               Dim FromPolygon As Polygon = CType(FromBaseShape, StraightRectangle).ToPolygon
               Return BaseAreaShapeToPointLayerDistance(FromPolygon, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is LineShape Then
               Dim FromPolyLine As LineShape = CType(FromBaseShape, LineShape)
               Return LineShapeToPointLayerDistance(FromPolyLine, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is MultiLine Then
               Dim FromMultiPolyLine As MultiLine = CType(FromBaseShape, MultiLine)
               Return MultiLineToPointLayerDistance(FromMultiPolyLine, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is PointShape Then
               Dim FromPointShape As PointShape = CType(FromBaseShape, PointShape)
               Return PointShapeToPointLayerDistance(FromPointShape, Distance, Unit, RecordNumbers)
           ElseIf TypeOf FromBaseShape Is MultiPoint Then
               Dim FromMultiPoint As MultiPoint = CType(FromBaseShape, MultiPoint)
               Return MultiPointToPointLayerDistance(FromMultiPoint, Distance, Unit, RecordNumbers)
           End If
       End Function

       ''' <summary>
       ''' Returns, in input order, the candidates whose polygons lie closer than Distance to the
       ''' area shape. Distance is in DistanceUnit. Unit is not a parameter here, so it resolves to
       ''' a member of the class. Example: with five candidates of which the second and fourth
       ''' match, Result is sized to five, filled at indexes 0 and 1, then trimmed to a length of
       ''' two.
       ''' </summary>
       Private Function AreaShapeToPolygonLayerDistance(ByVal FromAreaShape As BaseAreaShape, _
                                           ByVal Distance As Double, _
                                           ByVal DistanceUnit As MapLengthUnits, _
                                           ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           ' Sized for the case where every candidate matches, so writing at ResultCount can never
           ' run past the end. The unused tail is trimmed after the loop.
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchPolygon() As Polygon = New Polygon(0) {}
           ' A one-element array reused for every candidate, so each array-based lookup fetches
           ' exactly one record. Index 0 of each lookup's result belongs to that record.
           Dim SearchRecord() As Integer = New Integer(0) {}

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               ' Shortcut: if the area holds the record's whole bounding box, it holds the polygon
               ' too, so the record is accepted without loading geometry. As a result, a contained
               ' record is returned even when Distance is 0, while the measured branch needs a
               ' distance strictly below the limit.
               If FromAreaShape.Contains(GetBoundingBoxes(SearchRecord)(0)) Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               Else
                   ' Only records whose bounding box is not inside the area pay for loading their
                   ' polygon.
                   SearchPolygon = GetShapesPolygon(SearchRecord)
                   ' The comparison is strict: with Distance 10, a polygon exactly 10 away is
                   ' rejected and one 9.99 away is kept.
                   If FromAreaShape.DistanceTo(SearchPolygon(0), Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                       Result(ResultCount) = RecordNumbers(i)
                       ResultCount += 1
                   End If
               End If
           Next
           ' Trims the unused slots and keeps the matched entries in order. With no match,
           ' ResultCount is 0, the upper bound becomes -1 and an empty array is returned rather
           ' than Nothing.
           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' Same filter for a single line against polygon records. There is no bounding-box shortcut,
       ''' so every candidate's polygon is loaded and measured.
       ''' </summary>
       Private Function LineShapeToPolygonLayerDistance(ByVal FromLineShape As LineShape, _
                                                        ByVal Distance As Double, _
                                                        ByVal DistanceUnit As MapLengthUnits, _
                                                        ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchPolygon() As Polygon = New Polygon(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchPolygon = GetShapesPolygon(SearchRecord)
               ' Measured from the line to the record's polygon with the Shortest type; a record
               ' at exactly Distance is excluded.
               If FromLineShape.DistanceTo(SearchPolygon(0), Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next
           ReDim Preserve Result(ResultCount - 1)

           Return Result
       End Function

       ''' <summary>
       ''' Keeps a record when any one line of the multiline comes within Distance of its polygon.
       ''' The polygon is loaded once per record and reused for every line.
       ''' </summary>
       Private Function MultiLineToPolygonLayerDistance(ByVal FromMultiLine As MultiLine, _
                                                        ByVal Distance As Double, _
                                                        ByVal DistanceUnit As MapLengthUnits, _
                                                        ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchPolygon() As Polygon = New Polygon(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}
           Dim DistIsWithin As Boolean = False

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchPolygon = GetShapesPolygon(SearchRecord)
               ' Stops at the first qualifying line, leaving DistIsWithin True. Each failing line
               ' sets it back to False, so when every line is out of range the flag ends False.
               For Each SelectedLineShape As LineShape In FromMultiLine.Lines
                   If SelectedLineShape.DistanceTo(SearchPolygon(0), Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                       DistIsWithin = True
                       Exit For
                   Else
                       DistIsWithin = False
                   End If
               Next
               ' The record is appended once at most, however many lines qualify.
               If DistIsWithin = True Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next
           ReDim Preserve Result(ResultCount - 1)

           Return Result
       End Function

       ''' <summary>
       ''' Keeps records whose polygons lie within Distance of the single query point, loading each
       ''' candidate's polygon in turn and trimming Result at the end.
       ''' </summary>
       Private Function PointShapeToPolygonLayerDistance(ByVal FromPointShape As PointShape, _
                                                        ByVal Distance As Double, _
                                                        ByVal DistanceUnit As MapLengthUnits, _
                                                        ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchPolygon() As Polygon = New Polygon(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchPolygon = GetShapesPolygon(SearchRecord)
               If FromPointShape(SearchPolygon(0), Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next
           ReDim Preserve Result(ResultCount - 1)

           Return Result
       End Function

       ''' <summary>
       ''' A record qualifies as soon as one point of the multipoint is within Distance of its
       ''' polygon. The polygon is loaded once and shared by all the points.
       ''' </summary>
       Private Function MultiPointToPolygonLayerDistance(ByVal FromMultiPoint As MultiPoint, _
                                                        ByVal Distance As Double, _
                                                        ByVal DistanceUnit As MapLengthUnits, _
                                                        ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchPolygon() As Polygon = New Polygon(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}
           Dim DistIsWithin As Boolean = False

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchPolygon = GetShapesPolygon(SearchRecord)
               ' Exiting at the first qualifying point skips measuring the remaining points of the
               ' multipoint for this record.
               For Each SelectedPointShape As PointShape In FromMultiPoint.Points
                   If SelectedPointShape(SearchPolygon(0), Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                       DistIsWithin = True
                       Exit For
                   Else
                       DistIsWithin = False
                   End If
               Next
               If DistIsWithin = True Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next
           ReDim Preserve Result(ResultCount - 1)

           Return Result
       End Function

       ''' <summary>
       ''' Uses the same bounding-box shortcut as the polygon worker, then a per-line test. The
       ''' record's geometry comes back as a MultiLine, and the record is kept if any of its lines
       ''' is within Distance of the area.
       ''' </summary>
       Private Function AreaShapeToPolyLineLayerDistance(ByVal FromAreaShape As BaseAreaShape, _
                                                         ByVal Distance As Double, _
                                                         ByVal DistanceUnit As MapLengthUnits, _
                                                         ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchMultiLine() As MultiLine = New MultiLine(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}
           Dim DistIsWithin As Boolean = False

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               If FromAreaShape.Contains(GetBoundingBoxes(SearchRecord)(0)) Then     'if the polyline area is in the search area, add it without a distance check
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               Else
                   ' Loaded only when the shortcut fails. Index 0 is the single requested record.
                   SearchMultiLine = GetShapesMultiLine(SearchRecord)
                   ' Each component line of the record is measured separately against the whole
                   ' area, and the first one below Distance decides.
                   For Each SelectedLineShape As LineShape In SearchMultiLine(0).Lines
                       If SelectedLineShape.DistanceTo(FromAreaShape, Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                           DistIsWithin = True
                           Exit For
                       Else
                           DistIsWithin = False
                       End If
                   Next
                   If DistIsWithin = True Then
                       Result(ResultCount) = RecordNumbers(i)
                       ResultCount += 1
                   End If
               End If
           Next
           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' A record is kept when any of its component lines is closer than Distance to the query
       ''' line.
       ''' </summary>
       Private Function LineShapeToPolyLineLayerDistance(ByVal FromLineShape As LineShape, _
                                                         ByVal Distance As Double, _
                                                         ByVal DistanceUnit As MapLengthUnits, _
                                                         ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchMultiLine() As MultiLine = New MultiLine(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}
           Dim DistIsWithin As Boolean = False

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchMultiLine = GetShapesMultiLine(SearchRecord)
               ' With a record of three lines where the second is within range, only two distances
               ' are computed before the loop exits.
               For Each SelectedLineShape As LineShape In SearchMultiLine(0).Lines
                   If SelectedLineShape.DistanceTo(FromLineShape, Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                       DistIsWithin = True
                       Exit For
                   Else
                       DistIsWithin = False
                   End If
               Next
               If DistIsWithin = True Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next
           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' Tests each pairing of a record line with a query line, and keeps the record if any pair
       ''' is closer than Distance. For a record of 3 lines and a query of 2, up to 6 distances are
       ''' computed, fewer once a pair qualifies.
       ''' </summary>
       Private Function MultiLineToPolyLineLayerDistance(ByVal FromMultiLine As MultiLine, _
                                                          ByVal Distance As Double, _
                                                          ByVal DistanceUnit As MapLengthUnits, _
                                                          ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchMultiLine() As MultiLine = New MultiLine(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}
           Dim DistIsWithin As Boolean = False

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchMultiLine = GetShapesMultiLine(SearchRecord)
               For Each SelectedLineShape As LineShape In SearchMultiLine(0).Lines
                   ' Exit For here leaves only this inner loop. The check after it is what ends
                   ' the outer loop once a pair has qualified.
                   For Each ValueLineShape As LineShape In FromMultiLine.Lines
                       If SelectedLineShape.DistanceTo(ValueLineShape, Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                           DistIsWithin = True
                           Exit For
                       Else
                           DistIsWithin = False
                       End If
                   Next
                   ' Without this exit, the next record line would reset DistIsWithin to False on
                   ' its first failing pair and lose the match.
                   If DistIsWithin = True Then
                       Exit For
                   End If
               Next
               If DistIsWithin = True Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next
           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' Keeps polyline records that have at least one component line within Distance of the query
       ''' point.
       ''' </summary>
       Private Function PointShapeToPolyLineLayerDistance(ByVal FromPointShape As PointShape, _
                                                ByVal Distance As Double, _
                                                ByVal DistanceUnit As MapLengthUnits, _
                                                ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchMultiLine() As MultiLine = New MultiLine(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}
           Dim DistIsWithin As Boolean = False

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchMultiLine = GetShapesMultiLine(SearchRecord)
               For Each SelectedLineShape As LineShape In SearchMultiLine(0).Lines
                   If SelectedLineShape.DistanceTo(FromPointShape, Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                       DistIsWithin = True
                       Exit For
                   Else
                       DistIsWithin = False
                   End If
               Next
               If DistIsWithin = True Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next
           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' Each record line is measured against the whole multipoint in one DistanceTo call rather
       ''' than point by point. The first line below Distance accepts the record.
       ''' </summary>
       Private Function MultiPointToPolyLineLayerDistance(ByVal FromMultiPoint As MultiPoint, _
                                                ByVal Distance As Double, _
                                                ByVal DistanceUnit As MapLengthUnits, _
                                                ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchMultiLine() As MultiLine = New MultiLine(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}
           Dim DistIsWithin As Boolean = False

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchMultiLine = GetShapesMultiLine(SearchRecord)
               For Each SelectedLineShape As LineShape In SearchMultiLine(0).Lines
                   If SelectedLineShape.DistanceTo(FromMultiPoint, Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                       DistIsWithin = True
                       Exit For
                   Else
                       DistIsWithin = False
                   End If
               Next
               If DistIsWithin = True Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next
           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' Point records get no bounding-box shortcut: every candidate's point is loaded and
       ''' measured against the area, and records at exactly Distance are left out.
       ''' </summary>
       Private Function BaseAreaShapeToPointLayerDistance(ByVal BaseAreaShape As BaseAreaShape, _
                                           ByVal Distance As Double, _
                                           ByVal DistanceUnit As MapLengthUnits, _
                                           ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchPointShape() As PointShape = New PointShape(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchPointShape = GetShapesPointShape(SearchRecord)
               If BaseAreaShape.DistanceTo(SearchPointShape(0), Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next

           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' Loads each candidate's point and keeps it when the query line passes closer than Distance
       ''' to it.
       ''' </summary>
       Private Function LineShapeToPointLayerDistance(ByVal FromLineShape As LineShape, _
                                           ByVal Distance As Double, _
                                           ByVal DistanceUnit As MapLengthUnits, _
                                           ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchPointShape() As PointShape = New PointShape(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchPointShape = GetShapesPointShape(SearchRecord)
               If FromLineShape.DistanceTo(SearchPointShape(0), Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next

           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' This worker needs no flag: it appends the record directly inside the line loop. Exit For
       ''' right after the append stops a record from being added twice when several lines are in
       ''' range. Example: with Distance 5 and lines A and B both 2 away, the record is added on A
       ''' and B is never measured.
       ''' </summary>
       Private Function MultiLineToPointLayerDistance(ByVal FromMultiLine As MultiLine, _
                                           ByVal Distance As Double, _
                                           ByVal DistanceUnit As MapLengthUnits, _
                                           ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchPointShape() As PointShape = New PointShape(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchPointShape = GetShapesPointShape(SearchRecord)
               For Each SelectedLineShape As LineShape In FromMultiLine.Lines
                   If SelectedLineShape.DistanceTo(SearchPointShape(0), Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                       Result(ResultCount) = RecordNumbers(i)
                       ResultCount += 1
                       ' Leaving here moves on to the next candidate, so ResultCount never exceeds
                       ' the number of candidates and Result cannot overflow.
                       Exit For
                   End If
               Next
           Next
           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' Keeps point records that lie closer than Distance to the query point, one record lookup
       ''' per candidate.
       ''' </summary>
       Private Function PointShapeToPointLayerDistance(ByVal FromPointShape As PointShape, _
                                           ByVal Distance As Double, _
                                           ByVal DistanceUnit As MapLengthUnits, _
                                           ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchPointShape() As PointShape = New PointShape(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchPointShape = GetShapesPointShape(SearchRecord)
               If FromPointShape(SearchPointShape(0), Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next

           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' Keeps point records closer than Distance to the query multipoint, loading one record's
       ''' point per iteration. Result is trimmed as in the other workers.
       ''' </summary>
       Private Function MultiPointToPointLayerDistance(ByVal FromMultiPoint As MultiPoint, _
                                                       ByVal Distance As Double, _
                                                       ByVal DistanceUnit As MapLengthUnits, _
                                                       ByVal RecordNumbers() As Integer) As Integer()
           Dim ResultCount As Integer
           Dim Result() As Integer = New Integer(RecordNumbers.Length - 1) {}
           Dim SearchPointShape() As PointShape = New PointShape(0) {}
           Dim SearchRecord() As Integer = New Integer(0) {}

           For i As Integer = 0 To RecordNumbers.Length - 1
               SearchRecord(0) = RecordNumbers(i)
               SearchPointShape = GetShapesPointShape(SearchRecord)
               If SearchPointShape(0)(FromMultiPoint, Unit, DistanceUnit, DistanceTypes.Shortest) < Distance Then
                   Result(ResultCount) = RecordNumbers(i)
                   ResultCount += 1
               End If
           Next

           ReDim Preserve Result(ResultCount - 1)
           Return Result
       End Function

       ''' <summary>
       ''' Drops from a result array every record number listed in mDoNotDraw and keeps the rest in
       ''' order. ArrayList.Remove deletes only the first equal element and ignores absent values.
       ''' For example, Results {3, 7, 3} with mDoNotDraw {3, 9} gives {7, 3}. When mDoNotDraw is
       ''' Nothing, the same array instance is returned unchanged; otherwise a new array is built.
       ''' </summary>
       Private Function RemoveDoNotDrawFromResults(ByVal Results() As Integer) As Integer()
           If mDoNotDraw IsNot Nothing Then
               ' Copying into an ArrayList gives a resizable list to delete from and leaves the
               ' caller's array unmodified.
               Dim Temp As New ArrayList(Results)
               For i As Integer = 0 To mDoNotDraw.Length - 1
                   Temp.Remove(mDoNotDraw(i))
               Next
               ' Sized from what remains. If every entry was removed, the upper bound is -1 and
               ' Output is an empty array.
               Dim Output(Temp.Count - 1) As Integer
               ' CopyTo unboxes the remaining stored values back into the Integer array, starting
               ' at index 0.
               Temp.CopyTo(Output, 0)
               Return Output
           Else
               Return Results
           End If
       End Function

   End Class
