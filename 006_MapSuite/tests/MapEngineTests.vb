''' <summary>
''' Thresholds in the map engine's draw.
''' </summary>
Public Class MapEngineTests

    Public Sub New()
        TestSupport.Register()
    End Sub

    ''' <summary>
    ''' Draws the engine on a 200 x 200 canvas showing a view Width metres wide centred on the
    ''' origin, as the Map does (layers, then map shapes), and returns the colour at the centre.
    ''' </summary>
    Private Shared Function CentreAfterDraw(ByVal Engine As MapEngine, ByVal Width As Double) As Integer
        Using G As New GraphicsX(200, 200)
            Dim Extent As New RectangleR(-Width / 2, Width / 2, Width / 2, -Width / 2)
            Engine.GetMap(G, Extent, 200, 200, MapLengthUnits.metres)
            Engine.GetMapShapes(G, Extent, 200, 200, MapLengthUnits.metres)
            Return G.ToBitmapX().ToBitmap().GetPixel(100, 100).ToArgb()
        End Using
    End Function

    <Fact>
    Public Sub ThresholdInMilesShowsLayerOnlyWithinItsRange()
        Dim Hydrants As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Point, {New Double() {0, 0}}, {"FH1"}))
        Dim Renderers As New SymbolRendererBaseCollection()
        Renderers.Add(New SymbolRenderer(New PointSymbol(PointStyleEnum.Square, New SolidBrushX(Color.Blue), 20)))
        ' Shown while the view is at most one mile (1609 m) wide.
        Hydrants.Thresholds.Add(New Threshold(1, 0, Renderers))
        Hydrants.ThresholdUnit = ThresholdUnits.miles
        Dim Engine As New MapEngine()
        Engine.Layers.Add(Hydrants)
        Assert.Equal(Color.Blue.ToArgb(), CentreAfterDraw(Engine, 1500))
        Assert.NotEqual(Color.Blue.ToArgb(), CentreAfterDraw(Engine, 1700))
    End Sub

    ''' <summary>
    ''' Layers are keyed by shape file name, and every test file is named layer.shp, so adding a
    ''' second one is refused and leaves the engine with the first only.
    ''' </summary>
    <Fact>
    Public Sub LayersStayInStepWhenAnAddIsRefusedOrAKeyIsUnknown()
        Dim Engine As New MapEngine()
        Engine.Layers.Add(New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Point, {New Double() {0, 0}}, {"FH1"})))
        Dim Second As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Point, {New Double() {5, 5}}, {"FH2"}))
        Assert.ThrowsAny(Of ArgumentException)(Sub() Engine.Layers.Add(Second))
        Assert.Equal(1, Engine.Layers.Count)
        Engine.Layers.Remove("roads")
        Engine.Layers.Remove("layer")
        Assert.Equal(0, Engine.Layers.Count)
    End Sub

    ''' <summary>
    ''' Inserting before a layer that is not on the map inserts nothing, so the map keeps the view
    ''' it shows instead of zooming out to its only layer.
    ''' </summary>
    <Fact>
    Public Sub InsertBeforeALayerNotOnTheMapKeepsTheView()
        Dim Map As PocketPCEdition.Map = TestSupport.NewMap()
        Map.Size = New Size(200, 200)
        Map.MapUnit = MapLengthUnits.metres
        Map.Layers.Add(New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Point, {New Double() {0, 0}, New Double() {10, 10}}, {"FH1", "FH2"})))
        Map.CurrentExtent = New RectangleR(-100, 100, 100, -100)
        Dim Shown As RectangleR = Map.CurrentExtent
        Dim Streets As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Point, {New Double() {5, 5}}, {"FH3"}))
        Map.Layers.InsertBefore(Streets, New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Point, {New Double() {6, 6}}, {"FH4"})))
        Assert.Equal(1, Map.Layers.Count)
        Assert.Equal(Shown.UpperLeftPoint.X, Map.CurrentExtent.UpperLeftPoint.X)
        Assert.Equal(Shown.LowerRightPoint.Y, Map.CurrentExtent.LowerRightPoint.Y)
    End Sub

End Class
