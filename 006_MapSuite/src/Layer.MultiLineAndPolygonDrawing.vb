' Renders multi-part line and polygon records of a shapefile layer onto a GraphicsX surface. Each
' record's points are scaled from the world rectangle to pixels, optionally rotated about the map
' centre, and drawn with the symbol collections its renderers supply, or with the selection
' symbols when the record is selected. Line drawing first turns every record into per-part pixel
' arrays, then draws them renderer by renderer. Polygon drawing either hands off to a progressive
' routine or draws each record directly, deferring selected records so they are painted last.
' Drawing adds records to mVisibleLabels when the threshold has label renderers, and to mIsVisible
' when they get symbols or are selected.
Imports Microsoft.VisualBasic.CompilerServices
Imports MapSuite.Geometry
Imports MapSuite.Utility
Imports System
Imports GalriLix.Drawing
Imports GalriLix.Imaging
Imports System.IO
Imports GalriLix.Extensions.ImagingX
Imports MapSuite.GeoRaster_2005
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Collections.Generic
Imports System.Drawing.Drawing2D

Partial Public Class Layer
    Inherits BaseLayer
    Implements IDisposable

#Region "Fields"

#End Region 'Fields

#Region "Methods"

#Region "Others"

    ''' <summary>
    ''' Works in two passes. The first converts every record that gets symbols into a jagged
    ''' structure: PartLengthArr(i) holds one PointF array per part, MultiEndPosArr(i) holds the
    ''' last part index and MultiSymbolArr(i) holds the record's symbol collections. The second pass
    ''' walks the threshold's symbol renderers in order and, in pass k, draws the k-th collection of
    ''' every record, so all records' first-layer symbols lie beneath any second-layer symbol. The
    ''' result is always True.
    ''' </summary>
    Private Function DrawMultiLineLayer(ByRef G As GraphicsX, ByVal CurrentThreshold As Threshold, _
                                        ByVal RecordNumbers As Integer(), _
                                        ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, _
                                        ByVal MapUnit As MapLengthUnits, ByVal StartRenderIndex As Integer, ByVal StartRecordIndex As Integer, _
                                        Optional ByVal MapRotation As Single = 0.0F) As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim RecordNumber As Integer
        ' Corners of the visible world rectangle; every point maps linearly from this rectangle
        ' onto the MapWidth by MapHeight pixel area.
        Dim ULx As Double = StraightRectangle.UpperLeftPoint.X
        Dim ULy As Double = StraightRectangle.UpperLeftPoint.Y
        Dim LRx As Double = StraightRectangle.LowerRightPoint.X
        Dim LRy As Double = StraightRectangle.LowerRightPoint.Y

        Dim MultiObject As MultiObject
        Dim PartCount As Integer
        Dim PointCount As Integer
        Dim Symbols() As SymbolCollection
        Dim MultiSymbolArr() As System.Array
        Dim MultiEndPosArr() As Integer
        Dim PartLengthArr() As System.Array

        Dim PointsArr As PointF()

        ' Rotation pivot: the centre of the pixel area.
        Dim Halfway As New PointF
        Halfway.X = MapWidth / 2
        Halfway.Y = MapHeight / 2

        ' These three arrays are indexed like RecordNumbers; entries for records that get no
        ' symbols, or whose processing throws, stay Nothing and are skipped in the drawing pass.
        ReDim MultiSymbolArr(RecordNumbers.Length - 1)
        ReDim MultiEndPosArr(RecordNumbers.Length - 1)
        ReDim PartLengthArr(RecordNumbers.Length - 1)

        Dim PartIndex As Integer
        Dim RenderIndex As Integer = 0
        Dim EndPos As Integer
        Dim StartPos As Integer

        For i = 0 To RecordNumbers.Length - 1
            Try
                ' Every record in the list becomes a label candidate when the threshold has label
                ' renderers, whether or not it gets a symbol.
                If CurrentThreshold.LabelRenderers.Count > 0 Then mVisibleLabels.Add(RecordNumbers(i), RecordNumbers(i))
                ' A selected record ignores the renderers and gets the single collection
                ' mSelectSymbolCollection, so it is drawn only in the first renderer pass, and not
                ' at all when the threshold has no symbol renderers.
                Select Case mIsSelected.ContainsKey(RecordNumbers(i))
                    Case False
                        'Try to get a symbol based on ranges/classications
                        Symbols = GetSymbolsBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(i) - 1)
                    Case True
                        'called recordnumber is in mselectrecordnumbers, so use the select symbol collection
                        ReDim Symbols(0)
                        Symbols(0) = mSelectSymbolCollection
                End Select

                If Symbols.Length <> 0 Then
                    'We have a symbol so add this RecordNumber to mIsVisible
                    mIsVisible.Add(RecordNumbers(i), RecordNumbers(i))

                    ' Record numbers are one-based; the shapefile is queried with the zero-based
                    ' index.
                    MultiObject = Me.ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbers(i) - 1)
                    ' PartCount is the index of the last part, not the count: a record with three
                    ' parts gives 2, and one with no parts gives -1, which leaves the part loop
                    ' empty and MultiSymbolArr(i) unset.
                    PartCount = MultiObject.NumberOfParts - 1
                    MultiEndPosArr(i) = PartCount

                    ' One slot per part. The array is stored before it is filled, so the parts
                    ' written below appear in PartLengthArr(i).
                    Dim ParentPointArr(PartCount) As System.Array
                    PartLengthArr(i) = ParentPointArr

                    ' Parts(k) is the first point index of part k, so a part runs up to one before
                    ' the next part's start, and the last part runs up to the final point.
                    For PartIndex = 0 To PartCount
                        If PartIndex < PartCount Then
                            ' Size example: Parts = {0, 4} gives part 0 the points 0..3 and an
                            ' array of 4.
                            ReDim PointsArr(MultiObject.Parts(PartIndex + 1) - 1 - MultiObject.Parts(PartIndex))
                            PointCount = 0
                            For j = MultiObject.Parts(PartIndex) To MultiObject.Parts(PartIndex + 1) - 1
                                ' World to pixel: x = (X - ULx) * MapWidth / (LRx - ULx). With ULx
                                ' 0, LRx 100 and MapWidth 500, X = 20 lands at 100. When LRy is
                                ' below ULy the Y factor is negative, so a larger world Y moves up
                                ' the image.
                                PointsArr(PointCount).X = CSng((MultiObject.Points(j).X - ULx) * (MapWidth / (LRx - ULx)))
                                PointsArr(PointCount).Y = CSng((MultiObject.Points(j).Y - ULy) * (MapHeight / (LRy - ULy)))

                                'Rotate
                                If MapRotation <> 0 Then
                                    ' Rotation is applied after scaling, about the pixel centre;
                                    ' the angle is given in degrees and converted to radians.
                                    PointsArr(PointCount) = RotatePointF(PointsArr(PointCount), Halfway, Conversion.DegreesToRadians(MapRotation))
                                End If

                                PointCount += 1
                            Next
                            ParentPointArr(PartIndex) = PointsArr

                        Else
                            ' Last part: from its start index to NumberOfPoints - 1. With
                            ' NumberOfPoints 10 and Parts(k) 4, the array holds 6 points.
                            ReDim PointsArr(MultiObject.NumberOfPoints - MultiObject.Parts(PartIndex) - 1)
                            PointCount = 0
                            For j = MultiObject.Parts(PartIndex) To MultiObject.NumberOfPoints - 1
                                PointsArr(PointCount).X = CSng((MultiObject.Points(j).X - ULx) * (MapWidth / (LRx - ULx)))
                                PointsArr(PointCount).Y = CSng((MultiObject.Points(j).Y - ULy) * (MapHeight / (LRy - ULy)))

                                'Rotate
                                If MapRotation <> 0 Then
                                    PointsArr(PointCount) = RotatePointF(PointsArr(PointCount), Halfway, Conversion.DegreesToRadians(MapRotation))
                                End If

                                PointCount += 1
                            Next
                            ParentPointArr(PartIndex) = PointsArr
                        End If

                        ' Set inside the part loop, so it is only recorded when the record has at
                        ' least one part.
                        MultiSymbolArr(i) = Symbols
                    Next
                End If
            Catch ex As Exception
            End Try
        Next

        ' RenderIndex counts renderers. Pass k uses the k-th collection from each record's symbol
        ' array, so a record whose array is shorter than k + 1 draws nothing in that pass.
        For Each SymbolRenderer As SymbolRendererBase In CurrentThreshold.SymbolRenderers
            For PartLengthIndex As Integer = 0 To MultiSymbolArr.Length - 1
                If MultiSymbolArr(PartLengthIndex) IsNot Nothing Then
                    If MultiSymbolArr(PartLengthIndex).Length - 1 >= RenderIndex Then
                        Dim SymbolArr As MapSuite.SymbolCollection() = DirectCast(MultiSymbolArr(PartLengthIndex), MapSuite.SymbolCollection())

                        ' Members of the collection are cast to LineSymbol; any other symbol type
                        ' raises an error, which this method does not catch.
                        For Each Symbol As LineSymbol In SymbolArr(RenderIndex)
                            For LineIndex As Integer = 0 To MultiEndPosArr(PartLengthIndex)
                                Dim PartArr() As System.Array = DirectCast(PartLengthArr(PartLengthIndex), System.Array())
                                Dim Parts As PointF() = DirectCast(PartArr(LineIndex), PointF())
                                ' A part with one point, or none, has no segment to draw and is
                                ' skipped.
                                If Parts.Length > 1 Then ' just draw line
                                    If Symbol.Style = StyleType.Regular Then
                                        ' Regular style is a plain pen polyline; other styles draw
                                        ' themselves and receive the record number.
                                        G.DrawLines(Symbol.Pen, Parts)
                                    Else
                                        Symbol.Draw(G, Parts, RecordNumbers(PartLengthIndex))
                                    End If
                                End If
                            Next
                        Next
                    End If
                End If
            Next
            RenderIndex += 1
        Next

        Return True
    End Function

