Imports System.IO

''' <summary>
''' Opening shape files as layers, reading records and attributes, packing the DBF and layer
''' encryption.
''' </summary>
Public Class ShapeFileTests

    ''' <summary>
    ''' Three closed rings of five points each, with the first point repeated at the end. The first
    ''' two are 10 by 10 squares at x 0 and x 20; the third lies far out at 100, 100, so the layer's
    ''' extent runs from 0 to 110 on both axes.
    ''' </summary>
    Private Shared ReadOnly Squares()() As Double = {
        New Double() {0, 0, 0, 10, 10, 10, 10, 0, 0, 0},
        New Double() {20, 0, 20, 10, 30, 10, 30, 0, 20, 0},
        New Double() {100, 100, 100, 110, 110, 110, 110, 100, 100, 100}}

    Public Sub New()
        TestSupport.Register()
    End Sub

    ''' <summary>
    ''' Flattens an extent to upper-left X, Y, then lower-right X, Y, so each test compares one
    ''' array; upper-left Y is the largest Y.
    ''' </summary>
    Private Shared Function Corners(ByVal Extent As RectangleR) As Double()
        Return New Double() {Extent.UpperLeftPoint.X, Extent.UpperLeftPoint.Y, Extent.LowerRightPoint.X, Extent.LowerRightPoint.Y}
    End Function

    <Fact>
    Public Sub OpensPointAndPolygonLayers()
        Dim Points As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Point, {New Double() {1, 2}, New Double() {-3, 8}}, {"a", "b"}))
        Assert.Equal(ShapeTypeEnum.Point, Points.ShapeType)
        Assert.Equal(2, Points.RecordCount)
        ' From the points (1, 2) and (-3, 8): upper-left takes the smallest x (-3) and largest y
        ' (8), and lower-right takes the largest x (1) and smallest y (2).
        Assert.Equal(New Double() {-3, 8, 1, 2}, Corners(Points.Extent))
        ' A point record's extent is the point itself, also for a record followed by another.
        Assert.Equal(New Double() {1, 2, 1, 2}, Corners(Points.GetShapeExtent(1).ToRectangleR()))

        Dim Polygons As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Polygon, Squares, {"a", "b", "c"}))
        Assert.Equal(ShapeTypeEnum.Polygon, Polygons.ShapeType)
        Assert.Equal(3, Polygons.RecordCount)
        Assert.Equal(New Double() {0, 110, 110, 0}, Corners(Polygons.Extent))
    End Sub

    <Fact>
    Public Sub ReadsRecordShapeAndAttributes()
        Dim Polygons As New Layer(ShapeFileWriter.Write(ShapeTypeEnum.Polygon, Squares, {"first", "second", "third"}))
        ' Record numbers start at 1, so record 2 is the square from x 20 to x 30.
        Dim Second As Polygon = DirectCast(Polygons.GetShape(2), Polygon)
        Assert.Equal(20, Second.Envelope.UpperLeftPoint.X)
        Assert.Equal(30, Second.Envelope.LowerRightPoint.X)
        Assert.Equal("second", Polygons.DataQuery(2, "NAME"))
        ' The writer stores i + 0.5 in VALUE, so row index 1 holds 1.5, read back with the two
        ' decimals of N(8,2); the lowercase field name still finds VALUE.
        Assert.Equal("1.50", Polygons.DataQuery(2, "value"))

        Dim Columns As DatabaseColumns = Polygons.GetDBFFieldInfo()
        Assert.Equal(2, Columns.Count)
        Assert.Equal("NAME", Columns(0).Name)
        Assert.Equal(FieldDataType.fdtString, Columns(0).FieldType)
        ' Length and DecimalLength are compared as Short, hence the S suffix.
        Assert.Equal(20S, Columns(0).Length)
        Assert.Equal(FieldDataType.fdtDouble, Columns(1).FieldType)
        Assert.Equal(2S, Columns(1).DecimalLength)
    End Sub

    <Fact>
    Public Sub PackDBFDropsDeletedRows()
        ' The "gone" row is written before the others and marked deleted with "*", so the table
        ' has three rows for two shape records.
        Dim ShpPath As String = ShapeFileWriter.Write(ShapeTypeEnum.Point, {New Double() {1, 1}, New Double() {2, 2}}, {"kept1", "kept2"}, "gone")
        ' The deleted row makes the table one row longer than the shape file.
        Dim Ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New Layer(ShpPath).DataQuery(1, "NAME"))
        ' GetBaseException unwraps any wrapping exception, so the message checked is the innermost
        ' one.
        Assert.Contains("Layer.PackDBF", Ex.GetBaseException().Message)

        ' PackDBF takes only the .dbf path and drops the deleted row, after which rows 1 and 2
        ' line up with the shape records again.
        Layer.PackDBF(Path.ChangeExtension(ShpPath, ".dbf"))
        Dim Packed As New Layer(ShpPath)
        Assert.Equal("kept1", Packed.DataQuery(1, "NAME"))
        Assert.Equal("kept2", Packed.DataQuery(2, "NAME"))
    End Sub

    <Fact>
    Public Sub EncryptedLayerOpensOnlyWithItsPassword()
        Dim ShpPath As String = ShapeFileWriter.Write(ShapeTypeEnum.Polygon, Squares, {"first", "second", "third"})
        ' Kept so the decrypted files can be compared byte for byte at the end.
        Dim PlainShp() As Byte = File.ReadAllBytes(ShpPath)
        Dim PlainDbf() As Byte = File.ReadAllBytes(Path.ChangeExtension(ShpPath, ".dbf"))

        Dim Owner As New Layer(ShpPath)
        Owner.EncryptLayer("secret")
        Assert.NotEqual(PlainShp, File.ReadAllBytes(ShpPath))
        Owner.Dispose()

        Dim Reader As New Layer(ShpPath, "secret")
        Assert.Equal(30, DirectCast(Reader.GetShape(2), Polygon).Envelope.LowerRightPoint.X)
        Assert.Equal("third", Reader.DataQuery(3, "NAME"))
        Dim Ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New Layer(ShpPath).DataQuery(1, "NAME"))
        ' Opening without the password fails on the first data query, with this exact text.
        Assert.Equal("You are trying to open an encrypted file without a password", Ex.GetBaseException().Message)

        Reader.DecryptLayer("secret")
        Reader.Dispose()
        ' DecryptLayer followed by Dispose leaves both the .shp and the .dbf as they were before
        ' encryption.
        Assert.Equal(PlainShp, File.ReadAllBytes(ShpPath))
        Assert.Equal(PlainDbf, File.ReadAllBytes(Path.ChangeExtension(ShpPath, ".dbf")))
    End Sub

    <Fact>
    Public Sub ClosingAnOpenTableOpensNoFileAgain()
        Dim ShpPath As String = ShapeFileWriter.Write(ShapeTypeEnum.Point, {New Double() {1, 1}}, {"a"})
        Dim Engine As New MapEngine()
        Engine.Layers.Add(New Layer(ShpPath))
        Engine.AttachToShapeFiles()
        Dim Layer As New Layer(ShpPath)
        Dim Style As New Threshold()
        Layer.Thresholds.Add(Style)
        Assert.Equal("a", Layer.DataQuery(1, "NAME"))
        ' The table has already been read, so deleting the .dbf means any later attempt to open it
        ' would fail; this detects a reopen during Detach or Dispose.
        File.Delete(Path.ChangeExtension(ShpPath, ".dbf"))
        Engine.DetachFromShapeFiles()
        ' A layer disposed with its table open goes on to its thresholds.
        Layer.Dispose()
        ' Reads Threshold's private mDisposed flag through reflection to confirm that the layer's
        ' Dispose reached its threshold.
        Assert.True(CBool(GetType(Threshold).GetField("mDisposed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Style)))
    End Sub

End Class
