' Renders a layered map onto a GraphicsX canvas and answers queries about the last rendered view.
' GetMap clears the background and draws standalone image layers. It then draws each vector layer,
' followed by that layer's map shapes and attached image layers, and finally the labels grouped by
' LabelOrder; it can stop at a layer and be resumed from the indices it hands back. Each draw
' stores the canvas size, map unit and canvas-fitted extent in fields that the coordinate
' conversions, scale, world-file text, hit tests and label helpers read later. Dynamic layers and
' engine-level shapes are drawn through GetMapShapes. Defining DEBUG here compiles in the
' Debug.WriteLine calls.
#Const DEBUG = True

Imports GalriLix.Drawing
Imports MapSuite.Geometry


Public Class MapEngine
    Implements IDisposable

    ''' <summary>
    ''' mLayers is declared WithEvents so that mLayers_NewLayer and mLayers_RemoveLayer run whenever
    ''' the collection gains or loses a vector layer. Those handlers set the new layer's unit and
    ''' recompute the padded full extent. mImageLayers on the next line is wired the same way for
    ''' image layers.
    ''' </summary>
    Private WithEvents mLayers As New LayerCollection
    Private WithEvents mImageLayers As New ImageLayerCollection
    '-------------------------------------------------------------------------
    Private mMapShapes As New BaseMapShapeCollection
    ''' <summary>
    ''' The layer loop in GetMap does not draw the shapes held here or in mMapShapes. GetMapShapes
    ''' draws them, dynamic layers first, and the map-shape hit tests search them in that same
    ''' order.
    ''' </summary>
    Private mDynamicLayers As New DynamicLayerCollection
    '-------------------------------------------------------------------------
    Private mMapUnit As MapLengthUnits
    ''' <summary>
    ''' These hold the canvas size of the last draw and stay 0 until GetMap or GetMapShapes runs.
    ''' Before then, the world-file text, the scale and the coordinate conversions have no
    ''' meaningful canvas to work with.
    ''' </summary>
    Private mMapHeight As Int32
    Private mMapWidth As Int32
    Private mCanvasColor As System.Drawing.Color = System.Drawing.Color.White
    ''' <summary>
    ''' The requested extent after MapGeometry.GetExtentBasedOnCanvasSize has fitted it to the
    ''' canvas. Every world/canvas conversion, hit test and label placement reads it, and each
    ''' GetMapShapesEX call overwrites it.
    ''' </summary>
    Private mCurrentExtent As RectangleR
    ''' <summary>
    ''' mFullExtent is mAllLayersExtent fitted to the canvas size known at the time it was computed.
    ''' mAllLayersExtent is the padded union of all layer extents, and the layer-collection handlers
    ''' refresh it only while mAutoFullExtent is True.
    ''' </summary>
    Private mFullExtent As RectangleR
    Private mAllLayersExtent As RectangleR
    Private mAutoFullExtent As Boolean = True
    ''' <summary>
    ''' When set, this brush fills the background instead of a clear to mCanvasColor. Dispose also
    ''' disposes it, so a brush handed to CanvasBrush belongs to the engine from then on.
    ''' </summary>
    Private mCanvasBrush As BrushX
    '-------------------------------------------------------------------------
    Private mScalebar As ScaleBar
    '-------------------------------------------------------------------------
    Private mGenerateMetaFiles As Boolean
    '-------------------------------------------------------------------------
    Private mDisposed As Boolean
    '-------------------------------------------------------------------------
    Private mCodePointer As Int32
    '-------------------------------------------------------------------------

#Region "    Public Events"
    '* Events added to easily add new drawing functionality

    Private WithEvents mLayer As Layer

    ''' <summary>
    ''' Re-raised from the layer currently held in the WithEvents field mLayer. GetMap reassigns
    ''' mLayer for every layer, so only the layer being drawn forwards its record events. The ByRef
    ''' CancelDrawing value travels back to that layer.
    ''' </summary>
    Friend Event AfterRecordDrawing(ByVal recordIndex As Integer, ByVal renderIndex As Integer, ByRef CancelDrawing As Boolean)
    'Layers is a key word to follow are are used on the layer collection and pertains to drawing Layers.
    Public Event BeforeLayersDraw(ByVal G As GraphicsX)
    ''' <summary>
    ''' AfterLayerDraw and AfterLayerDrawWithCancel fire only for active layers whose Draw returned
    ''' True. They fire after the layer's own map shapes are drawn and before the image layers
    ''' attached to that layer.
    ''' </summary>
    Public Event AfterLayerDraw(ByVal G As GraphicsX, ByVal Layer As Layer)
    Public Event BeforeImageLayersDraw(ByVal G As GraphicsX)
    Public Event AfterImageLayersDraw(ByVal G As GraphicsX)
    Public Event AfterImageLayerDraw(ByVal g As GraphicsX, ByVal ImageLayer As ImageLayer)
    Public Event AfterLayersDraw(ByVal G As GraphicsX)
    ''' <summary>
    ''' A handler that sets CancelAction to True makes GetMap return the index of the next layer
    ''' once the current layer's attached image layers are drawn. Labels and the closing text are
    ''' then not drawn on that call.
    ''' </summary>
    Public Event AfterLayerDrawWithCancel(ByVal G As GraphicsX, ByVal Layer As Layer, ByRef CancelAction As Boolean)
    Public Event AfterLabelsDraw(ByVal G As GraphicsX)

    ''' <summary>
    ''' Raised by the collection handlers, and only while AutoFullExtent is True.
    ''' </summary>
    Friend Event NewLayer(ByVal Layer As BaseLayer)
    Public Event SelectFeatures(ByVal FeatureInfos() As FeatureInfo)
    Public Event SelectMapShapes(ByVal MapShapes() As BaseMapShape)
    Public Event MapShapesUpdate()