#End Region 'Others

#Region "Others"

    ''' <summary>
    ''' Chooses the drawing route. With progressive drawing on, the result of
    ''' DrawPolygonLayerWithCancel is returned; otherwise the records are drawn in one go and the
    ''' result is True.
    ''' </summary>
    Private Function DrawPolygonLayer(ByVal RecordNumbers As Integer(), ByRef G As GraphicsX, _
                                      ByVal CurrentThreshold As Threshold, _
                                      ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, _
                                      ByVal MapUnit As MapLengthUnits, ByVal StartRecordIndex As Integer, Optional ByVal MapRotation As Single = 0.0F) As Boolean

        Dim CancelLayerDrawing As Boolean = True

        If mProgressiveRecordsDrawingEnabled = True Then
            CancelLayerDrawing = DrawPolygonLayerWithCancel(RecordNumbers, G, CurrentThreshold, StraightRectangle, MapWidth, MapHeight, MapUnit, StartRecordIndex, MapRotation)
        Else
            DrawPolygonLayerWithoutCancel(RecordNumbers, G, CurrentThreshold, StraightRectangle, MapWidth, MapHeight, MapUnit, MapRotation)
        End If

        Return CancelLayerDrawing
    End Function

    ''' <summary>
    ''' Draws unselected records as they come, with each symbol collection in turn. Selected records
    ''' are collected in RecordNumbersToBeDrawn and drawn after all others with SelectSymbols, so
    ''' they sit on top. Any failure outside the per-collection drawing calls stops the whole loop,
    ''' wrapped in an exception naming DrawPolygonLayer.
    ''' </summary>
    Private Sub DrawPolygonLayerWithoutCancel(ByVal RecordNumbers As Integer(), ByRef G As GraphicsX, _
                                              ByVal CurrentThreshold As Threshold, _
                                              ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, _
                                              ByVal MapUnit As MapLengthUnits, Optional ByVal MapRotation As Single = 0.0F)

        Dim i As Integer
        Dim ii As Integer
        Dim SelectedCount As Integer
        Dim ULx As Double = StraightRectangle.UpperLeftPoint.X
        Dim ULy As Double = StraightRectangle.UpperLeftPoint.Y
        Dim LRx As Double = StraightRectangle.LowerRightPoint.X
        Dim LRy As Double = StraightRectangle.LowerRightPoint.Y
        Dim MultiObject As MultiObject

        ' Sized RecordCount + 1 so it can hold a slot per record; only the first SelectedCount
        ' entries are used, and the array is trimmed before the second pass.
        Dim RecordNumbersToBeDrawn(ShapeFileFunctions.RecordCount) As Integer ' For Selection Feature
        Dim Symbols() As SymbolCollection

        'Otherwise, when not drawing progressively, just draw the features
        For i = 0 To RecordNumbers.Length - 1
            Try
                If CurrentThreshold.LabelRenderers.Count > 0 Then mVisibleLabels.Add(RecordNumbers(i), RecordNumbers(i))
                ' Selected records skip both their renderer symbols and the dot-density dots.
                Select Case mIsSelected.ContainsKey(RecordNumbers(i))
                    Case False
                        ' Queried before the symbol check because the dot-density step below uses
                        ' it even when no symbols are found.
                        MultiObject = Me.ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbers(i) - 1)

                        'Try to get a symbol based on ranges/classications
                        Symbols = GetSymbolsBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(i) - 1)
                        If Symbols.Length <> 0 Then
                            'We have a symbol so add this RecordNumber to mIsVisible
                            mIsVisible.Add(RecordNumbers(i), RecordNumbers(i))
                            ' Records with more than one part go through the path-based routine,
                            ' which culls parts outside the view; single-part records are drawn as
                            ' one polygon.
                            If MultiObject.NumberOfParts > 1 Then
                                For ii = 0 To Symbols.Length - 1
                                    ' A failure in one collection is discarded so the remaining
                                    ' collections and records still draw; anything already drawn
                                    ' from that collection stays on the surface.
                                    Try
                                        'We have multiparts so draw those rather than just one area
                                        DrawMultiPartPolygonLayerRecord(MultiObject, Symbols(ii), MapWidth, MapHeight, ULx, ULy, LRx, LRy, G, MapRotation)
                                    Catch
                                    End Try
                                Next
                            Else
                                For ii = 0 To Symbols.Length - 1
                                    Try
                                        'Only one part so just draw that
                                        DrawSinglePartPolygonLayerRecord(MultiObject, Symbols(ii), MapWidth, MapHeight, ULx, ULy, LRx, LRy, G, MapRotation)
                                    Catch
                                    End Try
                                Next
                            End If
                        End If
                        ' Only the first active renderer whose type name matches
                        ' DotDensityRenderer is used. The loop exits after it, and also exits
                        ' early when its value is not numeric or gives no dots. The type is
                        ' compared by simple name, so a subclass with another name does not match.
                        For Each CurrentSymbolRenderer As SymbolRendererBase In CurrentThreshold.SymbolRenderers
                            If (CurrentSymbolRenderer.Active = True AndAlso CurrentSymbolRenderer.GetType().Name = GetType(DotDensityRenderer).Name) Then
                                Dim DotDensityRenderer As DotDensityRenderer = DirectCast(CurrentSymbolRenderer, DotDensityRenderer)
                                Dim AttributeText As String = GetFieldValue(RecordNumbers(i) - 1, DotDensityRenderer.ValueField)
                                ' A field value that is not numeric draws no dots for this record. The quotient is
                                ' rounded to even: a value of 250 with a ratio of 50 gives 5 dots,
                                ' and 125 with 50 gives 2.5, which rounds to 2.
                                If Not IsNumeric(AttributeText) Then Exit For
                                Dim ValNumber As Integer = CInt(CSng(CInt(AttributeText) / DotDensityRenderer.DotValueRatio))
                                If ValNumber <= 0 Then Exit For
                                DrawPolygonLayerRecordForDotDensityRenderer(MultiObject, DotDensityRenderer.PointSymbol, ValNumber, RecordNumbers(i), MapWidth, MapHeight, ULx, ULy, LRx, LRy, G, MapRotation)
                                Exit For
                            End If
                        Next

                    Case True
                        'We have selected it, so draw this one at the end with the select symbols
                        'First put the recordnumber into mIsVisible
                        mIsVisible.Add(RecordNumbers(i), RecordNumbers(i))
                        'Add this record number into the array of record numbers to be drawn with select symbols
                        RecordNumbersToBeDrawn(SelectedCount) = RecordNumbers(i)
                        SelectedCount += 1
                End Select
            Catch ex As Exception
                ' The original error is kept as the inner exception.
                Throw New Exception("Layer.DrawPolygonLayer failed.", ex)
            End Try
        Next

        'Now draw the selected records in teh recordnumbers to be drawn array with select symbols (if needed)
        If SelectedCount > 0 Then
            ' Trims to the selected count; for example, three selected records leave indexes 0 to
            ' 2.
            ReDim Preserve RecordNumbersToBeDrawn(SelectedCount - 1)

            For i = 0 To RecordNumbersToBeDrawn.GetLength(0) - 1
                ' Same part-count split as above, but every selected record uses the single
                ' SelectSymbols collection.
                MultiObject = Me.ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbersToBeDrawn(i) - 1)
                If MultiObject.NumberOfParts > 1 Then
                    Try
                        'We have multiparts so draw those rather than just one area
                        DrawMultiPartPolygonLayerRecord(MultiObject, SelectSymbols, MapWidth, MapHeight, ULx, ULy, LRx, LRy, G, MapRotation)
                    Catch
                        'sometimes BuildMultiObjects gets bad data and blows up - ignore the bad data
                    End Try
                Else
                    Try
                        'Only one part so just draw that
                        DrawSinglePartPolygonLayerRecord(MultiObject, SelectSymbols, MapWidth, MapHeight, ULx, ULy, LRx, LRy, G, MapRotation)
                    Catch
                        'sometimes BuildMultiObjects gets bad data and blows up - ignore the bad data
                    End Try
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Draws a record's points, from Parts(0) to the end, as one polygon per symbol. Regular
    ''' symbols get the offset added in pixels before rotation, have near-duplicate pixels removed,
    ''' then are filled and outlined in the order set by mPolygonDrawingMode. Other styles hand the
    ''' symbol a point list built by BuildPointFsArrayListFromMultiObject, which is not given the
    ''' offsets. A non-area symbol throws, after any earlier symbols in the collection have been
    ''' drawn.
    ''' </summary>
    Private Sub DrawSinglePartPolygonLayerRecord(ByVal MapObject As MultiObject, ByVal SymbolCollection As SymbolCollection, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal ULx As Double, ByVal ULy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal G As GraphicsX, Optional ByVal MapRotation As Single = 0.0F)
        'We don't have dotnet to do multiparts paths, so when drawing multipart records, we have to draw each sub-path as a
        'polygon/filled polygon rather than adding subpaths to a path
        'By just drawing each subpath one at a time, polygon holes are not drawn
        Dim i As Integer
        Dim j As Integer
        Dim PointsArr() As PointF
        Dim Halfway As New PointF
        Halfway.X = MapWidth / 2
        Halfway.Y = MapHeight / 2

        For Each Symbol As BaseSymbol In SymbolCollection
            If TypeOf Symbol Is AreaSymbol = False Then
                Throw New Exception("DrawPolygonLayerRecord can only draw AreaSymbols")
            End If

            Dim AreaSymbol As AreaSymbol = DirectCast(Symbol, AreaSymbol)
            If AreaSymbol.Style = StyleType.Regular Then
                ' Covers every point from the start of part 0; for 12 points and Parts(0) = 0 the
                ' array holds 12.
                ReDim PointsArr(MapObject.NumberOfPoints - MapObject.Parts(0) - 1)
                ' The constructor argument is only an initial capacity; points holds just the kept
                ' vertices.
                Dim points As New ArrayList(MapObject.NumberOfPoints - MapObject.Parts(0) - 1)

                i = 0
                For j = MapObject.Parts(0) To MapObject.NumberOfPoints - 1
                    PointsArr(i).X = CSng((MapObject.Points(j).X - ULx) * (MapWidth / (LRx - ULx)) + AreaSymbol.XOffset)
                    PointsArr(i).Y = CSng((MapObject.Points(j).Y - ULy) * (MapHeight / (LRy - ULy)) + AreaSymbol.YOffset)

                    'Rotate
                    If MapRotation <> 0 Then
                        PointsArr(i) = RotatePointF(PointsArr(i), Halfway, Conversion.DegreesToRadians(MapRotation))
                    End If

                    'Filtering out the points that are closer than 1 pixel to each other
                    If i > 0 Then
                        ' Compares with the previous transformed point, not the last kept one,
                        ' using Math.Round's default round-half-to-even. X values 10.2, 10.4 and
                        ' 10.6 at the same Y round to 10, 10 and 11, so 10.4 is dropped and 10.6
                        ' is kept.
                        If Math.Round(PointsArr(i).X, 0) = Math.Round(PointsArr(i - 1).X, 0) And Math.Round(PointsArr(i).Y, 0) = Math.Round(PointsArr(i - 1).Y, 0) Then
                            'do nothing
                        Else
                            points.Add(PointsArr(i))
                        End If
                    Else
                        points.Add(PointsArr(i))
                    End If

                    i += 1
                Next
                Try
                    'Only draw the path if we have more than 2 points otherwise, it just gets ugly
                    If points.Count > 2 Then
                        ' At least three kept vertices are needed; fewer would give a line or a
                        ' dot rather than an area.
                        Dim PT(points.Count - 1) As PointF
                        points.CopyTo(PT)
                        ' BrushFirst lays the outline over the fill; the other mode fills after
                        ' outlining, so the fill may cover part of the outline.
                        If mPolygonDrawingMode = Layer.PolygonDrawingModeEnum.BrushFirst Then
                            If AreaSymbol.Brush IsNot Nothing Then G.FillPolygon(AreaSymbol.Brush, PT)
                            If AreaSymbol.Pen IsNot Nothing Then G.DrawPolygon(AreaSymbol.Pen, PT)
                        Else
                            If AreaSymbol.Pen IsNot Nothing Then G.DrawPolygon(AreaSymbol.Pen, PT)
                            If AreaSymbol.Brush IsNot Nothing Then G.FillPolygon(AreaSymbol.Brush, PT)
                        End If
                    End If
                Catch ex As Exception
                    Throw New Exception("Layer.DrawPolygonLayerRecord failed.", ex)
                End Try
            Else 'Area Symbol  with raster pattern brush
                Dim RasterAreaSymbolPoints As New ArrayList
                ' The new ArrayList above is replaced by the returned list.
                RasterAreaSymbolPoints = BuildPointFsArrayListFromMultiObject(MapObject, MapWidth, MapHeight, ULx, ULy, LRx, LRy, MapRotation)
                AreaSymbol.Draw(G, RasterAreaSymbolPoints, MapObject.RecordNumber)
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each regular area symbol, every part whose bounding box meets the view becomes a polygon
    ''' added to one path with Winding fill, and that path is filled and outlined once. Parts before
    ''' the last leave out the vertex just before the next part's start; the last part keeps all its
    ''' points and is added through a separate path. Raster-style symbols draw the whole record from
    ''' BuildPointFsArrayListFromMultiObject without culling.
    ''' </summary>
    Private Sub DrawMultiPartPolygonLayerRecord(ByVal MapObject As MultiObject, ByVal SymbolCollection As SymbolCollection, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal ULx As Double, ByVal ULy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal G As GraphicsX, Optional ByVal MapRotation As Single = 0.0F)
        'We don't have dotnet to do multiparts paths, so when drawing multipart records, we have to draw each sub-path as a
        'polygon/filled polygon rather than adding subpaths to a path
        'By just drawing each subpath one at a time, polygon holes are not drawn

        Dim i As Integer
        Dim j As Integer
        Dim PointsArr() As PointF
        Dim SubPath As GraphicsPathX

        Dim Halfway As New PointF
        ' View rectangle in world units, compared with each part's bounding box to skip parts that
        ' cannot be visible.
        Dim ExtentR As New RectangleR(ULx, ULy, LRx, LRy)
        Halfway.X = MapWidth / 2
        Halfway.Y = MapHeight / 2

        For Each Symbol As BaseSymbol In SymbolCollection
            If TypeOf Symbol Is AreaSymbol = False Then
                Throw New Exception("DrawPolygonLayerRecord can only draw AreaSymbols")
            End If

            Dim AreaSymbol As AreaSymbol = DirectCast(Symbol, AreaSymbol)

            If AreaSymbol.Style = StyleType.Regular Then
                SubPath = New GraphicsPathX
                ' All kept parts share this path, so they are filled together under the winding
                ' rule instead of being painted one by one.
                SubPath.FillMode = FillModeX.Winding
                For pcount As Integer = 0 To MapObject.NumberOfParts - 1
                    If pcount < MapObject.NumberOfParts - 1 Then
                        Dim PartExtentR As RectangleR = GetPartExtent(MapObject, pcount)
                        If IsPartWithinExtent(PartExtentR, ExtentR) = True Then
                            ' Non-last part: points Parts(k) to Parts(k + 1) - 2. With Parts = {0,
                            ' 5}, part 0 uses points 0..3, an array of 4.
                            ReDim PointsArr(MapObject.Parts(pcount + 1) - 2 - MapObject.Parts(pcount))
                            Dim points As New ArrayList(MapObject.Parts(pcount + 1) - 2 - MapObject.Parts(pcount))

                            i = 0
                            For j = MapObject.Parts(pcount) To MapObject.Parts(pcount + 1) - 2
                                PointsArr(i).X = CSng((MapObject.Points(j).X - ULx) * (MapWidth / (LRx - ULx)) + AreaSymbol.XOffset)
                                PointsArr(i).Y = CSng((MapObject.Points(j).Y - ULy) * (MapHeight / (LRy - ULy)) + AreaSymbol.YOffset)

                                'Rotate
                                If MapRotation <> 0 Then
                                    PointsArr(i) = RotatePointF(PointsArr(i), Halfway, Conversion.DegreesToRadians(MapRotation))
                                End If

                                'Filtering out the points that are closer than 1 pixel to each other
                                If i > 0 Then
                                    If Math.Round(PointsArr(i).X, 0) = Math.Round(PointsArr(i - 1).X, 0) And Math.Round(PointsArr(i).Y, 0) = Math.Round(PointsArr(i - 1).Y, 0) Then
                                        'do nothing
                                    Else
                                        points.Add(PointsArr(i))
                                    End If
                                Else
                                    points.Add(PointsArr(i))
                                End If

                                i += 1
                            Next
                            Try
                                'Only draw the path if we have more than 2 points otherwise, it just gets ugly
                                If points.Count > 2 Then
                                    ' Parts with fewer than three kept vertices are left out of
                                    ' the path; the shared path is disposed before any error is
                                    ' rethrown.
                                    Dim PT(points.Count - 1) As PointF
                                    points.CopyTo(PT)
                                    SubPath.AddPolygon(PT)
                                End If
                            Catch ex As Exception
                                SubPath.Dispose()
                                Throw New Exception("Layer.DrawPolygonLayerRecord failed.", ex)
                            End Try
                        End If
                    Else
                        Dim PartExtentR As RectangleR = GetPartExtent(MapObject, pcount)
                        If IsPartWithinExtent(PartExtentR, ExtentR) = True Then
                            ' The last part runs through NumberOfPoints - 1 with no vertex
                            ' dropped.
                            ReDim PointsArr(MapObject.NumberOfPoints - MapObject.Parts(pcount) - 1)
                            Dim points As New ArrayList(MapObject.NumberOfPoints - MapObject.Parts(pcount) - 1)

                            i = 0
                            For j = MapObject.Parts(pcount) To MapObject.NumberOfPoints - 1
                                PointsArr(i).X = CSng((MapObject.Points(j).X - ULx) * (MapWidth / (LRx - ULx)) + AreaSymbol.XOffset)
                                PointsArr(i).Y = CSng((MapObject.Points(j).Y - ULy) * (MapHeight / (LRy - ULy)) + AreaSymbol.YOffset)

                                'Rotate
                                If MapRotation <> 0 Then
                                    PointsArr(i) = RotatePointF(PointsArr(i), Halfway, Conversion.DegreesToRadians(MapRotation))
                                End If

                                'Filtering out the points that are closer than 1 pixel to each other
                                If i > 0 Then
                                    If Math.Round(PointsArr(i).X, 0) = Math.Round(PointsArr(i - 1).X, 0) And Math.Round(PointsArr(i).Y, 0) = Math.Round(PointsArr(i - 1).Y, 0) Then
                                        'do nothing
                                    Else
                                        points.Add(PointsArr(i))
                                    End If
                                Else
                                    points.Add(PointsArr(i))
                                End If

                                i += 1
                            Next
                            ' The last part goes into its own path, which is appended with
                            ' AddPath; that path is disposed on both the normal and the error
                            ' route.
                            Dim sp As GraphicsPathX = Nothing
                            Try
                                sp = New GraphicsPathX
                                sp.FillMode = FillModeX.Winding
                                'Only draw the path if we have more than 2 points otherwise, it just gets ugly
                                If points.Count > 2 Then
                                    Dim PT(points.Count - 1) As PointF
                                    points.CopyTo(PT)
                                    sp.AddPolygon(PT)
                                    SubPath.AddPath(sp, True)
                                End If
                                sp.Dispose()
                                sp = Nothing
                            Catch ex As Exception
                                If sp IsNot Nothing Then sp.Dispose()
                                SubPath.Dispose()
                                Throw New Exception("Layer.DrawPolygonLayerRecord failed.", ex)
                            End Try
                        End If
                    End If
                Next
            Else 'Area Symbol  with raster pattern brush
                Dim RasterAreaSymbolPoints As New ArrayList
                RasterAreaSymbolPoints = BuildPointFsArrayListFromMultiObject(MapObject, MapWidth, MapHeight, ULx, ULy, LRx, LRy, MapRotation)
                AreaSymbol.Draw(G, RasterAreaSymbolPoints, MapObject.RecordNumber)
            End If

            ' The path is only built for Regular style, so only then is it filled and drawn.
            If AreaSymbol.Style = StyleType.Regular Then
                If mPolygonDrawingMode = Layer.PolygonDrawingModeEnum.BrushFirst Then
                    If AreaSymbol.Brush IsNot Nothing Then G.FillPath(AreaSymbol.Brush, SubPath)
                    If AreaSymbol.Pen IsNot Nothing Then G.DrawPath(AreaSymbol.Pen, SubPath)
                Else
                    If AreaSymbol.Pen IsNot Nothing Then G.DrawPath(AreaSymbol.Pen, SubPath)
                    If AreaSymbol.Brush IsNot Nothing Then G.FillPath(AreaSymbol.Brush, SubPath)
                End If
            End If

            ' SubPath is set to Nothing after disposal, so a following raster-style symbol finds
            ' no path to dispose.
            If SubPath IsNot Nothing Then
                SubPath.Dispose()
                SubPath = Nothing
            End If

        Next
    End Sub

    ''' <summary>
    ''' Bounding box of one part, seeded with the part's first point. pWestLon and pNorthLat end as
    ''' the largest and smallest X, and pEastLon and pSouthLat as the largest and smallest Y; the
    ''' rectangle is built from (min X, max Y, max X, min Y). Points (2,5), (7,1) and (4,9) give
    ''' RectangleR(2, 9, 7, 1).
    ''' </summary>
    Private Function GetPartExtent(ByVal MapObject As MultiObject, ByVal PartNumber As Integer) As RectangleR
        Dim pWestLon As Double = MapObject.Points(MapObject.Parts(PartNumber)).X
        Dim pNorthLat As Double = MapObject.Points(MapObject.Parts(PartNumber)).X
        Dim pEastLon As Double = MapObject.Points(MapObject.Parts(PartNumber)).Y
        Dim pSouthLat As Double = MapObject.Points(MapObject.Parts(PartNumber)).Y
        Dim i As Integer
        Dim LastX As Double
        Dim LastY As Double

        ' For a part before the last, the scan ends at Parts(PartNumber + 1) - 2, so the vertex
        ' just before the next part is not counted. The last part scans to the final point.
        Dim LastIndex As Integer = MapObject.NumberOfPoints - 1
        If PartNumber < MapObject.NumberOfParts - 1 Then LastIndex = MapObject.Parts(PartNumber + 1) - 2
        ' Starts one after the seed point, which already set all four bounds.
        For i = MapObject.Parts(PartNumber) + 1 To LastIndex
            LastX = MapObject.Points(i).X
            LastY = MapObject.Points(i).Y

            If LastX > pWestLon Then pWestLon = LastX
            If LastX < pNorthLat Then pNorthLat = LastX
            If LastY > pEastLon Then pEastLon = LastY
            If LastY < pSouthLat Then pSouthLat = LastY
        Next

        Dim PartExtentR As New RectangleR(pNorthLat, pEastLon, pWestLon, pSouthLat)
        Return PartExtentR
    End Function

    ''' <summary>
    ''' True when the part lies inside the view or overlaps it; RectangleR's own Contains and
    ''' IntersectsWith decide both tests, and both are always evaluated.
    ''' </summary>
    Private Function IsPartWithinExtent(ByVal PartRectangleR As RectangleR, ByVal ExtentR As RectangleR) As Boolean
        If ExtentR.Contains(PartRectangleR) Or ExtentR.IntersectsWith(PartRectangleR) Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region 'Others

#End Region  'Methods

End Class
