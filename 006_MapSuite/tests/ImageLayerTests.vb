Imports System.IO

''' <summary>
''' Georeferenced rasters drawn by the map engine at the place their world files give.
''' Each raster is red on its left half and blue on its right, with 10-metre pixels and its upper
''' left corner at (0, 10 * height), so it covers x 0..10 * width and y 0..10 * height.
''' </summary>
Public Class ImageLayerTests

    Public Sub New()
        TestSupport.Register()
    End Sub

    ''' <summary>
    ''' Writes the raster as a PNG, or for a .sid as the binary PPM the SidsWrapper stand-in reads,
    ''' with its world file under WorldFileExtension. Returns the raster's path.
    ''' </summary>
    Private Shared Function WriteRaster(ByVal Extension As String, ByVal Width As Integer, ByVal Height As Integer, ByVal WorldFileExtension As String) As String
        Dim FileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & Extension)
        Using Raster As New Bitmap(Width, Height)
            Using G As Graphics = Graphics.FromImage(Raster)
                G.Clear(Color.Blue)
                G.FillRectangle(Brushes.Red, 0, 0, Width \ 2, Height)
            End Using
            If Extension.ToLower() = ".sid" Then
                Using Sid As FileStream = File.Create(FileName)
                    Dim Header() As Byte = System.Text.Encoding.ASCII.GetBytes("P6" & vbLf & Width & " " & Height & vbLf & "255" & vbLf)
                    Sid.Write(Header, 0, Header.Length)
                    For y As Integer = 0 To Height - 1
                        For x As Integer = 0 To Width - 1
                            Dim Pixel As Color = Raster.GetPixel(x, y)
                            Sid.Write(New Byte() {Pixel.R, Pixel.G, Pixel.B}, 0, 3)
                        Next
                    Next
                End Using
            Else
                Raster.Save(FileName, Imaging.ImageFormat.Png)
            End If
        End Using
        File.WriteAllLines(Path.ChangeExtension(FileName, WorldFileExtension), New String() {"10", "0", "0", "-10", "5", CStr(10 * Height - 5)})
        Return FileName
    End Function

    ''' <summary>
    ''' The engine's drawing of a 200 x 200 canvas over the view. The evaluation text falls above
    ''' row 70 and below row 130, so the tests look between.
    ''' </summary>
    Private Shared Function Draw(ByVal Engine As MapEngine, ByVal View As RectangleR) As Bitmap
        Using G As New GraphicsX(200, 200)
            Engine.GetMap(G, View, 200, 200, MapLengthUnits.metres)
            Return G.ToBitmapX().ToBitmap()
        End Using
    End Function

    <Fact>
    Public Sub PlainRasterIsDrawnAtItsPlaceThroughTheMap()
        ' 20 x 10 pixels: x 0..200, y 0..100, in a view of four metres a pixel from (-300, 450),
        ' so it is drawn 50 x 25 pixels from canvas (75, 87.5).
        Dim Layer As New ImageLayer(WriteRaster(".png", 20, 10, ".pngw"))
        Dim Map As PocketPCEdition.Map = TestSupport.NewMap()
        Map.MapUnit = MapLengthUnits.metres
        Map.Size = New Size(200, 200)
        Map.ImageLayers.Add(Layer)
        Map.CurrentExtent = New RectangleR(-300, 450, 500, -350)
        Dim Drawn As Bitmap = Map.GetBitmap(200, 200, False).ToBitmap()
        Assert.Equal(Color.Red.ToArgb(), Drawn.GetPixel(85, 100).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), Drawn.GetPixel(115, 100).ToArgb())
        Assert.Equal(Color.White.ToArgb(), Drawn.GetPixel(70, 100).ToArgb())
        Assert.Equal(Color.White.ToArgb(), Drawn.GetPixel(100, 80).ToArgb())
    End Sub

    <Fact>
    Public Sub LayerRasterIsDrawnWithItsColourSettings()
        Dim Raster As New ImageLayer(WriteRaster(".png", 20, 10, ".pgw"))
        Dim Roads As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Point, New Double()() {New Double() {0, 0}}, New String() {"a"}))
        Roads.ImageLayers.Add(Raster)
        Dim Engine As New MapEngine()
        Engine.Layers.Add(Roads)
        Dim View As New RectangleR(-300, 450, 500, -350)
        Assert.Equal(Color.Red.ToArgb(), Draw(Engine, View).GetPixel(85, 100).ToArgb())
        Raster.Negative = True
        Assert.Equal(Color.Cyan.ToArgb(), Draw(Engine, View).GetPixel(85, 100).ToArgb())
        Raster.Negative = False
        Raster.GrayScale = True
        Assert.Equal(Color.FromArgb(76, 76, 76).ToArgb(), Draw(Engine, View).GetPixel(85, 100).ToArgb())
        Raster.GrayScale = False
        ' Half transparent over the white canvas.
        Raster.SetTransparency(128)
        Dim Pixel As Color = Draw(Engine, View).GetPixel(85, 100)
        Assert.InRange(CInt(Pixel.G), 120, 135)
        Assert.Equal(255, CInt(Pixel.R))
    End Sub

    <Fact>
    Public Sub DegreeRasterMovesByAnOffsetInKilometresAtItsLatitude()
        ' 0.01-degree pixels over x 10..10.2, y 60..60.1. At latitude 60.05, 10 km east is 0.18
        ' degrees, so in a view of 0.002 degrees a pixel from (10, 60.25) red spans canvas x 90..140
        ' and blue x 140..190.
        Dim FileName As String = WriteRaster(".png", 20, 10, ".pngw")
        File.WriteAllLines(Path.ChangeExtension(FileName, ".pngw"), New String() {"0.01", "0", "0", "-0.01", "10.005", "60.095"})
        Dim Raster As New ImageLayer(FileName)
        Raster.XOffset = 10
        Raster.OffsetUnit = MapLengthUnits.kilometres
        Dim Engine As New MapEngine()
        Engine.ImageLayers.Add(Raster)
        Using G As New GraphicsX(200, 200)
            Engine.GetMap(G, New RectangleR(10, 60.25, 10.4, 59.85), 200, 200, MapLengthUnits.DecimalDegrees)
            Dim Drawn As Bitmap = G.ToBitmapX().ToBitmap()
            Assert.Equal(Color.Red.ToArgb(), Drawn.GetPixel(125, 100).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), Drawn.GetPixel(165, 100).ToArgb())
        End Using
    End Sub

    <Theory>
    <InlineData(".sid")>
    <InlineData(".SID")>
    Public Sub SidRasterIsDrawnAtItsPlaceAtTheViewScale(ByVal Extension As String)
        ' 128 x 64 pixels: x 0..1280, y 0..640, in a view of 32 metres a pixel from (-2560, 3520),
        ' so it is read at half size and drawn 40 x 20 pixels from canvas (80, 90).
        Dim Engine As New MapEngine()
        Engine.ImageLayers.Add(New ImageLayer(WriteRaster(Extension, 128, 64, Extension & "w")))
        Dim Drawn As Bitmap = Draw(Engine, New RectangleR(-2560, 3520, 3840, -2880))
        Assert.Equal(Color.Red.ToArgb(), Drawn.GetPixel(85, 100).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), Drawn.GetPixel(115, 100).ToArgb())
        Assert.Equal(Color.White.ToArgb(), Drawn.GetPixel(75, 100).ToArgb())
        Assert.Equal(Color.White.ToArgb(), Drawn.GetPixel(100, 85).ToArgb())
    End Sub

End Class
