' Renders the records of one layer onto a GalriLix graphics surface: polygon records with area
' symbols and optional dot-density fills, and point and multipoint records with point symbols.
' Each record loop takes 1-based record numbers, gets symbol collections from
' GetSymbolsBasedOnRenderers, and fetches shapes through ShapeFileFunctions by the number minus
' one. Projection coordinates become pixels by linear scaling against the StraightRectangle
' extent, and each record is entered in mVisibleLabels and mIsVisible as it is handled. Selected
' polygon and point records are queued in mSelectedArray and drawn last with SelectSymbols, while
' multipoint records draw their selection inline. The WithCancel variants raise AfterRecordDrawing
' every mRecordsGroupCountForDrawing records and return False once isCanceled is True; the
' dispatchers choose them when mProgressiveRecordsDrawingEnabled is set.
Option Strict On
Option Explicit On

Imports GeoRaster

Imports System.IO
Imports System.Drawing.Printing

Imports System.Runtime.InteropServices

Imports System.Data.SqlClient

Imports MapSuite.Geometry

Partial Public Class Layer
    Inherits BaseLayer
    Implements IDisposable

#Region "Methods"

    ''' <summary>
    ''' Draws polygon records from StartRecordIndex onward in two passes: unselected records at once
    ''' with their renderer symbols, then every queued selected record with SelectSymbols so the
    ''' selection paints over its neighbours. Returns False if the cancel flag is set after any
    ''' record, and True once both passes finish.
    ''' </summary>
    Private Function DrawPolygonLayerWithCancel(ByVal RecordNumbers() As Int32, ByRef G As GalriLix.Drawing.GraphicsX, ByVal CurrentThreshold As Threshold, ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal MapUnit As MapLengthUnits, ByVal StartRecordIndex As Int32, Optional ByVal MapRotation As Single = 0) As Boolean
        Dim isCanceled As Boolean
        ' The extent corners are read once and passed to every record draw, so all records share
        ' one projection-to-pixel mapping.
        Dim upperLeftX As Double = StraightRectangle.UpperLeftPoint.X
        Dim upperLeftY As Double = StraightRectangle.UpperLeftPoint.Y
        Dim lowerRightX As Double = StraightRectangle.LowerRightPoint.X
        Dim lowerRightY As Double = StraightRectangle.LowerRightPoint.Y
        For index As Integer = StartRecordIndex To RecordNumbers.Length - 1
            Try
                If CurrentThreshold.LabelRenderers.Count > 0 Then
                    ' Label candidacy is registered for every record in the loop, selected or not,
                    ' whether or not any symbol ends up drawing it.
                    mVisibleLabels.Add(RecordNumbers(index), RecordNumbers(index))
                End If
                If mIsSelected.ContainsKey(RecordNumbers(index)) = False Then
                    ' The shape is fetched before the symbol lookup, so it is read even when no
                    ' renderer supplies symbols.
                    Dim multiObj As MultiObject = ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbers(index) - 1)
                    Dim symbols() As SymbolCollection = GetSymbolsBasedOnRenderers(CurrentThreshold.SymbolRenderers, CInt(RecordNumbers(index) - 1))
                    ' A record with no matching symbol collection is not drawn and not added to
                    ' mIsVisible, though the dot-density check below still runs for it.
                    If symbols.Length <> 0 Then
                        mIsVisible.Add(RecordNumbers(index), RecordNumbers(index))
                        If multiObj.NumberOfParts > 1 Then
                            ' Each symbol collection draws the whole record in turn, so later
                            ' collections paint over earlier ones; a failure in one collection is
                            ' swallowed and the next one still draws.
                            For symbolCollectionIndex As Integer = 0 To symbols.Length - 1
                                Try
                                    DrawMultiPartPolygonLayerRecord(multiObj, symbols(symbolCollectionIndex), MapWidth, MapHeight, upperLeftX, upperLeftY, lowerRightX, lowerRightY, G, MapRotation)
                                Catch ex As Exception
                                End Try
                            Next
                        Else
                            For symbolCollectionIndex As Integer = 0 To symbols.Length - 1
                                Try
                                    DrawSinglePartPolygonLayerRecord(multiObj, symbols(symbolCollectionIndex), MapWidth, MapHeight, upperLeftX, upperLeftY, lowerRightX, lowerRightY, G, MapRotation)
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                    End If
                    ' Only the first active renderer whose type name is DotDensityRenderer is
                    ' used: every Exit For below leaves this loop, including the non-numeric and
                    ' zero-count cases, so later dot-density renderers are never tried. The match
                    ' is by type name alone.
                    For Each renderer As SymbolRendererBase In CurrentThreshold.SymbolRenderers
                        If renderer.Active Then
                            If renderer.GetType().Name = GetType(DotDensityRenderer).Name Then
                                Dim dotRenderer As DotDensityRenderer = CType(renderer, DotDensityRenderer)
                                Dim value As String = GetFieldValue(CInt(RecordNumbers(index) - 1), dotRenderer.ValueField)
                                ' A value field that is not numeric draws no dots for this
                                ' record. CInt rounds half to even: 250 / 10 gives 25 dots,
                                ' and 25 / 10 gives 2.5 and so 2 dots.
                                If Not IsNumeric(value) Then
                                    Exit For
                                End If
                                Dim count As Integer = CInt(CInt(value) / dotRenderer.DotValueRatio)
                                ' A value smaller than the ratio gives no dots: a value of 4 with
                                ' a ratio of 10 is 0.4, which rounds to 0.
                                If count <= 0 Then
                                    Exit For
                                End If
                                DrawPolygonLayerRecordForDotDensityRenderer(multiObj, dotRenderer.PointSymbol, count, RecordNumbers(index), MapWidth, MapHeight, upperLeftX, upperLeftY, lowerRightX, lowerRightY, G, MapRotation)
                                Exit For
                            End If
                        End If
                    Next
                Else
                    ' Selected records skip both symbol drawing and dot density here; they are
                    ' only marked visible and queued for the second pass.
                    mIsVisible.Add(RecordNumbers(index), RecordNumbers(index))
                    mSelectedArray.Add(RecordNumbers(index))
                End If
            Catch ex As Exception
                ' Any failure outside the per-symbol Try blocks, such as the shape query or the
                ' dot-density drawing, aborts the whole draw with this wrapper, which keeps the
                ' original exception as InnerException.
                Throw New Exception("Layer.DrawPolygonLayer failed.", ex)
            End Try
            ' Progress is reported on absolute positions in RecordNumbers, not on counts since
            ' StartRecordIndex: with a group size of 100 the event fires after indices 100, 200
            ' and so on, and never after index 0. The group size must be non-zero, because Mod by
            ' zero throws, and And evaluates both sides.
            If (index Mod mRecordsGroupCountForDrawing = 0) And (index <> 0) Then
                RaiseEvent AfterRecordDrawing(index, 0, isCanceled)
            End If
            ' Cancelling returns before the selected pass, so selected records gathered so far are
            ' not drawn in this call.
            If isCanceled Then
                Return False
            End If
        Next

        ' Each queued selected record is drawn after all others, so its outline and fill sit on
        ' top; draw errors in this pass are swallowed record by record.
        For index As Integer = 0 To mSelectedArray.Count - 1
            Dim multiObj As MultiObject = ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(CInt(mSelectedArray(index)) - 1)
            If multiObj.NumberOfParts > 1 Then
                Try
                    DrawMultiPartPolygonLayerRecord(multiObj, SelectSymbols, MapWidth, MapHeight, upperLeftX, upperLeftY, lowerRightX, lowerRightY, G, MapRotation)
                Catch ex As Exception
                End Try
            Else
                Try
                    DrawSinglePartPolygonLayerRecord(multiObj, SelectSymbols, MapWidth, MapHeight, upperLeftX, upperLeftY, lowerRightX, lowerRightY, G, MapRotation)
                Catch ex As Exception
                End Try
            End If
        Next
        ' The list is emptied only when the draw runs to completion, so the next draw starts with
        ' no queued records.
        mSelectedArray.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Draws a single record shape in a polygon layer. This method automatically handles a multi part shape.
    ''' </summary>
    ''' <param name="MapObject">Multi object containing polygon(s).</param>
    ''' <param name="SymbolCollection">Symbol collection object containing the polygon symbols (Outline and Fill) used when drawing.</param>
    ''' <param name="MapWidth">Map width. (Pixel unit)</param>
    ''' <param name="MapHeight">Map height. (Pixel unit)</param>
    ''' <param name="ULx">Upper left X value of map. (Projection unit)</param>
    ''' <param name="ULy">Upper left Y value of map. (Projection unit)</param>
    ''' <param name="LRx">Lower right X value of map. (Projection unit)</param>
    ''' <param name="LRy">Lower right Y value of map. (Projection unit)</param>
    ''' <param name="G">GDI+ object that has the location of the bitmap loaded in memory.</param>
    Private Sub DrawPolygonLayerRecord(ByVal MapObject As MultiObject, ByVal SymbolCollection As SymbolCollection, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal ULx As Double, ByVal ULy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal G As GalriLix.Drawing.GraphicsX, Optional ByVal MapRotation As Single = 0)
        Dim ArraySize As Integer
        Dim path As GalriLix.Drawing.GraphicsPathX
        Dim Center As GalriLix.Drawing.PointF
        Dim Points() As GalriLix.Drawing.PointF
        Dim AreaSymbol As AreaSymbol
        Dim BaseSymbol As BaseSymbol
        Center = New GalriLix.Drawing.PointF
        Center.X = CType(MapWidth / 2, Single)
        Center.Y = CType(MapHeight / 2, Single)

        ' Each symbol in the collection builds its own path and paints in collection order; a
        ' symbol that is not an AreaSymbol throws and stops the record partway, after earlier
        ' symbols have already painted.
        For Each BaseSymbol In SymbolCollection
            If TypeOf BaseSymbol Is AreaSymbol Then
                AreaSymbol = CType(BaseSymbol, AreaSymbol)
            Else
                Throw New Exception("DrawPolygonLayerRecord can only draw AreaSymbols")
            End If

            If AreaSymbol.Style = StyleType.Regular Then
                path = New GalriLix.Drawing.GraphicsPathX()
                ' Winding fill uses the nonzero rule, so an inner ring is filled unless it winds
                ' opposite to the ring around it.
                path.FillMode = GalriLix.Drawing.FillModeX.Winding

                ' Parts holds the start index of each part in Points; a part ends where the next
                ' one begins, and the last part ends at NumberOfPoints. For Parts = {0, 5} and
                ' NumberOfPoints = 9, part 0 reads indices 0 to 3 and part 1 reads 5 to 7, so the
                ' final vertex of each part is skipped.
                For index As Integer = 0 To MapObject.NumberOfParts - 1
                    If index < MapObject.NumberOfParts - 1 Then
                        ' The upper bound gives one slot per vertex read: 5 - 0 - 2 = 3 means four
                        ' slots for indices 0 to 3. The ArrayList argument only sets its initial
                        ' capacity.
                        ReDim Points(MapObject.Parts(index + 1) - MapObject.Parts(index) - 2)
                        Dim tempArrayList As New ArrayList(MapObject.Parts(index + 1) - MapObject.Parts(index) - 2)

                        ArraySize = 0
                        For index2 As Integer = MapObject.Parts(index) To MapObject.Parts(index + 1) - 2
                            ' Linear map from projection units to pixels plus the symbol's pixel
                            ' offset: with ULx 100, LRx 200 and MapWidth 500, X 150 maps to (150 -
                            ' 100) * 5 = 250. When LRy is below ULy the Y scale is negative and
                            ' the axis flips: ULy 50, LRy 0 and MapHeight 400 map Y 40 to (40 -
                            ' 50) * -8 = 80.
                            Points(ArraySize).X = CType(((MapObject.Points(index2).X - ULx) * (MapWidth / (LRx - ULx))) + AreaSymbol.XOffset, Single)
                            Points(ArraySize).Y = CType(((MapObject.Points(index2).Y - ULy) * (MapHeight / (LRy - ULy))) + AreaSymbol.YOffset, Single)

                            If ArraySize > 0 Then
                                ' A vertex is kept only when its rounded pixel position differs
                                ' from the vertex just before it in Points, kept or not: 10.2,5
                                ' followed by 10.4,5 rounds to 10,5 both times, so the second is
                                ' dropped. Math.Round rounds halves to even, so 10.5 becomes 10
                                ' and 11.5 becomes 12.
                                If (Math.Round(Points(ArraySize).X, 0) <> Math.Round(Points(ArraySize - 1).X, 0)) Or (Math.Round(Points(ArraySize).Y, 0) <> Math.Round(Points(ArraySize - 1).Y, 0)) Then
                                    tempArrayList.Add(Points(ArraySize))
                                End If
                            Else
                                tempArrayList.Add(Points(ArraySize))
                            End If

                            ArraySize += 1
                        Next

                        Try
                            ' A part that collapses to two or fewer distinct pixel positions is
                            ' left out of the path, so rings too small for this scale draw
                            ' nothing.
                            If tempArrayList.Count > 2 Then
                                Dim realPoints(tempArrayList.Count - 1) As GalriLix.Drawing.PointF
                                tempArrayList.CopyTo(realPoints)
                                path.AddPolygon(realPoints)
                            End If

                        Catch ex As Exception
                            Throw New Exception("Layer.DrawPolygonLayerRecord failed.", ex)
                        End Try
                    Else
                        ' Same span rule for the last part, bounded by NumberOfPoints: with
                        ' NumberOfPoints 9 and a start of 5 the bound is 9 - 5 - 2 = 2, three
                        ' slots for indices 5 to 7.
                        ReDim Points(MapObject.NumberOfPoints - MapObject.Parts(index) - 2)
                        Dim tempArrayList As New ArrayList(MapObject.NumberOfPoints - MapObject.Parts(index) - 2)

                        ArraySize = 0
                        For index2 As Integer = MapObject.Parts(index) To MapObject.NumberOfPoints - 2
                            Points(ArraySize).X = CType(((MapObject.Points(index2).X - ULx) * (MapWidth / (LRx - ULx))) + AreaSymbol.XOffset, Single)
                            Points(ArraySize).Y = CType(((MapObject.Points(index2).Y - ULy) * (MapHeight / (LRy - ULy))) + AreaSymbol.YOffset, Single)

                            If ArraySize > 0 Then
                                If (Math.Round(Points(ArraySize).X, 0) <> Math.Round(Points(ArraySize - 1).X, 0)) Or (Math.Round(Points(ArraySize).Y, 0) <> Math.Round(Points(ArraySize - 1).Y, 0)) Then
                                    tempArrayList.Add(Points(ArraySize))
                                End If
                            Else
                                tempArrayList.Add(Points(ArraySize))
                            End If

                            ArraySize += 1
                        Next

                        Try
                            Dim path2 As GalriLix.Drawing.GraphicsPathX

                            ' The last part is built in a path of its own and then appended with
                            ' AddPath with connect set to True, while earlier parts go straight
                            ' into path through AddPolygon.
                            path2 = New GalriLix.Drawing.GraphicsPathX()
                            path2.FillMode = GalriLix.Drawing.FillModeX.Winding

                            If tempArrayList.Count > 2 Then
                                Dim realPoints(tempArrayList.Count - 1) As GalriLix.Drawing.PointF
                                tempArrayList.CopyTo(realPoints)
                                path2.AddPolygon(realPoints)
                                path.AddPath(path2, True)
                            End If

                        Catch ex As Exception
                            Throw New Exception("Layer.DrawPolygonLayerRecord failed.", ex)
                        End Try
                    End If
                Next
            Else
                ' Non-regular styles pass pixel points for the whole record to the symbol's own
                ' Draw and skip the path painting below; the symbol's XOffset and YOffset are not
                ' handed to the point builder.
                Dim path2 As New ArrayList
                path2 = BuildPointFsArrayListFromMultiObject(MapObject, MapWidth, MapHeight, ULx, ULy, LRx, LRy)
                AreaSymbol.Draw(G, path2, MapObject.RecordNumber)
            End If

            ' Paint order follows mPolygonDrawingMode: BrushFirst fills and then outlines, so the
            ' full pen width shows; the other order lets the fill cover the inner half of the
            ' outline. A missing Brush or Pen only skips its own step.
            If AreaSymbol.Style = StyleType.Regular Then
                If mPolygonDrawingMode = PolygonDrawingModeEnum.BrushFirst Then
                    If AreaSymbol.Brush IsNot Nothing Then
                        G.FillPath(AreaSymbol.Brush, path)
                    End If

                    If AreaSymbol.Pen IsNot Nothing Then
                        G.DrawPath(AreaSymbol.Pen, path)
                    End If
                Else
                    If AreaSymbol.Pen IsNot Nothing Then
                        G.DrawPath(AreaSymbol.Pen, path)
                    End If

                    If AreaSymbol.Brush IsNot Nothing Then
                        G.FillPath(AreaSymbol.Brush, path)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Projects every part of the record to pixels with no deduplication and no symbol offsets,
    ''' rotates each point about the map centre when MapRotation is non-zero, gathers the parts into
    ''' one PolygonF, and then scatters Count dots of PointSymbol over it.
    ''' </summary>
    Private Sub DrawPolygonLayerRecordForDotDensityRenderer(ByVal MapObject As MultiObject, ByVal PointSymbol As PointSymbol, ByVal Count As Integer, ByVal CurrentIndex As Integer, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal ULx As Double, ByVal ULy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal G As GalriLix.Drawing.GraphicsX, Optional ByVal MapRotation As Single = 0)
        Dim ArraySize As Integer
        Dim path As GalriLix.Drawing.GraphicsPathX
        Dim Center As GalriLix.Drawing.PointF
        Dim Points() As GalriLix.Drawing.PointF
        Dim polygon As PolygonF
        Center = New GalriLix.Drawing.PointF
        polygon = New PolygonF
        ' Rotation pivots on the pixel centre of the map: an 800 by 600 map turns about 400, 300,
        ' by MapRotation degrees converted to radians.
        Center.X = CType(MapWidth / 2, Single)
        Center.Y = CType(MapHeight / 2, Single)
        path = New GalriLix.Drawing.GraphicsPathX()
        path.FillMode = GalriLix.Drawing.FillModeX.Winding
        ' Each part is appended, and dots are drawn once after the last part is added, so
        ' Count dots are spread over all parts together.
        For index As Integer = 0 To MapObject.NumberOfParts - 1
            If index < MapObject.NumberOfParts - 1 Then
                ' Same span rule as DrawPolygonLayerRecord: the last vertex of each part is
                ' skipped, which is why the upper bound subtracts 2.
                ReDim Points(MapObject.Parts(index + 1) - MapObject.Parts(index) - 2)
                ArraySize = 0
                For index2 As Integer = MapObject.Parts(index) To MapObject.Parts(index + 1) - 2
                    Points(ArraySize).X = CType(((MapObject.Points(index2).X - ULx) * (MapWidth / (LRx - ULx))), Single)
                    Points(ArraySize).Y = CType(((MapObject.Points(index2).Y - ULy) * (MapHeight / (LRy - ULy))), Single)
                    If MapRotation <> 0 Then Points(ArraySize) = RotatePointF(Points(ArraySize), Center, Conversion.DegreesToRadians(MapRotation))
                    ArraySize += 1
                Next
                Try
                    ' ReDim Preserve grows Parts by one slot and keeps earlier parts. The ReDim of
                    ' Points above allocates a new array for each part, so the array stored here
                    ' is not overwritten by the next part.
                    ReDim Preserve polygon.Parts(index)
                    polygon.Parts(index).Points = Points
                Catch ex As Exception
                    Throw New Exception("Layer.DrawPolygonLayerRecordForDotDensityRenderer failed.", ex)
                End Try
            Else
                ReDim Points(MapObject.NumberOfPoints - MapObject.Parts(index) - 2)
                ArraySize = 0
                For index2 As Integer = MapObject.Parts(index) To MapObject.NumberOfPoints - 2
                    Points(ArraySize).X = CType(((MapObject.Points(index2).X - ULx) * (MapWidth / (LRx - ULx))), Single)
                    Points(ArraySize).Y = CType(((MapObject.Points(index2).Y - ULy) * (MapHeight / (LRy - ULy))), Single)
                    If MapRotation <> 0 Then Points(ArraySize) = RotatePointF(Points(ArraySize), Center, Conversion.DegreesToRadians(MapRotation))
                    ArraySize += 1
                Next
                Try
                    ReDim Preserve polygon.Parts(index)
                    polygon.Parts(index).Points = Points
                    ' Dots are drawn only from the last part's branch, once polygon holds every
                    ' part; a record with no parts draws no dots.
                    DrawDotDensityRendererRecord(polygon, PointSymbol, Count, MapObject.RecordNumber, G)
                Catch ex As Exception
                    Throw New Exception("Layer.DrawPolygonLayerRecordForDotDensityRenderer failed.", ex)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' One Random is shared by every dot-density draw of this layer; Random instances are not
    ''' thread-safe, so these draws must not run on several threads at once.
    ''' </summary>
    Private mDotDensityRandom As New Random

    Private Sub DrawDotDensityRendererRecord(ByVal PolygonF As PolygonF, ByVal PointSymbol As PointSymbol, ByVal Count As Integer, ByVal RecordNumber As Integer, ByVal G As GalriLix.Drawing.GraphicsX)
        Dim index As Integer
        Dim right, bottom As Single
        Dim randomX, randomY As Single
        Dim dotPoint As GalriLix.Drawing.PointF
        ' One generator is kept by the layer, so each call continues its sequence rather
        ' than restarting it.
        Dim randomGenerator As Random = mDotDensityRandom
        dotPoint = New GalriLix.Drawing.PointF
        ' Dots are sampled in the pixel bounding box that covers all parts of the polygon.
        Dim left As Single = PolygonF.Extent.X
        Dim top As Single = PolygonF.Extent.Y
        right = PolygonF.Extent.X + PolygonF.Extent.Width
        bottom = PolygonF.Extent.Y + PolygonF.Extent.Height
        ' Rejection sampling: a point is drawn in the extent box and kept only if it lies
        ' inside the polygon, so this loops until Count dots land inside. An area the inside
        ' test never accepts ends the loop after a thousand samples per dot. A Count of zero or
        ' less draws nothing.
        Dim Samples As Long
        ' Samples is a Long and the limit is computed as 1000L * Count, so the product does not
        ' overflow Int32 for large counts.
        While index < Count AndAlso Samples < 1000L * Count
            Samples += 1
            ' Next excludes its upper bound, so the integer part runs from Floor(left) to
            ' Ceiling(right) - 1 and NextDouble adds a value in [0, 1): for left 10.3 and right
            ' 20.6 the sample lands in [10, 21). Samples outside the polygon fail the test below
            ' and are retried.
            randomX = randomGenerator.Next(CInt(Math.Floor(left)), CInt(Math.Ceiling(right))) + CType(randomGenerator.NextDouble(), Single)
            randomY = randomGenerator.Next(CInt(Math.Floor(top)), CInt(Math.Ceiling(bottom))) + CType(randomGenerator.NextDouble(), Single)
            dotPoint.X = randomX
            dotPoint.Y = randomY
            If MapGeometry.IsPointFInsidePolygonF(dotPoint, PolygonF) Then
                ' A style not listed here draws nothing, yet the sample still counts toward Count,
                ' because index is advanced after the Select.
                Select Case PointSymbol.Style
                    Case PointStyleEnum.Circle
                        DrawingPointCircle(G, dotPoint, PointSymbol)
                    Case PointStyleEnum.Square
                        DrawingPointSquare(G, dotPoint, PointSymbol)
                    Case PointStyleEnum.Triangle
                        DrawingPointTriangle(G, dotPoint, PointSymbol)
                    Case PointStyleEnum.Cross
                        DrawingPointCross(G, dotPoint, PointSymbol)
                    Case PointStyleEnum.Character
                        ' Character dots convert the symbol's font size to pixels at the surface's
                        ' horizontal DPI before drawing.
                        Dim unit As Double = Conversion.GetNumberOfPixels(G.DpiX, PointSymbol.Font.Unit, PointSymbol.Font.Size)
                        DrawingPointCharacter(G, dotPoint, PointSymbol, unit)
                    Case PointStyleEnum.BitMap
                        DrawingPointBitmap(G, dotPoint, PointSymbol)
                    Case PointStyleEnum.Custom
                        ' Custom styles receive the record number, so the symbol's own Draw can
                        ' vary per record.
                        PointSymbol.Draw(G, dotPoint, RecordNumber)
                End Select
                index += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Picks the cancellable drawer when mProgressiveRecordsDrawingEnabled is set; otherwise every
    ''' record is drawn from index 0, StartRecordIndex is ignored and the result is always True.
    ''' </summary>
    Private Function DrawMultiPointLayer(ByVal RecordNumbers() As Int32, ByRef G As GalriLix.Drawing.GraphicsX, ByVal CurrentThreshold As Threshold, ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal MapUnit As MapLengthUnits, ByVal StartRecordIndex As Int32, Optional ByVal MapRotation As Single = 0) As Boolean
        Dim succeded As Boolean = True
        If mProgressiveRecordsDrawingEnabled Then
            succeded = DrawMultiPointLayerWithCancel(RecordNumbers, G, CurrentThreshold, StraightRectangle, MapWidth, MapHeight, MapUnit, StartRecordIndex, MapRotation)
        Else
            DrawMultiPointLayerWithoutCancel(RecordNumbers, G, CurrentThreshold, StraightRectangle, MapWidth, MapHeight, MapUnit, MapRotation)
        End If
        Return succeded
    End Function

    ''' <summary>
    ''' Draws multipoint records from StartRecordIndex, each point of a record with every symbol of
    ''' every collection. Unlike the polygon and point drawers, a selected record is drawn here in
    ''' record order with SelectSymbols, so later records can paint over it. Returns False as soon
    ''' as the cancel flag is set after a record.
    ''' </summary>
    Private Function DrawMultiPointLayerWithCancel(ByVal RecordNumbers() As Int32, ByRef G As GalriLix.Drawing.GraphicsX, ByVal CurrentThreshold As Threshold, ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal MapUnit As MapLengthUnits, ByVal StartRecordIndex As Int32, Optional ByVal MapRotation As Single = 0) As Boolean
        Dim isCanceled As Boolean
        Dim upperLeftX As Double = StraightRectangle.UpperLeftPoint.X
        Dim upperLeftY As Double = StraightRectangle.UpperLeftPoint.Y
        Dim lowerRightX As Double = StraightRectangle.LowerRightPoint.X
        Dim lowerRightY As Double = StraightRectangle.LowerRightPoint.Y
        Dim center As GalriLix.Drawing.PointF
        center = New GalriLix.Drawing.PointF
        center.X = CType(MapWidth / 2, Single)
        center.Y = CType(MapHeight / 2, Single)
        For RecordCount As Integer = StartRecordIndex To RecordNumbers.Length - 1
            Try
                If CurrentThreshold.LabelRenderers.Count > 0 Then
                    mVisibleLabels.Add(RecordNumbers(RecordCount), RecordNumbers(RecordCount))
                End If
                Dim symbols() As SymbolCollection
                If mIsSelected.ContainsKey(RecordNumbers(RecordCount)) = False Then
                    symbols = GetSymbolsBasedOnRenderers(CurrentThreshold.SymbolRenderers, CInt(RecordNumbers(RecordCount) - 1))
                Else
                    ' A selected record ignores the renderers and takes SelectSymbols as its only
                    ' collection, so it is always marked visible.
                    ReDim symbols(0)
                    symbols(0) = SelectSymbols
                End If
                If symbols.Length <> 0 Then
                    mIsVisible.Add(RecordNumbers(RecordCount), RecordNumbers(RecordCount))
                End If
                ' The shape is fetched even when no symbols apply; the inner loop then draws
                ' nothing for it.
                Dim multiobj As MultiObject = ShapeFileFunctions.QueryMultiPointTypeByRecordNumber(CInt(RecordNumbers(RecordCount) - 1))
                For PointCount As Integer = 0 To multiobj.NumberOfPoints - 1
                    Dim tmpPointF As GalriLix.Drawing.PointF
                    ' Same linear projection-to-pixel mapping as the polygon drawers, with no
                    ' symbol offset; rotation about the map centre follows.
                    tmpPointF.X = CType(((multiobj.Points(PointCount).X - upperLeftX) * (MapWidth / (lowerRightX - upperLeftX))), Single)
                    tmpPointF.Y = CType(((multiobj.Points(PointCount).Y - upperLeftY) * (MapHeight / (lowerRightY - upperLeftY))), Single)
                    If MapRotation <> 0 Then
                        tmpPointF = RotatePointF(tmpPointF, center, Conversion.DegreesToRadians(MapRotation))
                    End If
                    For index As Integer = 0 To symbols.Length - 1
                        ' For Each casts each item to PointSymbol; any other symbol type throws
                        ' InvalidCastException, which the Catch below wraps.
                        For Each symbol As PointSymbol In symbols(index)
                            symbol.Draw(G, tmpPointF, multiobj.RecordNumber)
                        Next
                    Next
                Next
            Catch ex As Exception
                Throw New Exception("Layer.DrawMultiPointLayer failed.", ex)
            End Try

            ' Same progress cadence as the polygon drawer: absolute indices that are multiples of
            ' mRecordsGroupCountForDrawing, excluding 0.
            If (RecordCount Mod mRecordsGroupCountForDrawing = 0) And (RecordCount <> 0) Then
                RaiseEvent AfterRecordDrawing(RecordCount, 0, isCanceled)
            End If
            If isCanceled Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same per-record work as DrawMultiPointLayerWithCancel, but always from index 0, with no
    ''' progress events and no way to stop early.
    ''' </summary>
    Private Sub DrawMultiPointLayerWithoutCancel(ByVal RecordNumbers() As Int32, ByRef G As GalriLix.Drawing.GraphicsX, ByVal CurrentThreshold As Threshold, ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal MapUnit As MapLengthUnits, Optional ByVal MapRotation As Single = 0)
        Dim upperLeftX As Double = StraightRectangle.UpperLeftPoint.X
        Dim upperLeftY As Double = StraightRectangle.UpperLeftPoint.Y
        Dim lowerRightX As Double = StraightRectangle.LowerRightPoint.X
        Dim lowerRightY As Double = StraightRectangle.LowerRightPoint.Y
        Dim center As GalriLix.Drawing.PointF
        center = New GalriLix.Drawing.PointF
        center.X = CType(MapWidth / 2, Single)
        center.Y = CType(MapHeight / 2, Single)
        For RecordCount As Integer = 0 To RecordNumbers.Length - 1
            Try
                If CurrentThreshold.LabelRenderers.Count > 0 Then
                    mVisibleLabels.Add(RecordNumbers(RecordCount), RecordNumbers(RecordCount))
                End If
                Dim symbols() As SymbolCollection
                If mIsSelected.ContainsKey(RecordNumbers(RecordCount)) = False Then
                    symbols = GetSymbolsBasedOnRenderers(CurrentThreshold.SymbolRenderers, CInt(RecordNumbers(RecordCount) - 1))
                Else
                    ReDim symbols(0)
                    symbols(0) = SelectSymbols
                End If
                If symbols.Length <> 0 Then
                    mIsVisible.Add(RecordNumbers(RecordCount), RecordNumbers(RecordCount))
                End If
                Dim multiobj As MultiObject = ShapeFileFunctions.QueryMultiPointTypeByRecordNumber(CInt(RecordNumbers(RecordCount) - 1))
                For PointCount As Integer = 0 To multiobj.NumberOfPoints - 1
                    Dim tmpPointF As GalriLix.Drawing.PointF
                    tmpPointF.X = CType(((multiobj.Points(PointCount).X - upperLeftX) * (MapWidth / (lowerRightX - upperLeftX))), Single)
                    tmpPointF.Y = CType(((multiobj.Points(PointCount).Y - upperLeftY) * (MapHeight / (lowerRightY - upperLeftY))), Single)
                    If MapRotation <> 0 Then
                        tmpPointF = RotatePointF(tmpPointF, center, Conversion.DegreesToRadians(MapRotation))
                    End If
                    For index As Integer = 0 To symbols.Length - 1
                        For Each symbol As PointSymbol In symbols(index)
                            symbol.Draw(G, tmpPointF, multiobj.RecordNumber)
                        Next
                    Next
                Next
            Catch ex As Exception
                Throw New Exception("Layer.DrawMultiPointLayer failed.", ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Same dispatch as DrawMultiPointLayer: the non-cancellable path ignores StartRecordIndex and
    ''' the result is always True.
    ''' </summary>
    Private Function DrawPointLayer(ByVal RecordNumbers() As Int32, ByRef G As GalriLix.Drawing.GraphicsX, ByVal CurrentThreshold As Threshold, ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal MapUnit As MapLengthUnits, ByVal StartRecordIndex As Int32, Optional ByVal MapRotation As Single = 0) As Boolean
        Dim succeded As Boolean = True
        If mProgressiveRecordsDrawingEnabled Then
            succeded = DrawPointLayerWithCancel(RecordNumbers, G, CurrentThreshold, StraightRectangle, MapWidth, MapHeight, MapUnit, StartRecordIndex, MapRotation)
        Else
            DrawPointLayerWithoutCancel(RecordNumbers, G, CurrentThreshold, StraightRectangle, MapWidth, MapHeight, MapUnit, MapRotation)
        End If
        Return succeded
    End Function

    ''' <summary>
    ''' Draws point records in two passes like the polygon drawer: unselected records with renderer
    ''' symbols, then queued selected records with SelectSymbols on top. Failures are rethrown with
    ''' Throw, which keeps the original stack trace, and a failing symbol stops the whole draw
    ''' instead of being skipped.
    ''' </summary>
    Private Function DrawPointLayerWithCancel(ByVal RecordNumbers() As Int32, ByRef G As GalriLix.Drawing.GraphicsX, ByVal CurrentThreshold As Threshold, ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal MapUnit As MapLengthUnits, ByVal StartRecordIndex As Int32, Optional ByVal MapRotation As Single = 0) As Boolean
        Dim isCanceled As Boolean
        Dim upperLeftX As Double = StraightRectangle.UpperLeftPoint.X
        Dim upperLeftY As Double = StraightRectangle.UpperLeftPoint.Y
        Dim lowerRightX As Double = StraightRectangle.LowerRightPoint.X
        Dim lowerRightY As Double = StraightRectangle.LowerRightPoint.Y
        For index As Integer = StartRecordIndex To RecordNumbers.Length - 1
            Try
                If CurrentThreshold.LabelRenderers.Count > 0 Then
                    mVisibleLabels.Add(RecordNumbers(index), RecordNumbers(index))
                End If
                If mIsSelected.ContainsKey(RecordNumbers(index)) = False Then
                    ' The shape is fetched before the symbol lookup, so it is read even when no
                    ' collection applies and nothing is drawn.
                    Dim multiobj As MultiObject = ShapeFileFunctions.QueryPointByRecordNumber(CInt(RecordNumbers(index) - 1))
                    Dim symbols() As SymbolCollection = GetSymbolsBasedOnRenderers(CurrentThreshold.SymbolRenderers, CInt(RecordNumbers(index) - 1))
                    If symbols.Length <> 0 Then
                        mIsVisible.Add(RecordNumbers(index), RecordNumbers(index))
                    End If
                    For symbolCollectionIndex As Integer = 0 To symbols.Length - 1
                        DrawPointLayerRecord(multiobj, symbols(symbolCollectionIndex), MapWidth, MapHeight, upperLeftX, upperLeftY, lowerRightX, lowerRightY, G, MapRotation)
                    Next
                Else
                    mIsVisible.Add(RecordNumbers(index), RecordNumbers(index))
                    mSelectedArray.Add(RecordNumbers(index))
                End If
            Catch ex As Exception
                Throw
            End Try

            ' Same progress cadence as the other drawers: absolute indices that are multiples of
            ' the group size, excluding 0.
            If (index Mod mRecordsGroupCountForDrawing = 0) And (index <> 0) Then
                RaiseEvent AfterRecordDrawing(index, 0, isCanceled)
            End If
            If isCanceled Then
                Return False
            End If
        Next
        ' In the selected pass DrawPointLayerRecord is not wrapped, so a failure here propagates
        ' to the caller.
        For index As Integer = 0 To mSelectedArray.Count - 1
            Dim multiObj As MultiObject = ShapeFileFunctions.QueryPointByRecordNumber(CInt(mSelectedArray(index)) - 1)
            DrawPointLayerRecord(multiObj, SelectSymbols, MapWidth, MapHeight, upperLeftX, upperLeftY, lowerRightX, lowerRightY, G, MapRotation)
        Next
        ' The queue is cleared only when the draw completes; a cancelled draw returns before
        ' reaching this line.
        mSelectedArray.Clear()
        Return True
    End Function

#End Region

End Class
