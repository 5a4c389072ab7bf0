Imports System.IO
Imports MapSuiteProjection.Tests

''' <summary>
''' A layer with an .idx index beside its shape file finds its records through the R-tree.
''' Nothing in the project writes .idx files, so the index is built with 003's own
''' RTreeFile and Node code (RTreeIndexBuilder of the 003 tests).
''' </summary>
Public Class RTreeLayerTests

    Public Sub New()
        TestSupport.Register()
    End Sub

    ''' <summary>The records the engine draws in a 100 x 60 metre view, one pixel a metre.</summary>
    Private Shared Function Drawn(ByVal Layer As Layer) As Integer()
        Dim Squares As New Threshold()
        Squares.SymbolRenderers.Add(New SymbolRenderer(New AreaSymbol(New SolidBrushX(Color.Gray))))
        Layer.Thresholds.Add(Squares)
        Dim Engine As New MapEngine()
        Engine.Layers.Add(Layer)
        Using G As New GraphicsX(100, 60)
            Engine.GetMap(G, New RectangleR(50, 130, 150, 70), 100, 60, MapLengthUnits.metres)
        End Using
        Return Layer.GetVisible()
    End Function

    <Fact>
    Public Sub LayerWithIndexQueriesAndDrawsTheSameRecords()
        ' 100 squares of 10 metres on a 20 metre grid; 512-byte pages give a tree of several levels.
        Dim Squares(99)() As Double
        Dim Names(99) As String
        For i As Integer = 0 To 99
            Dim X As Double = (i Mod 10) * 20, Y As Double = (i \ 10) * 20
            Squares(i) = New Double() {X, Y, X, Y + 10, X + 10, Y + 10, X + 10, Y, X, Y}
            Names(i) = "s" & i
        Next
        Dim Plain As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Polygon, Squares, Names))
        Dim IndexedPath As String = ShapeFileWriter.Write(ShapeTypeEnum.Polygon, Squares, Names)
        Dim Numbers(99) As Integer
        Dim Boxes(399) As Double
        For i As Integer = 0 To 99
            Dim Box As StraightRectangle = Plain.GetShapeExtent(i + 1)
            Numbers(i) = i + 1
            Boxes(4 * i) = Box.UpperLeftPoint.X
            Boxes(4 * i + 1) = Box.UpperLeftPoint.Y
            Boxes(4 * i + 2) = Box.LowerRightPoint.X
            Boxes(4 * i + 3) = Box.LowerRightPoint.Y
        Next
        RTreeIndexBuilder.Build(Path.ChangeExtension(IndexedPath, ".idx"), False, Numbers, Boxes, 512)
        Dim Indexed As New Layer(IndexedPath)
        Assert.False(Plain.HasIndex)
        Assert.True(Indexed.HasIndex)

        Dim Area As New StraightRectangle(25, 75, 95, 35)
        Dim Found() As Integer = Indexed.SpatialQuery(Area, SpatialQueryContainment.Intersecting)
        Assert.NotEmpty(Found)
        Assert.Equal(Plain.SpatialQuery(Area, SpatialQueryContainment.Intersecting), Found)

        Dim Shown() As Integer = Drawn(Indexed)
        Assert.InRange(Shown.Length, 1, 99)
        Assert.Equal(Drawn(Plain), Shown)
    End Sub

End Class
