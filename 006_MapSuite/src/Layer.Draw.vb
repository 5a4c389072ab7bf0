' Chooses which shapefile records fall in a map view, thins them on a pixel grid, and draws line
' layers in stages that can be stopped and resumed. GetRecordNumbersFromStraightRectangle finds
' candidate records, either through an R-tree index file or by scanning the in-memory index
' records. It can also reset the mIsVisible and mVisibleLabels tables that the visibility queries
' read. Draw picks a threshold, fetches records only when both start indices are zero, and
' dispatches by shape type. For lines, PreDrawSingleLineLayer converts records to screen points
' once, and DrawSingleLineLayer paints them renderer by renderer, raising AfterRecordDrawing so a
' handler can stop it. A completed draw frees the cached point and symbol arrays; a stopped one
' keeps them so the next call can resume at the given indices.
Imports MapSuite.Geometry

Partial Public Class Layer
    Inherits BaseLayer
    Implements IDisposable

#Region " Fields "

    ''' <summary>
    ''' Record number for each entry in mSymbolsArrays and mPointsArrays. PreDrawSingleLineLayer
    ''' adds to all three lists together, so the same index refers to the same record, and
    ''' DrawSingleLineLayer passes this number to non-regular line symbols.
    ''' </summary>
    Private mSymbolsRecordNumbers As ArrayList

#End Region

#Region " Progressive Rendering "

    ''' <summary>
    ''' Raised by DrawSingleLineLayer after each group of mRecordsGroupCountForDrawing records. Its
    ''' third argument is the only thing that can turn that loop's returnValue to True, which stops
    ''' the draw so a later call can resume it.
    ''' </summary>
    Friend Event AfterRecordDrawing As AfterRecordDrawingEventHandler

    ''' <summary>
    ''' Returns the record numbers whose geometry may fall in the view, enlarged by
    ''' Misc.PercentBufferOfExtent so shapes just past the edge are still drawn. When
    ''' AffectRecordVisibility is True, mVisibleLabels and mIsVisible are replaced with empty
    ''' tables, so the following pre-draw pass can refill them for this view.
    ''' </summary>
    Friend Function GetRecordNumbersFromStraightRectangle(ByVal StraightRectangle As StraightRectangle, _
                                                          ByVal AffectRecordVisibility As Boolean, _
                                                          Optional ByVal MapRotation As Single = 0) As Integer()

        Dim tempStraightRectangle As New StraightRectangle(StraightRectangle.UpperLeftPoint.X, StraightRectangle.UpperLeftPoint.Y, StraightRectangle.LowerRightPoint.X, StraightRectangle.LowerRightPoint.Y)
        ' The buffer is applied to a copy, so the caller's rectangle is left unchanged.
        tempStraightRectangle.ScaleUp(Misc.PercentBufferOfExtent)

        'Using index
        If UsingIndex() Then
            Dim results(0) As Integer
            Dim Index As New MapSuiteRTree.RTree
            ' The R-tree sits next to the shapefile as its name plus ".idx"; the Overlap result is
            ' sorted ascending before it is returned.
            Dim openRet As Boolean = Index.Open(ShapeFileFunctions.ShapeFilePath & ShapeFileFunctions.ShapeName & ".idx", mReadonly)

            Try
                results = Index.Overlap(tempStraightRectangle.UpperLeftPoint.X, tempStraightRectangle.UpperLeftPoint.Y, tempStraightRectangle.LowerRightPoint.X, tempStraightRectangle.LowerRightPoint.Y)
                Array.Sort(results)
            Catch ex As Exception
                Throw ex
            Finally
                Index.Close()
            End Try

            Dim index_Closeret As Boolean = Index.Close()

            ' The number passed is only an initial capacity; an empty result still gets a capacity
            ' of 1.
            If AffectRecordVisibility Then
                If results.Length > 0 Then
                    mVisibleLabels = New Hashtable(results.Length - 1)
                    mIsVisible = New Hashtable(results.Length - 1)
                Else
                    mVisibleLabels = New Hashtable(1)
                    mIsVisible = New Hashtable(1)
                End If
            End If

            results = RemoveDoNotDrawFromResults(results)

            Return results

            'Using sorted Index
        Else
            ' Sized for the case where every index record matches, then trimmed with ReDim
            ' Preserve once counter is known.
            Dim results(ShapeFileFunctions.IndexRecs.Length - 1) As Integer
            Dim counter As Integer

            ' Without rotation, the buffered rectangle is the search box. With rotation, the
            ' rectangle is turned about its center and its envelope is used, which covers every
            ' point of the rotated rectangle.
            If MapRotation = 0 Then
                Me.mSearchLeft = tempStraightRectangle.UpperLeftPoint.X
                Me.mSearchTop = tempStraightRectangle.UpperLeftPoint.Y
                Me.mSearchRight = tempStraightRectangle.LowerRightPoint.X
                Me.mSearchBottom = tempStraightRectangle.LowerRightPoint.Y
            Else
                Dim polygon As MapSuite.Geometry.Polygon
                polygon = tempStraightRectangle.ToPolygon()
                polygon.Rotate(tempStraightRectangle.Center, MapRotation)
                Me.mSearchLeft = polygon.Envelope.UpperLeftPoint.X
                Me.mSearchTop = polygon.Envelope.UpperLeftPoint.Y
                Me.mSearchRight = polygon.Envelope.LowerRightPoint.X
                Me.mSearchBottom = polygon.Envelope.LowerRightPoint.Y
            End If

            ' A point record is tested as a single coordinate with Y growing upward, so it is
            ' inside when Left <= X <= Right and Bottom <= Y <= Top. Example: a search box with
            ' left 0, top 10, right 20 and bottom 0 keeps (5, 3) and skips (25, 3).
            If ShapeFileFunctions.ShapeType = ShapeTypeEnum.Point Or ShapeFileFunctions.ShapeType = ShapeTypeEnum.PointM Or ShapeFileFunctions.ShapeType = ShapeTypeEnum.PointZ Then
                For i As Integer = 0 To ShapeFileFunctions.IndexRecs.Length - 1

                    Me.mPointX = ShapeFileFunctions.IndexRecs(i).Point.X
                    Me.mPointY = ShapeFileFunctions.IndexRecs(i).Point.Y

                    If Me.mPointX >= Me.mSearchLeft And Me.mPointX <= Me.mSearchRight And Me.mPointY <= Me.mSearchTop And Me.mPointY >= Me.mSearchBottom Then
                    Else
                        ' With mAlwaysRenderAllRecords set, every record is kept whatever its
                        ' position.
                        If mAlwaysRenderAllRecords = False Then

                            Continue For
                        End If
                    End If

                    results(counter) = ShapeFileFunctions.IndexRecs(i).RecordNumber
                    counter += 1
                Next
            Else
                For i As Integer = 0 To ShapeFileFunctions.IndexRecs.Length - 1
                    Me.mBoxLeft = ShapeFileFunctions.IndexRecs(i).BoundingBox.UpperLeftPoint.X
                    Me.mBoxTop = ShapeFileFunctions.IndexRecs(i).BoundingBox.UpperLeftPoint.Y
                    Me.mBoxRight = ShapeFileFunctions.IndexRecs(i).BoundingBox.LowerRightPoint.X
                    Me.mBoxBottom = ShapeFileFunctions.IndexRecs(i).BoundingBox.LowerRightPoint.Y
                    ' A record is kept when any of these tests passes: one of the box's four
                    ' corners lies in the search box, one of several box-edge and search-edge
                    ' crossings occurs, or the search box's lower-left corner lies in the box.
                    ' Records failing all of them are skipped unless mAlwaysRenderAllRecords is
                    ' set.
                    If Me.mBoxRight >= Me.mSearchLeft And Me.mBoxRight <= Me.mSearchRight And Me.mBoxBottom <= Me.mSearchTop And Me.mBoxBottom >= Me.mSearchBottom Then
                    ElseIf Me.mBoxLeft >= Me.mSearchLeft And Me.mBoxLeft <= Me.mSearchRight And Me.mBoxBottom <= Me.mSearchTop And Me.mBoxBottom >= Me.mSearchBottom Then
                    ElseIf Me.mBoxLeft >= Me.mSearchLeft And Me.mBoxLeft <= Me.mSearchRight And Me.mBoxTop <= Me.mSearchTop And Me.mBoxTop >= Me.mSearchBottom Then
                    ElseIf Me.mBoxRight >= Me.mSearchLeft And Me.mBoxRight <= Me.mSearchRight And Me.mBoxTop <= Me.mSearchTop And Me.mBoxTop >= Me.mSearchBottom Then
                    ElseIf Me.mBoxLeft >= Me.mSearchLeft And Me.mBoxLeft <= Me.mSearchRight And Me.mSearchBottom <= Me.mBoxTop And Me.mSearchBottom >= Me.mBoxBottom Then
                    ElseIf Me.mBoxRight >= Me.mSearchLeft And Me.mBoxRight <= Me.mSearchRight And Me.mSearchTop <= Me.mBoxTop And Me.mSearchTop >= Me.mBoxBottom Then
                    ElseIf Me.mBoxBottom <= Me.mSearchTop And Me.mBoxBottom >= Me.mSearchBottom And Me.mSearchLeft >= Me.mBoxLeft And Me.mSearchLeft <= Me.mBoxRight Then
                    ElseIf Me.mBoxTop <= Me.mSearchTop And Me.mBoxTop >= Me.mSearchBottom And Me.mSearchRight >= Me.mBoxLeft And Me.mSearchRight <= Me.mBoxRight Then
                    ElseIf Me.mSearchLeft >= Me.mBoxLeft And Me.mSearchLeft <= Me.mBoxRight And Me.mSearchBottom <= Me.mBoxTop And Me.mSearchBottom >= Me.mBoxBottom Then
                    Else
                        If mAlwaysRenderAllRecords = False Then
                            Continue For
                        End If
                    End If

                    results(counter) = ShapeFileFunctions.IndexRecs(i).RecordNumber
                    counter += 1
                Next
            End If

            ' With no matches, counter is 0, and ReDim to -1 gives an empty array rather than
            ' Nothing.
            ReDim Preserve results(counter - 1)

            results = RemoveDoNotDrawFromResults(results)

            If AffectRecordVisibility Then

                If results.Length > 0 Then
                    mVisibleLabels = New Hashtable(results.Length - 1)
                    mIsVisible = New Hashtable(results.Length - 1)
                Else
                    mVisibleLabels = New Hashtable(1)
                    mIsVisible = New Hashtable(1)
                End If
            End If

            Return results
        End If

    End Function
