''' <summary>
''' Labels drawn by the DefaultLabeler through the engine, shapes and rectangles built from
''' coordinates, spatial queries on a layer and legend swatches.
''' </summary>
Public Class LabelAndQueryTests

    Private Shared ReadOnly MaskColor As Color = Color.FromArgb(255, 0, 200, 100)
    Private Shared ReadOnly TextColor As Color = Color.FromArgb(255, 120, 0, 160)

    Public Sub New()
        TestSupport.Register()
    End Sub

    ''' <summary>
    ''' Counts pixels of the mask colour and of the text colour in the image.
    ''' </summary>
    Private Shared Function Count(ByVal G As GraphicsX) As Integer()
        Dim Image As Bitmap = G.ToBitmapX().ToBitmap()
        Dim Counts(1) As Integer
        For X As Integer = 0 To Image.Width - 1
            For Y As Integer = 0 To Image.Height - 1
                Dim Argb As Integer = Image.GetPixel(X, Y).ToArgb()
                If Argb = MaskColor.ToArgb() Then Counts(0) += 1
                If Argb = TextColor.ToArgb() Then Counts(1) += 1
            Next
        Next
        Return Counts
    End Function

    Private Shared Function MaskedText() As TextSymbol
        Dim Text As New TextSymbol(New FontX("Arial", 12, FontStyle.Bold), New SolidBrushX(TextColor))
        Text.Mask = New AreaSymbol(New SolidBrushX(MaskColor))
        Text.HasMask = True
        Return Text
    End Function

    ''' <summary>
    ''' Draws the layer in grey and its NAME labels with masks through MapEngine.GetMap on a
    ''' 200 x 400 canvas, one pixel a metre, and counts mask and text pixels. (The evaluation
    ''' text goes into the top and bottom 70 pixels.)
    ''' </summary>
    Private Shared Function DrawLabels(ByVal Type As ShapeTypeEnum, ByVal Shapes()() As Double, ByVal Symbol As BaseSymbol, ByVal AllowOverlapping As Boolean, Optional ByVal Names() As String = Nothing, Optional ByVal AllowDuplicate As Boolean = True) As Integer()
        Dim Labels As New Threshold()
        Labels.SymbolRenderers.Add(New SymbolRenderer(Symbol))
        Labels.LabelRenderers.Add(New LabelRenderer("NAME", MaskedText()))
        Labels.DefaultLabeler.AllowOverlapping = AllowOverlapping
        Labels.DefaultLabeler.AllowDuplicate = AllowDuplicate
        Dim Layer As New Layer(ShapeFileWriter.Write(Type, Shapes, If(Names, {"AAAAAA", "BBBBBB", "CCCCCC"})))
        Layer.Thresholds.Add(Labels)
        Dim Engine As New MapEngine()
        Engine.Layers.Add(Layer)
        Using G As New GraphicsX(200, 400)
            Engine.GetMap(G, New RectangleR(0, 400, 200, 0), 200, 400, MapLengthUnits.metres)
            Layer.Dispose()
            Return Count(G)
        End Using
    End Function

    <Theory>
    <InlineData(ShapeTypeEnum.Point)>
    <InlineData(ShapeTypeEnum.PolyLine)>
    <InlineData(ShapeTypeEnum.Polygon)>
    Public Sub LabelsThatWouldOverlapAreLeftOut(ByVal Type As ShapeTypeEnum)
        ' The first two features are 6 metres (pixels) apart, so their labels would overlap; the
        ' third is far from both.
        Dim Shapes()() As Double
        Dim Symbol As BaseSymbol
        Select Case Type
            Case ShapeTypeEnum.Point
                Shapes = {New Double() {50, 300}, New Double() {50, 294}, New Double() {50, 150}}
                Symbol = New PointSymbol(PointStyleEnum.Circle, New SolidBrushX(Color.Gray), 6)
            Case ShapeTypeEnum.PolyLine
                Shapes = {New Double() {20, 300, 180, 300}, New Double() {20, 294, 180, 294}, New Double() {20, 150, 180, 150}}
                Symbol = New LineSymbol(New PenX(Color.Gray, 1))
            Case Else
                Shapes = {New Double() {40, 296, 40, 306, 60, 306, 60, 296, 40, 296}, New Double() {40, 290, 40, 300, 60, 300, 60, 290, 40, 290},
                          New Double() {40, 150, 40, 160, 60, 160, 60, 150, 40, 150}}
                Symbol = New AreaSymbol(New PenX(Color.Gray, 1))
        End Select
        Dim Apart() As Integer = DrawLabels(Type, Shapes, Symbol, False)
        Dim Overlapping() As Integer = DrawLabels(Type, Shapes, Symbol, True)
        Assert.InRange(Apart(0), 100, Overlapping(0) - 20)
        ' The text is drawn over its mask.
        Assert.True(Apart(1) > 0)
    End Sub

    <Theory>
    <InlineData(ShapeTypeEnum.Point)>
    <InlineData(ShapeTypeEnum.PolyLine)>
    <InlineData(ShapeTypeEnum.Polygon)>
    Public Sub DuplicateLabelsAreLeftOutAndBlockNothing(ByVal Type As ShapeTypeEnum)
        ' With duplicates off, the second AAAAAA is left out, and BBBBBB, which would overlap it,
        ' is drawn: the map looks as if the second feature had no label.
        Dim Shapes()() As Double
        Dim Symbol As BaseSymbol
        Select Case Type
            Case ShapeTypeEnum.Point
                Shapes = {New Double() {50, 150}, New Double() {50, 300}, New Double() {50, 294}}
                Symbol = New PointSymbol(PointStyleEnum.Circle, New SolidBrushX(Color.Gray), 6)
            Case ShapeTypeEnum.PolyLine
                Shapes = {New Double() {20, 150, 180, 150}, New Double() {20, 300, 180, 300}, New Double() {20, 294, 180, 294}}
                Symbol = New LineSymbol(New PenX(Color.Gray, 1))
            Case Else
                Shapes = {New Double() {40, 150, 40, 160, 60, 160, 60, 150, 40, 150}, New Double() {40, 296, 40, 306, 60, 306, 60, 296, 40, 296},
                          New Double() {40, 290, 40, 300, 60, 300, 60, 290, 40, 290}}
                Symbol = New AreaSymbol(New PenX(Color.Gray, 1))
        End Select
        For Each AllowOverlapping As Boolean In {False, True}
            Dim Expected() As Integer = DrawLabels(Type, {Shapes(0), Shapes(2)}, Symbol, AllowOverlapping, {"AAAAAA", "BBBBBB"}, False)
            Assert.True(Expected(0) > 100)
            Assert.Equal(Expected, DrawLabels(Type, Shapes, Symbol, AllowOverlapping, {"AAAAAA", "AAAAAA", "BBBBBB"}, False))
        Next
    End Sub

    <Fact>
    Public Sub EllipseMeasuresAndIntersects()
        Dim Oval As New Ellipse(New PointShape(0, 0), 4, 2)
        Assert.Equal(Math.PI * 8, Oval.Area(MapLengthUnits.metres, MapAreaUnits.squaremetres), 0)
        ' Ramanujan's approximation of the circumference: 19.38.
        Assert.Equal(19.38, Oval.Perimeter(MapLengthUnits.metres, MapLengthUnits.metres), 0)
        Assert.True(Oval.Intersects(New Ellipse(New PointShape(5, 0), 2, 2)))
        Assert.False(Oval.Intersects(New Ellipse(New PointShape(9, 0), 2, 2)))

        ' As a map shape it is drawn as an ellipse: 5 pixels a metre, centre at (50, 50).
        Dim Engine As New MapEngine()
        Engine.MapShapes.Add(New AreaMapShape(Oval, New AreaSymbol(New SolidBrushX(MaskColor))))
        Using G As New GraphicsX(100, 100)
            Engine.GetMapShapes(G, New RectangleR(-10, 10, 10, -10), 100, 100, MapLengthUnits.metres)
            Dim Image As Bitmap = G.ToBitmapX().ToBitmap()
            Assert.Equal(MaskColor.ToArgb(), Image.GetPixel(65, 50).ToArgb())
            Assert.NotEqual(MaskColor.ToArgb(), Image.GetPixel(50, 65).ToArgb())
            ' (3.5, 1.5) lies inside the envelope but outside the ellipse.
            Assert.NotEqual(MaskColor.ToArgb(), Image.GetPixel(67, 42).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub SpatialQueryAndQueryByDistanceReturnTheRecords()
        Dim Squares As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Polygon,
            {New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0}, New Double() {20, 0, 20, 10, 30, 10, 30, 0, 20, 0},
             New Double() {100, 100, 100, 110, 110, 110, 110, 100, 100, 100}}, {"a", "b", "c"}))
        Squares.Unit = MapLengthUnits.metres
        Assert.Equal(New Integer() {1, 2}, Squares.SpatialQuery(New StraightRectangle(-5, 15, 35, -5), SpatialQueryContainment.Containing))
        ' One line lies inside the first square; the other only crosses the second.
        Dim Lines As New MultiLine()
        For Each XY As Double() In {New Double() {2, 2, 8, 8}, New Double() {25, -5, 25, 15}}
            Dim Line As New LineShape()
            Line.Points.Add(New PointShape(XY(0), XY(1)))
            Line.Points.Add(New PointShape(XY(2), XY(3)))
            Lines.Lines.Add(Line)
        Next
        Assert.Equal(New Integer() {1}, Squares.SpatialQuery(Lines, SpatialQueryContainment.Contained))
        ' (35, 15) is 7.07 metres from the second square's corner and far from the others.
        Assert.Equal(New Integer() {2}, Squares.QueryByDistance(New PointShape(35, 15), 8, MapLengthUnits.metres, MapLengthUnits.metres))
        Assert.Empty(Squares.QueryByDistance(New PointShape(35, 15), 6, MapLengthUnits.metres, MapLengthUnits.metres))
    End Sub

    <Fact>
    Public Sub LegendSwatchesDrawTheSymbols()
        Using G As New GraphicsX(60, 30)
            G.Clear(Color.White)
            MaskedText().DrawOnGraphics(G, "Aa")
            Dim Counts() As Integer = Count(G)
            Assert.True(Counts(0) > 0)
            Assert.True(Counts(1) > 0)
        End Using
        Using G As New GraphicsX(60, 30)
            G.Clear(Color.White)
            Dim Swatch As New AreaSymbol(New SolidBrushX(MaskColor))
            Swatch.DrawOnGraphics(G)
            Assert.True(Count(G)(0) > 100)
        End Using
    End Sub

End Class
