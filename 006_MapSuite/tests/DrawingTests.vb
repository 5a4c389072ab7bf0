''' <summary>
''' Maps drawn through the GalriLix drawing layer: a layer's features and the scale bar
''' land as pixels in their places and colours, and the Map control shows its drawing.
''' </summary>
Public Class DrawingTests

    Public Sub New()
        TestSupport.Register()
    End Sub

    ''' <summary>
    ''' A polygon (red, black outline), a line (blue, 3 px) and a point (green square) for a
    ''' 200 x 400 view at one metre a pixel: world (x, y) is pixel (x, 400 - y).
    ''' </summary>
    Private Shared Function Layers() As Layer()
        Return {NewLayer(ShapeTypeEnum.Polygon, {40, 300, 100, 300, 100, 240, 40, 240, 40, 300}, New AreaSymbol(New PenX(Color.Black, 1), New SolidBrushX(Color.Red))),
                NewLayer(ShapeTypeEnum.PolyLine, {20, 200, 180, 200}, New LineSymbol(New PenX(Color.Blue, 3))),
                NewLayer(ShapeTypeEnum.Point, {150, 120}, New PointSymbol(PointStyleEnum.Square, New SolidBrushX(Color.Lime), 10))}
    End Function

    Private Shared Function NewLayer(ByVal Type As ShapeTypeEnum, ByVal Shape() As Double, ByVal Symbol As BaseSymbol, Optional ByVal Parts() As Integer = Nothing) As Layer
        Dim Style As New Threshold()
        Style.SymbolRenderers.Add(New SymbolRenderer(Symbol))
        Dim Layer As New Layer(ShapeFileWriter.Write(Type, {Shape}, {"A"}, Parts:=Parts))
        Layer.Thresholds.Add(Style)
        Return Layer
    End Function

    Private Shared Sub AssertFeatures(ByVal Image As Bitmap)
        Assert.Equal(Color.Red.ToArgb(), Image.GetPixel(70, 130).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), Image.GetPixel(40, 130).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), Image.GetPixel(100, 200).ToArgb())
        Assert.Equal(Color.Lime.ToArgb(), Image.GetPixel(150, 280).ToArgb())
        Assert.NotEqual(Color.Red.ToArgb(), Image.GetPixel(120, 130).ToArgb())
        Assert.NotEqual(Color.Blue.ToArgb(), Image.GetPixel(100, 210).ToArgb())
    End Sub

    <Fact>
    Public Sub EngineDrawsPolygonLineAndPointInPlace()
        Dim Engine As New MapEngine()
        For Each Layer As Layer In Layers()
            Engine.Layers.Add(Layer.ShapeType.ToString(), Layer)
        Next
        Using G As New GraphicsX(200, 400)
            Engine.GetMap(G, New RectangleR(0, 400, 200, 0), 200, 400, MapLengthUnits.metres)
            AssertFeatures(G.ToBitmapX().ToBitmap())
        End Using
    End Sub

    <Fact>
    Public Sub EngineTurnsPolygonsWithLinesAndPoints()
        Dim Engine As New MapEngine()
        For Each Layer As Layer In Layers()
            Engine.Layers.Add(Layer.ShapeType.ToString(), Layer)
        Next
        ' A quarter turn about the centre (100, 200) takes pixel (x, y) to (300 - y, x + 100).
        Using G As New GraphicsX(200, 400)
            Engine.GetMap(G, New RectangleR(0, 400, 200, 0), 200, 400, MapLengthUnits.metres, 0, 0, 0, 90)
            Dim Image As Bitmap = G.ToBitmapX().ToBitmap()
            Assert.Equal(Color.Red.ToArgb(), Image.GetPixel(170, 170).ToArgb())
            Assert.NotEqual(Color.Red.ToArgb(), Image.GetPixel(70, 130).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), Image.GetPixel(100, 160).ToArgb())
            Assert.NotEqual(Color.Blue.ToArgb(), Image.GetPixel(60, 200).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), Image.GetPixel(20, 250).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub EngineDrawsLastPartOfPolygonWhenAnEarlierPartIsOutOfView()
        ' The first part lies east of the view, the last one is the square of Layers().
        Dim Engine As New MapEngine()
        Engine.Layers.Add("Parts", NewLayer(ShapeTypeEnum.Polygon, {300, 300, 360, 300, 360, 240, 300, 240, 300, 300, 40, 300, 100, 300, 100, 240, 40, 240, 40, 300},
                                            New AreaSymbol(New PenX(Color.Black, 1), New SolidBrushX(Color.Red)), {0, 5}))
        Using G As New GraphicsX(200, 400)
            Engine.GetMap(G, New RectangleR(0, 400, 200, 0), 200, 400, MapLengthUnits.metres)
            Assert.Equal(Color.Red.ToArgb(), G.ToBitmapX().ToBitmap().GetPixel(70, 130).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub DotDensityScattersDotsAndEndsOnAPolygonWithNoArea()
        ' Twenty dots each: the square gets them, the second polygon is a flat line none can land in.
        Dim Layer As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Polygon, {New Double() {40, 300, 100, 300, 100, 240, 40, 240, 40, 300}, New Double() {120, 300, 180, 300, 150, 300, 120, 300}}, {"20", "20"}))
        Layer.Thresholds.Add(New Threshold())
        Layer.Thresholds(0).SymbolRenderers.Add(New DotDensityRenderer("NAME", New PointSymbol(PointStyleEnum.Square, New SolidBrushX(Color.Lime), 2), 1))
        Dim Engine As New MapEngine()
        Engine.Layers.Add("Dots", Layer)
        Using G As New GraphicsX(200, 400)
            Dim Drawing As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() Engine.GetMap(G, New RectangleR(0, 400, 200, 0), 200, 400, MapLengthUnits.metres))
            Assert.True(Drawing.Wait(30000), "The draw did not end.")
            Dim Image As Bitmap = G.ToBitmapX().ToBitmap()
            Dim Dots As Integer
            For X As Integer = 40 To 100
                For Y As Integer = 100 To 160
                    If Image.GetPixel(X, Y).ToArgb() = Color.Lime.ToArgb() Then Dots += 1
                Next
            Next
            Assert.True(Dots > 20)
        End Using
    End Sub

    <Fact>
    Public Sub MapDrawsScaleBarAndShowsItsDrawingAgain()
        Dim Map As PocketPCEdition.Map = TestSupport.NewMap()
        Map.Size = New Size(200, 400)
        Map.MapUnit = MapLengthUnits.metres
        For Each Layer As Layer In Layers()
            Map.Layers.Add(Layer.ShapeType.ToString(), Layer)
        Next
        ' A first view 50 m further east, drawn; the control's GraphicsX is disposed after each
        ' drawing and drawn on again for the next view.
        Map.CurrentExtent = New RectangleR(50, 400, 250, 0)
        Map.Refresh()
        Map.CurrentExtent = New RectangleR(0, 400, 200, 0)
        Map.Refresh()
        Map.ScaleBar.Visible = True
        Map.ScaleBar.Location = ScaleBarLocationEnum.Lowerleft
        Map.ScaleBar.BarBrush = New SolidBrushX(Color.Magenta)
        Map.ScaleBar.UnitFamily = UnitSystem.Metric
        Map.ScaleBar.MaxWidth = 150

        ' The scale bar goes into the bottom left corner, over the map.
        Dim Image As Bitmap = Map.GetBitmap(200, 400, False).ToBitmap()
        AssertFeatures(Image)
        Dim BarPixels As Integer
        For X As Integer = 0 To 199
            For Y As Integer = 0 To 399
                If Image.GetPixel(X, Y).ToArgb() = Color.Magenta.ToArgb() Then
                    Assert.True(X < 150 And Y > 340, "scale bar pixel at " & X & ", " & Y)
                    BarPixels += 1
                End If
            Next
        Next
        Assert.True(BarPixels > 20)

        ' The paint copies the last drawing onto the screen.
        Dim Screen As New Bitmap(200, 400)
        Map.DrawToBitmap(Screen, New Rectangle(0, 0, 200, 400))
        AssertFeatures(Screen)
    End Sub

