''' <summary>
''' Reads a fixed 100-byte header from a BinaryReader in one pass and keeps the values for later
''' lookup. The header is nine Int32 fields followed by eight Double fields. The second to seventh
''' integers are byte-reversed through FlipBits, while the file code, version and shape type are
''' taken as BinaryReader reads them, which is little-endian. Every property is a plain get/set over
''' its field, so changing a value only changes this object.
''' </summary>
Friend Class Header

    ''' <summary>
    ''' Read without byte reversal, unlike the six integers that follow it.
    ''' </summary>
    Private mFileCode As Integer
    Private mUnused1 As Integer
    Private mUnused2 As Integer
    Private mUnused3 As Integer
    Private mUnused4 As Integer
    Private mUnused5 As Integer
    ''' <summary>
    ''' Holds the byte-reversed value exactly as read, with no unit conversion applied.
    ''' </summary>
    Private mFileLength As Integer
    Private mVersion As Integer
    Private mShapeType As Integer
    ''' <summary>
    ''' The eight doubles hold the X and Y bounds, then the Z range, then the M range, in the order
    ''' they are read.
    ''' </summary>
    Private mXMin As Double
    Private mYMin As Double
    Private mXMax As Double
    Private mYMax As Double
    Private mZMin As Double
    Private mZMax As Double
    Private mMMin As Double
    Private mMMax As Double

    ''' <summary>
    ''' The reader must already be positioned at the first header byte. Exactly 100 bytes are
    ''' consumed in this fixed order, and the reader is left open just past them. If fewer bytes
    ''' remain, the BinaryReader read calls throw EndOfStreamException.
    ''' </summary>
    Friend Sub New(ByVal BinaryReader As System.IO.BinaryReader)

        mFileCode = BinaryReader.ReadInt32
        ' Reversing the bytes turns a stored 00 00 00 10 into 16, where a plain ReadInt32 of the
        ' same bytes would give 268435456.
        mUnused1 = FlipBits(BinaryReader.ReadInt32)
        mUnused2 = FlipBits(BinaryReader.ReadInt32)
        mUnused3 = FlipBits(BinaryReader.ReadInt32)
        mUnused4 = FlipBits(BinaryReader.ReadInt32)
        mUnused5 = FlipBits(BinaryReader.ReadInt32)
        mFileLength = FlipBits(BinaryReader.ReadInt32)
        ' Version and shape type are read little-endian with no reversal.
        mVersion = BinaryReader.ReadInt32
        mShapeType = BinaryReader.ReadInt32
        mXMin = BinaryReader.ReadDouble
        mYMin = BinaryReader.ReadDouble
        mXMax = BinaryReader.ReadDouble
        mYMax = BinaryReader.ReadDouble
        mZMin = BinaryReader.ReadDouble
        mZMax = BinaryReader.ReadDouble
        mMMin = BinaryReader.ReadDouble
        mMMax = BinaryReader.ReadDouble

    End Sub

    ''' <summary>
    ''' Reverses the four bytes of the value. For example, 0x10000000 becomes 0x00000010, which is
    ''' 16, and applying it twice restores the input.
    ''' </summary>
    Private Function FlipBits(ByVal BitsToFlip As Integer) As Integer

        Dim myBytes() As Byte = BitConverter.GetBytes(BitsToFlip)
        Array.Reverse(myBytes, 0, myBytes.Length)
        Return BitConverter.ToInt32(myBytes, 0)

    End Function

    Friend Property [FileCode]() As Integer
        Get
            Return mFileCode
        End Get
        Set(ByVal value As Integer)
            mFileCode = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes mUnused1.
    ''' </summary>
    Friend Property [Unused12]() As Integer
        Get
            Return mUnused1
        End Get
        Set(ByVal value As Integer)
            mUnused1 = value
        End Set
    End Property

    Friend Property [Unused2]() As Integer
        Get
            Return mUnused2
        End Get
        Set(ByVal value As Integer)
            mUnused2 = value
        End Set
    End Property

    Friend Property [Unused3]() As Integer
        Get
            Return mUnused3
        End Get
        Set(ByVal value As Integer)
            mUnused3 = value
        End Set
    End Property

    Friend Property [Unused4]() As Integer
        Get
            Return mUnused4
        End Get
        Set(ByVal value As Integer)
            mUnused4 = value
        End Set
    End Property

    Friend Property [Unused5]() As Integer
        Get
            Return mUnused5
        End Get
        Set(ByVal value As Integer)
            mUnused5 = value
        End Set
    End Property

    Friend Property [FileLength]() As Integer
        Get
            Return mFileLength
        End Get
        Set(ByVal value As Integer)
            mFileLength = value
        End Set
    End Property

    Friend Property [Version]() As Integer
        Get
            Return mVersion
        End Get
        Set(ByVal value As Integer)
            mVersion = value
        End Set
    End Property

    Friend Property [ShapeType]() As Integer
        Get
            Return mShapeType
        End Get
        Set(ByVal value As Integer)
            mShapeType = value
        End Set
    End Property

    Friend Property [XMin]() As Double
        Get
            Return mXMin
        End Get
        Set(ByVal value As Double)
            mXMin = value
        End Set
    End Property

    Friend Property [YMin]() As Double
        Get
            Return mYMin
        End Get
        Set(ByVal value As Double)
            mYMin = value
        End Set
    End Property

    Friend Property [XMax]() As Double
        Get
            Return mXMax
        End Get
        Set(ByVal value As Double)
            mXMax = value
        End Set
    End Property

    Friend Property [YMax]() As Double
        Get
            Return mYMax
        End Get
        Set(ByVal value As Double)
            mYMax = value
        End Set
    End Property

    Friend Property [ZMin]() As Double
        Get
            Return mZMin
        End Get
        Set(ByVal value As Double)
            mZMin = value
        End Set
    End Property

    Friend Property [ZMax]() As Double
        Get
            Return mZMax
        End Get
        Set(ByVal value As Double)
            mZMax = value
        End Set
    End Property

    Friend Property [MMin]() As Double
        Get
            Return mMMin
        End Get
        Set(ByVal value As Double)
            mMMin = value
        End Set
    End Property

    Friend Property [MMax]() As Double
        Get
            Return mMMax
        End Get
        Set(ByVal value As Double)
            mMMax = value
        End Set
    End Property

End Class
