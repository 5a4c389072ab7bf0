Imports System.IO
Imports System.Text

<Assembly: DeleteShapeFolders()>

''' <summary>
''' Writes small shape files (.shp, .shx and a dBASE III .dbf with NAME C(20) and
''' VALUE N(8,2)) into a fresh temporary folder, for the tests to open as layers.
''' </summary>
Public Module ShapeFileWriter

    Private ReadOnly Folders As New List(Of String)

    ''' <summary>
    ''' Each shape is a flat list x1, y1, x2, y2, ... (one pair for a point). Row i of the table
    ''' holds Names(i) and i + 0.5. A DeletedName adds a row marked deleted before the others.
    ''' Parts holds the first point of each part of every shape (one part by default).
    ''' Returns the path of the .shp file.
    ''' </summary>
    Public Function Write(ByVal Type As ShapeTypeEnum, ByVal Shapes()() As Double, ByVal Names() As String, Optional ByVal DeletedName As String = Nothing, Optional ByVal Parts() As Integer = Nothing) As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "h7shapes" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Folder)
        Folders.Add(Folder)
        Dim ShpPath As String = Path.Combine(Folder, "layer.shp")
        Dim Records As New List(Of Byte())
        For Each Shape As Double() In Shapes
            Records.Add(Content(Type, Shape, If(Parts, {0})))
        Next

        Dim All As New List(Of Double)
        For Each Shape As Double() In Shapes
            All.AddRange(Shape)
        Next
        Using Shp As New BinaryWriter(File.Create(ShpPath)), Shx As New BinaryWriter(File.Create(Path.ChangeExtension(ShpPath, ".shx")))
            Dim ShpLength As Integer = 100
            For Each Record As Byte() In Records
                ShpLength += 8 + Record.Length
            Next
            WriteHeader(Shp, ShpLength, Type, All)
            WriteHeader(Shx, 100 + 8 * Records.Count, Type, All)
            Dim Offset As Integer = 100
            For i As Integer = 0 To Records.Count - 1
                Shp.Write(BigEndian(i + 1))
                Shp.Write(BigEndian(Records(i).Length \ 2))
                Shp.Write(Records(i))
                Shx.Write(BigEndian(Offset \ 2))
                Shx.Write(BigEndian(Records(i).Length \ 2))
                Offset += 8 + Records(i).Length
            Next
        End Using

        Dim Rows As New List(Of String)
        If DeletedName IsNot Nothing Then Rows.Add("*" & Row(DeletedName, -1))
        For i As Integer = 0 To Names.Length - 1
            Rows.Add(" " & Row(Names(i), i + 0.5))
        Next
        Using Dbf As New BinaryWriter(File.Create(Path.ChangeExtension(ShpPath, ".dbf")))
            Dbf.Write(New Byte() {3, 107, 1, 1})
            Dbf.Write(Rows.Count)
            Dbf.Write(CShort(32 + 2 * 32 + 1))
            Dbf.Write(CShort(1 + 20 + 8))
            Dbf.Write(New Byte(19) {})
            Dbf.Write(Field("NAME", "C"c, 20, 0))
            Dbf.Write(Field("VALUE", "N"c, 8, 2))
            Dbf.Write(CByte(&HD))
            For Each Line As String In Rows
                Dbf.Write(Encoding.ASCII.GetBytes(Line))
            Next
            Dbf.Write(CByte(&H1A))
        End Using
        Return ShpPath
    End Function

    Private Function Row(ByVal Name As String, ByVal Value As Double) As String
        Return Name.PadRight(20) & Value.ToString("0.00", Globalization.CultureInfo.InvariantCulture).PadLeft(8)
    End Function

    Private Function Field(ByVal Name As String, ByVal Type As Char, ByVal Length As Byte, ByVal Decimals As Byte) As Byte()
        Dim Descriptor(31) As Byte
        Encoding.ASCII.GetBytes(Name).CopyTo(Descriptor, 0)
        Descriptor(11) = CByte(AscW(Type))
        Descriptor(16) = Length
        Descriptor(17) = Decimals
        Return Descriptor
    End Function

    Private Function Content(ByVal Type As ShapeTypeEnum, ByVal Shape() As Double, ByVal Parts() As Integer) As Byte()
        Using Stream As New MemoryStream(), Writer As New BinaryWriter(Stream)
            Writer.Write(CInt(Type))
            If Type <> ShapeTypeEnum.Point Then
                WriteBox(Writer, Shape)
                Writer.Write(Parts.Length)
                Writer.Write(Shape.Length \ 2)
                For Each Part As Integer In Parts
                    Writer.Write(Part)
                Next
            End If
            For Each Coordinate As Double In Shape
                Writer.Write(Coordinate)
            Next
            Writer.Flush()
            Return Stream.ToArray()
        End Using
    End Function

    Private Sub WriteHeader(ByVal Writer As BinaryWriter, ByVal Length As Integer, ByVal Type As ShapeTypeEnum, ByVal All As List(Of Double))
        Writer.Write(BigEndian(9994))
        Writer.Write(New Byte(19) {})
        Writer.Write(BigEndian(Length \ 2))
        Writer.Write(1000)
        Writer.Write(CInt(Type))
        WriteBox(Writer, All.ToArray())
        Writer.Write(New Byte(31) {})
    End Sub

    ''' <summary>Xmin, Ymin, Xmax, Ymax of the x, y pairs.</summary>
    Private Sub WriteBox(ByVal Writer As BinaryWriter, ByVal XY() As Double)
        Dim Box() As Double = {Double.MaxValue, Double.MaxValue, Double.MinValue, Double.MinValue}
        For i As Integer = 0 To XY.Length - 1
            Box(i Mod 2) = Math.Min(Box(i Mod 2), XY(i))
            Box(2 + i Mod 2) = Math.Max(Box(2 + i Mod 2), XY(i))
        Next
        For Each Value As Double In Box
            Writer.Write(Value)
        Next
    End Sub

    Private Function BigEndian(ByVal Value As Integer) As Byte()
        Dim Bytes() As Byte = BitConverter.GetBytes(Value)
        Array.Reverse(Bytes)
        Return Bytes
    End Function

    ''' <summary>Deletes the folders that Write made.</summary>
    Public Sub DeleteFolders()
        For Each Folder As String In Folders
            Directory.Delete(Folder, True)
        Next
        Folders.Clear()
    End Sub

End Module

''' <summary>
''' Deletes the shape file folders when each test ends.
''' </summary>
Public Class DeleteShapeFoldersAttribute
    Inherits Xunit.Sdk.BeforeAfterTestAttribute

    Public Overrides Sub After(ByVal methodUnderTest As Reflection.MethodInfo)
        ShapeFileWriter.DeleteFolders()
    End Sub

End Class
