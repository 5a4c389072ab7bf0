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

End Class