End Class

''' <summary>
''' Labels are drawn with copies of their text symbols, so a marker or a mask draws as the symbol
''' it was copied from.
''' </summary>
Public Class LabelSymbolCopyTests

    Public Sub New()
        TestSupport.Register()
    End Sub

    ''' <summary>
    ''' Draws a grey square around (100, 200) with its NAME label on a 200 x 400 canvas, one pixel
    ''' a metre, and counts the pixels of each colour in the rows between the evaluation texts.
    ''' </summary>
    Private Shared Function DrawLabel(ByVal Text As TextSymbol) As Dictionary(Of Integer, Integer)
        Dim Labels As New Threshold()
        Labels.SymbolRenderers.Add(New SymbolRenderer(New AreaSymbol(New SolidBrushX(Color.Gray))))
        Labels.LabelRenderers.Add(New LabelRenderer("NAME", Text))
        Dim Layer As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Polygon, {New Double() {40, 160, 40, 240, 160, 240, 160, 160, 40, 160}}, {"AAAA"}))
        Layer.Thresholds.Add(Labels)
        Dim Engine As New MapEngine()
        Engine.Layers.Add(Layer)
        Using G As New GraphicsX(200, 400)
            G.Clear(Color.White)
            Engine.GetMap(G, New RectangleR(0, 400, 200, 0), 200, 400, MapLengthUnits.metres)
            Dim Image As Bitmap = G.ToBitmapX().ToBitmap()
            Dim Counts As New Dictionary(Of Integer, Integer)
            For X As Integer = 0 To 199
                For Y As Integer = 70 To 329
                    Dim Argb As Integer = Image.GetPixel(X, Y).ToArgb()
                    Counts(Argb) = If(Counts.ContainsKey(Argb), Counts(Argb), 0) + 1
                Next
            Next
            Return Counts
        End Using
    End Function

    <Fact>
    Public Sub LabelMarkerAndMaskDrawWithoutAPen()
        ' A glyph marker has no pen, as glyph styles need.
        Dim Marker As New TextSymbol(New FontX("Arial", 12, FontStyle.Regular), New SolidBrushX(Color.Blue))
        Marker.PointSymbol = New PointSymbol(PointStyleEnum.Star, New SolidBrushX(Color.Lime), 20)
        Assert.True(DrawLabel(Marker).ContainsKey(Color.Lime.ToArgb()))

        ' A mask with a brush only has no outline.
        Dim Masked As New TextSymbol(New FontX("Arial", 12, FontStyle.Regular), New SolidBrushX(Color.Blue))
        Masked.Mask = New AreaSymbol(New SolidBrushX(Color.Lime))
        Masked.HasMask = True
        Dim Counts As Dictionary(Of Integer, Integer) = DrawLabel(Masked)
        Assert.True(Counts(Color.Lime.ToArgb()) > 100)
        Assert.False(Counts.ContainsKey(Color.Black.ToArgb()))
    End Sub

End Class