#End Region 'Progressive Rendering

    ''' <summary>
    ''' Returns array of shownlabels recnums
    ''' </summary>
    Public Function GetRecordNumbersWithVisibleLabel() As Integer()
        ' mVisibleLabels maps each record number to itself, so its values are the record numbers,
        ' and an empty table yields an empty array. PreDrawSingleLineLayer fills it whenever the
        ' threshold has label renderers.
        Dim labels(mVisibleLabels.Count - 1) As Integer
        mVisibleLabels.Values.CopyTo(labels, 0)
        Array.Sort(labels)
        Return labels
    End Function

    ''' <summary>
    ''' Returns visible recnums
    ''' </summary>
    Public Function GetVisibleRecordNumbers() As Integer()
        ' Keys of mIsVisible, sorted ascending. The table is reset by a query with
        ' AffectRecordVisibility True and filled as records are prepared for drawing, so it
        ' reflects the last draw.
        Dim visibleRecordNumbers(mIsVisible.Count - 1) As Integer
        mIsVisible.Keys.CopyTo(visibleRecordNumbers, 0)
        Array.Sort(visibleRecordNumbers)
        Return visibleRecordNumbers
    End Function

    ''' <summary>
    ''' Queries without resetting the visibility tables, then keeps only the records the last draw
    ''' marked in mIsVisible, in query order. Example: a query result of [3, 7, 9] with mIsVisible
    ''' holding 7 and 9 returns [7, 9].
    ''' </summary>
    Friend Function GetVisibleRecordNumbersFromStraightRectangle(ByVal StraightRectangle As StraightRectangle, Optional ByVal MapRotation As Single = 0) As Integer()
        Dim tempRecordNumbers() As Integer = GetRecordNumbersFromStraightRectangle(StraightRectangle, False, MapRotation)
        Dim tempVisibleRecNums(tempRecordNumbers.Length - 1) As Integer
        Dim counter As Integer

        For i As Integer = 0 To tempRecordNumbers.GetLength(0) - 1
            If mIsVisible.ContainsKey(tempRecordNumbers(i)) Then
                tempVisibleRecNums(counter) = tempRecordNumbers(i)
                counter += 1
            End If
        Next
        ReDim Preserve tempVisibleRecNums(counter - 1)

        Return tempVisibleRecNums
    End Function

    ''' <summary>
    ''' Picks at most one new record per grid cell of GridSize pixels across the view, giving a
    ''' thinned sample of records. Cells are aligned to the layer's Extent rather than to the view,
    ''' so panning reproduces the same cells.
    ''' </summary>
    Friend Function GetSampleRecordNumbers(ByVal ExtentR As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer, ByVal GridSize As Integer) As Integer()

        Dim hashTable As New Hashtable
        Dim worldBeginCoord As PointR
        Dim wordEndCoord As PointR

        ' Gives the width of GridSize pixels in world units, as the X distance between the world
        ' positions of screen pixels 0 and GridSize on row 0.
        worldBeginCoord = MapGeometry.ToWorldCoordinates(ExtentR, MapWidth, MapHeight, 0, 0)
        wordEndCoord = MapGeometry.ToWorldCoordinates(ExtentR, MapWidth, MapHeight, GridSize, 0)
        Dim worldGridSize As Double = wordEndCoord.X - worldBeginCoord.X

        Dim startX As Double
        Dim endX As Double
        Dim startY As Double
        Dim endY As Double

        ' Snaps the first column to the grid anchored at Extent's left edge. Example: with Extent
        ' left 0, view left 25 and cell 10, Floor(2.5) = 2, so startX = 20.
        If ExtentR.UpperLeftPoint.X > Extent.UpperLeftPoint.X Then
            startX = Math.Floor(Math.Abs((Extent.UpperLeftPoint.X - ExtentR.UpperLeftPoint.X) / worldGridSize))
            startX = Extent.UpperLeftPoint.X + startX * worldGridSize
            ' When the view stops short of the layer's right edge, the columns run one cell past
            ' the view width. Otherwise they stop at the last cell that starts before Extent's
            ' right edge. Example: with Extent right 100, startX 20 and cell 10, Ceiling(8) - 1 =
            ' 7, so endX = 90.
            If ExtentR.UpperRightPoint.X < Extent.UpperRightPoint.X Then
                endX = startX + ExtentR.Width + worldGridSize
            Else
                endX = startX + worldGridSize * (Math.Ceiling((Extent.UpperRightPoint.X - startX) / worldGridSize) - 1)
            End If
        Else
            ' The view starts at or left of the layer, so columns begin at Extent's left edge and
            ' span its full width.
            startX = Extent.UpperLeftPoint.X
            endX = startX + worldGridSize * (Math.Ceiling(Extent.Width / worldGridSize) - 1)
        End If

        ' Rows are built the same way, upward from Extent's lower Y edge.
        If ExtentR.LowerLeftPoint.Y > Extent.LowerLeftPoint.Y Then
            startY = Math.Floor(Math.Abs((Extent.LowerLeftPoint.Y - ExtentR.LowerLeftPoint.Y) / worldGridSize))
            startY = Extent.LowerLeftPoint.Y + startY * worldGridSize
            If ExtentR.UpperLeftPoint.Y < Extent.UpperLeftPoint.Y Then
                endY = startY + ExtentR.Height + worldGridSize
            Else
                endY = startY + worldGridSize * (Math.Ceiling((Extent.UpperLeftPoint.Y - startY) / worldGridSize) - 1)
            End If
        Else
            startY = Extent.LowerLeftPoint.Y
            endY = startY + worldGridSize * (Math.Ceiling(Extent.Height / worldGridSize) - 1)
        End If

        ' Candidate records come from the unrotated view and leave the visibility tables
        ' untouched. Bounding boxes are read by zero-based index, hence the minus one on each
        ' record number.
        Dim recordNumbers As Integer() = Me.GetRecordNumbersFromStraightRectangle(New StraightRectangle(ExtentR), False)
        Dim recordsBoundingBoxes(recordNumbers.Length - 1) As RectangleR
        Dim counter As Integer

        For counter = 0 To recordNumbers.GetLength(0) - 1
            recordsBoundingBoxes(counter) = ShapeFileFunctions.QueryBoundingBoxByRecordNumber(recordNumbers(counter) - 1).ToRectangleR()
        Next

        Dim x As Double = startX
        While x <= endX

            Dim y As Double = startY
            While y <= endY

                For counter = 0 To recordsBoundingBoxes.Length - 1

                    Dim recordBoundingBox As RectangleR = recordsBoundingBoxes(counter)
                    Dim gridRectangle = New RectangleR(x, y + worldGridSize, x + worldGridSize, y)

                    ' Each cell has (x, y) as its lower-left corner. The first candidate in record
                    ' order whose box meets the cell and that is not yet chosen is taken, and Exit
                    ' For moves on to the next cell, so each cell adds at most one record.
                    If gridRectangle.IntersectsWith(recordBoundingBox) AndAlso Not hashTable.ContainsKey(recordNumbers(counter)) Then

                        hashTable.Add(recordNumbers(counter), recordNumbers(counter))

                        Exit For
                    End If

                Next counter
                y += worldGridSize
            End While
            x += worldGridSize
        End While

        ' The table's keys are the chosen record numbers, returned in ascending order.
        Dim sampleRecordNumbers(hashTable.Count - 1) As Integer

        hashTable.Keys.CopyTo(sampleRecordNumbers, 0)

        Array.Sort(sampleRecordNumbers)

        Return sampleRecordNumbers
    End Function

    ''' <summary>
    ''' Draws the layer's records inside StraightRectangle onto G. Returns True when finished or
    ''' when there is nothing to draw, and False when a handler stopped the draw. A call with both
    ''' start indices at zero begins a new draw; other values resume the previous one from the data
    ''' that first call cached.
    ''' </summary>
    Friend Function Draw(ByVal G As GalriLix.Drawing.GraphicsX, _
                         ByVal StraightRectangle As StraightRectangle, _
                         ByVal MapWidth As Single, _
                         ByVal MapHeight As Single, _
                         ByVal MapUnit As MapLengthUnits, _
                         ByVal StartRenderIndex As Integer, _
                         ByVal StartRecordIndex As Integer, _
                         Optional ByVal MapRotation As Single = 0) As Boolean


        Dim returnValue As Boolean = True

        ' Timing stops only on a completed draw, whose elapsed time is then stored with
        ' setShapeRenderTime.
        mStopWatchRender.Start("")

        'If the tempStraightRectangle corners do not intersect with the bounding box of the entire dataset
        'then just leave the function.
        If UsingIndex() = False Then
            ' Without an R-tree, the buffered view is first tested against the whole shapefile
            ' extent, skipping the per-record scan when the two cannot meet. It uses the same
            ' corner and edge tests as the scan, with the dataset extent in place of a record box.
            Dim tempStraightRectangle As New StraightRectangle(StraightRectangle.UpperLeftPoint.X, StraightRectangle.UpperLeftPoint.Y, StraightRectangle.LowerRightPoint.X, StraightRectangle.LowerRightPoint.Y)
            tempStraightRectangle.ScaleUp(Misc.PercentBufferOfExtent)
            Dim tempStr_UpperLeftPoint_X As Double = tempStraightRectangle.UpperLeftPoint.X
            Dim tempStr_UpperLeftPoint_Y As Double = tempStraightRectangle.UpperLeftPoint.Y
            Dim tempStr_LowerRightPoint_X As Double = tempStraightRectangle.LowerRightPoint.X
            Dim tempStr_LowerRightPoint_Y As Double = tempStraightRectangle.LowerRightPoint.Y
            Dim tempExtent_UpperLeftPoint_X As Double = ShapeFileFunctions.Extent.UpperLeftPoint.X
            Dim tempExtent_UpperLeftPoint_Y As Double = ShapeFileFunctions.Extent.UpperLeftPoint.Y
            Dim tempExtent_LowerRightPoint_X As Double = ShapeFileFunctions.Extent.LowerRightPoint.X
            Dim tempExtent_LowerRightPoint_Y As Double = ShapeFileFunctions.Extent.LowerRightPoint.Y

            If tempExtent_LowerRightPoint_X >= tempStr_UpperLeftPoint_X And tempExtent_LowerRightPoint_X <= tempStr_LowerRightPoint_X And tempExtent_LowerRightPoint_Y <= tempStr_UpperLeftPoint_Y And tempExtent_LowerRightPoint_Y >= tempStr_LowerRightPoint_Y Then
            ElseIf tempExtent_UpperLeftPoint_X >= tempStr_UpperLeftPoint_X And tempExtent_UpperLeftPoint_X <= tempStr_LowerRightPoint_X And tempExtent_LowerRightPoint_Y <= tempStr_UpperLeftPoint_Y And tempExtent_LowerRightPoint_Y >= tempStr_LowerRightPoint_Y Then
            ElseIf tempExtent_UpperLeftPoint_X >= tempStr_UpperLeftPoint_X And tempExtent_UpperLeftPoint_X <= tempStr_LowerRightPoint_X And tempExtent_UpperLeftPoint_Y <= tempStr_UpperLeftPoint_Y And tempExtent_UpperLeftPoint_Y >= tempStr_LowerRightPoint_Y Then
            ElseIf tempExtent_LowerRightPoint_X >= tempStr_UpperLeftPoint_X And tempExtent_LowerRightPoint_X <= tempStr_LowerRightPoint_X And tempExtent_UpperLeftPoint_Y <= tempStr_UpperLeftPoint_Y And tempExtent_UpperLeftPoint_Y >= tempStr_LowerRightPoint_Y Then
            ElseIf tempExtent_UpperLeftPoint_X >= tempStr_UpperLeftPoint_X And tempExtent_UpperLeftPoint_X <= tempStr_LowerRightPoint_X And tempStr_LowerRightPoint_Y <= tempExtent_UpperLeftPoint_Y And tempStr_LowerRightPoint_Y >= tempExtent_LowerRightPoint_Y Then
            ElseIf tempExtent_LowerRightPoint_X >= tempStr_UpperLeftPoint_X And tempExtent_LowerRightPoint_X <= tempStr_LowerRightPoint_X And tempStr_UpperLeftPoint_Y <= tempExtent_UpperLeftPoint_Y And tempStr_UpperLeftPoint_Y >= tempExtent_LowerRightPoint_Y Then
            ElseIf tempExtent_LowerRightPoint_Y <= tempStr_UpperLeftPoint_Y And tempExtent_LowerRightPoint_Y >= tempStr_LowerRightPoint_Y And tempStr_UpperLeftPoint_X >= tempExtent_UpperLeftPoint_X And tempStr_UpperLeftPoint_X <= tempExtent_LowerRightPoint_X Then
            ElseIf tempExtent_UpperLeftPoint_Y <= tempStr_UpperLeftPoint_Y And tempExtent_UpperLeftPoint_Y >= tempStr_LowerRightPoint_Y And tempStr_LowerRightPoint_X >= tempExtent_UpperLeftPoint_X And tempStr_LowerRightPoint_X <= tempExtent_LowerRightPoint_X Then
            ElseIf tempStr_UpperLeftPoint_X >= tempExtent_UpperLeftPoint_X And tempStr_UpperLeftPoint_X <= tempExtent_LowerRightPoint_X And tempStr_LowerRightPoint_Y <= tempExtent_UpperLeftPoint_Y And tempStr_LowerRightPoint_Y >= tempExtent_LowerRightPoint_Y Then
            Else
                If mAlwaysRenderAllRecords = False Then
                    Return True
                End If
            End If

        End If

        'Get the proper threshold for this StraightRectangle
        Dim CurrentThreshold As Threshold = GetCurrentThresholdBasedOnThresholdUnit(StraightRectangle, Me.Unit, CInt(MapWidth))

        ' No threshold fits the current scale, so the layer draws nothing and reports completion.
        If CurrentThreshold Is Nothing Then
            Return True
        End If

        ' Only a fresh draw queries records and resets the visibility tables; a resumed call
        ' reuses mRecordNumbers and the screen data prepared from it.
        If StartRenderIndex = 0 And StartRecordIndex = 0 Then
            'Get an array of record numbers to draw
            mRecordNumbers = GetRecordNumbersFromStraightRectangle(StraightRectangle, True, MapRotation)

        End If

        If CurrentThreshold Is Nothing Then
        Else

            Dim RecordNumbers() As Integer = mRecordNumbers

            Dim StraightExtent As New MapSuite.Geometry.StraightRectangle(ShapeFileFunctions.Extent.UpperLeftPoint.X, _
                                                                          ShapeFileFunctions.Extent.UpperLeftPoint.Y, _
                                                                          ShapeFileFunctions.Extent.LowerRightPoint.X, _
                                                                          ShapeFileFunctions.Extent.LowerRightPoint.Y)

            If mRecordNumbers.Length > 0 Then
                'There are records to draw

                Me.mIsWithinMapExtent = True
                ' Only line layers receive StartRenderIndex; the other shape types get just the
                ' record index.
                Select Case ShapeFileFunctions.ShapeType
                    Case ShapeTypeEnum.PolyLine, ShapeTypeEnum.PolyLineZ, ShapeTypeEnum.PolyLineM
                        returnValue = Me.DrawLineLayer(mRecordNumbers, G, CurrentThreshold, StraightRectangle, MapWidth, MapHeight, MapUnit, StartRenderIndex, StartRecordIndex, MapRotation)
                    Case ShapeTypeEnum.Polygon, ShapeTypeEnum.PolygonZ, ShapeTypeEnum.PolygonM
                        returnValue = Me.DrawPolygonLayer(mRecordNumbers, G, CurrentThreshold, StraightRectangle, MapWidth, MapHeight, MapUnit, StartRecordIndex, MapRotation)
                    Case ShapeTypeEnum.Point, ShapeTypeEnum.PointZ, ShapeTypeEnum.PointM
                        returnValue = Me.DrawPointLayer(mRecordNumbers, G, CurrentThreshold, StraightRectangle, MapWidth, MapHeight, MapUnit, StartRecordIndex, MapRotation)
                    Case ShapeTypeEnum.MultiPoint, ShapeTypeEnum.MultiPointZ, ShapeTypeEnum.MultiPointM
                        returnValue = Me.DrawMultiPointLayer(mRecordNumbers, G, CurrentThreshold, StraightRectangle, MapWidth, MapHeight, MapUnit, StartRecordIndex, MapRotation)
                End Select

            Else
                Me.mIsWithinMapExtent = False
            End If

            ' On completion the per-draw caches are released. After a stopped draw they are kept,
            ' because a resumed call with non-zero start indices skips PreDrawSingleLineLayer and
            ' reads them directly.
            If returnValue Then

                'End timing the render layer
                mStopWatchRender.Done()
                setShapeRenderTime(Math.Round(mStopWatchRender.ElapsedTime(), 4))

                If Not (Me.mSymbolsArrays Is Nothing) Then
                    Me.mSymbolsArrays.Clear()
                End If
                Me.mSymbolsArrays = Nothing

                If Not (Me.mPointsArrays Is Nothing) Then
                    Me.mPointsArrays.Clear()
                End If
                Me.mPointsArrays = Nothing
                Me.mRecordPartsNumber = Nothing
                Return returnValue
            End If

            'If returnvalue = false then that means the draw was canceled by a requery
            Return False
        End If

    End Function

    Private Function DrawLineLayer(ByVal RecordNumbers As Integer(), ByRef G As GalriLix.Drawing.GraphicsX, ByVal CurrentThreshold As Threshold, ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal MapUnit As MapLengthUnits, ByVal StartRenderIndex As Integer, ByVal StartRecordIndex As Integer, Optional ByVal MapRotation As Single = 0) As Boolean
        Dim returnValue As Boolean = True
        ' mIsPolyLineMultiPart selects DrawSingleLineLayer, otherwise the multi-line routines are
        ' used. With progressive drawing off, the variant without cancel runs and the result stays
        ' True.
        If mIsPolyLineMultiPart = True Then
            If mProgressiveRecordsDrawingEnabled Then

                returnValue = DrawSingleLineLayer(G, CurrentThreshold, RecordNumbers, StraightRectangle, MapWidth, MapHeight, MapUnit, StartRenderIndex, StartRecordIndex, MapRotation)

            Else

                Me.DrawSingleLineLayerWithoutCancel(G, CurrentThreshold, RecordNumbers, StraightRectangle, MapWidth, MapHeight, MapUnit, MapRotation)

            End If
        Else
            If mProgressiveRecordsDrawingEnabled Then
                returnValue = Me.DrawMultiLineLayer(G, CurrentThreshold, RecordNumbers, StraightRectangle, MapWidth, MapHeight, MapUnit, StartRenderIndex, StartRecordIndex, MapRotation)
            Else
                Me.DrawMultiLineLayerWithoutCancel(G, CurrentThreshold, RecordNumbers, StraightRectangle, MapWidth, MapHeight, MapUnit, MapRotation)
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Paints renderer by renderer, drawing every record's symbols for one renderer before moving
    ''' on, so earlier renderers lie underneath later ones. Resuming starts at StartRecordIndex
    ''' within StartRenderIndex, and later renderers start from record 0. Selected features are
    ''' drawn last, on top, and only when the loops run to the end.
    ''' </summary>
    Private Function DrawSingleLineLayer(ByRef G As GalriLix.Drawing.GraphicsX, _
                          ByVal CurrentThreshold As Threshold, _
                          ByVal RecordNumbers As Integer(), _
                          ByVal StraightRectangle As StraightRectangle, _
                          ByVal MapWidth As Single, _
                          ByVal MapHeight As Single, _
                          ByVal MapUnit As MapLengthUnits, _
                          ByVal StartRenderIndex As Integer, _
                          ByVal StartRecordIndex As Integer, _
                          Optional ByVal MapRotation As Single = 0) As Boolean
        ' Screen points and symbols are built only on a fresh start; a resumed call reuses
        ' mPointsArrays, mSymbolsArrays and mSelectedPointsArrays.
        If StartRenderIndex = 0 And StartRecordIndex = 0 Then
            Me.PreDrawSingleLineLayer(CurrentThreshold, RecordNumbers, StraightRectangle, MapWidth, MapHeight, MapRotation)
        End If

        Dim returnValue As Boolean = False
        For renderIndex As Integer = StartRenderIndex To CurrentThreshold.SymbolRenderers.Count - 1
            For recordIndex As Integer = StartRecordIndex To mSymbolsArrays.Count - 1
                ' StartRenderIndex is raised in step with renderIndex, so this test skips records
                ' that have no symbol collection for the current renderer.
                If Me.mSymbolsArrays(recordIndex) Is Nothing = False AndAlso CType(Me.mSymbolsArrays(recordIndex), SymbolCollection()).Length - 1 >= StartRenderIndex Then
                    Dim tempPolyLineSymbols() As SymbolCollection = CType(Me.mSymbolsArrays(recordIndex), SymbolCollection())
                    Dim counter2 As Integer
                    For counter2 = 0 To tempPolyLineSymbols(renderIndex).Count - 1
                        'Draw the line symbol
                        Dim lineSymbol As LineSymbol
                        ' A symbol that is not a LineSymbol fails the cast and ends the draw with
                        ' an exception.
                        Try
                            lineSymbol = CType(tempPolyLineSymbols(renderIndex)(counter2), LineSymbol)
                        Catch ex As Exception
                            lineSymbol = Nothing
                        End Try
                        If lineSymbol Is Nothing Then Throw New Exception("DrawSingleLineLayer can only draw LineSymbols")
                        Dim tempArrayPF As GalriLix.Drawing.PointF() = CType(Me.mPointsArrays(recordIndex), GalriLix.Drawing.PointF())
                        ' A line needs at least two points. Regular-style lines go straight to the
                        ' pen; other styles draw themselves and receive the record number.
                        If tempArrayPF Is Nothing = False AndAlso tempArrayPF.Length > 1 Then

                            If lineSymbol.Style = StyleType.Regular Then
                                If tempArrayPF.Length = 2 Then
                                    G.DrawLine(lineSymbol.Pen, tempArrayPF(0).X, tempArrayPF(0).Y, tempArrayPF(1).X, tempArrayPF(1).Y)
                                Else
                                    G.DrawLines(lineSymbol.Pen, tempArrayPF)
                                End If
                            Else
                                lineSymbol.Draw(G, tempArrayPF, CInt(Me.mSymbolsRecordNumbers(recordIndex)))
                            End If
                        End If
                    Next
                End If

                ' Every mRecordsGroupCountForDrawing records, skipping index 0, handlers get the
                ' current position. Example: a group count of 50 raises the event at record
                ' indices 50, 100 and so on. The count must be non-zero, because Integer Mod by
                ' zero throws.
                If recordIndex Mod mRecordsGroupCountForDrawing = 0 And recordIndex <> 0 Then
                    RaiseEvent AfterRecordDrawing(recordIndex, renderIndex, returnValue)

                End If
                ' Only the event handler can set returnValue. True stops drawing here and returns
                ' False, leaving the caches in place for a resumed call.
                If returnValue Then
                    Return False
                End If
            Next
            ' Resumption applies only to the first renderer pass; the next renderer starts from
            ' the first record.
            StartRecordIndex = 0
            StartRenderIndex += 1
        Next

        ' PreDrawSingleLineLayer kept selected records apart and unthinned; each is stroked with
        ' every entry of SelectSymbols, and the For Each fails on any entry that is not a
        ' LineSymbol.
        For i As Integer = 0 To mSelectedPointsArrays.Count - 1
            For Each selectedSymbol As LineSymbol In SelectSymbols

                Dim tempPoints As GalriLix.Drawing.PointF() = CType(mSelectedPointsArrays(i), GalriLix.Drawing.PointF())
                If tempPoints.Length > 1 Then
                    If selectedSymbol.Style = StyleType.Regular Then
                        G.DrawLines(selectedSymbol.Pen, tempPoints)
                    Else
                        selectedSymbol.Draw(G, tempPoints)
                    End If
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Converts each record to screen points and gathers its symbols. Unselected records fill
    ''' mPointsArrays, mSymbolsArrays and mSymbolsRecordNumbers, and selected ones fill
    ''' mSelectedPointsArrays, while visibility is recorded in mIsVisible and mVisibleLabels. The
    ''' rectangle's corners are the world positions of screen (0, 0) and (MapWidth, MapHeight).
    ''' </summary>
    Private Sub PreDrawSingleLineLayer(ByVal CurrentThreshold As Threshold, ByVal RecordNumbers As Integer(), ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, Optional ByVal MapRotation As Single = 0)
        Dim tempExtent_UpperLeftPoint_X As Double = StraightRectangle.UpperLeftPoint.X
        Dim tempExtent_UpperLeftPoint_Y As Double = StraightRectangle.UpperLeftPoint.Y
        Dim tempExtent_LowerRightPoint_X As Double = StraightRectangle.LowerRightPoint.X
        Dim tempExtent_LowerRightPoint_Y As Double = StraightRectangle.LowerRightPoint.Y

        Me.mPointsArrays = New ArrayList
        mSelectedPointsArrays = New ArrayList
        Dim CenterPoint As New GalriLix.Drawing.PointF
        CenterPoint.X = CSng(MapWidth / 2)
        CenterPoint.Y = CSng(MapHeight / 2)
        Me.mSymbolsArrays = New ArrayList
        Me.mSymbolsRecordNumbers = New ArrayList

        ' Each record runs in its own Try with an empty Catch. A failing record, such as a
        ' duplicate record number that makes a Hashtable Add throw, is skipped and the rest are
        ' still prepared.
        For i As Integer = 0 To RecordNumbers.Length - 1
            Try
                ' Label visibility is recorded before the selection and symbol checks, so it
                ' includes selected records and records that end up with no symbols.
                If CurrentThreshold.LabelRenderers.Count > 0 Then
                    Me.mVisibleLabels.Add(RecordNumbers(i), RecordNumbers(i))
                End If
                If Me.mIsSelected.ContainsKey(RecordNumbers(i)) = False Then
                    'if the feature at this recordnumber is not selected
                    'draw it with the normal symbols in its record

                    'The VisibleRecords hashtable keeps track of all
                    'visible records in the resultset. It makes toc rendering faster.

                    Dim tempSymbolCollections As SymbolCollection() = Me.GetSymbolsBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(i) - 1)
                    ' Records with no symbol collection are neither marked visible nor drawn.
                    If tempSymbolCollections.Length = 0 Then Continue For

                    Me.mIsVisible.Add(RecordNumbers(i), RecordNumbers(i))

                    'Query the polytype out of the shape file given the extent information given
                    Dim tempPolyType As MultiObject = Me.ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbers(i) - 1)

                    Dim ScreenPoints(tempPolyType.NumberOfPoints - 1) As GalriLix.Drawing.PointF
                    Dim KeptScreenPoints As New ArrayList(tempPolyType.NumberOfPoints - 1)
                    Dim currectIndex As Integer = 0 'index in ScreenPoints that increments after every value
                    For j As Integer = 0 To tempPolyType.NumberOfPoints - 1
                        ' Maps world to screen linearly; since bottom lies below top in world
                        ' units, the Y factor is negative and Y is flipped. Example: a view with
                        ' left 0, top 100, right 200 and bottom 0 on a 400 by 200 map sends (50,
                        ' 75) to X = 50 * 2 = 100 and Y = (75 - 100) * (200 / -100) = 50.
                        ScreenPoints(currectIndex).X = CSng((tempPolyType.Points(j).X - tempExtent_UpperLeftPoint_X) * (MapWidth / (tempExtent_LowerRightPoint_X - tempExtent_UpperLeftPoint_X)))
                        ScreenPoints(currectIndex).Y = CSng((tempPolyType.Points(j).Y - tempExtent_UpperLeftPoint_Y) * (MapHeight / (tempExtent_LowerRightPoint_Y - tempExtent_UpperLeftPoint_Y)))
                        If MapRotation <> 0.0F Then
                            ' Rotation is about the screen center, with MapRotation given in
                            ' degrees.
                            ScreenPoints(currectIndex) = RotatePointF(ScreenPoints(currectIndex), CenterPoint, MapSuite.Geometry.Conversion.DegreesToRadians(MapRotation))
                        End If
                        ' The first and last points are always kept. An interior point is dropped
                        ' when it rounds to the same pixel as the point just before it (the
                        ' previous computed point, not the previous kept one). Example: (10.2,
                        ' 5.0) and then (10.4, 5.3) both round to (10, 5), so the second is
                        ' dropped.
                        If currectIndex > 0 And currectIndex <> tempPolyType.NumberOfPoints - 1 Then
                            If Math.Round(ScreenPoints(currectIndex).X, 0) <> Math.Round(ScreenPoints(currectIndex - 1).X, 0) Or Math.Round(ScreenPoints(currectIndex).Y, 0) <> Math.Round(ScreenPoints(currectIndex - 1).Y, 0) Then
                                KeptScreenPoints.Add(ScreenPoints(currectIndex))
                            End If
                        Else
                            KeptScreenPoints.Add(ScreenPoints(currectIndex))
                        End If
                        currectIndex += 1
                    Next


                    Dim newArray(KeptScreenPoints.Count - 1) As GalriLix.Drawing.PointF
                    KeptScreenPoints.CopyTo(newArray)

                    ' The three lists are added together, after every step that could throw, so
                    ' the same index refers to the same record in each.
                    mPointsArrays.Add(newArray)
                    mSymbolsArrays.Add(tempSymbolCollections)
                    mSymbolsRecordNumbers.Add(RecordNumbers(i))


                Else
                    'Draw all the selected symbols in this record
                    Me.mIsVisible.Add(RecordNumbers(i), RecordNumbers(i))

                    'Query the polytype out of the shape file given the extent information given
                    Dim tempPolyType As MultiObject = Me.ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbers(i) - 1)

                    Dim ScreenPoints(tempPolyType.NumberOfPoints - 1) As GalriLix.Drawing.PointF
                    Dim currectIndex As Integer = 0 'index in ScreenPoints that increments after every value
                    For j As Integer = 0 To tempPolyType.NumberOfPoints - 1
                        ScreenPoints(currectIndex).X = CSng((tempPolyType.Points(j).X - tempExtent_UpperLeftPoint_X) * (MapWidth / (tempExtent_LowerRightPoint_X - tempExtent_UpperLeftPoint_X)))
                        ScreenPoints(currectIndex).Y = CSng((tempPolyType.Points(j).Y - tempExtent_UpperLeftPoint_Y) * (MapHeight / (tempExtent_LowerRightPoint_Y - tempExtent_UpperLeftPoint_Y)))
                        If MapRotation <> 0.0F Then ScreenPoints(currectIndex) = RotatePointF(ScreenPoints(currectIndex), CenterPoint, MapSuite.Geometry.Conversion.DegreesToRadians(MapRotation))
                        currectIndex += 1
                    Next
                    mSelectedPointsArrays.Add(ScreenPoints)
                End If
            Catch ex As System.Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Scratch values for the search box and for the current record's box or point during the scan
    ''' in GetRecordNumbersFromStraightRectangle. They live on the instance and are overwritten by
    ''' each scan.
    ''' </summary>
    Private mBoxRight As Double
    Private mBoxBottom As Double
    Private mSearchLeft As Double
    Private mSearchTop As Double
    Private mSearchRight As Double
    Private mSearchBottom As Double
    Private mPointX As Double
    Private mPointY As Double
    Private mBoxLeft As Double
    Private mBoxTop As Double

End Class
