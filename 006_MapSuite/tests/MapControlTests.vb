Imports System.Linq
Imports System.Reflection
Imports MapSuite.PocketPCEdition

''' <summary>
''' The Map control driven by mouse and key events on the control. The map is 200 x 200
''' pixels on a shown form, one metre a pixel: world (x, y) is pixel (x, 200 - y). Layer "Parcels"
''' holds one red square NAME "AAA" over pixels 20 to 60.
''' </summary>
Public Class MapControlTests
    Implements IDisposable

    ''' <summary>
    ''' Painting, timers and CopyFromScreen need the map on a shown form; xUnit builds a new
    ''' instance per test and calls Dispose after it, so each test gets a fresh form and map.
    ''' </summary>
    Private ReadOnly Host As New Form()
    Private ReadOnly Map As Map = TestSupport.NewMap()

    Public Sub New()
        Map.Size = New Size(200, 200)
        Map.MapUnit = MapLengthUnits.metres
        Dim Style As New Threshold()
        Style.SymbolRenderers.Add(New SymbolRenderer(New AreaSymbol(New SolidBrushX(Color.Red))))
        ' World x 20..60, y 140..180; with pixel y = 200 - y the square covers pixels 20..60 both
        ' ways, e.g. world y 180 is pixel row 20.
        Dim Parcels As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Polygon, {New Double() {20, 180, 60, 180, 60, 140, 20, 140, 20, 180}}, {"AAA"}))
        Parcels.Thresholds.Add(Style)
        Map.Layers.Add("Parcels", Parcels)
        Host.Controls.Add(Map)
        Host.Show()
        ' The extent is set after Show, and the pump lets the first paint run before any test
        ' looks at the screen.
        Map.CurrentExtent = New RectangleR(0, 200, 200, 0)
        Map.Refresh()
        Pump(100)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub

    ''' <summary>Runs the message loop for Milliseconds, or until Done holds.</summary>
    Private Shared Sub Pump(ByVal Milliseconds As Integer, Optional ByVal Done As Func(Of Boolean) = Nothing)
        ' The loop runs at least once; Done is checked only while time remains, and running out of
        ' time does not fail, so callers assert afterwards.
        Dim Watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop Until Watch.ElapsedMilliseconds > Milliseconds OrElse (Done IsNot Nothing AndAlso Done())
    End Sub

    ''' <summary>Raises a control event through its protected On... method, then lets it paint.</summary>
    Private Sub Raise(ByVal Name As String, ByVal Args As EventArgs)
        ' GetMethod finds Control's protected On method by name, and Invoke dispatches to the
        ' map's override; Name must be a Control event such as MouseDown.
        GetType(Control).GetMethod("On" & Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Map, {Args})
        Pump(10)
    End Sub

    Private Sub Mouse(ByVal Name As String, ByVal X As Integer, ByVal Y As Integer, Optional ByVal Clicks As Integer = 1)
        ' Always the left button with a wheel delta of 0; Clicks lets Track send a repeated press
        ' as a double tap.
        Raise(Name, New MouseEventArgs(MouseButtons.Left, Clicks, X, Y, 0))
    End Sub

    Private Sub Drag(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer)
        Mouse("MouseDown", X1, Y1)
        ' One move halfway, by integer division: Drag(140, 140, 150, 170) passes through (145,
        ' 155).
        Mouse("MouseMove", (X1 + X2) \ 2, (Y1 + Y2) \ 2)
        Mouse("MouseMove", X2, Y2)
        Mouse("MouseUp", X2, Y2)
    End Sub

    Private Shared Sub AssertExtent(ByVal Left As Double, ByVal Top As Double, ByVal Right As Double, ByVal Bottom As Double, ByVal Extent As RectangleR)
        Assert.Equal(Left, Extent.UpperLeftPoint.X, 3)
        Assert.Equal(Top, Extent.UpperLeftPoint.Y, 3)
        Assert.Equal(Right, Extent.LowerRightPoint.X, 3)
        Assert.Equal(Bottom, Extent.LowerRightPoint.Y, 3)
    End Sub

    <Fact>
    Public Sub PanZoomAndCenterClicksMoveTheExtentAndHistoryGoesBack()
        ' The map follows the pointer: a drag 30 right and 20 up moves the view 30 west, 20 south.
        Map.Mode = ModeType.Pan
        Mouse("MouseDown", 100, 100)
        Mouse("MouseMove", 130, 80)
        ' While dragging, the map image on screen follows the pointer: the square's pixels 20 to 60
        ' now cover 50 to 90 across and 0 to 40 down.
        Using Screen As New Bitmap(200, 200)
            Using G As Graphics = Graphics.FromImage(Screen)
                ' CopyFromScreen reads what is really on the display, so the form has to be
                ' visible and uncovered; PointToScreen gives the control's top-left corner there.
                G.CopyFromScreen(Map.PointToScreen(Point.Empty), Point.Empty, Screen.Size)
            End Using
            Assert.Equal(Color.Red.ToArgb(), Screen.GetPixel(75, 20).ToArgb())
            Assert.NotEqual(Color.Red.ToArgb(), Screen.GetPixel(30, 50).ToArgb())
        End Using
        Mouse("MouseUp", 130, 80)
        ' Every edge moved by the drag: left 0 - 30 = -30, top 200 - 20 = 180, right 170, bottom
        ' -20.
        AssertExtent(-30, 180, 170, -20, Map.CurrentExtent)
        Map.Mode = ModeType.Center
        ' Pixel (130, 80) in the extent (-30, 180, 170, -20) is world (100, 100), which becomes
        ' the centre again.
        Mouse("MouseUp", 130, 80)
        AssertExtent(0, 200, 200, 0, Map.CurrentExtent)
        ' ZoomPercentage 40: the view shrinks to 0.6 (grows to 1.4) around the clicked point.
        Map.Mode = ModeType.ZoomIn
        ' Pixel (50, 150) is world (50, 50); 0.6 of 200 is 120, so the edges are 50 - 60 = -10 and
        ' 50 + 60 = 110.
        Mouse("MouseUp", 50, 150)
        AssertExtent(-10, 110, 110, -10, Map.CurrentExtent)
        Map.Mode = ModeType.ZoomOut
        ' At 0.6 metres a pixel, pixel (100, 100) is again world (50, 50); 1.4 of 120 is 168,
        ' giving 50 - 84 = -34 and 50 + 84 = 134.
        Mouse("MouseUp", 100, 100)
        AssertExtent(-34, 134, 134, -34, Map.CurrentExtent)
        ' Going back restores the zoom-in extent, and the toggle here returns to the zoom-out one.
        Map.GetPreviousExtent()
        AssertExtent(-10, 110, 110, -10, Map.CurrentExtent)
        Map.ToggleMapExtents()
        AssertExtent(-34, 134, 134, -34, Map.CurrentExtent)
    End Sub

    ''' <summary>
    ''' Steps: D/M/U press, move, release at x,y (a second press at the same place is the double
    ''' tap's), C double click. Before "|" the shape is drawn; after it, it is finished.
    ''' </summary>
    <Theory>
    <InlineData(ModeType.TrackRectangle, "D40,40 M70,80 M100,120 | U100,120", 40, 160, 100, 80, True)>
    <InlineData(ModeType.TrackRectangle, "D40,40 M20,80 M100,120 | U100,120", 40, 160, 100, 80, True)>
    <InlineData(ModeType.TrackEllipse, "D40,40 M70,80 M100,120 | U100,120", 40, 160, 100, 80, True)>
    <InlineData(ModeType.TrackCircle, "D70,70 M80,90 M100,100 | U100,100", 40, 160, 100, 100, True)>
    <InlineData(ModeType.TrackCircle, "D70,70 M90,70 M100,70 | U100,70", 40, 160, 100, 100, True)>
    <InlineData(ModeType.TrackPolygon, "D40,40 U40,40 M100,40 D100,40 U100,40 M100,100 D100,100 U100,100 M40,100 D40,100 U40,100 D40,100 | C", 40, 160, 100, 100, True)>
    <InlineData(ModeType.TrackLine, "D40,40 U40,40 M100,40 D100,40 U100,40 M100,100 D100,100 U100,100 D100,100 | C", 40, 160, 100, 100, True)>
    <InlineData(ModeType.TrackFreehand, "D40,40 M60,50 M80,70 M100,100 | U100,100", 40, 160, 100, 100, False)>
    <InlineData(ModeType.TrackPoint, "D40,40 | U40,40", 40, 160, 40, 160, False)>
    Public Sub TrackModeRaisesTheDrawnShapeAndEscapeAborts(ByVal Mode As ModeType, ByVal Steps As String, ByVal Left As Double, ByVal Top As Double, ByVal Right As Double, ByVal Bottom As Double, ByVal Aborts As Boolean)
        ' Expected extents are in world units: a press at pixel (40, 40) and release at (100, 120)
        ' give x 40..100 and y 160..80; both circle rows end 30 pixels right of the press and give
        ' the same extent, 30 metres about world (70, 130).
        Dim Shapes As New List(Of BaseShape)
        ' Every raised value is collected, Nothing included.
        AddHandler Map.FinishedTrackShape, Sub(Shape) Shapes.Add(Shape)
        Map.Mode = Mode
        ' Removing '|' runs every step, so the shape is finished and exactly one is raised.
        Track(Steps.Replace("|", ""))
        Assert.Equal(1, Shapes.Count)
        AssertExtent(Left, Top, Right, Bottom, Map.GetExtentFromShapes({Shapes(0)}))
        If Aborts Then
            ' Replacing '|' with K presses Escape before the finishing step; any later event must
            ' carry Nothing, and raising none also passes.
            Track(Steps.Replace("|", "K"))
            Assert.DoesNotContain(Shapes.Skip(1), Function(Shape) Shape IsNot Nothing)
        End If
    End Sub

    Private Sub Track(ByVal Steps As String)
        Dim Pressed As New List(Of String)
        ' Steps are D, M or U with x,y for press, move and release, K for Escape and C for double
        ' click; any other letter with coordinates is sent as a release.
        For Each [Step] As String In Steps.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Select Case [Step](0)
                Case "K"c
                    Raise("KeyDown", New KeyEventArgs(Keys.Escape))
                Case "C"c
                    Raise("DoubleClick", EventArgs.Empty)
                Case Else
                    Dim XY() As String = [Step].Substring(1).Split(","c)
                    ' A press repeating an earlier press step exactly gets Clicks 2: in the
                    ' polygon row the second D40,100 and in the line row the second D100,100.
                    Dim Clicks As Integer = If([Step](0) = "D"c AndAlso Pressed.Contains([Step]), 2, 1)
                    Pressed.Add([Step])
                    Mouse(If([Step](0) = "D"c, "MouseDown", If([Step](0) = "M"c, "MouseMove", "MouseUp")), CInt(XY(0)), CInt(XY(1)), Clicks)
            End Select
        Next
    End Sub

    <Fact>
    Public Sub TapSelectsFeaturesWithTheirData()
        Dim Selected() As FeatureInfo = Nothing
        AddHandler Map.SelectFeatures, Sub(Infos) Selected = Infos
        Map.Mode = ModeType.SelectFeatures
        ' Pixel (40, 40) is inside the square; the NAME value is trimmed so padding in the stored
        ' field does not matter.
        Mouse("MouseUp", 40, 40)
        Assert.Equal(1, Selected.Length)
        Assert.Equal("AAA", Selected(0).Data.Rows(0)("NAME").ToString().Trim())
        ' A tap at pixel (150, 150) hits no feature, and the handler is given Nothing.
        Mouse("MouseUp", 150, 150)
        Assert.Null(Selected)
    End Sub

    <Fact>
    Public Sub SelectedDeletableMapShapeIsRemovedByDelete()
        ' World x 120..160, y 80..40 is pixels 120..160 both ways, so both shapes lie under the
        ' tap at (140, 140).
        Dim Kept As New AreaMapShape(New StraightRectangle(120, 80, 160, 40), New AreaSymbol(New SolidBrushX(Color.Blue)))
        Dim Deletable As New AreaMapShape(New StraightRectangle(120, 80, 160, 40), New AreaSymbol(New SolidBrushX(Color.Blue)))
        Deletable.CanDelete = True
        Map.MapShapes.Add(Kept)
        Map.MapShapes.Add("Truck", Deletable)
        Dim Tapped() As BaseMapShape = Nothing
        Dim Cleared As New List(Of BaseMapShape)
        AddHandler Map.SelectMapShapes, Sub(MapShapes) Tapped = MapShapes
        AddHandler Map.MapShapesCleared, Sub(MapShapes) Cleared.AddRange(MapShapes.Cast(Of BaseMapShape))
        Map.Mode = ModeType.SelectMapShapes
        Mouse("MouseUp", 140, 140)
        Assert.Equal(2, Tapped.Length)
        ' Delete removes only the shape with CanDelete set; MapShapesCleared reports it alone and
        ' its key "Truck" is gone.
        Raise("KeyDown", New KeyEventArgs(Keys.Delete))
        Assert.Same(Deletable, Assert.Single(Cleared))
        Assert.Equal(1, Map.MapShapes.Count)
        Assert.False(Map.MapShapes.ContainsKey("Truck"))
    End Sub

    <Fact>
    Public Sub DraggableMapShapeMovesByTheDrag()
        Dim Truck As New AreaMapShape(New StraightRectangle(120, 80, 160, 40), New AreaSymbol(New SolidBrushX(Color.Blue)))
        Map.MapShapes.Add(Truck)
        Map.RefreshDynamic()
        Pump(100)
        Dim Finished As Boolean
        AddHandler Map.MapShapesDragFinish, Sub(MapShapes) Finished = MapShapes.Cast(Of BaseMapShape).Contains(Truck)
        ' The drag moves 10 pixels right and 30 down, so the rectangle goes to x 130..170 and y
        ' 50..10.
        Drag(140, 140, 150, 170)
        Assert.True(Finished)
        AssertExtent(130, 50, 170, 10, Map.GetExtentFromShapes({Truck.BaseShape}))
    End Sub

    <Fact>
    Public Sub ToolTipShowsTheFeaturesFieldValueThenHides()
        Dim Shown As String = Nothing
        AddHandler Map.DisplayToolTip, Sub(ByRef Tip As MapToolTip, Screen As GalriLix.Drawing.PointF, World As PointR, Record As Integer, ByRef Text As String, ByRef Override As Boolean) Shown = Text
        Map.ToolTip.LayerName = "Parcels"
        Map.ToolTip.FieldName = "NAME"
        Map.ToolTip.StartDelay = 100
        Map.ToolTip.DisplayTime = 300
        Map.ToolTip.Enabled = True
        ' Pixel (30, 40) is inside the square; the tip is awaited after StartDelay and its removal
        ' after DisplayTime.
        Mouse("MouseMove", 30, 40)
        Pump(1000, Function() Map.Controls.Contains(Map.ToolTip.HoverControl))
        Assert.Equal("AAA", Shown.Trim())
        Assert.Equal("AAA", Map.ToolTip.HoverControl.Text.Trim())
        ' The tip sits at the pointer's x and 22 pixels below its y.
        Assert.Equal(New Point(30, 62), Map.ToolTip.HoverControl.Location)
        Pump(1000, Function() Not Map.Controls.Contains(Map.ToolTip.HoverControl))
        Assert.False(Map.Controls.Contains(Map.ToolTip.HoverControl))
    End Sub

    <Fact>
    Public Sub WheelZoomsAndRedrawsAfterTheInterval()
        Map.MouseWheelInterval = 100
        ' Each event carries one notch of 120; the extent is unchanged right after, since zooming
        ' waits for MouseWheelInterval.
        Raise("MouseWheel", New MouseEventArgs(MouseButtons.None, 0, 100, 100, 120))
        Raise("MouseWheel", New MouseEventArgs(MouseButtons.None, 0, 100, 100, 120))
        AssertExtent(0, 200, 200, 0, Map.CurrentExtent)
        ' Two notches of MouseWheelZoomPercentage 20: 0.8 * 0.8 of the width.
        Pump(1000, Function() Map.CurrentExtent.Width < 200)
        ' 0.8 * 0.8 * 200 = 128 wide around the centre (100, 100): 100 - 64 = 36 and 100 + 64 =
        ' 164.
        AssertExtent(36, 164, 164, 36, Map.CurrentExtent)
    End Sub

    <Fact>
    Public Sub CoordinatesInvertAndGetBitmapReturnsTheDrawnMap()
        ' World (40, 160) is pixel (40, 200 - 160 = 40), and ToWorldCoordinate turns it back.
        Dim Canvas As GalriLix.Drawing.PointF = Map.ToCanvasCoordinate(40, 160)
        Assert.Equal(40, Canvas.X, 3)
        Assert.Equal(40, Canvas.Y, 3)
        Dim World As PointR = Map.ToWorldCoordinate(Canvas)
        Assert.Equal(40, World.X, 3)
        Assert.Equal(160, World.Y, 3)
        ' Pixel (40, 40) is inside the red square and (100, 100) is outside it.
        Dim Image As Bitmap = Map.GetBitmap(200, 200, False).ToBitmap()
        Assert.Equal(Color.Red.ToArgb(), Image.GetPixel(40, 40).ToArgb())
        Assert.NotEqual(Color.Red.ToArgb(), Image.GetPixel(100, 100).ToArgb())
    End Sub

End Class
