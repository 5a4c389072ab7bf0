' Draws the point and line records of a shapefile-backed layer onto a GraphicsX surface for one
' scale threshold. Each routine scales record coordinates from the map rectangle to screen pixels,
' rotates them about the screen centre when MapRotation is non-zero, and strokes them with the
' symbols that the threshold's renderers pick, or with SelectSymbols for records found in
' mIsSelected. Drawn records are added to mIsVisible, and when the threshold has label renderers
' every record passed in is added to mVisibleLabels. The multi-line path needs
' PreDrawMultiLineLayer to fill mSymbolsArrays, mPointsArrays and mRecordPartsNumber first, slot
' for slot with RecordNumbers. The single-line path likewise reads the lists that
' PreDrawSingleLineLayer fills.
Imports MapSuite.Geometry
Imports MapSuite.Geometry.MapGeometry
Partial Public Class Layer
    Inherits BaseLayer
    Implements IDisposable
#Region "Private Variables"
#End Region
#Region "Private Use in Drawing Method"
    ''' <summary>
    ''' RecordNumbers are 1-based, so each shapefile query uses RecordNumbers(i) - 1. Unselected
    ''' records are drawn at once with each symbol collection in renderer order. Selected records
    ''' are held back and drawn after the loop with SelectSymbols, so they land over the unselected
    ''' points.
    ''' </summary>
    Private Sub DrawPointLayerWithoutCancel(ByVal RecordNumbers() As Integer, ByRef G As GalriLix.Drawing.GraphicsX, ByVal CurrentThreshold As Threshold, ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal MapUnit As MapSuite.Geometry.MapLengthUnits, Optional ByVal MapRotation As Single = 0)
        Dim CurrentShape As MultiObject
        Dim SymbolCollections() As SymbolCollection
        Dim i As Integer, j As Integer
        Dim currentLOI_Index As Integer = 0
        ' The extent corners are read once, so every record is scaled against the same rectangle.
        Dim totalLOITopLeftX As Double = StraightRectangle.UpperLeftPoint.X
        Dim totalLOITopLeftY As Double = StraightRectangle.UpperLeftPoint.Y
        Dim totalLOIBottomRightX As Double = StraightRectangle.LowerRightPoint.X
        Dim totalLOIBottomRightY As Double = StraightRectangle.LowerRightPoint.Y
        ' Holds the deferred selected record numbers; it is sized to the layer's RecordCount, and
        ' only the first currentLOI_Index slots get filled.
        Dim originalRecordNumber(Me.ShapeFileFunctions.RecordCount - 1) As Integer
        For i = 0 To RecordNumbers.Length - 1
            Try
                ' Label registration happens for every record passed in, whether it is selected or
                ' not and whether or not any symbol applies to it.
                If CurrentThreshold.LabelRenderers.Count > 0 Then
                    mVisibleLabels.Add(RecordNumbers(i), RecordNumbers(i))
                End If
                If Not (mIsSelected.ContainsKey(RecordNumbers(i))) Then
                    CurrentShape = Me.ShapeFileFunctions.QueryPointByRecordNumber(RecordNumbers(i) - 1)
                    SymbolCollections = Me.GetSymbolsBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(i) - 1)
                    ' A record whose renderers return no collections is neither marked visible nor
                    ' drawn.
                    If SymbolCollections.Length <> 0 Then
                        mIsVisible.Add(RecordNumbers(i), RecordNumbers(i))
                    End If
                    For j = 0 To SymbolCollections.Length - 1
                        DrawPointLayerRecord(CurrentShape, SymbolCollections(j), MapWidth, MapHeight, totalLOITopLeftX, totalLOITopLeftY, totalLOIBottomRightX, totalLOIBottomRightY, G, MapRotation)
                    Next j
                Else
                    ' A selected record is always marked visible, because it will be drawn with
                    ' SelectSymbols.
                    mIsVisible.Add(RecordNumbers(i), RecordNumbers(i))
                    originalRecordNumber(currentLOI_Index) = RecordNumbers(i)
                    currentLOI_Index += 1
                End If
            Catch
                Throw
            End Try
        Next i
        ' For example, with five records where the 2nd and 4th are selected, currentLOI_Index ends
        ' at 2. The buffer is trimmed to those two numbers, and they are drawn after the other
        ' three.
        If currentLOI_Index > 0 Then
            ReDim Preserve originalRecordNumber(currentLOI_Index - 1)
            For i = 0 To originalRecordNumber.GetLength(0) - 1
                CurrentShape = Me.ShapeFileFunctions.QueryPointByRecordNumber(originalRecordNumber(i) - 1)
                DrawPointLayerRecord(CurrentShape, Me.SelectSymbols, MapWidth, MapHeight, totalLOITopLeftX, totalLOITopLeftY, totalLOIBottomRightX, totalLOIBottomRightY, G, MapRotation)
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Maps one point to screen space and draws every symbol of one collection there. For example,
    ''' with ULx=0, LRx=100, MapWidth=200 and X=25, the screen X is 25*2=50. With ULy=100, LRy=0,
    ''' MapHeight=200 and Y=75, the screen Y is (75-100)*(200/-100)=50. When the upper Y is above
    ''' the lower Y, the denominator is negative, which flips the axis so that larger map Y values
    ''' appear higher on screen.
    ''' </summary>
    Private Sub DrawPointLayerRecord(ByVal MapObject As MultiObject, ByVal SymbolCollection As SymbolCollection, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal ULx As Double, ByVal ULy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal G As GalriLix.Drawing.GraphicsX, Optional ByVal MapRotation As Single = 0)
        Dim i As Integer
        Dim Symbol As PointSymbol
        Dim centerVfp As New GalriLix.Drawing.PointF With {.X = MapWidth / 2.0F, .Y = MapHeight / 2.0F}
        Dim tempPointF As New GalriLix.Drawing.PointF With {.X = (MapObject.Point.X - ULx) * (MapWidth / (LRx - ULx)),
                                                            .Y = (MapObject.Point.Y - ULy) * (MapHeight / (LRy - ULy))}
        ' Rotates about the centre of the map image; MapRotation is in degrees and RotatePointF
        ' takes radians.
        If MapRotation <> 0 Then
            tempPointF = RotatePointF(tempPointF, centerVfp, Conversion.DegreesToRadians(MapRotation))
        End If
        For i = 0 To SymbolCollection.Count - 1
            ' CType throws for an item that is not a PointSymbol, so the Nothing check only
            ' catches empty entries.
            Symbol = CType(SymbolCollection(i), PointSymbol)
            If Symbol Is Nothing Then
                Throw New Exception("DrawPointLayerRecord can only draw PointSymbols")
            End If
            ' A style that is not listed below draws nothing.
            Select Case Symbol.Style
                Case PointStyleEnum.Circle
                    DrawingPointCircle(G, tempPointF, Symbol)
                Case PointStyleEnum.Square
                    DrawingPointSquare(G, tempPointF, Symbol)
                Case PointStyleEnum.Triangle
                    DrawingPointTriangle(G, tempPointF, Symbol)
                Case PointStyleEnum.Cross
                    DrawingPointCross(G, tempPointF, Symbol)
                ' These shapes have no helper here; the symbol draws itself and receives the
                ' record number.
                Case PointStyleEnum.Diamond, PointStyleEnum.Diamond2, PointStyleEnum.Star, PointStyleEnum.Star2, PointStyleEnum.ThickArrow, PointStyleEnum.ThinArrow
                    Symbol.Draw(G, tempPointF, MapObject.RecordNumber)
                Case PointStyleEnum.Character
                    ' The font size is turned into pixels with the horizontal DPI, so that
                    ' DrawingPointCharacter can centre the glyph in pixel units.
                    Dim pixelFontSize As Double = Conversion.GetNumberOfPixels(G.DpiX, Symbol.Font.Unit, Symbol.Font.Size)
                    DrawingPointCharacter(G, tempPointF, Symbol, pixelFontSize)
                Case PointStyleEnum.BitMap
                    DrawingPointBitmap(G, tempPointF, Symbol)
                Case PointStyleEnum.Custom
                    Symbol.Draw(G, tempPointF, MapObject.RecordNumber)
            End Select
        Next i
    End Sub
    ''' <summary>
    ''' The renderer index k is the outer loop, so the k-th collection of every record is drawn
    ''' before any record's (k+1)-th, and later renderers paint over earlier ones across the whole
    ''' layer. A selected record holds only SelectSymbols at index 0, so it is drawn in the first
    ''' pass only and can be covered by later passes.
    ''' </summary>
    Private Sub DrawMultiLineLayerWithoutCancel(ByRef G As GalriLix.Drawing.GraphicsX, ByVal CurrentThreshold As Threshold, ByVal RecordNumbers() As Integer, ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal MapUnit As MapSuite.Geometry.MapLengthUnits, Optional ByVal MapRotation As Single = 0)
        Dim j As Integer, i As Integer, k As Integer
        Dim SymbolCOllectionArray() As SymbolCollection
        Dim ConvertedPointFs() As System.Array
        Dim ConvertedPointFArrays() As GalriLix.Drawing.PointF
        Dim LineSymbol As MapSuite.LineSymbol
        ' Must run first: it fills the per-record slots read below, where index j matches
        ' RecordNumbers(j).
        Call PreDrawMultiLineLayer(CurrentThreshold, StraightRectangle, RecordNumbers, MapWidth, MapHeight, MapRotation)
        Dim noLOI As Boolean = False
        For k = 0 To CurrentThreshold.SymbolRenderers.Count - 1
            For j = 0 To mSymbolsArrays.Count - 1
                ' A Nothing slot is a record with no symbols, with no parts, or one whose pre-draw
                ' threw before its symbols were stored.
                If Not (mSymbolsArrays(j) Is Nothing) Then
                    ' A record with fewer collections than there are renderers is skipped in the
                    ' later passes.
                    If (CType(mSymbolsArrays(j), Array)).Length - 1 >= k Then
                        SymbolCOllectionArray = CType(mSymbolsArrays(j), SymbolCollection())
                        For Each LineSymbol In SymbolCOllectionArray(k)
                            ' mRecordPartsNumber holds the index of the last part, so the
                            ' inclusive loop covers every part; a record with 3 parts stores 2,
                            ' and i runs 0..2.
                            For i = 0 To mRecordPartsNumber(j)
                                ConvertedPointFs = CType(mPointsArrays(j), System.Array())
                                ConvertedPointFArrays = CType(ConvertedPointFs(i), GalriLix.Drawing.PointF())
                                ' A part with a single point cannot form a line and is skipped.
                                If ConvertedPointFArrays.Length > 1 Then
                                    If LineSymbol.Style = StyleType.Regular Then
                                        ' Exactly two points go through DrawLine with explicit
                                        ' coordinates; longer parts are drawn as one polyline.
                                        If ConvertedPointFArrays.Length = 2 Then
                                            G.DrawLine(LineSymbol.Pen, ConvertedPointFArrays(0).X, ConvertedPointFArrays(0).Y, ConvertedPointFArrays(1).X, ConvertedPointFArrays(1).Y)
                                        Else
                                            G.DrawLines(LineSymbol.Pen, ConvertedPointFArrays)
                                        End If
                                    Else
                                        ' Non-regular line styles draw themselves and receive the
                                        ' record number.
                                        LineSymbol.Draw(G, ConvertedPointFArrays, RecordNumbers(j))
                                    End If
                                End If
                            Next i
                        Next LineSymbol
                    End If
                End If
            Next j
        Next k
    End Sub
    ''' <summary>
    ''' Draws single-part lines from the lists that PreDrawSingleLineLayer fills: mSymbolsArrays,
    ''' mPointsArrays, mSymbolsRecordNumbers and mSelectedPointsArrays. It uses the same
    ''' renderer-outer pass order as the multi-line path. Selected lines are drawn after all passes.
    ''' </summary>
    Private Sub DrawSingleLineLayerWithoutCancel(ByRef G As GalriLix.Drawing.GraphicsX, ByVal CurrentThreshold As Threshold, ByVal RecordNumbers() As Integer, ByVal StraightRectangle As StraightRectangle, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal MapUnit As MapSuite.Geometry.MapLengthUnits, Optional ByVal MapRotation As Single = 0)
        Dim j As Integer, i As Integer, k As Integer
        ' SymbolIndex starts at 0 and is incremented once per k, so it always equals k.
        Dim SymbolIndex As Integer
        Dim SymbolCollectionArray() As SymbolCollection
        Dim LineSymbol As LineSymbol
        Dim CurrentPointFArray As GalriLix.Drawing.PointF()
        Call PreDrawSingleLineLayer(CurrentThreshold, RecordNumbers, StraightRectangle, MapWidth, MapHeight, MapRotation)
        For k = 0 To CurrentThreshold.SymbolRenderers.Count - 1
            For j = 0 To mSymbolsArrays.Count - 1
                If Not (mSymbolsArrays(j) Is Nothing) Then
                    If CType(mSymbolsArrays(j), SymbolCollection()).Length - 1 >= SymbolIndex Then
                        SymbolCollectionArray = CType(mSymbolsArrays(j), SymbolCollection())
                        For i = 0 To SymbolCollectionArray(SymbolIndex).Count - 1
                            ' A failed cast is turned into Nothing, so a wrong symbol type and an
                            ' empty entry raise the same exception.
                            Try
                                LineSymbol = CType(SymbolCollectionArray(SymbolIndex).Item(i), MapSuite.LineSymbol)
                            Catch ex As Exception
                                LineSymbol = Nothing
                            End Try
                            If LineSymbol Is Nothing Then
                                Throw New Exception("DrawSingleLineLayer can only draw LineSymbols")
                            End If
                            ' Here each record's entry is a single screen point array, indexed
                            ' like mSymbolsArrays and mSymbolsRecordNumbers.
                            CurrentPointFArray = CType(mPointsArrays(j), GalriLix.Drawing.PointF())
                            If Not (CurrentPointFArray Is Nothing) Then
                                If CurrentPointFArray.Length > 1 Then
                                    If LineSymbol.Style = StyleType.Regular Then
                                        If CurrentPointFArray.Length = 2 Then
                                            G.DrawLine(LineSymbol.Pen, CurrentPointFArray(0).X, CurrentPointFArray(0).Y, CurrentPointFArray(1).X, CurrentPointFArray(1).Y)
                                        Else
                                            G.DrawLines(LineSymbol.Pen, CurrentPointFArray)
                                        End If
                                    Else
                                        ' The record number comes from mSymbolsRecordNumbers,
                                        ' because index j follows that list rather than
                                        ' RecordNumbers.
                                        LineSymbol.Draw(G, CurrentPointFArray, CInt(mSymbolsRecordNumbers(j)))
                                    End If
                                End If
                            End If
                        Next i
                    End If
                End If
            Next j
            SymbolIndex += 1
        Next k
        ' Selected lines come last and land on top, and each one is stroked with every
        ' SelectSymbols item. Unlike the renderer passes, two-point arrays also go through
        ' DrawLines here, and self-drawing styles get no record number.
        For i = 0 To mSelectedPointsArrays.Count - 1
            For Each LineSymbol In Me.SelectSymbols
                CurrentPointFArray = CType(mSelectedPointsArrays(i), GalriLix.Drawing.PointF())
                If CurrentPointFArray.Length > 1 Then
                    If LineSymbol.Style = StyleType.Regular Then
                        G.DrawLines(LineSymbol.Pen, CurrentPointFArray)
                    Else
                        LineSymbol.Draw(G, CurrentPointFArray)
                    End If
                End If
            Next LineSymbol
        Next i
    End Sub
    ''' <summary>
    ''' Precomputes the screen-space polylines and symbol collections for each record, which
    ''' DrawMultiLineLayerWithoutCancel then draws pass by pass. Every list slot i stands for
    ''' RecordNumbers(i).
    ''' </summary>
    Private Sub PreDrawMultiLineLayer(ByVal CurrentThreshold As Threshold, ByVal StraightRectangle As StraightRectangle, ByVal RecordNumbers() As Integer, ByVal MapWidth As Single, ByVal MapHeight As Single, Optional ByVal MapRotation As Single = 0)
        Dim i As Integer, j As Integer
        Dim m As Integer, n As Integer
        Dim CurrentShape As MultiObject
        Dim ConvertedPointFs() As System.Array
        Dim ConvertedPointFArray() As GalriLix.Drawing.PointF
        Dim SymbolCOllectionArray() As SymbolCollection

        ' Each list is created with capacity Length, one slot per record; an empty
        ' RecordNumbers gives empty lists.
        mSymbolsArrays = New ArrayList(RecordNumbers.Length)
        ' An empty RecordNumbers gives ReDim (-1), which is an empty array.
        ReDim mRecordPartsNumber(RecordNumbers.Length - 1)
        mPointsArrays = New ArrayList(RecordNumbers.Length)
        Dim centerVfp As New GalriLix.Drawing.PointF With {.X = MapWidth / 2.0F,
                                                           .Y = MapHeight / 2.0F}
        Dim totalLOITopLeftX As Double = StraightRectangle.UpperLeftPoint.X
        Dim totalLOITopLeftY As Double = StraightRectangle.UpperLeftPoint.Y
        Dim totalLOIBottomRightX As Double = StraightRectangle.LowerRightPoint.X
        Dim totalLOIBottomRightY As Double = StraightRectangle.LowerRightPoint.Y
        For i = 0 To RecordNumbers.Length - 1
            ' The Nothing placeholders keep list index i aligned with RecordNumbers(i) even when a
            ' record is skipped or fails.
            mPointsArrays.Add(Nothing)
            mSymbolsArrays.Add(Nothing)
            ' An exception for one record is swallowed and the loop continues; that record's slots
            ' stay Nothing or are only partly filled.
            Try
                If CurrentThreshold.LabelRenderers.Count > 0 Then
                    mVisibleLabels.Add(RecordNumbers(i), RecordNumbers(i))
                End If
                ' A selected record ignores the renderers and gets SelectSymbols as its only
                ' collection.
                If Not (Me.mIsSelected.ContainsKey(RecordNumbers(i))) Then
                    SymbolCOllectionArray = GetSymbolsBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(i) - 1)
                Else
                    ReDim SymbolCOllectionArray(0)
                    SymbolCOllectionArray(0) = Me.SelectSymbols
                End If
                ' With no collections, both slots stay Nothing and the record is not marked
                ' visible.
                If Not (SymbolCOllectionArray.Length = 0) Then
                    mIsVisible.Add(RecordNumbers(i), RecordNumbers(i))
                    CurrentShape = Me.ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbers(i) - 1)
                    ' Stores the last part index; a shape with zero parts stores -1, the part loop
                    ' does not run, and mSymbolsArrays(i) stays Nothing, so the record is not
                    ' drawn.
                    mRecordPartsNumber(i) = CurrentShape.NumberOfParts - 1
                    ReDim ConvertedPointFs(mRecordPartsNumber(i))
                    mPointsArrays(i) = ConvertedPointFs
                    ' Parts holds the first point index of each part; part m runs up to the point
                    ' before Parts(m+1). For example, with NumberOfPoints=10 and Parts={0,4}, part
                    ' 0 is points 0..3 and part 1 is points 4..9.
                    For m = 0 To mRecordPartsNumber(i)
                        If m < mRecordPartsNumber(i) Then
                            ReDim ConvertedPointFArray(CType(CurrentShape.Parts(m + 1) - CurrentShape.Parts(m) - 1, Integer))
                            n = 0
                            For j = CType(CurrentShape.Parts(m), Integer) To CType(CurrentShape.Parts(m + 1) - 1, Integer)
                                ' Same map-to-screen scaling as for points: offset from the
                                ' upper-left corner times pixels per map unit, with the Y factor
                                ' negative when the upper Y exceeds the lower Y.
                                ConvertedPointFArray(n).X = (CurrentShape.Points(j).X - totalLOITopLeftX) * (MapWidth / (totalLOIBottomRightX - totalLOITopLeftX))
                                ConvertedPointFArray(n).Y = (CurrentShape.Points(j).Y - totalLOITopLeftY) * (MapHeight / (totalLOIBottomRightY - totalLOITopLeftY))
                                If Not (MapRotation = 0) Then
                                    ConvertedPointFArray(n) = RotatePointF(ConvertedPointFArray(n), centerVfp, Conversion.DegreesToRadians(MapRotation))
                                End If
                                n += 1
                            Next j
                            ConvertedPointFs(m) = ConvertedPointFArray
                        Else
                            ' The last part has no following start index, so it runs to
                            ' NumberOfPoints - 1.
                            ReDim ConvertedPointFArray(CurrentShape.NumberOfPoints - CType(CurrentShape.Parts(m), Integer) - 1)
                            n = 0
                            For j = CType(CurrentShape.Parts(m), Integer) To CurrentShape.NumberOfPoints - 1
                                ConvertedPointFArray(n).X = (CurrentShape.Points(j).X - totalLOITopLeftX) * (MapWidth / (totalLOIBottomRightX - totalLOITopLeftX))
                                ConvertedPointFArray(n).Y = (CurrentShape.Points(j).Y - totalLOITopLeftY) * (MapHeight / (totalLOIBottomRightY - totalLOITopLeftY))
                                If Not (MapRotation = 0) Then
                                    ConvertedPointFArray(n) = RotatePointF(ConvertedPointFArray(n), centerVfp, Conversion.DegreesToRadians(MapRotation))
                                End If
                                n += 1
                            Next j
                            ConvertedPointFs(m) = ConvertedPointFArray
                        End If
                        ' Assigned inside the part loop, so the symbols are stored only after at
                        ' least one part has been converted.
                        mSymbolsArrays(i) = SymbolCOllectionArray
                    Next m
                End If
            Catch ex As Exception

            End Try
        Next i
    End Sub
    ''' <summary>
    ''' Rotates a point about a pivot through polar form: distance, plus an angle from Atan of the
    ''' slope. For example, rotating (0,10) about (10,10) by π/2 gives distance 10 and a base angle
    ''' of π, and yields (10*cos(3π/2)+10, 10*sin(3π/2)+10) = (10,0). With screen Y pointing down, a
    ''' positive angle turns clockwise on screen.
    ''' </summary>
    Private Function RotatePointF(ByVal PointF As GalriLix.Drawing.PointF, ByVal PivotPointF As GalriLix.Drawing.PointF, ByVal RadiantAngle As Double) As GalriLix.Drawing.PointF
        Dim NewPointF As New GalriLix.Drawing.PointF
        Dim PointsDistance As Double
        Dim ReferenceSlope As Double
        Dim PointsReferenceAngle As Double
        Dim RotatedPointFX As Double
        Dim RotatedPointFY As Double
        PointsDistance = Math.Sqrt(Math.Pow(PointF.X - PivotPointF.X, 2) + Math.Pow(PointF.Y - PivotPointF.Y, 2))
        ' A point on the pivot is returned unchanged, which avoids the 0/0 slope.
        If (PointsDistance <> 0) Then
            ' When dx is 0, the slope is ±Infinity and Atan gives ±π/2, which is already the
            ' correct angle.
            ReferenceSlope = (PointF.Y - PivotPointF.Y) / (PointF.X - PivotPointF.X)
            PointsReferenceAngle = Math.Atan(ReferenceSlope)
            ' Atan only covers the right half-plane. This adds π for every point left of the
            ' pivot: dy>0 gives a negative angle, dy<0 meets the Y test, and dy=0 gives -0, which
            ' passes <=0.
            If (PointsReferenceAngle <= 0 Or PointF.Y < PivotPointF.Y) AndAlso PointF.X < PivotPointF.X Then
                PointsReferenceAngle = Math.PI + PointsReferenceAngle
            End If
            RotatedPointFX = PointsDistance * Math.Cos(RadiantAngle + PointsReferenceAngle) + PivotPointF.X
            RotatedPointFY = PointsDistance * Math.Sin(RadiantAngle + PointsReferenceAngle) + PivotPointF.Y
            NewPointF.X = RotatedPointFX
            NewPointF.Y = RotatedPointFY
        Else
            NewPointF.X = PointF.X
            NewPointF.Y = PointF.Y
        End If
        Return NewPointF
    End Function
    ''' <summary>
    ''' Draws a circle of diameter Size centred on the point, shifted by XOffset and YOffset.
    ''' </summary>
    Private Sub DrawingPointCircle(ByVal G As GalriLix.Drawing.GraphicsX, ByVal PointF As GalriLix.Drawing.PointF, ByVal PointSymbol As PointSymbol)
        Dim SymbolBounds As New System.Drawing.RectangleF()
        Dim TopLeft As New GalriLix.Drawing.PointF()
        Try
            TopLeft.X = PointF.X - PointSymbol.Size / 2.0F + PointSymbol.XOffset
            TopLeft.Y = PointF.Y - PointSymbol.Size / 2.0F + PointSymbol.YOffset
            SymbolBounds = New System.Drawing.RectangleF(TopLeft.X, TopLeft.Y, PointSymbol.Size, PointSymbol.Size)
            ' The outline is drawn before the fill, and either one may be Nothing; with both
            ' Nothing, nothing is drawn.
            If PointSymbol.Pen IsNot Nothing Then
                G.DrawEllipse(PointSymbol.Pen, SymbolBounds)
            End If
            If PointSymbol.Brush IsNot Nothing Then
                G.FillEllipse(PointSymbol.Brush, SymbolBounds)
            End If
        Catch ex As Exception
            ' Any failure is rethrown with the method name, keeping the cause as the inner
            ' exception.
            Throw New Exception("Layer.DrawingPointCircle failed.", ex)
        End Try
    End Sub
    Private Sub DrawingPointSquare(ByVal G As GalriLix.Drawing.GraphicsX, ByVal PointF As GalriLix.Drawing.PointF, ByVal PointSymbol As PointSymbol)
        Dim SymbolBounds As New System.Drawing.RectangleF()
        Dim TopLeft As New GalriLix.Drawing.PointF()
        Dim RotatedRectanglePoints(3) As GalriLix.Drawing.PointF
        Try
            TopLeft.X = PointF.X - PointSymbol.Size / 2.0F + PointSymbol.XOffset
            TopLeft.Y = PointF.Y - PointSymbol.Size / 2.0F + PointSymbol.YOffset
            ' Zero rotation draws an axis-aligned square; otherwise RotateSquare builds a
            ' four-point polygon from the top-left corner, the size and the rotation.
            If PointSymbol.Rotation = 0.0F Then
                SymbolBounds = New System.Drawing.RectangleF(TopLeft.X, TopLeft.Y, PointSymbol.Size, PointSymbol.Size)
                If PointSymbol.Pen IsNot Nothing Then
                    G.DrawRectangle(PointSymbol.Pen, SymbolBounds.X, SymbolBounds.Y, SymbolBounds.Width, SymbolBounds.Height)
                End If
                If PointSymbol.Brush IsNot Nothing Then
                    G.FillRectangle(PointSymbol.Brush, SymbolBounds.X, SymbolBounds.Y, SymbolBounds.Width, SymbolBounds.Height)
                End If
            Else
                RotatedRectanglePoints = RotateSquare(TopLeft.X, TopLeft.Y, PointSymbol.Size, PointSymbol.Size, PointSymbol.Rotation)
                If PointSymbol.Pen IsNot Nothing Then
                    G.DrawPolygon(PointSymbol.Pen, RotatedRectanglePoints)
                End If
                If PointSymbol.Brush IsNot Nothing Then
                    G.FillPolygon(PointSymbol.Brush, RotatedRectanglePoints)
                End If
            End If
        Catch ex As Exception
            Throw New Exception("Layer.DrawingPointSquare failed.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds an upward triangle inside a Size-by-Size box centred on the offset point. For
    ''' example, with Size 10 at (50,50) and no offset, TopLeft is (45,45) and the vertices are
    ''' (50,45), (45,55) and (55,55).
    ''' </summary>
    Private Sub DrawingPointTriangle(ByVal G As GalriLix.Drawing.GraphicsX, ByVal PointF As GalriLix.Drawing.PointF, ByVal PointSymbol As PointSymbol)
        Dim TopLeft As New GalriLix.Drawing.PointF()
        Dim TrianglePoints(2) As GalriLix.Drawing.PointF
        Dim RotatedTrianglePoints(2) As GalriLix.Drawing.PointF
        Dim SymbolSize As SizeF
        SymbolSize = New SizeF(PointSymbol.Size, PointSymbol.Size)
        Try
            TopLeft.X = PointF.X - SymbolSize.Width / 2 + PointSymbol.XOffset
            TopLeft.Y = PointF.Y - SymbolSize.Width / 2 + PointSymbol.YOffset
            TrianglePoints(0).X = TopLeft.X + SymbolSize.Width / 2
            TrianglePoints(0).Y = TopLeft.Y
            TrianglePoints(1).X = TopLeft.X
            TrianglePoints(1).Y = TopLeft.Y + SymbolSize.Height
            TrianglePoints(2).X = TopLeft.X + SymbolSize.Width
            TrianglePoints(2).Y = TopLeft.Y + SymbolSize.Height
            If PointSymbol.Rotation = 0.0F Then
                If PointSymbol.Pen IsNot Nothing Then
                    G.DrawPolygon(PointSymbol.Pen, TrianglePoints)
                End If
                If PointSymbol.Brush IsNot Nothing Then
                    G.FillPolygon(PointSymbol.Brush, TrianglePoints)
                End If
            Else
                RotatedTrianglePoints = RotateTriangle(TrianglePoints, PointSymbol.Rotation)
                If PointSymbol.Pen IsNot Nothing Then
                    G.DrawPolygon(PointSymbol.Pen, RotatedTrianglePoints)
                End If
                If PointSymbol.Brush IsNot Nothing Then
                    G.FillPolygon(PointSymbol.Brush, RotatedTrianglePoints)
                End If
            End If
        Catch ex As Exception
            Throw New Exception("Layer.DrawPointTriangle failed.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Draws a full-size cross with the pen, plus a shorter cross from 10% to 90% of Size in the
    ''' brush colour. For example, with Size 20 and TopLeft (0,0), the vertical pen line is
    ''' (10,0)-(10,20) and the brush line is (10,2)-(10,18).
    ''' </summary>
    Private Sub DrawingPointCross(ByVal G As GalriLix.Drawing.GraphicsX, ByVal PointF As GalriLix.Drawing.PointF, ByVal PointSymbol As PointSymbol)
        Dim TopLeft As New GalriLix.Drawing.PointF()
        Dim CrossLines1(1) As GalriLix.Drawing.PointF
        Dim CrossLines2(1) As GalriLix.Drawing.PointF
        Dim CrossCenterLines1(1) As GalriLix.Drawing.PointF
        Dim CrossCenterLines2(1) As GalriLix.Drawing.PointF
        Dim RotatedCrossLines1(1) As GalriLix.Drawing.PointF
        Dim RotatedCrossLines2(1) As GalriLix.Drawing.PointF
        Dim RotatedCrossCenterLines1(1) As GalriLix.Drawing.PointF
        Dim RotatedCrossCenterLines2(1) As GalriLix.Drawing.PointF
        Dim SymbolSize As SizeF
        SymbolSize = New SizeF(PointSymbol.Size, PointSymbol.Size)
        Try
            TopLeft.X = PointF.X - SymbolSize.Width / 2 + PointSymbol.XOffset
            TopLeft.Y = PointF.Y - SymbolSize.Width / 2 + PointSymbol.YOffset
            CrossLines1(0).X = TopLeft.X + SymbolSize.Width / 2
            CrossLines1(0).Y = TopLeft.Y
            CrossLines1(1).X = TopLeft.X + SymbolSize.Width / 2
            CrossLines1(1).Y = TopLeft.Y + SymbolSize.Height
            CrossLines2(0).X = TopLeft.X
            CrossLines2(0).Y = TopLeft.Y + SymbolSize.Height / 2
            CrossLines2(1).X = TopLeft.X + SymbolSize.Width
            CrossLines2(1).Y = TopLeft.Y + SymbolSize.Height / 2
            CrossCenterLines1(0).X = TopLeft.X + SymbolSize.Width / 2
            CrossCenterLines1(0).Y = TopLeft.Y + SymbolSize.Height * 0.1F
            CrossCenterLines1(1).X = TopLeft.X + SymbolSize.Width / 2
            CrossCenterLines1(1).Y = TopLeft.Y + SymbolSize.Height * 0.9F
            CrossCenterLines2(0).X = TopLeft.X + SymbolSize.Width * 0.1F
            CrossCenterLines2(0).Y = TopLeft.Y + SymbolSize.Height / 2
            CrossCenterLines2(1).X = TopLeft.X + SymbolSize.Width * 0.9F
            CrossCenterLines2(1).Y = TopLeft.Y + SymbolSize.Height / 2
            If PointSymbol.Rotation = 0.0F Then
                If PointSymbol.Pen IsNot Nothing Then
                    G.DrawLine(PointSymbol.Pen, CrossLines1(0), CrossLines1(1))
                    G.DrawLine(PointSymbol.Pen, CrossLines2(0), CrossLines2(1))
                End If
                If PointSymbol.Brush IsNot Nothing Then
                    ' The brush must be a SolidBrushX; any other brush fails the cast, and the
                    ' failure is rethrown by the Catch below. A new PenX is built for each line.
                    G.DrawLine(New GalriLix.Drawing.PenX(CType(PointSymbol.Brush, GalriLix.Drawing.SolidBrushX).Color), CrossCenterLines1(0), CrossCenterLines1(1))
                    G.DrawLine(New GalriLix.Drawing.PenX(CType(PointSymbol.Brush, GalriLix.Drawing.SolidBrushX).Color), CrossCenterLines2(0), CrossCenterLines2(1))
                End If
            Else
                If PointSymbol.Pen IsNot Nothing Then
                    ' Under rotation, each line segment is passed through RotateLine on its own.
                    RotatedCrossLines1 = RotateLine(CrossLines1, PointSymbol.Rotation)
                    RotatedCrossLines2 = RotateLine(CrossLines2, PointSymbol.Rotation)
                    G.DrawLine(PointSymbol.Pen, RotatedCrossLines1(0), RotatedCrossLines1(1))
                    G.DrawLine(PointSymbol.Pen, RotatedCrossLines2(0), RotatedCrossLines2(1))
                End If
                If PointSymbol.Brush IsNot Nothing Then
                    RotatedCrossCenterLines1 = RotateLine(CrossCenterLines1, PointSymbol.Rotation)
                    RotatedCrossCenterLines2 = RotateLine(CrossCenterLines2, PointSymbol.Rotation)
                    G.DrawLine(New GalriLix.Drawing.PenX(CType(PointSymbol.Brush, GalriLix.Drawing.SolidBrushX).Color), RotatedCrossCenterLines1(0), RotatedCrossCenterLines1(1))
                    G.DrawLine(New GalriLix.Drawing.PenX(CType(PointSymbol.Brush, GalriLix.Drawing.SolidBrushX).Color), RotatedCrossCenterLines2(0), RotatedCrossCenterLines2(1))
                End If
            End If
        Catch ex As Exception
            Throw New Exception("Layer.DrawPointCross failed.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the glyph with code CharacterIndex centred on the offset point, treating the glyph as
    ''' a square of PixelFontSize pixels.
    ''' </summary>
    Private Sub DrawingPointCharacter(ByVal G As GalriLix.Drawing.GraphicsX, ByVal PointF As GalriLix.Drawing.PointF,
                                      ByVal PointSymbol As PointSymbol, ByVal PixelFontSize As Double)
        Dim TextCenter As New GalriLix.Drawing.PointF() 'The center of the text as though it were a rectangle
        Dim TextTopLeft As New GalriLix.Drawing.PointF() 'The upper left corner of the text as though it were a rectangle
        Dim newImageDraw As New GalriLix.Drawing.PointF()
        Try
            Dim ActualFontWidth As Single = CType(PixelFontSize, Single)
            Dim ActualFontHeight As Single = CType(PixelFontSize, Single)
            TextCenter.X = PointF.X + PointSymbol.XOffset
            TextCenter.Y = PointF.Y + PointSymbol.YOffset
            newImageDraw.X = CType(TextCenter.X - PixelFontSize / 2, Single)
            newImageDraw.Y = CType(TextCenter.Y - PixelFontSize / 2, Single)
            ' Gives the same top-left corner as newImageDraw; the unrotated path uses this one.
            TextTopLeft.X = CType(PointF.X - PixelFontSize / 2 + PointSymbol.XOffset, Single)
            TextTopLeft.Y = CType(PointF.Y - PixelFontSize / 2 + PointSymbol.YOffset, Single)
            If PointSymbol.Rotation = 0.0F Then
                ' Only brush-filled text is supported; a Pen throws, and the outer Catch wraps
                ' that exception again.
                If PointSymbol.Pen Is Nothing Then
                    G.DrawString(Convert.ToChar(PointSymbol.CharacterIndex), PointSymbol.Font, PointSymbol.Brush, TextTopLeft.X, TextTopLeft.Y)
                Else
                    Throw New Exception("Layer.DrawingPointCharacter does not support Pens on PocketPC")
                End If
            Else
                Dim DiagonalAngle As Double
                Dim distance As Double
                Dim ReverseAngle As Double
                Dim RadiantAngle As Double = Conversion.DegreesToRadians(PointSymbol.Rotation)
                ' c1 and c2 move the origin so that a box rotated about its top-left corner keeps
                ' its centre in place. For a square glyph of 20px at 90°, c1=20 and c2=0. At 0°,
                ' both are 0.
                DiagonalAngle = Math.Atan(ActualFontWidth / ActualFontHeight)
                distance = Math.Sqrt((Math.Pow(ActualFontWidth, 2) + Math.Pow(ActualFontHeight, 2)) / 4)
                ReverseAngle = 2 * Math.PI - RadiantAngle
                Dim c1 As Double = ActualFontWidth / 2 - distance * Math.Sin(DiagonalAngle + ReverseAngle)
                Dim c2 As Double = ActualFontHeight / 2 - distance * Math.Cos(DiagonalAngle + ReverseAngle)
                ' The translate and rotate are undone in reverse order after drawing, so G's
                ' transform returns to its earlier state for the next symbol.
                G.TranslateTransform((newImageDraw.X + c1), (newImageDraw.Y + c2))
                G.RotateTransform(PointSymbol.Rotation)

                If PointSymbol.Pen Is Nothing Then
                    G.DrawString(Convert.ToChar(PointSymbol.CharacterIndex), PointSymbol.Font, PointSymbol.Brush, 0, 0)
                Else
                    Throw New Exception("Layer.DrawingPointCharacter does not support Pens on PocketPC")
                End If
                G.RotateTransform(-PointSymbol.Rotation)
                G.TranslateTransform(-(newImageDraw.X + c1), -(newImageDraw.Y + c2))
            End If
        Catch ex As Exception
            Throw New Exception("Layer.DrawPointCharacter failed.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the bitmap centred on the offset point. For example, a 100x50 image at (200,100) is
    ''' drawn from (150,75); the Point constructor takes whole-pixel coordinates.
    ''' </summary>
    Private Sub DrawingPointBitmap(ByVal G As GalriLix.Drawing.GraphicsX, ByVal PointF As GalriLix.Drawing.PointF, ByVal PointSymbol As PointSymbol)
        Try
            Dim newImageDraw As New GalriLix.Drawing.PointF
            Dim newImageCenterPoint As New GalriLix.Drawing.PointF
            Dim imageWidth As Single = PointSymbol.BitMap.Width
            Dim imageHeight As Single = PointSymbol.BitMap.Height
            newImageCenterPoint.X = PointF.X + PointSymbol.XOffset
            newImageCenterPoint.Y = PointF.Y + PointSymbol.YOffset
            newImageDraw.X = CType(newImageCenterPoint.X - PointSymbol.BitMap.Width / 2, Single)
            newImageDraw.Y = CType(newImageCenterPoint.Y - PointSymbol.BitMap.Height / 2, Single)

            If PointSymbol.Rotation = 0.0F Then
                G.DrawImage(PointSymbol.BitMap, New System.Drawing.Point(newImageDraw.X, newImageDraw.Y))
            Else
                Dim DiagonalAngle As Double
                Dim distance As Double
                Dim ReverseAngle As Double
                Dim RadiantAngle As Double = Conversion.DegreesToRadians(PointSymbol.Rotation)
                ' Uses the same centre-keeping offset as the character path, here for a non-square
                ' box: sin(atan(w/h)) times the half-diagonal equals w/2, so c1 and c2 are both 0
                ' at zero rotation.
                DiagonalAngle = Math.Atan(imageWidth / imageHeight)
                distance = Math.Sqrt((Math.Pow(imageWidth, 2) + Math.Pow(imageHeight, 2)) / 4)
                ReverseAngle = 2 * Math.PI - RadiantAngle
                Dim c1 As Double = imageWidth / 2 - distance * Math.Sin(DiagonalAngle + ReverseAngle)
                Dim c2 As Double = imageHeight / 2 - distance * Math.Cos(DiagonalAngle + ReverseAngle)
                ' The transform is reversed in the opposite order after DrawImage, restoring G for
                ' later symbols.
                G.TranslateTransform(newImageDraw.X + c1, newImageDraw.Y + c2)
                G.RotateTransform(PointSymbol.Rotation)
                G.DrawImage(PointSymbol.BitMap, New System.Drawing.Point(0, 0))
                G.RotateTransform(-PointSymbol.Rotation)
                G.TranslateTransform(-(newImageDraw.X + c1), -(newImageDraw.Y + c2))
            End If
        Catch ex As Exception
            Throw New Exception("Layer.DrawPointBitmap failed.", ex)
        End Try
    End Sub
#End Region
End Class