#End Region

    ''' <summary>
    ''' Draws the whole map from the start by passing zero start indices, which also triggers the
    ''' background fill and the standalone image layers. Returns Int32.MaxValue when the map is
    ''' complete, or a layer index when drawing stopped early.
    ''' </summary>
    Public Function GetMap(ByVal G As GraphicsX, ByVal Extent As RectangleR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32, ByVal MapUnit As MapLengthUnits, Optional ByVal MapRotation As Single = 0) As Int32
        Return GetMap(G, Extent, CanvasWidth, CanvasHeight, MapUnit, 0, 0, 0, MapRotation)
    End Function

    Friend Event ClearLayer()

    ''' <summary>
    ''' Draws in stages. When a layer's Draw returns False, the method returns that layer's index
    ''' and leaves StartRenderIndex and StartRecordIndex as the layer set them, so passing the three
    ''' values back continues from there. Background, state fields and standalone image layers are
    ''' handled only when all three start values are 0. Int32.MaxValue means the map, labels
    ''' included, is complete.
    ''' </summary>
    Public Function GetMap(ByVal G As GraphicsX, ByVal Extent As RectangleR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32, ByVal MapUnit As MapLengthUnits, ByVal StartLayerIndex As Int32, ByRef StartRenderIndex As Int32, ByRef StartRecordIndex As Int32, Optional ByVal MapRotation As Single = 0) As Int32
        Dim labeledAreas() As SimplePolygonF
        Dim thisLayerIndex As Int32 = StartLayerIndex

        ' A zero or negative canvas size returns the completion value at once, without drawing or
        ' updating any state, so a caller that loops until Int32.MaxValue stops immediately.
        If CanvasWidth <= 0 Or CanvasHeight <= 0 Then Return Int32.MaxValue
        Dim i As Int32

        ' Every layer receives the map unit, including inactive layers and layers before
        ' StartLayerIndex, because the label pass later runs over all active layers.
        For i = 0 To mLayers.Count - 1
            mLayers(i).Unit = MapUnit
        Next

        ' On a resumed call this block is skipped, so mCurrentExtent, the canvas size and the unit
        ' remain from the first call. The Extent, canvas size and unit passed when resuming should
        ' therefore match that first call.
        If StartLayerIndex = 0 And StartRenderIndex = 0 And StartRecordIndex = 0 Then 'If the entire map is being drawn from the beginning only.
            'raise the beforeLayerDraw and imagedraw events
            If Not mCanvasBrush Is Nothing Then
                G.FillRectangle(mCanvasBrush, 0, 0, CanvasWidth, CanvasHeight)
            Else
                G.Clear(mCanvasColor)
            End If
            mMapUnit = MapUnit
            mMapWidth = CanvasWidth
            mMapHeight = CanvasHeight
            ' Layers draw against this fitted extent, while the threshold test for image layers
            ' below still uses the raw Extent argument.
            mCurrentExtent = MapGeometry.GetExtentBasedOnCanvasSize(Extent, CanvasWidth, CanvasHeight)
            RaiseEvent BeforeImageLayersDraw(G)

            ' Standalone image layers go under every vector layer. Each one's render time is reset
            ' to 0 first, so an image layer that is inactive or outside its threshold reports 0.
            For Each imageLayer As ImageLayer In mImageLayers
                imageLayer.setRenderTime(0)
                If imageLayer.IsThresholdWithinCurrentExtent(New StraightRectangle(Extent), MapUnit, CanvasWidth) AndAlso imageLayer.Active = True Then
                    imageLayer.Draw(G, New StraightRectangle(New PointShape(mCurrentExtent.UpperLeftPoint), New PointShape(mCurrentExtent.LowerRightPoint)), CanvasWidth, CanvasHeight, MapUnit)
                    RaiseEvent AfterImageLayerDraw(G, imageLayer)
                End If
            Next imageLayer

            RaiseEvent AfterImageLayersDraw(G)
            RaiseEvent BeforeLayersDraw(G)
        End If
        Dim cancelAction As Boolean = False
        Dim contineDrawing As Boolean = True
        For thisLayerIndex = StartLayerIndex To mLayers.Count() - 1

            mLayer = mLayers(thisLayerIndex)
            ' Render times are reset even for inactive layers, so a layer not drawn in this pass
            ' reports 0 rather than an old time.
            mLayer.setShapeRenderTime(0)
            mLayer.setLabelRenderTime(0)
            If mLayer.Active Then
                If mGenerateMetaFiles = True Then 'This just means we are going to do the per shape meta file draw..
                Else 'This is just the normal Map Draw
                    ' The layer draws against the canvas-adjusted mCurrentExtent, not Extent. When
                    ' Draw returns False the map stops here and returns this layer's index, with
                    ' the start indices as Draw left them.
                    contineDrawing = mLayer.Draw(G, New StraightRectangle(New PointShape(mCurrentExtent.UpperLeftPoint), New PointShape(mCurrentExtent.LowerRightPoint)), CanvasWidth, CanvasHeight, MapUnit, StartRenderIndex, StartRecordIndex, MapRotation)

                    If contineDrawing = True Then
                        ' Once a layer has finished, its own map shapes are drawn on top of it.
                        ' GetMapShapesEX rewrites mMapUnit, the canvas size and mCurrentExtent,
                        ' refitting the extent from the already fitted one.
                        GetMapShapesEX(G, mCurrentExtent, CanvasWidth, CanvasHeight, MapUnit, mLayer.MapShapes, MapRotation)
                        ' The start indices are cleared so the next layer begins at its first
                        ' render and record; only the layer that was interrupted resumes partway.
                        StartRenderIndex = 0
                        StartRecordIndex = 0
                    Else
                        Return thisLayerIndex
                    End If

                    'all records have been drawn for a the particular layer 'see where the next time will take us
                    RaiseEvent AfterLayerDraw(G, mLayer)
                    RaiseEvent AfterLayerDrawWithCancel(G, mLayer, cancelAction)
                    ' Image layers attached to a vector layer are drawn right after it, covering
                    ' its features and lying under any later layer.
                    For Each imageLayer As ImageLayer In mLayer.ImageLayers
                        imageLayer.setRenderTime(0)
                        If imageLayer.IsThresholdWithinCurrentExtent(New StraightRectangle(Extent), MapUnit, CanvasWidth) AndAlso imageLayer.Active = True Then
                            imageLayer.Draw(G, New StraightRectangle(New PointShape(mCurrentExtent.UpperLeftPoint), New PointShape(mCurrentExtent.LowerRightPoint)), CanvasWidth, CanvasHeight, MapUnit)
                            RaiseEvent AfterImageLayerDraw(G, imageLayer)
                        End If
                    Next imageLayer
                End If
            End If

            ' The index is advanced on every pass so that a cancel returns the next layer.
            ' Example: cancelling in the handler for layer 2 returns 3. A later call with
            ' StartLayerIndex 3 and zero render and record indices then carries on at layer 3,
            ' skipping the background because StartLayerIndex is not 0.
            StartLayerIndex += 1
            If cancelAction Then Return StartLayerIndex
        Next
        'now handle all the label after layers -------------------------------------------

        If mLayers.Count > 0 Then RaiseEvent AfterLayersDraw(G)
        ' Labels are placed only after every layer has drawn, one LabelOrder group at a time from
        ' lowest to highest. The minimum and maximum start at 0, so the range always includes 0.
        ' Example: orders 3 and 5 give a loop from 0 to 5 in which only 3 and 5 are found; an
        ' order of -2 would move the start to -2.
        Dim labelorder As Int32
        Dim minlabelorder As Int32 = 0
        Dim maxlabelorder As Int32 = 0
        Dim layer As Layer
        ' Used as a set of the distinct LabelOrder values; the stored empty string is never read.
        Dim labelorderHash As New Hashtable(mLayers.Count)

        For i = 0 To mLayers.Count - 1
            labelorder = mLayers(i).LabelOrder

            If labelorder < minlabelorder Then minlabelorder = labelorder
            If labelorder > maxlabelorder Then maxlabelorder = labelorder

            If labelorderHash.ContainsKey(labelorder) = False Then
                labelorderHash.Add(labelorder, "")
            End If
        Next

        For j As Int32 = minlabelorder To maxlabelorder
            If labelorderHash.ContainsKey(j) Then   'Then labels are rendered group by group
                ' Within one group, layers are labelled in collection order. Inactive layers are
                ' skipped, but layers passed over by StartLayerIndex on this call are still
                ' labelled. labeledAreas goes by reference into every DrawLabels call, so all
                ' groups share the same variable.
                For i = 0 To mLayers.Count - 1
                    layer = mLayers(i)
                    If layer.Active And layer.LabelOrder = j Then
                        Me.DrawLabels(G, layer, labeledAreas)
                    End If
                Next
            End If
        Next

        If mLayers.Count > 0 Then RaiseEvent AfterLabelsDraw(G)
        ' This fixed text is drawn over the finished map on every complete draw, after the labels
        ' and the AfterLabelsDraw event.
        Me.DrawNagText(G, CanvasWidth, CanvasHeight, "Map Suite Evaluation Edition")
        Return Int32.MaxValue
    End Function

    ''' <summary>
    ''' Locks the shape files and opens the DBF of each layer in collection order;
    ''' DetachFromShapeFiles undoes both steps for each layer.
    ''' </summary>
    Public Sub AttachToShapeFiles()
        Dim i As Int32
        For i = 0 To mLayers.Count - 1
            mLayers(i).ShapeFileFunctions.LockFiles()
            mLayers(i).OpenDBF()
        Next i
    End Sub

    Public Sub DetachFromShapeFiles()
        Dim i As Int32
        For i = 0 To mLayers.Count - 1
            mLayers(i).ShapeFileFunctions.UnlockFiles()
            mLayers(i).CloseDBF()
        Next i
    End Sub

    ''' <summary>
    ''' Turns a centre and scale into an extent sized for the canvas and draws it in one pass. The
    ''' index returned by the inner GetMap is discarded, so a layer that stops drawing early leaves
    ''' the map unfinished without any signal.
    ''' </summary>
    Public Sub GetMap(ByVal G As GraphicsX, ByVal Center As PointR, ByVal Scale As Double, ByVal PixelPerInch As Single, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32, ByVal MapUnit As MapLengthUnits, Optional ByVal MapRotation As Single = 0)
        Dim currentExtent As RectangleR = MapGeometry.GetExtentBasedOnScaleAndCenter(Scale, Center, MapUnit, PixelPerInch, CanvasWidth, CanvasHeight) 'get extent centered at center point
        Me.GetMap(G, currentExtent, CanvasWidth, CanvasHeight, MapUnit, MapRotation)
    End Sub


    ''' <summary>
    ''' Builds six lines in world-file order, each followed by CR LF: pixel width in map units, two
    ''' zero rotation terms, pixel height, then the X and Y of the upper-left corner. Example: an
    ''' extent 1000 units wide drawn on 500 pixels gives 2 on the first line. Values come from the
    ''' last draw; before any draw the canvas size is 0, so Double division gives Infinity or NaN.
    ''' Numbers are formatted with the invariant culture.
    ''' </summary>
    Public ReadOnly Property GetWorldFileText() As String
        Get
            Dim cr As String = vbCrLf
            Dim text As String
            text = (mCurrentExtent.Width / mMapWidth).ToString(System.Globalization.CultureInfo.InvariantCulture) & cr
            text = text & "0.000" & cr
            text = text & "0.000" & cr
            text = text & (mCurrentExtent.Height / mMapHeight).ToString(System.Globalization.CultureInfo.InvariantCulture) & cr
            text = text & mCurrentExtent.UpperLeftPoint.X.ToString(System.Globalization.CultureInfo.InvariantCulture) & cr
            text = text & mCurrentExtent.UpperLeftPoint.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) & cr

            Return text
        End Get
    End Property

    ''' <summary>
    ''' The scale is computed from the canvas width, extent and unit stored by the last draw. The
    ''' parameterless overload below assumes 96 dots per inch.
    ''' </summary>
    Public Function GetCurrentScale(ByVal DotPerInch As Single) As Double
        Return MapGeometry.GetScale(DotPerInch, mMapWidth, mCurrentExtent, mMapUnit)
    End Function

    Public Function GetCurrentScale() As Double
        Return MapGeometry.GetScale(96, mMapWidth, mCurrentExtent, mMapUnit)
    End Function

    ''' <summary>
    ''' Labels one layer. A quick overlap test between the layer extent and the view, enlarged by
    ''' Misc.PercentBufferOfExtent, decides whether to do any work. The threshold for the current
    ''' view then chooses the label renderers and a record list is built. Finally, the shape type
    ''' picks the helper that gathers text, symbols and screen geometry for the labeler. The label
    ''' render time is set only when the overlap test passes; otherwise the 0 set by GetMap remains.
    ''' </summary>
    Private Sub DrawLabels(ByVal g As GraphicsX, ByVal Layer As Layer, ByRef LabeledAreas() As SimplePolygonF)

        Dim currentThreshold As Threshold
        Dim mapEngineExtentStraightRectangle As StraightRectangle 'Straight rectangle representing the extent currently being viewed

        mapEngineExtentStraightRectangle = New StraightRectangle(mCurrentExtent.UpperLeftPoint.X, mCurrentExtent.UpperLeftPoint.Y, mCurrentExtent.LowerRightPoint.X, mCurrentExtent.LowerRightPoint.Y)
        ' Enlarging the view means that a layer lying just beyond the canvas edge still passes the
        ' overlap test below.
        mapEngineExtentStraightRectangle.ScaleUp(Misc.PercentBufferOfExtent)

        ' W, N, E and S hold the west, north, east and south edges, with north taken from the
        ' upper-left Y. The tests assume Y grows upwards, so N is not below S.
        Dim E1, W1, S1, N1 As Double
        Dim E2, W2, S2, N2 As Double

        W1 = mapEngineExtentStraightRectangle.UpperLeftPoint.X
        N1 = mapEngineExtentStraightRectangle.UpperLeftPoint.Y
        E1 = mapEngineExtentStraightRectangle.LowerRightPoint.X
        S1 = mapEngineExtentStraightRectangle.LowerRightPoint.Y
        W2 = Layer.Extent.UpperLeftPoint.X
        N2 = Layer.Extent.UpperLeftPoint.Y
        E2 = Layer.Extent.LowerRightPoint.X
        S2 = Layer.Extent.LowerRightPoint.Y

        ' The nine cases pass when a corner or an edge of one rectangle lies within the other,
        ' borders included. Example: a layer 0..10 by 0..10 and a view 5..20 by 5..20 pass through
        ' the fourth case, because the layer's north-east corner (10, 10) lies inside the view.
        ' AlwaysRenderAllRecords bypasses the test.
        If (E2 >= W1 And E2 <= E1 And (S2 <= N1 And S2 >= S1)) _
            OrElse (
        (W2 >= W1 And W2 <= E1 And (S2 <= N1 And S2 >= S1)) _
        OrElse (W2 >= W1 And W2 <= E1 And (N2 <= N1 And N2 >= S1)) _
        OrElse (E2 >= W1 And E2 <= E1 And (N2 <= N1 And N2 >= S1)) _
        OrElse (W2 >= W1 And W2 <= E1 And (S1 <= N2 And S1 >= S2)) _
        OrElse (E2 >= W1 And E2 <= E1 And (N1 <= N2 And N1 >= S2)) _
        OrElse (S2 <= N1 And S2 >= S1 And (W1 >= W2 And W1 <= E2)) _
        OrElse (N2 <= N1 And N2 >= S1 And (E1 >= W2 And E1 <= E2)) _
        OrElse (W1 >= W2 And W1 <= E2 And (S1 <= N2 And S1 >= S2))) _
        OrElse Layer.AlwaysRenderAllRecords = True Then

            Dim swLabel As Stopwatch = New Stopwatch()
            swLabel.Start("")

            ' Uses mCurrentExtent, mMapUnit and mMapWidth from the draw in progress. No matching
            ' threshold, or one without label renderers, means no labels for this layer.
            currentThreshold = Layer.GetCurrentThresholdBasedOnThresholdUnit(New StraightRectangle(mCurrentExtent), mMapUnit, mMapWidth)

            If currentThreshold Is Nothing = False AndAlso currentThreshold.LabelRenderers.Count > 0 Then
                Dim recordNumbers() As Int32
                ' Without a plugin, the default labeler's AllowNonVisibleRecords chooses between
                ' the two record queries. With a plugin, records are sampled on a grid of
                ' DefaultLabeler.SampleGridSize over the enlarged view.
                If currentThreshold.LabelerPlugin Is Nothing Then
                    If currentThreshold.DefaultLabeler.AllowNonVisibleRecords Then
                        recordNumbers = Layer.GetRecordNumbersWithVisibleLabel()
                    Else

                        recordNumbers = Layer.GetVisibleRecordNumbers()

                    End If
                Else
                    Dim pointF1 As PointF = ToCanvasCoordinate(mapEngineExtentStraightRectangle.UpperLeftPoint.X, mapEngineExtentStraightRectangle.UpperLeftPoint.Y, mMapWidth, mMapHeight)
                    Dim pointF2 As PointF = ToCanvasCoordinate(mapEngineExtentStraightRectangle.LowerRightPoint.X, mapEngineExtentStraightRectangle.LowerRightPoint.Y, mMapWidth, mMapHeight)
                    ' The sampler receives the pixel size of the enlarged view, not of the real
                    ' canvas. Example: buffered corners converting to (-20, -15) and (820, 615)
                    ' give 840 by 630. CInt rounds halves to the nearest even integer.
                    Dim CanvasWidth As Integer = CInt(pointF2.X - pointF1.X)
                    Dim CanvasHeight As Integer = CInt(pointF2.Y - pointF1.Y)

                    recordNumbers = Layer.GetSampleRecordNumbers(mapEngineExtentStraightRectangle.ToRectangleR, CanvasWidth, CanvasHeight, currentThreshold.DefaultLabeler.SampleGridSize)
                End If

                If recordNumbers.GetLength(0) > 0 Then
                    ' Matching is done on enum names as strings. The point, multipoint, polygon
                    ' and polyline families, each with Z and M variants, have helpers; any other
                    ' shape type draws no labels.
                    Select Case Layer.ShapeType.ToString
                        Case ShapeTypeEnum.Point.ToString, ShapeTypeEnum.PointZ.ToString, ShapeTypeEnum.PointM.ToString
                            Me.DrawLabelsPointType(Layer, recordNumbers, currentThreshold, LabeledAreas, g)
                        Case ShapeTypeEnum.MultiPoint.ToString, ShapeTypeEnum.MultiPointZ.ToString, ShapeTypeEnum.MultiPointM.ToString
                            Me.DrawLabelsMultiPointType(Layer, recordNumbers, currentThreshold, LabeledAreas, g)
                        Case ShapeTypeEnum.Polygon.ToString, ShapeTypeEnum.PolygonZ.ToString, ShapeTypeEnum.PolygonM.ToString
                            Me.DrawLabelsPolygonType(Layer, recordNumbers, currentThreshold, LabeledAreas, g)
                        Case ShapeTypeEnum.PolyLine.ToString, ShapeTypeEnum.PolyLineM.ToString, ShapeTypeEnum.PolyLineZ.ToString
                            Me.DrawLabelsLineType(Layer, recordNumbers, currentThreshold, LabeledAreas, g)
                    End Select
                End If
            End If
            ' The elapsed time is rounded to 4 decimal places, in whatever unit this Stopwatch
            ' type reports.
            swLabel.Done()
            Layer.setLabelRenderTime(Math.Round(swLabel.ElapsedTime(), 4))
        End If

    End Sub

    ''' <summary>
    ''' Disposes the text symbols fetched for the previous selected record, if any, before the
    ''' next record's are fetched.
    ''' </summary>
    Private Shared Sub DisposeTextSymbols(ByVal TextSymbols() As TextSymbol)
        ' A null array, as on the first selected record, is ignored.
        If TextSymbols Is Nothing Then Return
        For Each ts As TextSymbol In TextSymbols
            ts.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Record numbers are 1-based, hence the -1 on every lookup. symbolsArray, labelsArray and
    ''' pointArray stay parallel: slot k holds one record's symbols, text symbols and screen point.
    ''' When the layer has selected records and select text symbols, selected records fill the first
    ''' slots, and the rest follow. Their text symbols come from GetSelecTextSymbols, built on the
    ''' text of each record's first label, or on "" when there is none. Every text symbol in labelsArray is disposed once the
    ''' labeler returns, so a labeler must not keep them.
    ''' </summary>
    Private Sub DrawLabelsPointType(ByVal Layer As Layer, ByVal RecordNumbers() As Int32, ByVal CurrentThreshold As Threshold, ByRef LabeledAreas As SimplePolygonF(), ByVal G As GraphicsX)
        Dim recordIndex As Int32

        Dim symbolsArray(RecordNumbers.Length - 1) As Array
        Dim labelsArray(RecordNumbers.Length - 1) As Array
        Dim pointArray(RecordNumbers.Length - 1) As PointF
        If Layer.HasSelectedRecords = True And Layer.SelectTextSymbols.Count > 0 Then
            Dim SelectedRecords() As Int32, NonSelectedRecords() As Int32
            Dim labelIndex As Int32
            Dim tls() As TextSymbol
            ' Selected records keep the order they have in RecordNumbers.
            SelectedRecords = GetSelectedRecords(RecordNumbers, Layer.GetSelected())
            NonSelectedRecords = GetNonSelectedRecords(RecordNumbers, SelectedRecords)
            If SelectedRecords Is Nothing = False Then
                For labelIndex = 0 To SelectedRecords.Length - 1
                    symbolsArray(labelIndex) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, SelectedRecords(labelIndex) - 1)
                    ' Only one record's text symbols are held at a time. The previous record's are
                    ' disposed here, since only their first text is used, copied into the symbols
                    ' that GetSelecTextSymbols builds.
                    DisposeTextSymbols(tls)
                    tls = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, SelectedRecords(labelIndex) - 1)
                    labelsArray(labelIndex) = Layer.GetSelecTextSymbols(If(tls.Length > 0, tls(0).Text, ""))
                    pointArray(labelIndex) = Layer.ShapeFileFunctions.QueryPointByRecordNumber(SelectedRecords(labelIndex) - 1).ToScreenPointF(mCurrentExtent, mMapWidth, mMapHeight)
                Next
            End If
            If NonSelectedRecords Is Nothing = False Then
                ' labelIndex continues from where the selected loop stopped. A VB For loop exits
                ' with its counter one past the end, so after 3 selected records labelIndex is 3
                ' and non-selected records fill slots 3 onwards. With no selected records it is
                ' still 0.
                For recordIndex = 0 To NonSelectedRecords.Length - 1
                    symbolsArray(labelIndex) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, NonSelectedRecords(recordIndex) - 1)
                    labelsArray(labelIndex) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, NonSelectedRecords(recordIndex) - 1)
                    pointArray(labelIndex) = Layer.ShapeFileFunctions.QueryPointByRecordNumber(NonSelectedRecords(recordIndex) - 1).ToScreenPointF(mCurrentExtent, mMapWidth, mMapHeight)
                    labelIndex += 1
                Next
            End If
            ' The last selected record's text symbols are still held after the loop and are
            ' released here.
            If tls Is Nothing = False Then
                'dispose the text symbols in tls()
                Dim ts As TextSymbol
                For Each ts In tls
                    ts.Dispose()
                Next
            End If
        Else
            ' With no selection, or no select text symbols, slot k simply matches
            ' RecordNumbers(k).
            For recordIndex = 0 To RecordNumbers.Length - 1
                symbolsArray(recordIndex) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(recordIndex) - 1)
                labelsArray(recordIndex) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, RecordNumbers(recordIndex) - 1)
                pointArray(recordIndex) = Layer.ShapeFileFunctions.QueryPointByRecordNumber(RecordNumbers(recordIndex) - 1).ToScreenPointF(mCurrentExtent, mMapWidth, mMapHeight)
            Next
        End If

        ' A plugin labeler on the threshold replaces the default one. Both receive the same
        ' parallel arrays and the shared labeled areas.
        If CurrentThreshold.LabelerPlugin Is Nothing Then
            CurrentThreshold.DefaultLabeler.DrawLabels(G, labelsArray, symbolsArray, pointArray, LabeledAreas, mMapWidth, mMapHeight)
        Else
            CurrentThreshold.LabelerPlugin.DrawLabels(G, labelsArray, symbolsArray, pointArray, LabeledAreas, mMapWidth, mMapHeight)
        End If

        'dispose the text symbols in labelsArray

        Dim theSymbolArray() As TextSymbol
        ' Each slot holds the array returned by GetTextSymbolsBasedOnRenderers or
        ' GetSelecTextSymbols, and every symbol in it is disposed once drawing is over.
        For Each theSymbolArray In labelsArray
            Dim theSymbol As TextSymbol
            For Each theSymbol In theSymbolArray
                theSymbol.Dispose()
            Next
        Next

    End Sub

    ''' <summary>
    ''' Works like the point helper, except that each slot's geometry is a screen MultiPointF built
    ''' from the record's multipoint, so the labeler sees all points of a record together. Selected
    ''' records take the first slots with select text symbols carrying the first label's text, the
    ''' rest follow, and every text symbol is disposed after the labeler returns.
    ''' </summary>
    Private Sub DrawLabelsMultiPointType(ByVal Layer As Layer, ByVal RecordNumbers() As Int32, ByVal CurrentThreshold As Threshold, ByRef LabeledAreas As SimplePolygonF(), ByVal G As GraphicsX)

        Dim recordNumber As Int32

        Dim symbolsArray(RecordNumbers.Length - 1) As Array
        Dim labelsArray(RecordNumbers.Length - 1) As Array
        Dim pointArray(RecordNumbers.Length - 1) As MultiPointF
        If Layer.HasSelectedRecords = True And Layer.SelectTextSymbols.Count > 0 Then
            Dim SelectedRecords() As Int32, NonSelectedRecords() As Int32
            Dim labelIndex As Int32
            Dim tls() As TextSymbol
            SelectedRecords = GetSelectedRecords(RecordNumbers, Layer.GetSelected())
            NonSelectedRecords = GetNonSelectedRecords(RecordNumbers, SelectedRecords)
            If SelectedRecords Is Nothing = False Then
                For labelIndex = 0 To SelectedRecords.Length - 1
                    symbolsArray(labelIndex) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, SelectedRecords(labelIndex) - 1)
                    ' Releases the previous selected record's text symbols before the next
                    ' record's are fetched, so only one record's set is held at a time.
                    DisposeTextSymbols(tls)
                    tls = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, SelectedRecords(labelIndex) - 1)
                    labelsArray(labelIndex) = Layer.GetSelecTextSymbols(If(tls.Length > 0, tls(0).Text, ""))
                    pointArray(labelIndex) = Layer.ShapeFileFunctions.QueryMultiPointTypeByRecordNumber(SelectedRecords(labelIndex) - 1).ToScreenMultiPointF(mCurrentExtent, mMapWidth, mMapHeight)
                Next
            End If
            If NonSelectedRecords Is Nothing = False Then
                ' recordNumber is a position in NonSelectedRecords, not a record number.
                ' labelIndex starts one past the last selected slot, where the For loop left it.
                For recordNumber = 0 To NonSelectedRecords.Length - 1
                    symbolsArray(labelIndex) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, NonSelectedRecords(recordNumber) - 1)
                    labelsArray(labelIndex) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, NonSelectedRecords(recordNumber) - 1)
                    pointArray(labelIndex) = Layer.ShapeFileFunctions.QueryMultiPointTypeByRecordNumber(NonSelectedRecords(recordNumber) - 1).ToScreenMultiPointF(mCurrentExtent, mMapWidth, mMapHeight)
                    labelIndex += 1
                Next
            End If
            If tls Is Nothing = False Then
                'dispose the text symbols in tls()
                Dim ts As TextSymbol
                For Each ts In tls
                    ts.Dispose()
                Next
            End If
        Else
            ' Without a selection, or without select text symbols, slot k matches
            ' RecordNumbers(k).
            For recordNumber = 0 To RecordNumbers.Length - 1
                symbolsArray(recordNumber) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(recordNumber) - 1)
                labelsArray(recordNumber) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, RecordNumbers(recordNumber) - 1)
                pointArray(recordNumber) = Layer.ShapeFileFunctions.QueryMultiPointTypeByRecordNumber(RecordNumbers(recordNumber) - 1).ToScreenMultiPointF(mCurrentExtent, mMapWidth, mMapHeight)
            Next
        End If

        If CurrentThreshold.LabelerPlugin Is Nothing Then
            CurrentThreshold.DefaultLabeler.DrawLabels(G, labelsArray, symbolsArray, pointArray, LabeledAreas, mMapWidth, mMapHeight)
        Else
            CurrentThreshold.LabelerPlugin.DrawLabels(G, labelsArray, symbolsArray, pointArray, LabeledAreas, mMapWidth, mMapHeight)
        End If

        'dispose the text symbols in labelsArray

        Dim theSymbolArray() As TextSymbol
        For Each theSymbolArray In labelsArray
            Dim theSymbol As TextSymbol
            For Each theSymbol In theSymbolArray
                theSymbol.Dispose()
            Next
        Next

    End Sub

    ''' <summary>
    ''' Works like the point helper, but each slot's geometry is a screen MultiLineF from the fast
    ''' poly query. When the default labeler's ClipLines is set, each line is clipped to the canvas
    ''' and then passed through Consolidate(1.5) before labelling. ClipLines is read from
    ''' DefaultLabeler even when a plugin labeler does the drawing.
    ''' </summary>
    Private Sub DrawLabelsLineType(ByVal Layer As Layer, ByVal RecordNumbers() As Int32, ByVal CurrentThreshold As Threshold, ByRef LabeledAreas() As SimplePolygonF, ByVal G As GraphicsX)
        Dim recordNumber, labelindex As Int32
        Dim symbolsArray(RecordNumbers.Length - 1) As Array
        Dim labelsArray(RecordNumbers.Length - 1) As Array
        Dim lineArray(RecordNumbers.Length - 1) As MultiLineF
        If Layer.HasSelectedRecords = True And Layer.SelectTextSymbols.Count > 0 Then
            Dim SelectedRecords() As Int32, NonSelectedRecords() As Int32
            SelectedRecords = GetSelectedRecords(RecordNumbers, Layer.GetSelected())
            NonSelectedRecords = GetNonSelectedRecords(RecordNumbers, SelectedRecords)
            If SelectedRecords Is Nothing = False Then
                Dim tls() As TextSymbol
                For labelindex = 0 To SelectedRecords.Length - 1
                    symbolsArray(labelindex) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, SelectedRecords(labelindex) - 1)

                    DisposeTextSymbols(tls)
                    tls = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, SelectedRecords(labelindex) - 1)
                    ' A record with no text symbols still gets select symbols, built on an empty
                    ' string.
                    If tls.GetLength(0) > 0 Then
                        labelsArray(labelindex) = Layer.GetSelecTextSymbols(tls(0).Text)
                    Else
                        labelsArray(labelindex) = Layer.GetSelecTextSymbols("")
                    End If

                    lineArray(labelindex) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(SelectedRecords(labelindex) - 1).ToScreenMultiLineF(mCurrentExtent, mMapWidth, mMapHeight)
                    If CurrentThreshold.DefaultLabeler.ClipLines Then
                        lineArray(labelindex).Clip(mMapWidth, mMapHeight)
                        lineArray(labelindex).Consolidate(1.5)
                    End If
                Next

                ' tls is declared inside this branch, so the last selected record's symbols are
                ' released here, before the non-selected records are handled.
                If tls Is Nothing = False Then
                    'dispose the text symbols in tls()
                    Dim ts As TextSymbol
                    For Each ts In tls
                        ts.Dispose()
                    Next
                End If

            End If
            If NonSelectedRecords Is Nothing = False Then
                For recordNumber = 0 To NonSelectedRecords.Length - 1
                    symbolsArray(labelindex) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, NonSelectedRecords(recordNumber) - 1)
                    labelsArray(labelindex) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, NonSelectedRecords(recordNumber) - 1)
                    lineArray(labelindex) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(NonSelectedRecords(recordNumber) - 1).ToScreenMultiLineF(mCurrentExtent, mMapWidth, mMapHeight)
                    If CurrentThreshold.DefaultLabeler.ClipLines Then
                        lineArray(labelindex).Clip(mMapWidth, mMapHeight)
                        lineArray(labelindex).Consolidate(1.5)
                    End If
                    ' labelindex carries on from the selected loop, so non-selected records fill
                    ' the slots after the selected ones.
                    labelindex += 1
                Next
            End If
        Else
            For recordNumber = 0 To RecordNumbers.Length - 1
                symbolsArray(recordNumber) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(recordNumber) - 1)
                labelsArray(recordNumber) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, RecordNumbers(recordNumber) - 1)
                lineArray(recordNumber) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbers(recordNumber) - 1).ToScreenMultiLineF(mCurrentExtent, mMapWidth, mMapHeight)
                If CurrentThreshold.DefaultLabeler.ClipLines Then
                    lineArray(recordNumber).Clip(mMapWidth, mMapHeight)
                    lineArray(recordNumber).Consolidate(1.5)
                End If
            Next
        End If

        ' These Debug.WriteLine calls are compiled in because DEBUG is defined at the top of this
        ' file.
        Debug.WriteLine("Before CurrentThreshold.DefaultLabeler.DrawLabels ")

        If CurrentThreshold.LabelerPlugin Is Nothing Then
            Debug.WriteLine("CurrentThreshold.LabelerPlugin ")
            CurrentThreshold.DefaultLabeler.DrawLabels(G, labelsArray, symbolsArray, lineArray, LabeledAreas, mMapWidth, mMapHeight)
        Else
            CurrentThreshold.LabelerPlugin.DrawLabels(G, labelsArray, symbolsArray, lineArray, LabeledAreas, mMapWidth, mMapHeight)
        End If

        'dispose the text symbols in labelsArray

        Dim theSymbolArray() As TextSymbol
        For Each theSymbolArray In labelsArray
            Dim theSymbol As TextSymbol
            For Each theSymbol In theSymbolArray
                theSymbol.Dispose()
            Next
        Next
    End Sub

    ''' <summary>
    ''' The threshold chooses one of three geometry modes. With no generalization and no clipping,
    ''' the arrays keep one slot per record. With generalization above 0 and no clipping,
    ''' ToGeneralizedScreenPolygonF is used. Any other combination, clipping included, uses
    ''' ToGeneralizedAndClippedScreenPolygonF. The last two modes drop records whose result has no
    ''' parts.
    ''' </summary>
    Private Sub DrawLabelsPolygonType(ByVal Layer As Layer, ByVal RecordNumbers() As Int32, ByVal CurrentThreshold As Threshold, ByRef LabeledAreas() As SimplePolygonF, ByVal G As GraphicsX)
        Dim symbolsArray(RecordNumbers.Length - 1) As Array
        Dim labelsArray(RecordNumbers.Length - 1) As Array
        Dim polygonArray() As PolygonF

        If CurrentThreshold.GeneralizedPolygonForLabeling = 0 And CurrentThreshold.ClipPolygonForLabeling = False Then
            Dim recordNumber As Int32
            ' polygonArray is sized only in this branch. In the other two branches it starts as
            ' Nothing and grows by one slot for each kept record.
            ReDim polygonArray(RecordNumbers.Length - 1)
            If Layer.HasSelectedRecords = True And Layer.SelectTextSymbols.Count > 0 Then
                Dim SelectedRecords() As Int32, NonSelectedRecords() As Int32
                Dim labelIndex As Int32
                Dim tls() As TextSymbol
                SelectedRecords = GetSelectedRecords(RecordNumbers, Layer.GetSelected())
                NonSelectedRecords = GetNonSelectedRecords(RecordNumbers, SelectedRecords)
                If SelectedRecords Is Nothing = False Then
                    For labelIndex = 0 To SelectedRecords.Length - 1
                        symbolsArray(labelIndex) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, SelectedRecords(labelIndex) - 1)
                        DisposeTextSymbols(tls)
                        tls = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, SelectedRecords(labelIndex) - 1)
                        labelsArray(labelIndex) = Layer.GetSelecTextSymbols(If(tls.Length > 0, tls(0).Text, ""))
                        polygonArray(labelIndex) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumber(SelectedRecords(labelIndex) - 1).ToScreenPolygonF(mCurrentExtent, mMapWidth, mMapHeight)
                    Next
                End If
                If NonSelectedRecords Is Nothing = False Then
                    For recordNumber = 0 To NonSelectedRecords.Length - 1
                        symbolsArray(labelIndex) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, NonSelectedRecords(recordNumber) - 1)
                        labelsArray(labelIndex) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, NonSelectedRecords(recordNumber) - 1)
                        polygonArray(labelIndex) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumber(NonSelectedRecords(recordNumber) - 1).ToScreenPolygonF(mCurrentExtent, mMapWidth, mMapHeight)
                        labelIndex += 1
                    Next
                End If
                If tls Is Nothing = False Then
                    'dispose the text symbols in tls()
                    Dim ts As TextSymbol
                    For Each ts In tls
                        ts.Dispose()
                    Next
                End If
            Else
                For recordNumber = 0 To RecordNumbers.Length - 1
                    symbolsArray(recordNumber) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(recordNumber) - 1)
                    labelsArray(recordNumber) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, RecordNumbers(recordNumber) - 1)
                    polygonArray(recordNumber) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumber(RecordNumbers(recordNumber) - 1).ToScreenPolygonF(mCurrentExtent, mMapWidth, mMapHeight)
                Next
            End If
        ElseIf CurrentThreshold.GeneralizedPolygonForLabeling > 0 And CurrentThreshold.ClipPolygonForLabeling = False Then
            Dim symbolcount As Int32 = 0
            If Layer.HasSelectedRecords = True And Layer.SelectTextSymbols.Count > 0 Then
                Dim SelectedRecords() As Int32, NonSelectedRecords() As Int32
                Dim tls() As TextSymbol
                SelectedRecords = GetSelectedRecords(RecordNumbers, Layer.GetSelected())
                NonSelectedRecords = GetNonSelectedRecords(RecordNumbers, SelectedRecords)
                If SelectedRecords Is Nothing = False Then
                    Dim i As Int32

                    Dim polygonArray2(SelectedRecords.Length - 1) As PolygonF

                    For i = 0 To SelectedRecords.Length - 1
                        polygonArray2(i) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumber(SelectedRecords(i) - 1).ToGeneralizedScreenPolygonF(mCurrentExtent, mMapWidth, mMapHeight, CurrentThreshold.GeneralizedPolygonForLabeling)
                        If polygonArray2(i).Parts Is Nothing = False Then

                            ' ReDim Preserve to symbolcount gives all three arrays symbolcount + 1
                            ' slots together, keeping them parallel. Example: if 3 of 5 records
                            ' have parts, all three arrays end at length 3. If none has parts,
                            ' symbolsArray and labelsArray keep their original 5 empty slots and
                            ' polygonArray stays Nothing.
                            ReDim Preserve symbolsArray(symbolcount)
                            ReDim Preserve labelsArray(symbolcount)
                            ReDim Preserve polygonArray(symbolcount)

                            symbolsArray(symbolcount) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, SelectedRecords(i) - 1)
                            ' As in the other helpers, the previous selected record's text symbols
                            ' are released before the next record's are fetched.
                            DisposeTextSymbols(tls)
                            tls = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, SelectedRecords(i) - 1)
                            labelsArray(symbolcount) = Layer.GetSelecTextSymbols(If(tls.Length > 0, tls(0).Text, ""))
                            polygonArray(symbolcount) = polygonArray2(i)
                            symbolcount += 1
                        End If
                    Next
                End If
                If NonSelectedRecords Is Nothing = False Then
                    Dim i As Int32

                    Dim polygonArray2(NonSelectedRecords.Length - 1) As PolygonF

                    For i = 0 To NonSelectedRecords.Length - 1
                        ' Non-selected records are appended after the kept selected ones,
                        ' continuing from the same symbolcount.
                        polygonArray2(i) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumber(NonSelectedRecords(i) - 1).ToGeneralizedScreenPolygonF(mCurrentExtent, mMapWidth, mMapHeight, CurrentThreshold.GeneralizedPolygonForLabeling)
                        If polygonArray2(i).Parts Is Nothing = False Then
                            ReDim Preserve symbolsArray(symbolcount)
                            ReDim Preserve labelsArray(symbolcount)
                            ReDim Preserve polygonArray(symbolcount)

                            symbolsArray(symbolcount) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, NonSelectedRecords(i) - 1)
                            labelsArray(symbolcount) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, NonSelectedRecords(i) - 1)
                            polygonArray(symbolcount) = polygonArray2(i)
                            symbolcount += 1
                        End If
                    Next
                    If tls Is Nothing = False Then
                        'dispose the text symbols in tls()
                        Dim ts As TextSymbol
                        For Each ts In tls
                            ts.Dispose()
                        Next
                    End If
                End If
            Else
                Dim i As Int32

                Dim polygonArray2(RecordNumbers.Length - 1) As PolygonF

                For i = 0 To RecordNumbers.Length - 1
                    polygonArray2(i) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumber(RecordNumbers(i) - 1).ToGeneralizedScreenPolygonF(mCurrentExtent, mMapWidth, mMapHeight, CurrentThreshold.GeneralizedPolygonForLabeling)
                    If polygonArray2(i).Parts Is Nothing = False Then
                        ReDim Preserve symbolsArray(symbolcount)
                        ReDim Preserve labelsArray(symbolcount)
                        ReDim Preserve polygonArray(symbolcount)

                        symbolsArray(symbolcount) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(i) - 1)
                        labelsArray(symbolcount) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, RecordNumbers(i) - 1)
                        polygonArray(symbolcount) = polygonArray2(i)
                        symbolcount += 1
                    End If
                Next
            End If
        Else
            ' Reached when ClipPolygonForLabeling is True at any generalization, or when
            ' generalization is negative without clipping.
            Dim symbolcount As Int32 = 0
            If Layer.HasSelectedRecords = True And Layer.SelectTextSymbols.Count > 0 Then
                Dim SelectedRecords() As Int32, NonSelectedRecords() As Int32
                Dim tls() As TextSymbol
                SelectedRecords = GetSelectedRecords(RecordNumbers, Layer.GetSelected())
                NonSelectedRecords = GetNonSelectedRecords(RecordNumbers, SelectedRecords)
                If SelectedRecords Is Nothing = False Then
                    Dim i As Int32

                    Dim polygonArray2(SelectedRecords.Length - 1) As PolygonF

                    For i = 0 To SelectedRecords.Length - 1
                        ' A result whose Parts is Nothing drops the record, as in the
                        ' generalized-only branch.
                        polygonArray2(i) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumber(SelectedRecords(i) - 1).ToGeneralizedAndClippedScreenPolygonF(mCurrentExtent, mMapWidth, mMapHeight, CurrentThreshold.GeneralizedPolygonForLabeling)
                        If polygonArray2(i).Parts Is Nothing = False Then
                            ReDim Preserve symbolsArray(symbolcount)
                            ReDim Preserve labelsArray(symbolcount)
                            ReDim Preserve polygonArray(symbolcount)

                            symbolsArray(symbolcount) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, SelectedRecords(i) - 1)
                            DisposeTextSymbols(tls)
                            tls = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, SelectedRecords(i) - 1)
                            labelsArray(symbolcount) = Layer.GetSelecTextSymbols(If(tls.Length > 0, tls(0).Text, ""))
                            polygonArray(symbolcount) = polygonArray2(i)
                            symbolcount += 1
                        End If
                    Next
                End If
                If NonSelectedRecords Is Nothing = False Then
                    Dim i As Int32

                    Dim polygonArray2(NonSelectedRecords.Length - 1) As PolygonF

                    For i = 0 To NonSelectedRecords.Length - 1
                        polygonArray2(i) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumber(NonSelectedRecords(i) - 1).ToGeneralizedAndClippedScreenPolygonF(mCurrentExtent, mMapWidth, mMapHeight, CurrentThreshold.GeneralizedPolygonForLabeling)
                        If polygonArray2(i).Parts Is Nothing = False Then
                            ReDim Preserve symbolsArray(symbolcount)
                            ReDim Preserve labelsArray(symbolcount)
                            ReDim Preserve polygonArray(symbolcount)

                            symbolsArray(symbolcount) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, NonSelectedRecords(i) - 1)
                            labelsArray(symbolcount) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, NonSelectedRecords(i) - 1)
                            polygonArray(symbolcount) = polygonArray2(i)
                            symbolcount += 1
                        End If
                    Next
                    If tls Is Nothing = False Then
                        'dispose the text symbols in tls()
                        Dim ts As TextSymbol
                        For Each ts In tls
                            ts.Dispose()
                        Next

                    End If
                End If
            Else
                Dim i As Int32

                Dim polygonArray2(RecordNumbers.Length - 1) As PolygonF

                For i = 0 To RecordNumbers.Length - 1
                    polygonArray2(i) = Layer.ShapeFileFunctions.QueryPolyTypeByRecordNumber(RecordNumbers(i) - 1).ToGeneralizedAndClippedScreenPolygonF(mCurrentExtent, mMapWidth, mMapHeight, CurrentThreshold.GeneralizedPolygonForLabeling)
                    If polygonArray2(i).Parts Is Nothing = False Then
                        ReDim Preserve symbolsArray(symbolcount)
                        ReDim Preserve labelsArray(symbolcount)
                        ReDim Preserve polygonArray(symbolcount)

                        symbolsArray(symbolcount) = Layer.GetSymbolsArrayBasedOnRenderers(CurrentThreshold.SymbolRenderers, RecordNumbers(i) - 1)
                        labelsArray(symbolcount) = Layer.GetTextSymbolsBasedOnRenderers(CurrentThreshold.LabelRenderers, RecordNumbers(i) - 1)
                        polygonArray(symbolcount) = polygonArray2(i)
                        symbolcount += 1
                    End If
                Next
            End If
        End If

        ' With no polygon kept, polygonArray is Nothing and no labeler is called.
        If polygonArray Is Nothing = False Then
            If CurrentThreshold.LabelerPlugin Is Nothing Then
                CurrentThreshold.DefaultLabeler.DrawLabels(G, labelsArray, symbolsArray, polygonArray, LabeledAreas, mMapWidth, mMapHeight)
            Else
                CurrentThreshold.LabelerPlugin.DrawLabels(G, labelsArray, symbolsArray, polygonArray, LabeledAreas, mMapWidth, mMapHeight)
            End If
        End If

        'dispose the text symbols in labelsArray

        Dim theSymbolArray() As TextSymbol
        For Each theSymbolArray In labelsArray
            ' The null check skips the empty slots left when no polygon survived, as in the
            ' 5-record example above.
            If theSymbolArray Is Nothing = False Then
                Dim theSymbol As TextSymbol
                For Each theSymbol In theSymbolArray
                    theSymbol.Dispose()
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Keeps the records found in Selected, in Records order. Array.BinarySearch needs Selected
    ''' sorted ascending, otherwise matches can be missed. Returns Nothing rather than an empty
    ''' array when nothing matches. Example: records {3, 7, 9} against selected {2, 7, 9} give {7,
    ''' 9}.
    ''' </summary>
    Private Function GetSelectedRecords(ByVal Records() As Int32, ByVal Selected() As Int32) As Int32()
        Dim recordNumber As Int32
        Dim newIndex As Int32
        Dim selectedRecords() As Int32
        For recordNumber = 0 To Records.GetLength(0) - 1
            If Array.BinarySearch(Selected, Records(recordNumber)) >= 0 Then
                ReDim Preserve selectedRecords(newIndex)
                selectedRecords(newIndex) = Records(recordNumber)
                newIndex += 1
            End If
        Next
        Return selectedRecords
    End Function

    ''' <summary>
    ''' Returns the complement of GetSelectedRecords. Callers pass the selected subset, which is
    ''' Nothing when no visible record is selected; the same Records array is then returned, so
    ''' every record counts as non-selected. Returns Nothing when every record is selected. Example:
    ''' {3, 7, 9} against {7, 9} gives {3}. The subset keeps RecordNumbers order, so BinarySearch
    ''' finds it sorted only when RecordNumbers is.
    ''' </summary>
    Private Function GetNonSelectedRecords(ByVal Records() As Int32, ByVal Selected() As Int32) As Int32()
        Dim recordNumber As Int32
        Dim newIndex As Int32
        Dim nonSelectedRecords() As Int32
        If Not Selected Is Nothing Then
            For recordNumber = 0 To Records.GetLength(0) - 1
                If Array.BinarySearch(Selected, Records(recordNumber)) < 0 Then
                    ReDim Preserve nonSelectedRecords(newIndex)
                    nonSelectedRecords(newIndex) = Records(recordNumber)
                    newIndex += 1
                End If
            Next
            Return nonSelectedRecords
        Else
            Return Records  'no selected records, so return all records numbers
        End If
    End Function

    ''' <summary>
    ''' Draws NagText twice in a 12-point bold font with a red brush built by Misc.Color_FromArgB
    ''' with 150. The first copy lands near the top-left, shifted up to 34 pixels right and 49 down.
    ''' The second lands near the bottom-left, raised by its measured height plus up to 49 pixels.
    ''' Random.Next excludes its upper bound, and the offsets change on every draw.
    ''' </summary>
    Public Sub DrawNagText(ByVal G As GraphicsX, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32, ByVal NagText As String)
        Dim drawFont As New FontX("Arial", 12, System.Drawing.FontStyle.Bold)

        Dim drawBrush As New SolidBrushX(Misc.Color_FromArgB(150, System.Drawing.Color.Red))
        Dim r As New Random()

        Dim stringSize As System.Drawing.SizeF = Misc.Graphics_MeasureString(G, NagText, drawFont)
        G.DrawString(NagText, drawFont, drawBrush, r.Next(0, 35), r.Next(0, 50))
        G.DrawString(NagText, drawFont, drawBrush, 0 + r.Next(0, 35), CanvasHeight - r.Next(0, 50) - stringSize.Height)
    End Sub

    ''' <summary>
    ''' Fits the stored padded union of layer extents to the given canvas. That union is refreshed
    ''' only by layer adds and removes made while AutoFullExtent is True.
    ''' </summary>
    Public Function GetFullExtent(ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As RectangleR
        Return MapGeometry.GetExtentBasedOnCanvasSize(mAllLayersExtent, CanvasWidth, CanvasHeight)
    End Function

    ''' <summary>
    ''' Returns the union of the shapes' envelopes with Y growing upwards: the smallest left and
    ''' bottom and the largest right and top. Example: envelopes (0,10)-(5,0) and (3,12)-(8,2) give
    ''' (0,12)-(8,0). An empty array returns a rectangle with every coordinate 0.
    ''' </summary>
    Public Function GetExtentFromShapes(ByVal BaseShapes() As BaseShape) As RectangleR
        Dim extentArray() As StraightRectangle
        Dim index As Int32
        Dim nextLeft As Double
        Dim nextTop As Double
        Dim nextRight As Double
        Dim nextBottom As Double
        Dim newLeft As Double
        Dim newTop As Double
        Dim newRight As Double
        Dim newBottom As Double

        If BaseShapes.Length > 0 Then
            ReDim extentArray(BaseShapes.Length - 1)
            For index = 0 To BaseShapes.Length - 1
                extentArray(index) = BaseShapes(index).Envelope
            Next index
            newLeft = extentArray(0).UpperLeftPoint.X
            newTop = extentArray(0).UpperLeftPoint.Y
            newRight = extentArray(0).LowerRightPoint.X
            newBottom = extentArray(0).LowerRightPoint.Y
            ' Starting at index 0 compares the seed envelope with itself, which changes nothing.
            For index = 0 To extentArray.Length - 1
                nextLeft = extentArray(index).UpperLeftPoint.X
                nextTop = extentArray(index).UpperLeftPoint.Y
                nextRight = extentArray(index).LowerRightPoint.X
                nextBottom = extentArray(index).LowerRightPoint.Y
                If nextLeft < newLeft Then
                    newLeft = nextLeft
                End If
                If nextTop > newTop Then
                    newTop = nextTop
                End If
                If nextRight > newRight Then
                    newRight = nextRight
                End If
                If nextBottom < newBottom Then
                    newBottom = nextBottom
                End If
            Next index
        End If
        Return New RectangleR(newLeft, newTop, newRight, newBottom)
    End Function

    ''' <summary>
    ''' Returns a new rectangle built from Extent's corners and scaled by RectangleR.ScaleDown,
    ''' leaving Extent itself as it was. ZoomOut does the same with ScaleUp.
    ''' </summary>
    Public Function ZoomIn(ByVal Extent As RectangleR, ByVal Percentage As Int32) As RectangleR
        Dim r As RectangleR = New RectangleR(Extent.UpperLeftPoint, Extent.LowerRightPoint)
        r.ScaleDown(Percentage)
        Return r
    End Function
    Public Function ZoomOut(ByVal Extent As RectangleR, ByVal Percentage As Int32) As RectangleR
        Dim r As RectangleR = New RectangleR(Extent.UpperLeftPoint, Extent.LowerRightPoint)
        r.ScaleUp(Percentage)
        Return r
    End Function

    ''' <summary>
    ''' The screen point becomes a world point through mCurrentExtent, not Extent. The world-point
    ''' overloads of CenterAt and ZoomIn then move the extent so that point is centred, and scale it
    ''' afterwards.
    ''' </summary>
    Public Function ZoomInToCenter(ByVal Extent As RectangleR, ByVal Percentage As Int32, ByVal ScreenPoint As PointF, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As RectangleR
        Dim newExtent As RectangleR = Extent
        newExtent = CenterAt(newExtent, ToWorldCoordinate(ScreenPoint, CanvasWidth, CanvasHeight), CanvasWidth, CanvasHeight)
        newExtent = ZoomIn(newExtent, Percentage)
        Return newExtent
    End Function

    Public Function ZoomInToCenter(ByVal Extent As RectangleR, ByVal Percentage As Int32, ByVal WorldPoint As PointR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As RectangleR
        Dim newExtent As RectangleR = Extent
        newExtent = CenterAt(newExtent, WorldPoint, CanvasWidth, CanvasHeight)
        newExtent = ZoomIn(newExtent, Percentage)
        Return newExtent
    End Function

    ''' <summary>
    ''' Same order as ZoomInToCenter: the point is centred first and the extent is then scaled up.
    ''' </summary>
    Public Function ZoomOutToCenter(ByVal Extent As RectangleR, ByVal Percentage As Int32, ByVal ScreenPoint As PointF, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As RectangleR
        Dim newExtent As RectangleR = Extent
        newExtent = CenterAt(newExtent, ToWorldCoordinate(ScreenPoint, CanvasWidth, CanvasHeight), CanvasWidth, CanvasHeight)
        newExtent = ZoomOut(newExtent, Percentage)
        Return newExtent
    End Function

    Public Function ZoomOutToCenter(ByVal Extent As RectangleR, ByVal Percentage As Int32, ByVal WorldPoint As PointR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As RectangleR
        Dim newExtent As RectangleR = Extent
        newExtent = CenterAt(newExtent, WorldPoint, CanvasWidth, CanvasHeight)
        newExtent = ZoomOut(newExtent, Percentage)
        Return newExtent
    End Function

    ''' <summary>
    ''' Moves Extent by the world offset between the clicked screen point and the canvas centre,
    ''' both converted through mCurrentExtent. Example: if the centre maps to (50, 50) and the click
    ''' maps to (70, 40), the difference (-20, 10) is subtracted, shifting Extent by +20 in X and
    ''' -10 in Y.
    ''' </summary>
    Public Function CenterAt(ByVal Extent As RectangleR, ByVal ScreenPoint As PointF, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As RectangleR
        Dim worldCenterPoint As PointR = ToWorldCoordinate(ScreenPoint, CanvasWidth, CanvasHeight)
        Dim controlCenterPoint As PointF = New PointF(CanvasWidth / 2, CanvasHeight / 2)
        Dim MapEngineCenterPoint As PointR = ToWorldCoordinate(controlCenterPoint, CanvasWidth, CanvasHeight)
        Dim xDifference As Double = (MapEngineCenterPoint.X - worldCenterPoint.X)
        Dim yDifference As Double = (MapEngineCenterPoint.Y - worldCenterPoint.Y)
        Dim newExtent As RectangleR = Extent
        newExtent.UpperLeftPoint = New PointR(newExtent.UpperLeftPoint.X - xDifference, newExtent.UpperLeftPoint.Y - yDifference)
        newExtent.LowerRightPoint = New PointR(newExtent.LowerRightPoint.X - xDifference, newExtent.LowerRightPoint.Y - yDifference)
        Return newExtent
    End Function

    ''' <summary>
    ''' Shifts Extent by the offset between WorldPoint and the world point at the canvas centre of
    ''' mCurrentExtent. The result is centred on WorldPoint only when Extent and mCurrentExtent
    ''' share a centre. Example: a centre at (50, 50) and WorldPoint (70, 40) move Extent by +20 in
    ''' X and -10 in Y.
    ''' </summary>
    Public Function CenterAt(ByVal Extent As RectangleR, ByVal WorldPoint As PointR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As RectangleR
        Dim controlCenterPoint As PointF = New PointF(CanvasWidth / 2, CanvasHeight / 2)
        Dim MapEngineCenterPoint As PointR = ToWorldCoordinate(controlCenterPoint, CanvasWidth, CanvasHeight)
        Dim newExtent As RectangleR = Extent
        Dim xDifference As Double = (MapEngineCenterPoint.X - WorldPoint.X)
        Dim yDifference As Double = (MapEngineCenterPoint.Y - WorldPoint.Y)
        newExtent.UpperLeftPoint = New PointR(newExtent.UpperLeftPoint.X - xDifference, newExtent.UpperLeftPoint.Y - yDifference)
        newExtent.LowerRightPoint = New PointR(newExtent.LowerRightPoint.X - xDifference, newExtent.LowerRightPoint.Y - yDifference)
        Return newExtent
    End Function

    ''' <summary>
    ''' Maps the direction to an angle: Left is 90, Up 180, Right 270 and Down 0. It subtracts
    ''' MapRotation and adds 360 once if the result is negative, then RectangleR.Translate moves the
    ''' copy by Percentage at that angle. Example: Right with rotation 30 gives 240, and Down with
    ''' 30 gives -30, wrapped to 330. A direction outside these four keeps the angle at 0, ignoring
    ''' rotation.
    ''' </summary>
    Public Function Pan(ByVal Extent As RectangleR, ByVal Direction As PanDirection, ByVal Percentage As Int32, Optional ByVal MapRotation As Single = 0) As RectangleR
        Dim r As RectangleR = New RectangleR(Extent.UpperLeftPoint, Extent.LowerRightPoint)
        Dim shiftAngle As Single

        Select Case Direction
            Case MapSuite.PanDirection.Left
                shiftAngle = 90 - MapRotation
            Case MapSuite.PanDirection.Up
                shiftAngle = 180 - MapRotation
            Case MapSuite.PanDirection.Right
                shiftAngle = 270 - MapRotation
            Case MapSuite.PanDirection.Down
                shiftAngle = 0 - MapRotation
        End Select

        ' A single +360 only corrects values down to -360. Down with a rotation of 400 gives -400,
        ' which becomes -40.
        If shiftAngle < 0 Then shiftAngle += 360
        r.Translate(Percentage, shiftAngle)

        Return r
    End Function

    ''' <summary>
    ''' Applies the same wrap to an arbitrary Degree: 45 with rotation 90 gives -45, wrapped to 315.
    ''' Values of 360 or more pass through unchanged.
    ''' </summary>
    Public Function Pan(ByVal Extent As RectangleR, ByVal Degree As Single, ByVal Percentage As Int32, Optional ByVal MapRotation As Single = 0) As RectangleR
        Dim r As RectangleR = New RectangleR(Extent.UpperLeftPoint, Extent.LowerRightPoint)
        Dim shiftAngle As Single
        shiftAngle = Degree - MapRotation

        If shiftAngle < 0 Then shiftAngle += 360
        r.Translate(Percentage, shiftAngle)

        Return r
    End Function

    ''' <summary>
    ''' Hit-tests pixel (X, Y) against every active layer in select-feature mode that has a
    ''' threshold for the last drawn view, using that layer's InfoTolerance. Each layer adds at most
    ''' InfoMaxNumberOfFeatures hits, in the order CanvasQuery returns them, each with shape, data
    ''' and layer. Returns Nothing when nothing is hit.
    ''' </summary>
    Public Function FeaturesInfo(ByVal X As Int32, ByVal Y As Int32) As FeatureInfo()
        Dim featureInfos() As FeatureInfo
        Dim featureInfoCount As Int32
        Dim limit As Int32
        Dim layer As Layer
        Dim currentThreshold As Threshold
        Dim recordNumbers() As Int32
        For Each layer In Me.Layers
            If layer.Active = True AndAlso layer.SelectFeatureMode Then
                currentThreshold = layer.GetCurrentThresholdBasedOnThresholdUnit(New StraightRectangle(mCurrentExtent), mMapUnit, mMapWidth)
                If Not currentThreshold Is Nothing Then
                    recordNumbers = layer.CanvasQuery(mCurrentExtent, mMapWidth, mMapHeight, New PointF(X, Y), layer.InfoTolerance, True)
                    ' Example: 7 hits with a maximum of 5 give a limit of 4 and keep the first 5.
                    ' A maximum of 0 gives -1, so the loop adds nothing.
                    If recordNumbers.Length > layer.InfoMaxNumberOfFeatures Then
                        limit = layer.InfoMaxNumberOfFeatures - 1
                    Else
                        limit = recordNumbers.Length - 1
                    End If
                    Dim i As Int32
                    Dim featureInfo As FeatureInfo
                    For i = 0 To limit
                        featureInfo = New FeatureInfo
                        featureInfo.RecordNumber = recordNumbers(i)
                        featureInfo.Shape = layer.GetShape(recordNumbers(i))
                        featureInfo.Data = layer.DataQuery(recordNumbers(i), False)
                        featureInfo.Layer = layer
                        ' The result grows by one slot per feature through ReDim Preserve, which
                        ' copies the array each time.
                        ReDim Preserve featureInfos(featureInfoCount)
                        featureInfos(featureInfoCount) = featureInfo
                        featureInfoCount += 1
                    Next
                End If
            End If
        Next
        Return featureInfos
    End Function

    ''' <summary>
    ''' Runs the hit test across every dynamic layer and the engine's own shapes, then raises
    ''' SelectMapShapes with the result, which is Nothing when nothing matched.
    ''' </summary>
    Public Sub MapShapesInfo(ByVal X As Int32, ByVal Y As Int32)
        Dim bms() As BaseMapShape
        bms = Me.MapShapesInfo(X, Y, "")
        RaiseEvent SelectMapShapes(bms)

    End Sub

    ''' <summary>
    ''' Collects shapes whose Selected flag is True and whose geometry lies within the shape's own
    ''' InfoTolerance of the pixel, measured against the last drawn view. An empty key searches
    ''' every dynamic layer in order and then the engine-level shapes; any other key searches only
    ''' that dynamic layer. Returns Nothing when nothing matches.
    ''' </summary>
    Public Function MapShapesInfo(ByVal X As Int32, ByVal Y As Int32, ByVal DynamicLayerKey As String) As BaseMapShape()
        Dim mapShapesCount As Int32
        Dim mapShape As BaseMapShape
        Dim resultShapes() As BaseMapShape
        If DynamicLayerKey = "" Then
            For Each dl As DynamicLayer In DynamicLayers
                For Each mapShape In dl.MapShapes
                    Dim PP As PointR = MapGeometry.ToWorldCoordinates(mCurrentExtent, mMapWidth, mMapHeight, New PointF(X, Y), 0)
                    If mapShape.Selected AndAlso MapGeometry.IsShapeWithinTolerance(mapShape.BaseShape, New PointF(X, Y), mapShape.InfoTolerance, mCurrentExtent, mMapWidth, mMapHeight) Then
                        ReDim Preserve resultShapes(mapShapesCount)
                        resultShapes(mapShapesCount) = mapShape
                        mapShapesCount += 1
                    End If
                Next mapShape
            Next dl
            For Each mapShape In MapShapes
                Dim PP As PointR = MapGeometry.ToWorldCoordinates(mCurrentExtent, mMapWidth, mMapHeight, New PointF(X, Y), 0)
                If mapShape.Selected AndAlso MapGeometry.IsShapeWithinTolerance(mapShape.BaseShape, New PointF(X, Y), mapShape.InfoTolerance, mCurrentExtent, mMapWidth, mMapHeight) Then
                    ReDim Preserve resultShapes(mapShapesCount)
                    resultShapes(mapShapesCount) = mapShape
                    mapShapesCount += 1
                End If
            Next mapShape
        Else
            For Each mapShape In DynamicLayers(DynamicLayerKey).MapShapes
                Dim PP As PointR = MapGeometry.ToWorldCoordinates(mCurrentExtent, mMapWidth, mMapHeight, New PointF(X, Y), 0)
                If mapShape.Selected AndAlso MapGeometry.IsShapeWithinTolerance(mapShape.BaseShape, New PointF(X, Y), mapShape.InfoTolerance, mCurrentExtent, mMapWidth, mMapHeight) Then
                    ReDim Preserve resultShapes(mapShapesCount)
                    resultShapes(mapShapesCount) = mapShape
                    mapShapesCount += 1
                End If
            Next mapShape
        End If
        Return resultShapes
    End Function

    ''' <summary>
    ''' Runs the same search as MapShapesInfo with an empty key, but gathers the hits into a
    ''' collection, which is empty rather than Nothing when nothing matches.
    ''' </summary>
    Public Function GetMapShapesInfo(ByVal X As Int32, ByVal Y As Int32) As BaseMapShapeCollection
        Dim mapShapesCount As Int32
        Dim mapShapeCollection As New BaseMapShapeCollection
        Dim mapShape As BaseMapShape
        For Each dl As DynamicLayer In DynamicLayers
            For Each mapShape In dl.MapShapes
                Dim PP As PointR = MapGeometry.ToWorldCoordinates(mCurrentExtent, mMapWidth, mMapHeight, New PointF(X, Y), 0)
                If mapShape.Selected AndAlso MapGeometry.IsShapeWithinTolerance(mapShape.BaseShape, New PointF(X, Y), mapShape.InfoTolerance, mCurrentExtent, mMapWidth, mMapHeight) Then
                    mapShapeCollection.Add(mapShape)
                    mapShapesCount += 1
                End If
            Next
        Next
        For Each mapShape In MapShapes
            Dim PP As PointR = MapGeometry.ToWorldCoordinates(mCurrentExtent, mMapWidth, mMapHeight, New PointF(X, Y), 0)
            If mapShape.Selected AndAlso MapGeometry.IsShapeWithinTolerance(mapShape.BaseShape, New PointF(X, Y), mapShape.InfoTolerance, mCurrentExtent, mMapWidth, mMapHeight) Then
                mapShapeCollection.Add(mapShape)
                mapShapesCount += 1
            End If
        Next

        Return mapShapeCollection
    End Function

    Public ReadOnly Property ScaleBar() As ScaleBar
        Get
            ' Created on first access and then reused, so settings applied by any GetScaleBar
            ' overload persist into later calls.
            If mScalebar Is Nothing Then mScalebar = New ScaleBar
            Return mScalebar
        End Get
    End Property

    Public Property AutoFullExtent() As Boolean
        Get
            Return mAutoFullExtent
        End Get
        Set(ByVal Value As Boolean)
            mAutoFullExtent = Value
        End Set
    End Property

    Public ReadOnly Property Layers() As LayerCollection
        Get
            Return mLayers
        End Get
    End Property

    Public ReadOnly Property ImageLayers() As ImageLayerCollection
        Get
            Return mImageLayers
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------

    Public Property MapShapes() As BaseMapShapeCollection
        Get
            Return mMapShapes
        End Get
        Set(ByVal Value As BaseMapShapeCollection)
            mMapShapes = Value
        End Set
    End Property

    Public Property DynamicLayers() As DynamicLayerCollection
        Get
            Return mDynamicLayers
        End Get
        Set(ByVal Value As DynamicLayerCollection)
            mDynamicLayers = Value
        End Set
    End Property

    '------------------------------------------------------------------------------------------------------------

    '**************************** For Backwards Compatibility *****************************************************
    Public Property CanvasBrush() As BrushX
        Get
            Return mCanvasBrush
        End Get
        Set(ByVal Value As BrushX)
            mCanvasBrush = Value
        End Set
    End Property
    '**************************** For Backwards Compatibility *****************************************************
    Public Property CanvasColor() As System.Drawing.Color
        Get
            Return mCanvasColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            mCanvasColor = Value
        End Set
    End Property

#Region "ScaleBar"
    ''' <summary>
    ''' Sets up the shared scale bar with a black bar and black text and draws it only when Visible.
    ''' A new SolidBrushX is assigned on every call. HasMask is not touched, so a mask turned on by
    ''' the masked overload stays on.
    ''' </summary>
    Public Sub GetScaleBar(ByVal g As GraphicsX, ByVal Extent As RectangleR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32, ByVal MapUnit As MapLengthUnits, ByVal ScreenLocation As PointF, ByVal UnitSystem As UnitSystem)
        Dim sc As ScaleBar = Me.ScaleBar

        sc.UnitFamily = UnitSystem
        sc.BarBrush = New SolidBrushX(System.Drawing.Color.Black)
        sc.TextColor = System.Drawing.Color.Black
        sc.ScreenLocation = ScreenLocation
        If sc.Visible Then
            sc.UpdateScale(MapUnit, Extent, CanvasWidth, CanvasHeight, g)
        End If
    End Sub

    ''' <summary>
    ''' Same as the overload above, but with a caller-supplied bar brush and text colour.
    ''' </summary>
    Public Sub GetScaleBar(ByVal g As GraphicsX, ByVal Extent As RectangleR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32, ByVal MapUnit As MapLengthUnits, ByVal ScreenLocation As PointF, ByVal UnitSystem As UnitSystem, ByVal BarBrush As BrushX, ByVal TextColor As System.Drawing.Color)
        Dim sc As ScaleBar = Me.ScaleBar

        sc.UnitFamily = UnitSystem
        sc.BarBrush = BarBrush
        sc.TextColor = TextColor
        sc.ScreenLocation = ScreenLocation
        If sc.Visible Then
            sc.UpdateScale(MapUnit, Extent, CanvasWidth, CanvasHeight, g)
        End If
    End Sub

    ''' <summary>
    ''' Also turns the mask on with the given brush and contour; none of the overloads turns it off
    ''' again.
    ''' </summary>
    Public Sub GetScaleBar(ByVal g As GraphicsX, ByVal Extent As RectangleR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32, ByVal MapUnit As MapLengthUnits, ByVal ScreenLocation As PointF, ByVal UnitSystem As UnitSystem, ByVal BarBrush As BrushX, ByVal TextColor As System.Drawing.Color, ByVal MaskBrush As BrushX, ByVal MaskContour As PenX)
        Dim sc As ScaleBar = Me.ScaleBar

        sc.UnitFamily = UnitSystem
        sc.BarBrush = BarBrush
        sc.TextColor = TextColor
        sc.HasMask = True
        sc.MaskBrush = MaskBrush
        sc.MaskContour = MaskContour
        sc.ScreenLocation = ScreenLocation
        If sc.Visible Then
            sc.UpdateScale(MapUnit, Extent, CanvasWidth, CanvasHeight, g)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Draws each active dynamic layer's shapes in collection order, then the engine-level shapes
    ''' on top. The timer runs around every dynamic layer, active or not, so an inactive layer's
    ''' render time is just the time of the check. Each GetMapShapesEX call also updates the
    ''' engine's canvas size, unit and current extent.
    ''' </summary>
    Public Sub GetMapShapes(ByVal G As GraphicsX, ByVal Extent As RectangleR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32, ByVal MapUnit As MapLengthUnits, Optional ByVal MapRotation As Single = 0)

        'foreach DynamicLayer
        Dim dynamicLayersSW As Stopwatch = New Stopwatch()

        For i As Int32 = 0 To mDynamicLayers.Count - 1
            dynamicLayersSW.Start("")
            If mDynamicLayers(i).Active Then
                GetMapShapesEX(G, Extent, CanvasWidth, CanvasHeight, MapUnit, mDynamicLayers(i).MapShapes, MapRotation)
            End If
            dynamicLayersSW.Done()
            mDynamicLayers(i).setRenderTime(Math.Round(dynamicLayersSW.ElapsedTime(), 4))
        Next
        GetMapShapesEX(G, Extent, CanvasWidth, CanvasHeight, MapUnit, mMapShapes, MapRotation)
    End Sub

    ''' <summary>
    ''' Draws one collection of map shapes and then their labels. Shapes whose envelope misses the
    ''' enlarged view are culled unless AlwaysRender is set. The shape's own bounds and its
    ''' threshold collection decide visibility, and visible shapes are drawn with their symbols.
    ''' Every active shape in view goes to DrawMapShapesLabels, which skips any not marked as
    ''' displayed.
    ''' </summary>
    Private Sub GetMapShapesEX(ByVal G As GraphicsX, ByVal Extent As RectangleR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32, ByVal MapUnit As MapLengthUnits, ByVal MapShapes As BaseMapShapeCollection, Optional ByVal MapRotation As Single = 0)
        Dim LabelThreshold As New Hashtable
        Dim MapShapesToLabel As New BaseMapShapeCollection

        mMapUnit = MapUnit
        mMapWidth = CanvasWidth
        mMapHeight = CanvasHeight
        mCurrentExtent = MapGeometry.GetExtentBasedOnCanvasSize(Extent, CanvasWidth, CanvasHeight)

        Dim mapShape As BaseMapShape
        Dim mapEngineExtentStraightRectangle As StraightRectangle 'Straight rectangle representing the extent currently being viewed
        Dim currentThreshold As Threshold
        Dim doNotRender As Boolean
        Dim pointA, pointB As PointShape
        Dim symbolCollection As SymbolCollection
        Dim symbolCollections() As SymbolCollection
        Dim i, j As Int32
        Dim pointMapShape As PointMapShape

        Dim baseSimbol As BaseSymbol
        Dim canvasPoint As PointF
        Dim pointSymbol As PointSymbol
        Dim ExtentWidthMeasure As Double

        ' The edge variables are Static, so they persist between calls of this method on the same
        ' instance; each call overwrites them before use.
        Static E1, W1, S1, N1 As Double
        Static E2, W2, S2, N2 As Double

        Dim mapEngineExtentRectangleR As RectangleR

        mapEngineExtentRectangleR = New RectangleR(mCurrentExtent.UpperLeftPoint.X, mCurrentExtent.UpperLeftPoint.Y, mCurrentExtent.LowerRightPoint.X, mCurrentExtent.LowerRightPoint.Y)
        mapEngineExtentRectangleR.ScaleUp(Misc.PercentBufferOfExtent)

        W1 = mapEngineExtentRectangleR.UpperLeftPoint.X
        N1 = mapEngineExtentRectangleR.UpperLeftPoint.Y
        E1 = mapEngineExtentRectangleR.LowerRightPoint.X
        S1 = mapEngineExtentRectangleR.LowerRightPoint.Y


        For Each mapShape In MapShapes
            If mapShape.BaseShape Is Nothing = False Then


                mapEngineExtentStraightRectangle = mapShape.BaseShape.Envelope

                W2 = mapEngineExtentStraightRectangle.UpperLeftPoint.X
                N2 = mapEngineExtentStraightRectangle.UpperLeftPoint.Y
                E2 = mapEngineExtentStraightRectangle.LowerRightPoint.X
                S2 = mapEngineExtentStraightRectangle.LowerRightPoint.Y
                ' Runs the same nine-case overlap test as DrawLabels, negated. A shape is skipped
                ' only when no case holds and AlwaysRender is False.
                If Not (E2 >= W1 And E2 <= E1 And (S2 <= N1 And S2 >= S1)) _
                    AndAlso Not (
                (W2 >= W1 And W2 <= E1 And (S2 <= N1 And S2 >= S1)) _
                OrElse (W2 >= W1 And W2 <= E1 And (N2 <= N1 And N2 >= S1)) _
                OrElse (E2 >= W1 And E2 <= E1 And (N2 <= N1 And N2 >= S1)) _
                OrElse (W2 >= W1 And W2 <= E1 And (S1 <= N2 And S1 >= S2)) _
                OrElse (E2 >= W1 And E2 <= E1 And (N1 <= N2 And N1 >= S2)) _
                OrElse (S2 <= N1 And S2 >= S1 And (W1 >= W2 And W1 <= E2)) _
                OrElse (N2 <= N1 And N2 >= S1 And (E1 >= W2 And E1 <= E2)) _
                OrElse (W1 >= W2 And W1 <= E2 And (S1 <= N2 And S1 >= S2))) Then
                    If mapShape.AlwaysRender = False Then Continue For
                End If

                If mapShape.Active Then
                    ' Queued before the threshold checks; visibility is decided below and stored
                    ' in IsDisplayed, which the label pass reads.
                    MapShapesToLabel.Add(mapShape)
                    ' The width is measured in metres so it can be compared with thresholds
                    ' converted to metres. On a decimal-degree map it is the distance between the
                    ' left and right edge points at mid-height. Example: a map in feet with an
                    ' extent 3280.84 feet wide measures about 1000 metres.
                    If MapUnit <> MapLengthUnits.DecimalDegrees Then
                        'convert the Extent width to meters (the threshold unit) so we can compare it to the threshold
                        ExtentWidthMeasure = Conversion.ConvertMeasureUnits(Extent.Width, MapUnit, MapLengthUnits.metres)
                    Else
                        pointA = New PointShape
                        pointB = New PointShape
                        pointA.X = Extent.UpperLeftPoint.X
                        pointA.Y = Extent.LowerLeftPoint.Y + ((Extent.UpperLeftPoint.Y - Extent.LowerLeftPoint.Y) / 2)
                        pointB.X = Extent.LowerRightPoint.X
                        pointB.Y = Extent.LowerRightPoint.Y + ((Extent.UpperRightPoint.Y - Extent.LowerRightPoint.Y) / 2)
                        ExtentWidthMeasure = DecimalDegrees.GetDistanceFromDecimalDegrees(pointB, pointA, MapLengthUnits.metres)
                    End If
                    Dim convertedShapeLowerThreshold, convertedShapeUpperThreshold As Double
                    ' Length threshold units are converted to metres, which relies on the CType
                    ' cast to MapLengthUnits. Example: thresholds worth 500 and 2000 metres after
                    ' conversion place the 1000-metre extent above inside the range, so the shape
                    ' is drawn.
                    If mapShape.ThresholdUnit <> ThresholdUnits.DecimalDegrees And mapShape.ThresholdUnit <> ThresholdUnits.Scale Then
                        convertedShapeLowerThreshold = Conversion.ConvertMeasureUnits(mapShape.LowerThreshold, CType(mapShape.ThresholdUnit, MapLengthUnits), MapLengthUnits.metres)
                        convertedShapeUpperThreshold = Conversion.ConvertMeasureUnits(mapShape.UpperThreshold, CType(mapShape.ThresholdUnit, MapLengthUnits), MapLengthUnits.metres)
                    ElseIf mapShape.ThresholdUnit = ThresholdUnits.DecimalDegrees Then
                        'convert the Extent width to decimal degrees (the threshold unit) so we can compare it to the threshold
                        ExtentWidthMeasure = Extent.Width
                        ' For degree thresholds, the raw extent width in map units replaces the
                        ' metre measure, so both sides are in degrees only when the map unit is
                        ' decimal degrees.
                        convertedShapeLowerThreshold = mapShape.LowerThreshold 'Now both of them are in DecimalDegrees to compare
                        convertedShapeUpperThreshold = mapShape.UpperThreshold 'Now both of them are in DecimalDegrees to compare
                    ElseIf mapShape.ThresholdUnit = ThresholdUnits.Scale Then
                        ExtentWidthMeasure = Extent.Width
                        ' Scale thresholds are turned into the extent widths they correspond to at
                        ' 96 dots per inch on this canvas, then compared with the raw
                        ' Extent.Width.
                        convertedShapeLowerThreshold = MapGeometry.GetExtentWidthBasedOnScale(96, CanvasWidth, Extent, mapShape.LowerThreshold, MapUnit)
                        convertedShapeUpperThreshold = MapGeometry.GetExtentWidthBasedOnScale(96, CanvasWidth, Extent, mapShape.UpperThreshold, MapUnit)
                    End If

                    'set Do not render to FALSE so the default condition is to draw the shape, unless we find a
                    'reason to not draw it.
                    doNotRender = False

                    ' Both bounds are inclusive, so a width equal to either bound draws the shape.
                    ' Every measure here comes from the Extent argument, not from the fitted
                    ' mCurrentExtent.
                    If ExtentWidthMeasure >= convertedShapeLowerThreshold And ExtentWidthMeasure <= convertedShapeUpperThreshold Then
                    Else
                        doNotRender = True
                    End If

                    currentThreshold = Nothing

                    ' A shape with a threshold collection also needs a threshold that matches the
                    ' current view; without one it is hidden even when its own bounds allow it.
                    If mapShape.Thresholds.Count > 0 Then
                        currentThreshold = mapShape.GetCurrentThresholdBasedOnThresholdUnit(New StraightRectangle(Extent), MapUnit, CanvasWidth)
                        If currentThreshold Is Nothing Then
                            doNotRender = True
                        End If
                    End If
                    mapShape.IsDisplayed = Not doNotRender
                    ' Hashtable.Add throws on a key that is already present, so active in-view
                    ' shapes in one collection need distinct keys. A stored Nothing later tells
                    ' the label pass to use the shape's own text symbols and labeler.
                    LabelThreshold.Add(mapShape.Key, currentThreshold)
                    If doNotRender = False Then 'If the Width of the Shape is Not within the threshold settings Then doNot Render For This Shape.
                        symbolCollection = New SymbolCollection
                        ' With thresholds, the symbols from every symbol renderer of the matching
                        ' threshold are merged in renderer order; otherwise the shape's own
                        ' Symbols are used directly.
                        If mapShape.Thresholds.Count > 0 Then
                            symbolCollections = mapShape.GetSymbolsBasedOnRenderers(currentThreshold.SymbolRenderers, mapShape.DataTable)
                            For i = 0 To symbolCollections.Length - 1
                                For j = 0 To symbolCollections(i).Count - 1
                                    symbolCollection.Add(symbolCollections(i)(j))
                                Next
                            Next
                        Else
                            symbolCollection = mapShape.Symbols
                        End If

                        If TypeOf mapShape.BaseShape Is PointShape Then
                            pointMapShape = mapShape

                            For Each baseSimbol In symbolCollection
                                If TypeOf baseSimbol Is PointSymbol Then
                                    pointSymbol = baseSimbol
                                    canvasPoint = ToCanvasCoordinate(CType(mapShape.BaseShape, PointShape).X, CType(mapShape.BaseShape, PointShape).Y, CanvasWidth, CanvasHeight)
                                End If
                            Next

                        End If

                        ' DrawMapShape throws on a symbol that does not suit the shape, which ends
                        ' the drawing of this collection.
                        DrawMapShape(mapShape.BaseShape, symbolCollection, G)
                    End If
                End If
            End If
        Next

        ' Labels follow all shapes of this collection, so they sit above those shapes.
        DrawMapShapesLabels(MapShapesToLabel, LabelThreshold, G)

    End Sub

    ''' <summary>
    ''' Labels each queued shape that has ActiveLabel set and was displayed, with one labeler call
    ''' per shape. The threshold stored for the shape decides the text symbols and the labeler: its
    ''' label renderers and labeler when present, or the shape's TextSymbols with its own
    ''' DefaultLabeler or LabelerPlugin when not. LabeledAreas here is local, separate from the one
    ''' GetMap shares across layers.
    ''' </summary>
    Private Sub DrawMapShapesLabels(ByVal MapShapes As BaseMapShapeCollection, ByVal LabelThreshold As Hashtable, ByVal g As GraphicsX)
        Dim LabeledAreas() As SimplePolygonF

        Dim textSymbols1 As TextSymbolCollection
        For Each mapShape As BaseMapShape In MapShapes
            If mapShape.ActiveLabel And mapShape.IsDisplayed = True Then
                Dim symbolArray(0) As Array
                Dim textSymbolArray(0) As Array
                Dim currentThreshold As Threshold = Nothing
                textSymbols1 = New TextSymbolCollection
                If LabelThreshold(mapShape.Key) Is Nothing = False Then 'The threshold for labeling is different than the symbol threshold
                    currentThreshold = CType(LabelThreshold(mapShape.Key), Threshold)
                    Dim ts() As TextSymbol = mapShape.GetTextSymbolsBasedOnRenderers(currentThreshold.LabelRenderers, mapShape.DataTable)
                    Dim textSymbolArrayIndex As Int32
                    For textSymbolArrayIndex = 0 To ts.Length - 1
                        textSymbols1.Add(ts(textSymbolArrayIndex))
                    Next
                Else    'The threshold for labeling is the same as the symbol threshold
                    ' The shape's own TextSymbols collection is used, and each symbol's Text is
                    ' overwritten with the shape's Name, changing the shape's collection itself.
                    textSymbols1 = mapShape.TextSymbols
                    For textSymbolArrayIndex As Int32 = 0 To textSymbols1.Count - 1
                        textSymbols1(textSymbolArrayIndex).Text = mapShape.Name
                    Next
                End If

                'distinguish the types of points in the shape
                If TypeOf mapShape Is PointMapShape Then
                    ' A point shape gives one slot. A multipoint gives one slot per screen point,
                    ' each with its own cloned symbols, so every point is labelled separately. A
                    ' multipoint with no points keeps the single slot, left empty.
                    Dim canvasPointArray(0) As PointF

                    If TypeOf mapShape.BaseShape Is PointShape Then
                        symbolArray(0) = GetSymbolsArrayBasedOnSymbolCollection(mapShape.Symbols)
                        textSymbolArray(0) = GetTextSymbolsArrayBasedOnTextSymbolCollection(textSymbols1)
                        canvasPointArray(0) = CType(mapShape.BaseShape, PointShape).ToPointF(mCurrentExtent, mMapWidth, mMapHeight)
                    ElseIf TypeOf mapShape.BaseShape Is MultiPoint Then
                        Dim multiPointF As MultiPointF = CType(mapShape.BaseShape, MultiPoint).ToMultiPointF(mCurrentExtent, mMapWidth, mMapHeight)
                        If multiPointF.Points Is Nothing = False Then
                            ReDim symbolArray(multiPointF.Points.GetLength(0) - 1)
                            ReDim textSymbolArray(multiPointF.Points.GetLength(0) - 1)
                            ReDim canvasPointArray(multiPointF.Points.GetLength(0) - 1)
                            Dim i As Int32
                            For i = 0 To multiPointF.Points.GetLength(0) - 1
                                canvasPointArray(i) = multiPointF.Points(i)
                                symbolArray(i) = GetSymbolsArrayBasedOnSymbolCollection(mapShape.Symbols)
                                textSymbolArray(i) = GetTextSymbolsArrayBasedOnTextSymbolCollection(textSymbols1)
                            Next
                        End If
                    End If

                    If currentThreshold Is Nothing Then
                        If mapShape.LabelerPlugin Is Nothing Then
                            mapShape.DefaultLabeler.DrawLabels(g, textSymbolArray, symbolArray, canvasPointArray, LabeledAreas, mMapWidth, mMapHeight)
                        Else
                            mapShape.LabelerPlugin.DrawLabels(g, textSymbolArray, symbolArray, canvasPointArray, LabeledAreas, mMapWidth, mMapHeight)
                        End If
                    Else
                        If currentThreshold.LabelerPlugin Is Nothing Then
                            currentThreshold.DefaultLabeler.DrawLabels(g, textSymbolArray, symbolArray, canvasPointArray, LabeledAreas, mMapWidth, mMapHeight)
                        Else
                            currentThreshold.LabelerPlugin.DrawLabels(g, textSymbolArray, symbolArray, canvasPointArray, LabeledAreas, mMapWidth, mMapHeight)
                        End If
                    End If

                ElseIf TypeOf mapShape Is AreaMapShape Then

                    Dim canvasPolygonFArray(0) As PolygonF

                    symbolArray(0) = GetSymbolsArrayBasedOnSymbolCollection(mapShape.Symbols)
                    textSymbolArray(0) = GetTextSymbolsArrayBasedOnTextSymbolCollection(textSymbols1)

                    If TypeOf mapShape.BaseShape Is Polygon Then
                        canvasPolygonFArray(0) = CType(mapShape.BaseShape, Polygon).ToPolygonF(mCurrentExtent, mMapWidth, mMapHeight)
                    ElseIf TypeOf mapShape.BaseShape Is Ellipse Then
                        ' Ellipses are turned into a polygon through ToPolygonF with 4 as the last
                        ' argument, while the other area shapes convert directly.
                        canvasPolygonFArray(0) = CType(mapShape.BaseShape, Ellipse).ToPolygonF(mCurrentExtent, mMapWidth, mMapHeight, 4)
                    ElseIf TypeOf mapShape.BaseShape Is StraightRectangle Then
                        canvasPolygonFArray(0) = CType(mapShape.BaseShape, StraightRectangle).ToPolygonF(mCurrentExtent, mMapWidth, mMapHeight)
                    End If

                    If currentThreshold Is Nothing Then
                        If mapShape.LabelerPlugin Is Nothing Then
                            mapShape.DefaultLabeler.DrawLabels(g, textSymbolArray, symbolArray, canvasPolygonFArray, LabeledAreas, mMapWidth, mMapHeight)
                        Else
                            mapShape.LabelerPlugin.DrawLabels(g, textSymbolArray, symbolArray, canvasPolygonFArray, LabeledAreas, mMapWidth, mMapHeight)
                        End If
                    Else
                        If currentThreshold.LabelerPlugin Is Nothing Then
                            currentThreshold.DefaultLabeler.DrawLabels(g, textSymbolArray, symbolArray, canvasPolygonFArray, LabeledAreas, mMapWidth, mMapHeight)
                        Else
                            currentThreshold.LabelerPlugin.DrawLabels(g, textSymbolArray, symbolArray, canvasPolygonFArray, LabeledAreas, mMapWidth, mMapHeight)
                        End If
                    End If

                ElseIf TypeOf mapShape Is LineMapShape Then

                    ' A single line gives one slot. A multiline gives one slot per part, each
                    ' copied into its own one-part MultiLineF, so each part is labelled
                    ' separately.
                    Dim canvasLineFArray(0) As MultiLineF

                    symbolArray(0) = GetSymbolsArrayBasedOnSymbolCollection(mapShape.Symbols)
                    textSymbolArray(0) = GetTextSymbolsArrayBasedOnTextSymbolCollection(textSymbols1)

                    If TypeOf mapShape.BaseShape Is LineShape Then
                        canvasLineFArray(0) = CType(mapShape.BaseShape, LineShape).ToMultiLineF(mCurrentExtent, mMapWidth, mMapHeight)
                    ElseIf TypeOf mapShape.BaseShape Is MultiLine Then
                        Dim multiLineF As MultiLineF = CType(mapShape.BaseShape, MultiLine).ToMultiLineF(mCurrentExtent, mMapWidth, mMapHeight)
                        If multiLineF.Parts Is Nothing = False Then
                            ReDim symbolArray(multiLineF.Parts.GetLength(0) - 1)
                            ReDim textSymbolArray(multiLineF.Parts.GetLength(0) - 1)
                            ReDim canvasLineFArray(multiLineF.Parts.GetLength(0) - 1)
                            Dim j As Int32
                            For j = 0 To multiLineF.Parts.GetLength(0) - 1
                                Try
                                    ReDim Preserve canvasLineFArray(j).Parts(0)
                                    ReDim Preserve canvasLineFArray(j).Parts(0).Points(multiLineF.Parts(j).Points.GetLength(0) - 1)
                                    Dim i As Int32
                                    For i = 0 To multiLineF.Parts(j).Points.GetLength(0) - 1
                                        canvasLineFArray(j).Parts(0).Points(i) = multiLineF.Parts(j).Points(i)
                                    Next
                                    symbolArray(j) = GetSymbolsArrayBasedOnSymbolCollection(mapShape.Symbols)
                                    textSymbolArray(j) = GetTextSymbolsArrayBasedOnTextSymbolCollection(textSymbols1)
                                Catch ex As Exception
                                    ' The Try only rethrows, so a failure while copying a part
                                    ' propagates unchanged.
                                    Throw
                                End Try
                            Next
                        End If
                    End If

                    canvasLineFArray(0).Clip(mMapWidth, mMapHeight)

                    If currentThreshold Is Nothing Then
                        If mapShape.LabelerPlugin Is Nothing Then
                            mapShape.DefaultLabeler.DrawLabels(g, textSymbolArray, symbolArray, canvasLineFArray, LabeledAreas, mMapWidth, mMapHeight)
                        Else
                            mapShape.LabelerPlugin.DrawLabels(g, textSymbolArray, symbolArray, canvasLineFArray, LabeledAreas, mMapWidth, mMapHeight)
                        End If
                    Else
                        If currentThreshold.LabelerPlugin Is Nothing Then
                            currentThreshold.DefaultLabeler.DrawLabels(g, textSymbolArray, symbolArray, canvasLineFArray, LabeledAreas, mMapWidth, mMapHeight)
                        Else
                            currentThreshold.LabelerPlugin.DrawLabels(g, textSymbolArray, symbolArray, canvasLineFArray, LabeledAreas, mMapWidth, mMapHeight)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Calls Clone on each symbol into a new array, so labelers receive separate objects rather
    ''' than the shape's own. An empty collection gives an empty array.
    ''' </summary>
    Private Function GetSymbolsArrayBasedOnSymbolCollection(ByVal SymbolColl As SymbolCollection) As BaseSymbol()
        Dim bs_arr As New ArrayList
        For Each sym As BaseSymbol In SymbolColl
            bs_arr.Add(sym.Clone())
        Next
        Dim bs(bs_arr.Count - 1) As BaseSymbol
        bs_arr.CopyTo(bs)
        Return bs
    End Function
    ''' <summary>
    ''' Clones text symbols the same way; this matters because the collection may be the shape's own
    ''' TextSymbols, and every multipoint or multiline slot gets its own set.
    ''' </summary>
    Private Function GetTextSymbolsArrayBasedOnTextSymbolCollection(ByVal TexSymbolColl As TextSymbolCollection) As TextSymbol()
        Dim ts_arr As New ArrayList
        For Each sym As TextSymbol In TexSymbolColl
            ts_arr.Add(sym.Clone())
        Next
        Dim ts(ts_arr.Count - 1) As TextSymbol
        ts_arr.CopyTo(ts)
        Return ts
    End Function

    ''' <summary>
    ''' Draws the shape once per symbol in collection order, so later symbols paint over earlier
    ''' ones. The first symbol of the wrong kind throws after the earlier symbols have already
    ''' drawn. Shapes outside the three families draw nothing.
    ''' </summary>
    Private Sub DrawMapShape(ByVal BaseShape As BaseShape, ByVal Symbols As SymbolCollection, ByVal g As GraphicsX)
        Dim symbol As BaseSymbol
        For Each symbol In Symbols
            If TypeOf BaseShape Is BasePointShape Then
                If TypeOf symbol Is PointSymbol Then
                    DrawShapeBasePoint(CType(BaseShape, BasePointShape), CType(symbol, PointSymbol), g)
                Else
                    Throw New Exception("Point Shapes may only be drawn with point symbols, please review your renderers.")
                End If
            ElseIf TypeOf BaseShape Is BaseLineShape Then
                If TypeOf symbol Is LineSymbol Then
                    DrawShapeBaseLine(CType(BaseShape, BaseLineShape), CType(symbol, LineSymbol), g)
                Else
                    Throw New Exception("Line Shapes may only be drawn with line symbols, please review your renderers.")
                End If
            ElseIf TypeOf BaseShape Is BaseAreaShape Then
                If TypeOf symbol Is AreaSymbol Then
                    DrawShapeBaseArea(CType(BaseShape, BaseAreaShape), CType(symbol, AreaSymbol), g)
                Else
                    Throw New Exception("Area Shapes may only be drawn with area symbols, please review your renderers.")
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Public form of DrawMapShape that first drops null shapes and shapes whose envelope misses
    ''' mCurrentExtent, the unenlarged view of the last draw.
    ''' </summary>
    Public Sub DrawShape(ByVal BaseShape As BaseShape, ByVal Symbols As SymbolCollection, ByVal g As GraphicsX)
        If BaseShape Is Nothing = False AndAlso IsShapeWithinExtent(BaseShape.Envelope) Then
            Dim symbol As BaseSymbol
            For Each symbol In Symbols
                If TypeOf BaseShape Is BasePointShape Then
                    If TypeOf symbol Is PointSymbol Then
                        DrawShapeBasePoint(CType(BaseShape, BasePointShape), CType(symbol, PointSymbol), g)
                    Else
                        Throw New Exception("Point Shapes may only be drawn with point symbols, please review your renderers.")
                    End If
                ElseIf TypeOf BaseShape Is BaseLineShape Then
                    If TypeOf symbol Is LineSymbol Then
                        DrawShapeBaseLine(CType(BaseShape, BaseLineShape), CType(symbol, LineSymbol), g)
                    Else
                        Throw New Exception("Line Shapes may only be drawn with line symbols, please review your renderers.")
                    End If
                ElseIf TypeOf BaseShape Is BaseAreaShape Then
                    If TypeOf symbol Is AreaSymbol Then
                        DrawShapeBaseArea(CType(BaseShape, BaseAreaShape), CType(symbol, AreaSymbol), g)
                    Else
                        Throw New Exception("Area Shapes may only be drawn with area symbols, please review your renderers.")
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Single-symbol form: CType casts the symbol to the kind the shape needs, so a mismatched
    ''' symbol raises InvalidCastException rather than the message thrown by the collection form.
    ''' </summary>
    Public Sub DrawShape(ByVal BaseShape As BaseShape, ByVal BaseSymbol As BaseSymbol, ByVal g As GraphicsX)
        If BaseShape Is Nothing = False AndAlso IsShapeWithinExtent(BaseShape.Envelope) Then
            If TypeOf BaseShape Is BasePointShape Then
                DrawShapeBasePoint(CType(BaseShape, BasePointShape), CType(BaseSymbol, PointSymbol), g)
            ElseIf TypeOf BaseShape Is BaseLineShape Then
                DrawShapeBaseLine(CType(BaseShape, BaseLineShape), CType(BaseSymbol, LineSymbol), g)
            ElseIf TypeOf BaseShape Is BaseAreaShape Then
                DrawShapeBaseArea(CType(BaseShape, BaseAreaShape), CType(BaseSymbol, AreaSymbol), g)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Dispatches on the concrete area type; any other area shape draws nothing. The line and point
    ''' dispatchers below follow the same rule.
    ''' </summary>
    Private Sub DrawShapeBaseArea(ByVal BaseAreaShape As BaseAreaShape, ByVal AreaSymbol As AreaSymbol, ByVal g As GraphicsX)

        If TypeOf BaseAreaShape Is Polygon Then
            DrawPolygon(CType(BaseAreaShape, Polygon), AreaSymbol, g)
        ElseIf TypeOf BaseAreaShape Is Ellipse Then
            DrawEllipse(CType(BaseAreaShape, Ellipse), AreaSymbol, g)
        ElseIf TypeOf BaseAreaShape Is StraightRectangle Then
            DrawStraightRectangle(CType(BaseAreaShape, StraightRectangle), AreaSymbol, g)
        End If
    End Sub

    Private Sub DrawShapeBaseLine(ByVal BaseLineShape As BaseLineShape, ByVal LineSymbol As LineSymbol, ByVal g As GraphicsX)
        If TypeOf BaseLineShape Is LineShape Then
            DrawLineShape(CType(BaseLineShape, LineShape), LineSymbol, g)
        ElseIf TypeOf BaseLineShape Is MultiLine Then
            DrawMultiLine(CType(BaseLineShape, MultiLine), LineSymbol, g)
        End If
    End Sub

    Private Sub DrawShapeBasePoint(ByVal BasePointShape As BasePointShape, ByVal PointSymbol As PointSymbol, ByVal g As GraphicsX)
        If TypeOf BasePointShape Is PointShape Then
            DrawPointShape(CType(BasePointShape, PointShape), PointSymbol, g)
        ElseIf TypeOf BasePointShape Is MultiPoint Then
            DrawMultiPoint(CType(BasePointShape, MultiPoint), PointSymbol, g)
        End If
    End Sub

    ''' <summary>
    ''' Draws only when the world point lies inside mCurrentExtent with borders included and Y
    ''' growing upwards. With a mask, the symbol's Text is set and the mask polygon is drawn first,
    ''' so the text lands on it. A symbol with a HaloPen always throws. Otherwise the string is
    ''' drawn at the canvas point shifted by the symbol's pixel offsets.
    ''' </summary>
    Public Sub DrawText(ByVal Text As String, ByVal TextSymbol As TextSymbol, ByVal X As Double, ByVal Y As Double, ByVal g As GraphicsX)
        Try
            Dim canvasPoint As PointF
            If X >= mCurrentExtent.UpperLeftPoint.X And X <= mCurrentExtent.LowerRightPoint.X And Y <= mCurrentExtent.UpperLeftPoint.Y And Y >= mCurrentExtent.LowerRightPoint.Y Then
                canvasPoint = MapGeometry.ToCanvasCoordinates(mCurrentExtent, mMapWidth, mMapHeight, X, Y)
                If TextSymbol.HasMask Then
                    TextSymbol.Text = Text
                    Dim ts(0) As TextSymbol
                    ts(0) = TextSymbol
                    Dim mask As SimplePolygonF = BuildMask(ts, canvasPoint, g)

                    Dim pointsj As New ArrayList
                    pointsj.Add(mask.PointFs)
                    TextSymbol.Mask.Draw(g, pointsj)
                End If
                If TextSymbol.HaloPen Is Nothing = False Then
                    Throw New Exception("DrawText does not support HaloPens on PocketPC")
                Else
                    g.DrawString(Text, TextSymbol.Font, TextSymbol.Brush, canvasPoint.X + TextSymbol.XOffset, canvasPoint.Y + TextSymbol.YOffset)
                End If
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Same as the overload above, taking the world point as a PointR.
    ''' </summary>
    Public Sub DrawText(ByVal Text As String, ByVal TextSymbol As TextSymbol, ByVal PointR As PointR, ByVal g As GraphicsX)
        Try
            Dim canvasPoint As PointF
            If PointR.X >= mCurrentExtent.UpperLeftPoint.X And PointR.X <= mCurrentExtent.LowerRightPoint.X And PointR.Y <= mCurrentExtent.UpperLeftPoint.Y And PointR.Y >= mCurrentExtent.LowerRightPoint.Y Then
                canvasPoint = MapGeometry.ToCanvasCoordinates(mCurrentExtent, mMapWidth, mMapHeight, PointR.X, PointR.Y)
                If TextSymbol.HasMask Then
                    TextSymbol.Text = Text
                    Dim ts(0) As TextSymbol
                    ts(0) = TextSymbol
                    Dim mask As SimplePolygonF = BuildMask(ts, canvasPoint, g)

                    Dim pointsj As New ArrayList
                    pointsj.Add(mask.PointFs)
                    TextSymbol.Mask.Draw(g, pointsj)
                End If

                If TextSymbol.HaloPen Is Nothing = False Then
                    Throw New Exception("TextSymbol.HaloPen is not supported on PocketPC")
                Else
                    g.DrawString(Text, TextSymbol.Font, TextSymbol.Brush, canvasPoint.X + TextSymbol.XOffset, canvasPoint.Y + TextSymbol.YOffset)
                End If
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds a rectangular mask from text symbols at a canvas point. Each symbol moves X further
    ''' left by half its own measured width, so the shifts add up: widths 40 and 20 move it by 20
    ''' and then 10, 30 in all. The mask comes from the last symbol with non-blank text, placed half
    ''' a pixel lower, moved by its offsets and padded by its MaskMargin.
    ''' </summary>
    Private Function BuildMask(ByVal TextSymbols() As TextSymbol, ByVal RecordPointF As PointF, ByVal G As GraphicsX) As SimplePolygonF
        Dim maskVertices(3) As PointF
        Dim mask As SimplePolygonF = Nothing
        Dim strSize As System.Drawing.SizeF
        Dim i As Int32
        For i = 0 To TextSymbols.Length - 1
            strSize = Misc.Graphics_MeasureString(G, TextSymbols(i).Text, TextSymbols(i).Font)
            RecordPointF.X = RecordPointF.X - (strSize.Width / 2)
            If TextSymbols(i).Text Is Nothing = False AndAlso TextSymbols(i).Text.Trim <> "" Then
                Dim newPoint As New PointF(RecordPointF.X + TextSymbols(i).XOffset, CSng(RecordPointF.Y + 0.5) + TextSymbols(i).YOffset)
                maskVertices = MapGeometry.GetStraightMask(newPoint, strSize, TextSymbols(i).MaskMargin)
            End If
        Next i
        mask.PointFs = maskVertices
        Return mask
    End Function


    ''' <summary>
    ''' Removing an image layer recomputes the stored union while AutoFullExtent is True; the
    ''' current view stays as it was.
    ''' </summary>
    Private Sub mImageLayers_RemoveLayer(ByVal ImageLayer As ImageLayer) Handles mImageLayers.RemoveImageLayer
        If mAutoFullExtent = True Then
            mAllLayersExtent = SetFullExtent()
        End If
    End Sub

    ''' <summary>
    ''' While AutoFullExtent is True, adding an image layer recomputes the union and refits the full
    ''' extent, then raises NewLayer. InitializeExtents moves the current view only when this is now
    ''' the only layer of either kind.
    ''' </summary>
    Private Sub mImageLayers_NewLayer(ByVal ImageLayer As ImageLayer) Handles mImageLayers.NewImageLayer
        If mAutoFullExtent = True Then
            mAllLayersExtent = GetAllLayersFullExtent()
            InitializeExtents()
            RaiseEvent NewLayer(ImageLayer)
        End If
    End Sub

    Private Sub mLayers_RemoveLayer(ByVal Layer As Layer) Handles mLayers.RemoveLayer
        If mAutoFullExtent = True Then
            mAllLayersExtent = SetFullExtent()
        End If
    End Sub

    ''' <summary>
    ''' New vector layers take the unit of the last draw, the zero value of MapLengthUnits before
    ''' any draw. Only the first vector layer can reset the view, and then only when no image layer
    ''' exists. NewLayer is raised only while AutoFullExtent is True.
    ''' </summary>
    Private Sub mLayers_NewLayer(ByVal Layer As Layer) Handles mLayers.NewLayer
        Layer.Unit = mMapUnit
        If mAutoFullExtent = True Then
            mAllLayersExtent = SetFullExtent()
            If mLayers.Count = 1 Then
                InitializeExtents()
            End If
            RaiseEvent NewLayer(Layer)
        End If
    End Sub

    ''' <summary>
    ''' Both vector-layer handlers and the image removal handler go through this single computation.
    ''' </summary>
    Private Function SetFullExtent() As RectangleR
        Return GetAllLayersFullExtent()
    End Function

    ''' <summary>
    ''' Takes the union of all vector and image layer extents, with Y growing upwards, then adds a
    ''' 4% margin to each side. A side that coincides with an image layer's edge gets no margin, so
    ''' that image stays flush with the full extent. Example: vector layers from X 10 to 110 alone
    ''' give 6 to 114; adding an image layer from 0 to 50 gives a left of 0 without margin and a
    ''' right of 114.4, the width now being 110. With no image layers every side gets the
    ''' margin. As a side effect this also stores mFullExtent,
    ''' adjusted to the current canvas size.
    ''' </summary>
    Private Function GetAllLayersFullExtent() As RectangleR
        Dim currentTop, currentLeft, currentRight, currentBottom, imagelayerLeft, imagelayerTop, imagelayerRight, imagelayerBottom As Double
        Dim allLayersExtent As RectangleR = Nothing

        If mLayers.Count > 0 Then
            currentTop = mLayers(0).Extent.UpperLeftPoint.Y  'the first layer's upper left
            currentLeft = mLayers(0).Extent.UpperLeftPoint.X  'the first layer's upper left
            currentRight = mLayers(0).Extent.LowerRightPoint.X 'the first layer's lower right
            currentBottom = mLayers(0).Extent.LowerRightPoint.Y 'the first layer's lower right

            For Each layer As Layer In mLayers
                'assign the smallest left value
                If currentLeft > layer.Extent.UpperLeftPoint.X Then currentLeft = layer.Extent.UpperLeftPoint.X
                'assign the largest top value
                If currentTop < layer.Extent.UpperLeftPoint.Y Then currentTop = layer.Extent.UpperLeftPoint.Y
                'assign the largest right value
                If currentRight < layer.Extent.LowerRightPoint.X Then currentRight = layer.Extent.LowerRightPoint.X
                'assign the smallest bottom value
                If currentBottom > layer.Extent.LowerRightPoint.Y Then currentBottom = layer.Extent.LowerRightPoint.Y
            Next
        End If

        If mImageLayers.Count > 0 Then

            imagelayerTop = mImageLayers(0).Extent.UpperLeftPoint.Y  'the first layer's upper left
            imagelayerLeft = mImageLayers(0).Extent.UpperLeftPoint.X  'the first layer's upper left
            imagelayerRight = mImageLayers(0).Extent.LowerRightPoint.X 'the first layer's lower right
            imagelayerBottom = mImageLayers(0).Extent.LowerRightPoint.Y 'the first layer's lower right


            ' With no vector layers, the first image layer seeds the union.
            If mLayers.Count = 0 Then
                currentTop = imagelayerTop
                currentLeft = imagelayerLeft
                currentRight = imagelayerRight
                currentBottom = imagelayerBottom
            End If

            For Each imageLayer As ImageLayer In mImageLayers
                'assign the smallest left value
                If currentLeft > imageLayer.Extent.UpperLeftPoint.X Then
                    currentLeft = imageLayer.Extent.UpperLeftPoint.X
                    imagelayerLeft = currentLeft
                End If
                'assign the largest top value
                If currentTop < imageLayer.Extent.UpperLeftPoint.Y Then
                    currentTop = imageLayer.Extent.UpperLeftPoint.Y
                    imagelayerTop = currentTop
                End If
                'assign the largest right value
                If currentRight < imageLayer.Extent.LowerRightPoint.X Then
                    currentRight = imageLayer.Extent.LowerRightPoint.X
                    imagelayerRight = currentRight
                End If
                'assign the smallest bottom value
                If currentBottom > imageLayer.Extent.LowerRightPoint.Y Then
                    currentBottom = imageLayer.Extent.LowerRightPoint.Y
                    imagelayerBottom = currentBottom
                End If
            Next
        End If

        'add 4% buffer around the edges of the full extent
        Dim widthOfLayer As Double = currentRight - currentLeft
        ' Top minus bottom, because Y grows upwards.
        Dim heightOfLayer As Double = currentTop - currentBottom

        If mImageLayers.Count = 0 OrElse currentLeft <> imagelayerLeft Then
            ' 0.04F is a Single widened to Double, about 0.0399999991, so the margin is a hair
            ' under 4%: a width of 100 gives 3.99999991.
            currentLeft -= widthOfLayer * 0.04F
        End If

        If mImageLayers.Count = 0 OrElse currentRight <> imagelayerRight Then
            currentRight += widthOfLayer * 0.04F
        End If

        If mImageLayers.Count = 0 OrElse currentTop <> imagelayerTop Then
            currentTop += heightOfLayer * 0.04F
        End If

        If mImageLayers.Count = 0 OrElse currentBottom <> imagelayerBottom Then
            currentBottom -= heightOfLayer * 0.04F
        End If

        allLayersExtent.UpperLeftPoint = New PointR(currentLeft, currentTop)
        allLayersExtent.LowerRightPoint = New PointR(currentRight, currentBottom)

        ' Uses mMapWidth and mMapHeight from the last draw, which are still 0 if nothing has been
        ' drawn yet.
        mFullExtent = MapGeometry.GetExtentBasedOnCanvasSize(allLayersExtent, mMapWidth, mMapHeight)
        Return allLayersExtent
    End Function

    ''' <summary>
    ''' Refits mFullExtent, and moves the current view to the full extent only when exactly one
    ''' layer exists in total, so layers added later do not move the view.
    ''' </summary>
    Private Sub InitializeExtents()
        mFullExtent = MapGeometry.GetExtentBasedOnCanvasSize(mAllLayersExtent, mMapWidth, mMapHeight)
        If (mLayers.Count = 1 And mImageLayers.Count = 0) Or (mLayers.Count = 0 And mImageLayers.Count = 1) Then
            mCurrentExtent = MapGeometry.GetExtentBasedOnCanvasSize(mAllLayersExtent, mMapWidth, mMapHeight)
        End If
    End Sub

    ''' <summary>
    ''' Converts both corners with the last draw's extent and canvas size; width and height are the
    ''' differences of the converted corners, taken from upper-left to lower-right.
    ''' </summary>
    Private Function RectangleToCanvasCoordinates(ByVal StraightRectangle As StraightRectangle) As System.Drawing.RectangleF
        Dim returnRectangle As New System.Drawing.RectangleF()
        Dim canvasLeftTopPoint As PointF = MapGeometry.ToCanvasCoordinates(mCurrentExtent, mMapWidth, mMapHeight, StraightRectangle.UpperLeftPoint.X, StraightRectangle.UpperLeftPoint.Y)
        Dim canvasRightBottomPoint As PointF = MapGeometry.ToCanvasCoordinates(mCurrentExtent, mMapWidth, mMapHeight, StraightRectangle.LowerRightPoint.X, StraightRectangle.LowerRightPoint.Y)
        returnRectangle.X = canvasLeftTopPoint.X
        returnRectangle.Y = canvasLeftTopPoint.Y
        returnRectangle.Width = canvasRightBottomPoint.X - canvasLeftTopPoint.X
        returnRectangle.Height = canvasRightBottomPoint.Y - canvasLeftTopPoint.Y
        Return returnRectangle
    End Function

    ''' <summary>
    ''' Converts each vertex with the last draw's state, refilling one PointR for every vertex. An
    ''' empty Points collection yields an empty array.
    ''' </summary>
    Private Function PointsToCanvasCoordinates(ByVal Points As Points) As PointF()
        Dim returnPointFArray(Points.Count - 1) As PointF
        Dim pointR As New PointR
        Dim i As Int32

        For i = 0 To Points.Count - 1
            pointR.X = Points(i).X
            pointR.Y = Points(i).Y
            returnPointFArray(i) = MapGeometry.ToCanvasCoordinates(mCurrentExtent, mMapWidth, mMapHeight, pointR)
        Next i

        Return returnPointFArray
    End Function

    ''' <summary>
    ''' Runs the same nine-case overlap test as DrawLabels, but against the unenlarged
    ''' mCurrentExtent, so shapes just outside the canvas are rejected. Or evaluates every case,
    ''' with no short-circuit.
    ''' </summary>
    Private Function IsShapeWithinExtent(ByVal ShapeExtent As StraightRectangle) As Boolean

        Dim left As Double
        Dim top As Double
        Dim right As Double
        Dim bottom As Double

        Dim shapeLeft As Double
        Dim shapeTop As Double
        Dim shapeRight As Double
        Dim shapeBottom As Double

        shapeLeft = ShapeExtent.UpperLeftPoint.X
        shapeTop = ShapeExtent.UpperLeftPoint.Y
        shapeRight = ShapeExtent.LowerRightPoint.X
        shapeBottom = ShapeExtent.LowerRightPoint.Y
        left = mCurrentExtent.UpperLeftPoint.X
        top = mCurrentExtent.UpperLeftPoint.Y
        right = mCurrentExtent.LowerRightPoint.X
        bottom = mCurrentExtent.LowerRightPoint.Y

        If (shapeRight >= left And shapeRight <= right And (shapeBottom <= top And shapeBottom >= bottom)) _
        Or (shapeLeft >= left And shapeLeft <= right And (shapeBottom <= top And shapeBottom >= bottom)) _
        Or (shapeLeft >= left And shapeLeft <= right And (shapeTop <= top And shapeTop >= bottom)) _
        Or (shapeRight >= left And shapeRight <= right And (shapeTop <= top And shapeTop >= bottom)) _
        Or (shapeLeft >= left And shapeLeft <= right And (bottom <= shapeTop And bottom >= shapeBottom)) _
        Or (shapeRight >= left And shapeRight <= right And (top <= shapeTop And top >= shapeBottom)) _
        Or (shapeBottom <= top And shapeBottom >= bottom And (left >= shapeLeft And left <= shapeRight)) _
        Or (shapeTop <= top And shapeTop >= bottom And (right >= shapeLeft And right <= shapeRight)) _
        Or (left >= shapeLeft And left <= shapeRight And (bottom <= shapeTop And bottom >= shapeBottom)) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Converts every part to canvas points and passes the whole list to the symbol in a single
    ''' call, so the parts of one polygon are drawn together. A polygon with no parts draws nothing.
    ''' </summary>
    Private Sub DrawPolygon(ByVal Polygon As Polygon, ByVal AreaSymbol As AreaSymbol, ByVal g As GraphicsX)
        Dim canvasPointFs() As PointF
        Dim partIndex As Int32
        Dim multiPart As MultiPoint
        Dim partList As ArrayList
        Try
            If Not Polygon Is Nothing Then
                If Polygon.Parts.Count > 0 Then
                    partList = New ArrayList(Polygon.Parts.Count - 1)
                    For Each multiPart In Polygon.Parts
                        ReDim canvasPointFs(multiPart.Points.Count - 1)
                        canvasPointFs = PointsToCanvasCoordinates(multiPart.Points)
                        partList.Add(canvasPointFs)
                        partIndex += 1
                    Next

                    AreaSymbol.Draw(g, partList)
                End If
            End If
        Catch
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Straight rectangles, and ellipses below, reach the symbol as their canvas bounding rectangle
    ''' plus an AreaType that tells it which outline to draw.
    ''' </summary>
    Private Sub DrawStraightRectangle(ByVal StraightRectangle As StraightRectangle, ByVal AreaSymbol As AreaSymbol, ByVal g As GraphicsX)
        Try
            If Not StraightRectangle Is Nothing Then
                AreaSymbol.Draw(g, RectangleToCanvasCoordinates(StraightRectangle), AreaType.StraightRectangle)
            End If
        Catch
            Throw
        End Try
    End Sub

    Private Sub DrawEllipse(ByVal Ellipse As Ellipse, ByVal AreaSymbol As AreaSymbol, ByVal g As GraphicsX)
        Try
            If Not Ellipse Is Nothing Then
                AreaSymbol.Draw(g, RectangleToCanvasCoordinates(Ellipse.Envelope), AreaType.Ellipse)
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Line shapes with no points are skipped.
    ''' </summary>
    Private Sub DrawLineShape(ByVal LineShape As LineShape, ByVal LineSymbol As LineSymbol, ByVal g As GraphicsX)
        Try
            If Not LineShape Is Nothing AndAlso LineShape.Points.Count > 0 Then
                LineSymbol.Draw(g, PointsToCanvasCoordinates(LineShape.Points))
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Each line of a multiline is drawn by a separate call, so the symbol never joins one part to
    ''' the next.
    ''' </summary>
    Private Sub DrawMultiLine(ByVal MultiLine As MultiLine, ByVal LineSymbol As LineSymbol, ByVal g As GraphicsX)
        Try
            If Not MultiLine Is Nothing Then
                Dim lineShape As LineShape
                For Each lineShape In MultiLine.Lines
                    LineSymbol.Draw(g, PointsToCanvasCoordinates(lineShape.Points))
                Next
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Points outside mCurrentExtent are skipped one by one, with border points counted as inside;
    ''' DrawPointShape has no such check.
    ''' </summary>
    Private Sub DrawMultiPoint(ByVal MultiPoint As MultiPoint, ByVal PointSymbol As PointSymbol, ByVal g As GraphicsX)
        Try
            If Not MultiPoint Is Nothing Then
                Dim pointShape As PointShape
                For Each pointShape In MultiPoint.Points
                    If pointShape.X >= mCurrentExtent.UpperLeftPoint.X And pointShape.X <= mCurrentExtent.LowerRightPoint.X And pointShape.Y <= mCurrentExtent.UpperLeftPoint.Y And pointShape.Y >= mCurrentExtent.LowerRightPoint.Y Then
                        PointSymbol.Draw(g, MapGeometry.ToCanvasCoordinates(mCurrentExtent, mMapWidth, mMapHeight, pointShape.X, pointShape.Y))
                    End If
                Next
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other helpers, a failure here is caught and only written to debug output, so one
    ''' bad point does not stop the rest of the drawing.
    ''' </summary>
    Private Sub DrawPointShape(ByVal PointShape As PointShape, ByVal PointSymbol As PointSymbol, ByVal g As GraphicsX)
        Try
            If Not PointShape Is Nothing Then
                Dim canvasPoint As PointF = MapGeometry.ToCanvasCoordinates(mCurrentExtent, mMapWidth, mMapHeight, PointShape.X, PointShape.Y)
                PointSymbol.Draw(g, canvasPoint)
            End If
        Catch
            Debug.WriteLine("Draw point failed")
        End Try
    End Sub

    ''' <summary>
    ''' These conversions use mCurrentExtent with the caller's canvas size and no rotation. They
    ''' match the screen only when that size equals the one used by the last draw.
    ''' </summary>
    Public Function ToWorldCoordinate(ByVal X As Int32, ByVal Y As Int32, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As PointR
        Return MapGeometry.ToWorldCoordinates(mCurrentExtent, CanvasWidth, CanvasHeight, X, Y, 0)
    End Function

    Public Function ToWorldCoordinate(ByVal ControlPointF As PointF, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As PointR
        Return MapGeometry.ToWorldCoordinates(mCurrentExtent, CanvasWidth, CanvasHeight, ControlPointF, 0)
    End Function

    Public Function DistanceToWorldCoordinate(ByVal ControlPointF1 As PointF, ByVal ControlPointF2 As PointF, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As Double
        Return MapGeometry.GetDistanceWorldCoordinates(mCurrentExtent, CanvasWidth, CanvasHeight, ControlPointF1, ControlPointF2, 0)
    End Function

    Public Function ToCanvasCoordinate(ByVal X As Double, ByVal Y As Double, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As PointF
        Return MapGeometry.ToCanvasCoordinates(mCurrentExtent, CanvasWidth, CanvasHeight, X, Y)
    End Function

    Public Function ToCanvasCoordinate(ByVal MapPointR As PointR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As PointF
        Return MapGeometry.ToCanvasCoordinates(mCurrentExtent, CanvasWidth, CanvasHeight, MapPointR)
    End Function

    Public Function DistanceToCanvasCoordinate(ByVal MapPointR1 As PointR, ByVal MapPointR2 As PointR, ByVal CanvasWidth As Int32, ByVal CanvasHeight As Int32) As Single
        Return MapGeometry.GetDistanceCanvasCoordinates(mCurrentExtent, CanvasWidth, CanvasHeight, MapPointR1, MapPointR2)
    End Function

    Public Sub New()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Cleans up only once, guarded by mDisposed. The scale bar, image layers, vector layers from
    ''' last to first, engine map shapes and canvas brush are disposed. A failure is wrapped and
    ''' thrown before mDisposed is set, so a later call starts over.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal Disposing As Boolean)

        If Not mDisposed Then
            If Disposing Then
                Try
                    If Not mScalebar Is Nothing Then
                        mScalebar.Dispose()
                    End If

                    For i As Int32 = 0 To ImageLayers.Count - 1
                        ImageLayers(i).Dispose()
                    Next i
                    For i As Int32 = Layers.Count - 1 To 0 Step -1
                        Layers(i).Dispose()
                    Next i
                    For z As Int32 = 0 To MapShapes.Count - 1
                        MapShapes(z).Dispose()
                    Next z

                    If Not mCanvasBrush Is Nothing Then mCanvasBrush.Dispose()
                Catch ex As Exception
                    Throw New Exception("MapEngine.Dispose failed.", ex)
                End Try
            End If
        End If
        mDisposed = True
    End Sub

    ''' <summary>
    ''' Forwards the record event of the layer now in mLayer; through the ByRef CancelDrawing, a
    ''' handler of the engine's event can tell that layer to stop.
    ''' </summary>
    Private Sub mLayer_AfterRecordDrawing(ByVal recordIndex As Integer, ByVal renderIndex As Integer, ByRef CancelDrawing As Boolean) Handles mLayer.AfterRecordDrawing
        RaiseEvent AfterRecordDrawing(recordIndex, renderIndex, CancelDrawing)

    End Sub

End Class
