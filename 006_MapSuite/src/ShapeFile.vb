Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Imports MapSuite.Geometry

#Region "Shape File"
''' <summary>
''' Reads the .shp and .shx files of one shapefile through BinaryReaders that stay open between
''' calls, optionally RC2-decrypting each coordinate double; every query takes a zero-based record
''' number and finds the record either through mIndexRecords or by reading the .shx on demand.
''' </summary>
Friend Class ShapeFile
   Implements IDisposable
   ''' <summary>
   ''' Built from the start of each file in LoadFile; mShxHeader.FileLength, counted in 16-bit
   ''' words, determines the record count.
   ''' </summary>
   Private mShxHeader As Header
   Private mShpHeader As Header
   Private mExtent As New RectangleR
   Private mRecordCount As Integer
   ''' <summary>
   ''' Filled only when LoadFile runs with UsingIndex False; entry i describes record i+1, with
   ''' Offset in 16-bit words, plus the cached point or bounding box.
   ''' </summary>
   Private mIndexRecords() As IndexRecord
   Private mShapeType As ShapeTypeEnum
   Private mShpFileStream As FileStream
   Private mShpBinaryReader As BinaryReader
   Private mShapeFileFull As String
   Private mShapeFilePath As String
   Private mShapeName As String
   ''' <summary>
   ''' Set only when LoadFile receives a non-empty password; DecryptDouble uses it only while
   ''' mEncrypt is True.
   ''' </summary>
   Private mDeCryptoTransform As ICryptoTransform


   Private mEncrypt As Boolean
   ''' <summary>
   ''' True means each query reads its offset from the .shx through GetOffset instead of from
   ''' mIndexRecords, which then stays unallocated.
   ''' </summary>
   Private mUsingIndex As Boolean
   Private mShxFileStream As FileStream
   Private mShxBinaryReader As BinaryReader

   Private mShapeFileLoaded As Boolean
   Private mEditing As Boolean

   Friend ReadOnly Property ShapeName() As String
      Get
         Return Me.mShapeName
      End Get
   End Property

   Friend ReadOnly Property ShapeFileFull() As String
      Get
         Return Me.mShapeFileFull
      End Get
   End Property

   ''' <summary>
   ''' The result ends in the separator so the name and extension can be appended directly, e.g. a
   ''' folder "C:\maps" gives "C:\maps\" and then "C:\maps\roads.shx".
   ''' </summary>
   Friend ReadOnly Property ShapeFilePath() As String
      Get
         If Me.mShapeFilePath.EndsWith(Path.DirectorySeparatorChar) = True Then
            Return Me.mShapeFilePath
         Else
            Return Me.mShapeFilePath & Path.DirectorySeparatorChar
         End If
      End Get
   End Property

   ''' <summary>
   ''' Only the base name is checked, after lowercasing, so "Roads 2_a.shp" passes while
   ''' "roads-2.shp" throws on the '-'; an empty base name passes because the loop never runs.
   ''' </summary>
   Private Sub CheckShapeName(ByVal ShapeNameWithExtension As String)
      Dim allowedcharacters As String = "abcdefghijklmnopqrstuvwxyz1234567890 _"
      Dim name As String = Path.GetFileNameWithoutExtension(ShapeNameWithExtension).ToLower
      Dim index As Integer

      For index = 0 To name.Length - 1
         If allowedcharacters.IndexOf(name.Chars(index)) = -1 Then
            Throw New Exception("The name of the shapefile has invalid characters such as '-', '!', etc...  Please limit names to use A-Z, 0-9, and spaces.")
         End If
      Next
   End Sub

   ''' <summary>
   ''' Reads always give False, because the setter throws before mEditing could change.
   ''' </summary>
   Friend Property Editing() As Boolean
      Get
         Return mEditing
      End Get

      Set(ByVal Value As Boolean)
         Throw New Exception("ShapeFile.Editing is not supported on PocketPC")
      End Set
   End Property

   Friend Property ShapeFileLoaded() As Boolean
      Get
         Return Me.mShapeFileLoaded
      End Get
      Set(ByVal Value As Boolean)
         Me.mShapeFileLoaded = Value
      End Set
   End Property

   ''' <summary>
   ''' Reopens both files read-only with FileShare.Read, so other handles can read but not write
   ''' them until UnlockFiles; InitShapeFile must have set the path and name first.
   ''' Encoding.BigEndianUnicode only affects character reads, so integers still arrive
   ''' little-endian and need FlipBits.
   ''' </summary>
   Friend Sub LockFiles()
      Me.mShxFileStream = New FileStream(ShapeFilePath & mShapeName & ".shx", FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
      Me.mShxBinaryReader = New BinaryReader(Me.mShxFileStream, Encoding.BigEndianUnicode)

      Me.mShpFileStream = New FileStream(Me.ShapeFilePath & mShapeName & ".shp", FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
      Me.mShpBinaryReader = New BinaryReader(Me.mShpFileStream, Encoding.BigEndianUnicode)
   End Sub

   ''' <summary>
   ''' Closes each reader before its stream and expects all four to be open, as LockFiles or
   ''' LoadFile leaves them.
   ''' </summary>
   Friend Sub UnlockFiles()
      Me.mShxBinaryReader.Close()
      Me.mShxFileStream.Close()
      Me.mShpBinaryReader.Close()
      Me.mShpFileStream.Close()
   End Sub

   ''' <summary>
   ''' Must run before LoadFile or LockFiles, because they build file paths from mShapeFilePath and
   ''' mShapeName, which only this method sets.
   ''' </summary>
   Friend Sub InitShapeFile(ByVal ShapeFileFull As String)
      Me.mShapeFileFull = ShapeFileFull
      Me.mShapeFilePath = Path.GetDirectoryName(ShapeFileFull)
      Me.mShapeName = Path.GetFileNameWithoutExtension(ShapeFileFull)
   End Sub

   ''' <summary>
   ''' The ShapeFileFull argument is used only for the name check; the files opened are the ones
   ''' InitShapeFile recorded.
   ''' </summary>
   Friend Sub LoadFile(ByVal ShapeFileFull As String, ByVal Password As String, ByVal UsingIndex As Boolean)
      Dim index As Integer

      CheckShapeName(ShapeFileFull)
      Me.mUsingIndex = UsingIndex
      ' The streams share write access, so EncryptFile can rewrite the records while they are open.
      Me.mShxFileStream = New FileStream(Me.ShapeFilePath & mShapeName & ".shx", FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 8192)
      Me.mShxBinaryReader = New BinaryReader(Me.mShxFileStream, Encoding.BigEndianUnicode)
      Me.mShpFileStream = New FileStream(Me.ShapeFilePath & mShapeName & ".shp", FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 8192)
      Me.mShpBinaryReader = New BinaryReader(Me.mShpFileStream, Encoding.BigEndianUnicode)
      ' The Header constructors consume each file's header, leaving the .shx reader on the first
      ' 8-byte index entry, which the GetIndex loop below reads in sequence.
      Me.mShxHeader = New Header(Me.mShxBinaryReader)
      Me.mShpHeader = New Header(Me.mShpBinaryReader)
      Me.mShapeType = CType(Me.mShpHeader.ShapeType, ShapeTypeEnum)
      ' Corners are passed as XMin, YMax, XMax, YMin, the same upper-left then lower-right order
      ' StraightRectangle uses.
      Me.mExtent = New RectangleR(Me.mShpHeader.XMin, Me.mShpHeader.YMax, Me.mShpHeader.XMax, Me.mShpHeader.YMin)
      ' The .shx length is in 16-bit words; removing the 100-byte header and dividing by 8 bytes
      ' per entry gives the count, e.g. FileLength 74 gives (148 - 100) \ 8 = 6 records.
      Me.mRecordCount = (Me.mShxHeader.FileLength * 2 - 100) \ 8
      ' Encryption has to be set up before the caching loop, since that loop reads coordinates
      ' through DecryptDouble.
      If Password <> "" Then
         Me.mEncrypt = True
         InitEncryption(Password)
      End If

      ' Without on-demand indexing every .shx entry is loaded and then each record's first
      ' coordinates are cached; with zero records ReDim makes an empty array and both loops are
      ' skipped.
      If Not UsingIndex Then
         ReDim Me.mIndexRecords(Me.mRecordCount - 1)
         For index = 0 To Me.mRecordCount - 1
            Me.mIndexRecords(index) = GetIndex(Me.mShxBinaryReader, index + 1)
         Next
         For index = 0 To Me.mRecordCount - 1
            ' Offsets are in words, so doubling gives bytes; the extra 12 skips the 8-byte record
            ' header and the 4-byte shape type to reach the first double.
            Me.mShpBinaryReader.BaseStream.Seek(Me.mIndexRecords(index).Offset * 2 + 12, SeekOrigin.Begin)
            If Me.mShapeType = ShapeTypeEnum.Point Or Me.mShapeType = ShapeTypeEnum.PointM Or Me.mShapeType = ShapeTypeEnum.PointZ Then
               ' Arguments evaluate left to right, so the first 8 bytes become X and the next 8
               ' become Y.
               Me.mIndexRecords(index).Point = New PointR(DecryptDouble(Me.mShpBinaryReader.ReadBytes(8)), DecryptDouble(Me.mShpBinaryReader.ReadBytes(8)))
            Else
               Dim xmin As Double = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))
               Dim ymin As Double = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))
               Dim xmax As Double = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))
               ' The fourth double, YMax, is read inline as the second argument, giving the same
               ' upper-left, lower-right order as mExtent.
               Me.mIndexRecords(index).BoundingBox = New RectangleR(xmin, DecryptDouble(Me.mShpBinaryReader.ReadBytes(8)), xmax, ymin)
            End If
         Next
      End If
      Me.mShapeFileLoaded = True
   End Sub

   ''' <summary>
   ''' Each 8-byte double is exactly one RC2 block, so with no padding it is decrypted on its own,
   ''' independent of its neighbours, and then reinterpreted as a little-endian Double.
   ''' </summary>
   Private Function DecryptDouble(ByVal Input() As Byte) As Double
      If Me.mEncrypt = True Then
         Dim outputbuff(7) As Byte

         Me.mDeCryptoTransform.TransformBlock(Input, 0, 8, outputbuff, 0)
         Return BitConverter.ToDouble(outputbuff, 0)
      Else
         Return BitConverter.ToDouble(Input, 0)
      End If
   End Function

   ''' <summary>
   ''' The password's ASCII bytes are hashed with MD5 and the 16-byte digest becomes the RC2 key;
   ''' ECB mode without padding lets DecryptDouble transform any single 8-byte value in isolation.
   ''' </summary>
   Private Sub InitEncryption(ByVal Password As String)
      Dim deCSP As New RC2CryptoServiceProvider
      Dim deHash As New MD5CryptoServiceProvider
      Dim deHashValue() As Byte
      Dim deByteArr As New ASCIIEncoding

      deHashValue = deHash.ComputeHash(deByteArr.GetBytes(Password))

      deCSP.Mode = CipherMode.ECB
      deCSP.Key = deHashValue
      deCSP.IV = New Byte() {50, 99, 128, 3, 73, 222, 31, 132}
      deCSP.Padding = PaddingMode.None
      Me.mDeCryptoTransform = deCSP.CreateDecryptor
   End Sub

   ''' <summary>
   ''' Reads the record number, content length and shape type only to advance the reader, then
   ''' returns X and Y.
   ''' </summary>
   Private Function GetPoint(ByVal BinaryReader As BinaryReader) As PointR
      Dim point As PointR

      FlipBits(BinaryReader.ReadInt32)
      FlipBits(BinaryReader.ReadInt32)
      BinaryReader.ReadInt32()
      point = New PointR(DecryptDouble(BinaryReader.ReadBytes(8)), _
      DecryptDouble(BinaryReader.ReadBytes(8)))
      Return point
   End Function

   ''' <summary>
   ''' Expects the reader at the start of a record header; record number and content length are
   ''' stored big-endian and swapped, while the shape type and coordinates are little-endian.
   ''' </summary>
   Private Function GetPointType(ByVal BinaryReader As BinaryReader, ByVal RecordNumber As Integer) As MultiObject
      Dim pointtype As MultiObject

      pointtype.RecordNumber = FlipBits(BinaryReader.ReadInt32)
      pointtype.ContentLength = FlipBits(BinaryReader.ReadInt32)
      pointtype.ShapeType = CType(BinaryReader.ReadInt32, ShapeTypeEnum)
      pointtype.Point = ProjectPointR(New PointR(DecryptDouble(BinaryReader.ReadBytes(8)), _
      DecryptDouble(BinaryReader.ReadBytes(8))))

      Return pointtype
   End Function

   ''' <summary>
   ''' RecordNumber is zero-based: the header takes 50 words and each entry 4, so record 2 sits at
   ''' (50 + 8) * 2 = 116 bytes, and its stored word offset is doubled into bytes.
   ''' </summary>
   Private Function GetOffset(ByVal RecordNumber As Integer) As Integer
      Dim position As Integer
      Dim offset As Integer

      position = (50 + RecordNumber * 4) * 2
      Me.mShxBinaryReader.BaseStream.Seek(position, SeekOrigin.Begin)
      offset = FlipBits(Me.mShxBinaryReader.ReadInt32) * 2
      Return offset
   End Function

   ''' <summary>
   ''' Jumps past the record header, type and 32-byte box straight to the part and point counts, so
   ''' ContentLength, ShapeType and the box stay unset in the result.
   ''' </summary>
   Friend Function QueryPolyTypeByRecordNumberFast(ByVal RecordNumber As Integer) As MultiObject
      Dim polytype As MultiObject
      Dim index As Integer
      Dim index2 As Integer

      If Me.mUsingIndex = True Then
         Me.mShpBinaryReader.BaseStream.Seek(GetOffset(RecordNumber) + 12 + 32, SeekOrigin.Begin)
      Else
         Me.mShpBinaryReader.BaseStream.Seek(mIndexRecords(RecordNumber).Offset * 2 + 12 + 32, SeekOrigin.Begin)
      End If

      ' Converted to the one-based number that GetIndex records for the same entry.
      polytype.RecordNumber = RecordNumber + 1
      polytype.NumberOfParts = Me.mShpBinaryReader.ReadInt32
      polytype.NumberOfPoints = Me.mShpBinaryReader.ReadInt32
      ' Parts holds, for each part, the index in Points where that part starts; a count of zero
      ' makes ReDim create an empty array.
      ReDim polytype.Parts(polytype.NumberOfParts - 1)
      ReDim polytype.Points(polytype.NumberOfPoints - 1)

      For index = 0 To polytype.NumberOfParts - 1
         polytype.Parts(index) = Me.mShpBinaryReader.ReadInt32
      Next

      For index2 = 0 To polytype.NumberOfPoints - 1
         polytype.Points(index2) = ProjectPointR(New PointR(DecryptDouble(Me.mShpBinaryReader.ReadBytes(8)), _
         DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))))
      Next

      Return polytype
   End Function

   ''' <summary>
   ''' Reads only the part count, at the same position QueryPolyTypeByRecordNumberFast uses, so it
   ''' fits polyline and polygon records.
   ''' </summary>
   Friend Function IsMultiPart(ByVal RecordNumber As Integer) As Boolean
      Dim numberofparts As Integer

      If Me.mUsingIndex = True Then
         Me.mShpBinaryReader.BaseStream.Seek(GetOffset(RecordNumber) + 12 + 32, SeekOrigin.Begin)
      Else
         Me.mShpBinaryReader.BaseStream.Seek(mIndexRecords(RecordNumber).Offset * 2 + 12 + 32, SeekOrigin.Begin)
      End If

      numberofparts = Me.mShpBinaryReader.ReadInt32
      Return numberofparts > 1
   End Function

   Friend Function QueryBoundingBoxByRecordNumber(ByVal RecordNumber As Integer) As StraightRectangle
      Dim boundingbox As StraightRectangle
      Dim multiobject As MultiObject

      If Me.mUsingIndex = True Then
         ' The extra 8 skips the record number and content length, leaving the reader on the shape
         ' type.
         Me.mShpBinaryReader.BaseStream.Seek(GetOffset(RecordNumber) + 8, SeekOrigin.Begin)
      Else
         Me.mShpBinaryReader.BaseStream.Seek(mIndexRecords(RecordNumber).Offset * 2 + 8, SeekOrigin.Begin)
      End If

      multiobject.ShapeType = CType(Me.mShpBinaryReader.ReadInt32, ShapeTypeEnum)
      multiobject.XMin = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))
      multiobject.YMin = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))

      ' A point record has no box, so its X and Y are read as XMin and YMin and the rectangle
      ' collapses to that one point.
      If multiobject.ShapeType = ShapeTypeEnum.Point Or multiobject.ShapeType = ShapeTypeEnum.PointM Or multiobject.ShapeType = ShapeTypeEnum.PointZ Then
         multiobject.XMax = multiobject.XMin
         multiobject.YMax = multiobject.YMin
      ElseIf Me.mShpBinaryReader.BaseStream.Position < Me.mShpBinaryReader.BaseStream.Length Then
         multiobject.XMax = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))
         multiobject.YMax = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))
      End If
      boundingbox = New StraightRectangle(multiobject.XMin, multiobject.YMax, multiobject.XMax, multiobject.YMin)
      Return boundingbox
   End Function

   ''' <summary>
   ''' Unlike the Fast variant, parses from the record header, so the result also carries the stored
   ''' record number, content length, type and box.
   ''' </summary>
   Friend Function QueryPolyTypeByRecordNumber(ByVal RecordNumber As Integer) As MultiObject
      Dim polytype As MultiObject
      Dim index As Integer
      Dim index2 As Integer

      If Me.mUsingIndex = True Then
         Me.mShpBinaryReader.BaseStream.Seek(GetOffset(RecordNumber), SeekOrigin.Begin)
      Else
         Me.mShpBinaryReader.BaseStream.Seek(mIndexRecords(RecordNumber).Offset * 2, SeekOrigin.Begin)
      End If

      polytype.RecordNumber = FlipBits(Me.mShpBinaryReader.ReadInt32)
      polytype.ContentLength = FlipBits(Me.mShpBinaryReader.ReadInt32)
      polytype.ShapeType = CType(Me.mShpBinaryReader.ReadInt32, ShapeTypeEnum)
      polytype.XMin = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))
      polytype.YMin = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))
      polytype.XMax = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))
      polytype.YMax = DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))
      polytype.NumberOfParts = Me.mShpBinaryReader.ReadInt32
      polytype.NumberOfPoints = Me.mShpBinaryReader.ReadInt32
      ReDim polytype.Parts(polytype.NumberOfParts - 1)
      ReDim polytype.Points(polytype.NumberOfPoints - 1)

      For index = 0 To polytype.NumberOfParts - 1
         polytype.Parts(index) = Me.mShpBinaryReader.ReadInt32
      Next

      For index2 = 0 To polytype.NumberOfPoints - 1
         polytype.Points(index2) = ProjectPointR(New PointR(DecryptDouble(Me.mShpBinaryReader.ReadBytes(8)), _
         DecryptDouble(Me.mShpBinaryReader.ReadBytes(8))))
      Next

      Return polytype
   End Function

   ''' <summary>
   ''' Positions the reader on the record header and leaves parsing to GetMultiPointType.
   ''' </summary>
   Friend Function QueryMultiPointTypeByRecordNumber(ByVal RecordNumber As Integer) As MultiObject
      If Me.mUsingIndex = True Then
         Me.mShpBinaryReader.BaseStream.Seek(GetOffset(RecordNumber), SeekOrigin.Begin)
      Else
         Me.mShpBinaryReader.BaseStream.Seek(mIndexRecords(RecordNumber).Offset * 2, SeekOrigin.Begin)
      End If
      Return GetMultiPointType(Me.mShpBinaryReader, RecordNumber)
   End Function

   Friend Function QueryPointByRecordNumber(ByVal RecordNumber As Integer) As MultiObject
      If Me.mUsingIndex = True Then
         Me.mShpBinaryReader.BaseStream.Seek(GetOffset(RecordNumber), SeekOrigin.Begin)
      Else
         Me.mShpBinaryReader.BaseStream.Seek(mIndexRecords(RecordNumber).Offset * 2, SeekOrigin.Begin)
      End If
      Return GetPointType(Me.mShpBinaryReader, RecordNumber)
   End Function

   ''' <summary>
   ''' Multipoint records have no parts array, so the point count follows the box directly.
   ''' </summary>
   Private Function GetMultiPointType(ByVal BinaryReader As BinaryReader, ByVal RecordNumber As Integer) As MultiObject
      Dim multipointtype As MultiObject
      Dim index As Integer

      multipointtype.RecordNumber = FlipBits(BinaryReader.ReadInt32)
      multipointtype.ContentLength = FlipBits(BinaryReader.ReadInt32)
      multipointtype.ShapeType = CType(BinaryReader.ReadInt32, ShapeTypeEnum)
      multipointtype.XMin = DecryptDouble(BinaryReader.ReadBytes(8))
      multipointtype.YMin = DecryptDouble(BinaryReader.ReadBytes(8))
      multipointtype.XMax = DecryptDouble(BinaryReader.ReadBytes(8))
      multipointtype.YMax = DecryptDouble(BinaryReader.ReadBytes(8))
      multipointtype.NumberOfPoints = BinaryReader.ReadInt32
      ReDim multipointtype.Points(multipointtype.NumberOfPoints - 1)

      For index = 0 To multipointtype.NumberOfPoints - 1
         multipointtype.Points(index) = ProjectPointR(New PointR(DecryptDouble(BinaryReader.ReadBytes(8)), _
         DecryptDouble(BinaryReader.ReadBytes(8))))
      Next

      Return multipointtype
   End Function

   ''' <summary>
   ''' Returns the point unchanged, so every coordinate these queries return is the file's value
   ''' after decryption only.
   ''' </summary>
   Private Function ProjectPointR(ByVal PointR As PointR) As PointR
      Return PointR

   End Function

   ''' <summary>
   ''' Reads the next 8-byte .shx entry from the reader's current position; the record number is not
   ''' read from the file but supplied by the caller.
   ''' </summary>
   Private Function GetIndex(ByVal BinaryReader As BinaryReader, ByVal RecordNumber As Integer) As IndexRecord
      Dim index As IndexRecord

      index.RecordNumber = RecordNumber
      index.Offset = FlipBits(BinaryReader.ReadInt32)
      index.ContentLength = FlipBits(BinaryReader.ReadInt32)

      Return index
   End Function

   ''' <summary>
   ''' Reversing the four bytes converts between the big-endian integers of the shapefile headers
   ''' and the little-endian order of BinaryReader and BinaryWriter, e.g. stored bytes 00 00 27 0A
   ''' read as 9994 only after the swap; the swap is its own inverse, so writing uses it too.
   ''' </summary>
   Private Function FlipBits(ByVal BitsToFlip As Integer) As Integer
      Dim bits() As Byte = BitConverter.GetBytes(BitsToFlip)

      Array.Reverse(bits, 0, bits.Length)
      Return BitConverter.ToInt32(bits, 0)
   End Function

   Friend ReadOnly Property RecordCount() As Integer
      Get
         Return Me.mRecordCount
      End Get
   End Property

   Friend ReadOnly Property Extent() As RectangleR
      Get
         Return Me.mExtent
      End Get
   End Property

   Friend ReadOnly Property ShpHeader() As Header
      Get
         Return Me.mShpHeader
      End Get
   End Property

   Friend ReadOnly Property ShxHeader() As Header
      Get
         Return Me.mShxHeader
      End Get
   End Property

   Friend ReadOnly Property IndexRecs() As IndexRecord()
      Get
         Return Me.mIndexRecords
      End Get
   End Property

   Friend ReadOnly Property ShapeType() As ShapeTypeEnum
      Get
         Return Me.mShapeType
      End Get
   End Property

   ''' <summary>
   ''' Returns the union of both boxes with Y increasing upward, e.g. (0,10)-(5,0) and (3,12)-(8,2)
   ''' give (0,12)-(8,0).
   ''' </summary>
   Private Function CompareBoundingBoxes(ByVal OldBoundingBox As StraightRectangle, ByVal NewBoundingBox As StraightRectangle) As StraightRectangle
      Dim newxmin As Double
      Dim newymax As Double
      Dim newxmax As Double
      Dim newymin As Double
      Dim oldxmin As Double
      Dim oldymax As Double
      Dim oldxmax As Double
      Dim oldymin As Double

      With OldBoundingBox
         oldxmin = .UpperLeftPoint.X
         oldymax = .UpperLeftPoint.Y
         oldxmax = .LowerRightPoint.X
         oldymin = .LowerRightPoint.Y
      End With

      With NewBoundingBox
         newxmin = .UpperLeftPoint.X
         newymax = .UpperLeftPoint.Y
         newxmax = .LowerRightPoint.X
         newymin = .LowerRightPoint.Y
      End With

      If newxmin < oldxmin Then
         oldxmin = newxmin
      End If
      If newymax > oldymax Then
         oldymax = newymax
      End If
      If newxmax > oldxmax Then
         oldxmax = newxmax
      End If
      If newymin < oldymin Then
         oldymin = newymin
      End If

      Return New StraightRectangle(oldxmin, oldymax, oldxmax, oldymin)
   End Function

   ''' <summary>
   ''' Passing ShapeTypeEnum.Null makes the full overload write the file's own shape type.
   ''' </summary>
   Private Sub WriteHeader(ByVal BinaryWriter As BinaryWriter, ByVal FileLength As Integer, ByVal BoundingBox As StraightRectangle)
      WriteHeader(BinaryWriter, FileLength, BoundingBox, ShapeTypeEnum.Null)
   End Sub

   ''' <summary>
   ''' The header is 100 bytes: seven big-endian integers (file code, five zeros, length), version
   ''' and shape type as little-endian integers, then eight doubles.
   ''' </summary>
   Private Sub WriteHeader(ByVal BinaryWriter As BinaryWriter, ByVal FileLength As Integer, ByVal BoundingBox As StraightRectangle, ByVal ShapeType As ShapeTypeEnum)
      'This procedure writes the common (shp and shx) header to the current position of the binarywriter.

      BinaryWriter.Write(FlipBits(9994))
      BinaryWriter.Write(FlipBits(0))
      BinaryWriter.Write(FlipBits(0))
      BinaryWriter.Write(FlipBits(0))
      BinaryWriter.Write(FlipBits(0))
      BinaryWriter.Write(FlipBits(0))
      ' FileLength is written as given, so callers must pass it in 16-bit words.
      BinaryWriter.Write(FlipBits(FileLength))
      BinaryWriter.Write(1000)
      If ShapeType = ShapeTypeEnum.Null Then
         BinaryWriter.Write(CInt(Me.mShapeType))
      Else
         BinaryWriter.Write(CType(ShapeType, Integer))
      End If
      ' Written as XMin, YMin, XMax, YMax; the four zero doubles after them fill the Z and M
      ' ranges.
      BinaryWriter.Write(BoundingBox.UpperLeftPoint.X)
      BinaryWriter.Write(BoundingBox.LowerRightPoint.Y)
      BinaryWriter.Write(BoundingBox.LowerRightPoint.X)
      BinaryWriter.Write(BoundingBox.UpperLeftPoint.Y)
      BinaryWriter.Write(CDbl(0))
      BinaryWriter.Write(CDbl(0))
      BinaryWriter.Write(CDbl(0))
      BinaryWriter.Write(CDbl(0))
   End Sub

   Private Sub WriteSHXHeader(ByVal SHXBinaryWriter As BinaryWriter, ByVal FileLength As Integer, ByVal BoundingBox As StraightRectangle)
      WriteSHXHeader(SHXBinaryWriter, FileLength, BoundingBox, ShapeTypeEnum.Null)
   End Sub

   ''' <summary>
   ''' Writes the same 100-byte layout as WriteHeader, so the length field sits at byte 24 in both
   ''' files.
   ''' </summary>
   Private Sub WriteSHXHeader(ByVal SHXBinaryWriter As BinaryWriter, ByVal FileLength As Integer, ByVal BoundingBox As StraightRectangle, ByVal ShapeType As ShapeTypeEnum)
      'Writes the SHX header

      SHXBinaryWriter.Write(FlipBits(9994))
      SHXBinaryWriter.Write(FlipBits(0))
      SHXBinaryWriter.Write(FlipBits(0))
      SHXBinaryWriter.Write(FlipBits(0))
      SHXBinaryWriter.Write(FlipBits(0))
      SHXBinaryWriter.Write(FlipBits(0))
      SHXBinaryWriter.Write(FlipBits(FileLength))
      SHXBinaryWriter.Write(1000)
      If ShapeType = ShapeTypeEnum.Null Then
         SHXBinaryWriter.Write(CInt(Me.mShapeType))
      Else
         SHXBinaryWriter.Write(CType(ShapeType, Integer))
      End If
      SHXBinaryWriter.Write(BoundingBox.UpperLeftPoint.X)
      SHXBinaryWriter.Write(BoundingBox.LowerRightPoint.Y)
      SHXBinaryWriter.Write(BoundingBox.LowerRightPoint.X)
      SHXBinaryWriter.Write(BoundingBox.UpperLeftPoint.Y)
      SHXBinaryWriter.Write(CDbl(0))
      SHXBinaryWriter.Write(CDbl(0))
      SHXBinaryWriter.Write(CDbl(0))
      SHXBinaryWriter.Write(CDbl(0))
   End Sub

   ''' <summary>
   ''' Appends one 8-byte index entry pointing at the current end of the .shp, then patches the .shx
   ''' length field in place.
   ''' </summary>
   Private Sub AddSHXRecord(ByVal MultiObject As MultiObject)
      Dim recordlength As Integer
      Dim oldoffset As Integer
      Dim newcontentlength As Integer
      Dim shxstream As FileStream
      Dim binarywriter As BinaryWriter

      recordlength = GetRecordLength(MultiObject)
      'The old record length is the current lenth of the .shp file
      oldoffset = Me.mShpHeader.FileLength
      'Take the length of the new record and add it to the current .shp ContentLength
      newcontentlength = Me.ShxHeader.FileLength + 4
      ' The .shx grows by 4 words, the 8 bytes of one entry, e.g. from 74 to 78; the in-memory
      ' header is updated before the file so both agree.
      Me.ShxHeader.FileLength = newcontentlength

      ' Append mode starts the writer at the end of the file, right after the last entry.
      shxstream = New FileStream(Me.ShapeFilePath & mShapeName & ".shx", FileMode.Append, FileAccess.Write, FileShare.Write)
      binarywriter = New BinaryWriter(shxstream, Encoding.BigEndianUnicode)
      'Seek to the end of the SHX file
      'Write the offset and content length
      binarywriter.Write(FlipBits(oldoffset))
      binarywriter.Write(FlipBits(recordlength))

      binarywriter.Close()
      shxstream.Close()

      shxstream = New FileStream(Me.ShapeFilePath & mShapeName & ".shx", FileMode.Open, FileAccess.Write, FileShare.Write)
      binarywriter = New BinaryWriter(shxstream, Encoding.BigEndianUnicode)
      ' Byte 24 is the length field, after the file code and the five zero integers.
      binarywriter.Seek(24, SeekOrigin.Begin)

      binarywriter.Write(FlipBits(newcontentlength))

      binarywriter.Close()
      shxstream.Close()
   End Sub

   ''' <summary>
   ''' Content length in 16-bit words, excluding the 8-byte record header: a point is 4 bytes of
   ''' type plus 16 of X and Y, so 10 words; polylines and polygons take 44 bytes of type, box and
   ''' counts (22 words), 2 words per part and 8 per point, so one part of five points is 22 + 2 +
   ''' 40 = 64 words. Other shape types match no Case and the function returns 0.
   ''' </summary>
   Private Function GetRecordLength(ByVal MultiObject As MultiObject) As Integer
      Select Case MultiObject.ShapeType
         Case ShapeTypeEnum.Point
            Return 10
         Case ShapeTypeEnum.MultiPoint
            Return 20 + MultiObject.NumberOfPoints * 8
         Case ShapeTypeEnum.PolyLine, ShapeTypeEnum.Polygon
            Return 22 + MultiObject.NumberOfParts * 2 + MultiObject.NumberOfPoints * 8
      End Select
   End Function

#Region "IDisposable Support"
   ''' <summary>
   ''' Suppresses finalization and then releases the readers and streams through the shared
   ''' overload.
   ''' </summary>
   Friend Overloads Sub Dispose() Implements IDisposable.Dispose
      GC.SuppressFinalize(Me)
      Dispose(True)
   End Sub

   ''' <summary>
   ''' Each reader is closed before its stream and every field is set to Nothing afterwards, so a
   ''' second call skips them.
   ''' </summary>
   Private Overloads Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
         If Not Me.mShpBinaryReader Is Nothing Then
            Me.mShpBinaryReader.Close()
            Me.mShpBinaryReader = Nothing
         End If
         If Not Me.mShpFileStream Is Nothing Then
            Me.mShpFileStream.Close()
            Me.mShpFileStream = Nothing
         End If
         If Not Me.mShxBinaryReader Is Nothing Then
            Me.mShxBinaryReader.Close()
            Me.mShxBinaryReader = Nothing
         End If
         If Not Me.mShxFileStream Is Nothing Then
            Me.mShxFileStream.Close()
            Me.mShxFileStream = Nothing
         End If
      End If

      MyBase.Finalize()
   End Sub
#End Region

End Class
#End Region
