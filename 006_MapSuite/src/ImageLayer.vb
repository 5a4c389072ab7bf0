' Shows one georeferenced raster as a map layer. A path ending in .sid, .ecw, .jp2 or .jpeg2 is
' opened as a GeoImage; any other path is opened as a System.Drawing bitmap. Loading runs
' CreateNewLayer and then ReadWFile, which turns the six world-file values from
' GetRasterCoordinates into the image extent and pixel sizes. Draw maps the requested map extent
' to a pixel window, shifted by any offset from GetOffsetPointR. Bitmaps are scaled onto the
' canvas in one pass through a colour matrix, while GeoImages are cut into tiles by
' DrawGraphObject. The parameterless constructor loads nothing until PathFileName is set.
Imports MapSuiteGeoRaster
Imports GalriLix.Drawing
Imports MapSuiteCommon
Imports MapSuite.Geometry
Imports System.Drawing.Imaging


Public Class ImageLayer
    Inherits BaseLayer
    Implements IDisposable

#Region "Fields"

    Private mImagePath As String
    Private mImageName As String
    Private mPathFileName As String
    ''' <summary>
    ''' Upper-left and lower-right corners of the whole image in map units, filled by ReadWFile;
    ''' Draw, GetOffsetPointR and Extent read it.
    ''' </summary>
    Private mImageExtent As New RectangleR
    ''' <summary>
    ''' Holds the decoded bitmap for standard images; Draw replaces it on each call and disposes it
    ''' after drawing.
    ''' </summary>
    Private mBitmap As System.Drawing.Bitmap
    Private mActive As Boolean = True

    ''' <summary>
    ''' Map units per pixel, taken from world-file values 0 and 3. The vertical one is usually
    ''' negative, so most uses take its absolute value.
    ''' </summary>
    Private mHorizontalResolution As Double
    Private mVerticalResolution As Double

    ' Image Layer Properties
    Private mRed As Single
    Private mGreen As Single
    Private mBlue As Single
    ''' <summary>
    ''' mRed, mGreen and mBlue hold per-channel shifts in -255..255 from SetTranslation, and mAlpha
    ''' holds 0..255 from SetTransparency. GetImageAttributes divides each by 255 into the colour
    ''' matrix, so an alpha of 255 gives full opacity.
    ''' </summary>
    Private mAlpha As Single = 255
    Private mGrayScale As Boolean
    Private mNegative As Boolean
    Private mImageSectionAlpha As Single = 255
    Private mImageSectionNegative As Boolean
    Private mInsideStraightRectangle As Boolean = True
    ''' <summary>
    ''' Chooses the drawing path in Draw. It defaults to Standard, so a layer built with the
    ''' parameterless constructor takes the bitmap path.
    ''' </summary>
    Private mImageType As ImageType = ImageType.Standard
    Private mImageWidth As Integer
    Private mImageHeight As Integer
    ''' <summary>
    ''' Set only for GeoImage extensions. GetRasterCoordinates reads its embedded world file when
    ''' none sits beside the image, and DrawGraphObject pulls tiles from it.
    ''' </summary>
    Private mSidImage As GeoImage
    ''' <summary>
    ''' When set, it replaces the colour matrix built by GetImageAttributes for standard images, and
    ''' it is handed to DrawGraphObject for GeoImages.
    ''' </summary>
    Private mImageAttributes As ImageAttributes

    ''' <summary>
    ''' Native GDI release that DrawGraphObject calls on each HBITMAP made by GetHbitmap, once
    ''' FromHBitmap has taken its pixels.
    ''' </summary>
    Private Declare Function DeleteObject Lib "coredll.dll" (ByVal hObject As IntPtr) As Boolean
#End Region ' Fields

#Region "Properties - standard approach"

    ''' <summary>
    ''' get or set if layer is active
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Active() As Boolean
        Get
            Return mActive
        End Get
        Set(ByVal Value As Boolean)
            mActive = Value
        End Set
    End Property

    Public ReadOnly Property HorizontalResolution() As Double
        Get
            Return mHorizontalResolution
        End Get
    End Property
    Public ReadOnly Property VerticalResolution() As Double
        Get
            Return mVerticalResolution
        End Get
    End Property

#End Region ' Properties

#Region "Properties - RoxLayer extra"

    Private mRenderTime As Double
    Public ReadOnly Property RenderTime() As Double
        Get
            Return Me.mRenderTime
        End Get
    End Property
    ''' <summary>
    ''' Draw calls this at its end with the timer's elapsed time rounded to four decimals, so
    ''' RenderTime reports the most recent draw.
    ''' </summary>
    Friend Sub setRenderTime(ByVal Value As Double)
        mRenderTime = Value
    End Sub

    ' Single layer offset properties
    Private mXOffset As Double
    ''' <summary>
    ''' XOffset and YOffset move the image on the map and are measured in OffsetUnit. Draw applies
    ''' them only when at least one is nonzero, after GetOffsetPointR converts them to the map's
    ''' unit.
    ''' </summary>
    Public Property XOffset() As Double
        Get
            Return mXOffset
        End Get
        Set(ByVal Value As Double)
            mXOffset = Value
        End Set
    End Property

    Private mYOffset As Double
    Public Property YOffset() As Double
        Get
            Return mYOffset
        End Get
        Set(ByVal Value As Double)
            mYOffset = Value
        End Set
    End Property


    Private mOffsetUnit As MapLengthUnits
    Public Property OffsetUnit() As MapLengthUnits
        Get
            Return mOffsetUnit
        End Get
        Set(ByVal Value As MapLengthUnits)
            mOffsetUnit = Value
        End Set
    End Property


    ''' <summary>
    ''' A non-Nothing value means GrayScale, Negative, SetTranslation and SetTransparency have no
    ''' effect on standard images, because GetImageAttributes returns this value as is.
    ''' </summary>
    Public Property ImageAttributes() As ImageAttributes
        Get
            Return mImageAttributes
        End Get
        Set(ByVal Value As ImageAttributes)
            mImageAttributes = Value
        End Set
    End Property
#End Region '  RoxLayer extra

#Region "MapShed Extentsion"

    ''' <summary>
    ''' Defaults to None. With Scale, the thresholds compare against the map scale; with a length
    ''' unit or DecimalDegrees, they compare against the view's width.
    ''' </summary>
    Private mThresholdUnit As ThresholdUnits = ThresholdUnits.None
    Public Property ThresholdUnit() As ThresholdUnits
        Get
            Return mThresholdUnit
        End Get
        Set(ByVal value As ThresholdUnits)
            mThresholdUnit = value
        End Set
    End Property

    ''' <summary>
    ''' The default is very large, so with a lower bound of zero any nonnegative measure of the view
    ''' passes the range test.
    ''' </summary>
    Private mUpperThreshold As Double = 1.7976931348623158E+307
    Public Property UpperThreshold() As Double
        Get
            Return mUpperThreshold
        End Get
        Set(ByVal value As Double)
            mUpperThreshold = value
        End Set
    End Property

    Private mLowerThreshold As Double = 0
    Public Property LowerThreshold() As Double
        Get
            Return mLowerThreshold
        End Get
        Set(ByVal value As Double)
            mLowerThreshold = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the current view's scale or width lies within
    ''' LowerThreshold..UpperThreshold, both ends inclusive. Example: with Scale, lower 0 and upper
    ''' 5000, a view measuring 2500 passes and one measuring 6000 fails.
    ''' </summary>
    Friend Function IsThresholdWithinCurrentExtent(ByVal StraightRectangle As StraightRectangle, ByVal MapUnit As MapLengthUnits, ByVal MapWidth As Integer) As Boolean
        Dim currentThreshold As Double
        Dim thresholdLengthUnit As MapLengthUnits

        ' Takes this short cut only when the upper bound equals Double.MaxValue exactly and the
        ' lower bound is zero; any other pair goes through the measurement below.
        If mUpperThreshold = Double.MaxValue And mLowerThreshold = 0 Then
            Return True
        Else

            If ThresholdUnit = ThresholdUnits.Scale Then
                ' The scale comes from MapGeometry.GetScale, using the whole view rectangle and
                ' the map's pixel width.
                currentThreshold = MapGeometry.GetScale(96, MapWidth, StraightRectangle.ToRectangleR, MapUnit)
            Else

                ' Maps each length threshold unit to the matching MapLengthUnits value used for
                ' the conversion below.
                Select Case ThresholdUnit
                    Case ThresholdUnits.feet
                        thresholdLengthUnit = MapLengthUnits.feet
                    Case ThresholdUnits.inches
                        thresholdLengthUnit = MapLengthUnits.inches
                    Case ThresholdUnits.kilometres
                        thresholdLengthUnit = MapLengthUnits.kilometres
                    Case ThresholdUnits.metres
                        thresholdLengthUnit = MapLengthUnits.metres
                    Case ThresholdUnits.miles
                        thresholdLengthUnit = MapLengthUnits.miles
                    Case ThresholdUnits.yards
                        thresholdLengthUnit = MapLengthUnits.yards
                End Select

                ' Projected map: the view width is the distance from the upper-left to the
                ' upper-right corner, converted from the map's unit into the threshold's unit.
                If MapUnit <> MapLengthUnits.DecimalDegrees Then
                    currentThreshold = Geometry.Conversion.ConvertMeasureUnits(MapGeometry.GetDistanceBetweenTwoPointShapes(StraightRectangle.UpperLeftPoint, StraightRectangle.UpperRightPoint), MapUnit, thresholdLengthUnit)
                Else
                    ' Geographic map with a length threshold: the width is measured between the
                    ' midpoints of the left and right edges, at half the view's height, and
                    ' returned in the threshold unit.
                    If ThresholdUnit <> ThresholdUnits.DecimalDegrees Then
                        Dim pointOne As New PointShape
                        Dim pointTwo As New PointShape

                        pointOne.X = StraightRectangle.UpperLeftPoint.X
                        pointOne.Y = StraightRectangle.LowerLeftPoint.Y + ((StraightRectangle.UpperLeftPoint.Y - StraightRectangle.LowerLeftPoint.Y) / 2)

                        pointTwo.X = StraightRectangle.LowerRightPoint.X
                        pointTwo.Y = StraightRectangle.LowerRightPoint.Y + (StraightRectangle.UpperRightPoint.Y - StraightRectangle.LowerRightPoint.Y) / 2

                        currentThreshold = DecimalDegrees.GetDistanceFromDecimalDegrees(pointTwo, pointOne, thresholdLengthUnit)
                    Else
                        ' Both in degrees: the rectangle's width is used directly, with no
                        ' conversion.
                        currentThreshold = StraightRectangle.Width
                    End If
                End If
            End If

            If mUpperThreshold >= currentThreshold And mLowerThreshold <= currentThreshold Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

#End Region

#Region "Constructors"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Throws before loading anything when the file is missing, so a layer built this way has its
    ''' extent read once construction returns.
    ''' </summary>
    Public Sub New(ByVal PathFileName As String)
        If IO.File.Exists(PathFileName) Then
            CreateNewLayer(PathFileName)
        Else
            Throw New Exception("Image File Does Not Exist - " & PathFileName)
        End If
    End Sub
#End Region ' Constructors

#Region "File Methods"

    Private Sub CreateNewLayer(ByVal PathFileName As String)
        mImagePath = IO.Path.GetDirectoryName(PathFileName)
        ' Drops the last four characters of the file name, which fits a dot plus a three-letter
        ' extension: photo.tif becomes photo.
        mImageName = IO.Path.GetFileName(PathFileName).Substring(0, IO.Path.GetFileName(PathFileName).Length - 4)
        mPathFileName = PathFileName

        ' These checks ignore case, so ".SID" is a GeoImage too. mSidImage must be set before
        ' ReadWFile, because the world-file fallback depends on it.
        Dim LowerPathFileName As String = mPathFileName.ToLower
        If LowerPathFileName.EndsWith(".sid") Or LowerPathFileName.EndsWith(".ecw") Or LowerPathFileName.EndsWith(".jp2") Or LowerPathFileName.EndsWith(".jpeg2") Then
            ' GeoImages report their own width and height, and no System.Drawing bitmap is loaded
            ' for them here.
            mSidImage = New GeoImage
            mSidImage.LoadFile(PathFileName)
            mImageType = ImageType.MrSid
            mImageWidth = mSidImage.GetWidth
            mImageHeight = mSidImage.GetHeight
        Else
            ' Standard images are decoded here only to learn their pixel size; Draw loads the file
            ' again when it draws.
            mBitmap = New System.Drawing.Bitmap(PathFileName)
            mImageWidth = mBitmap.Width
            mImageHeight = mBitmap.Height
            mImageType = ImageType.Standard

        End If

        '''   Read and process W-file
        ReadWFile()
    End Sub

    ''' <summary>
    ''' Returns six world-file values in file order. It first tries the full extension plus w
    ''' (map.tif gives map.tifw), then the three-letter form.
    ''' </summary>
    Private Function GetRasterCoordinates(ByVal RasterPathFileName As String) As Single()
        'Known World File suffixes: tfw,jgw,gfw,tifw,bpw, pgw, rdw, gpw, pnw, and imgw.
        Dim RasterName As String = System.IO.Path.GetFileNameWithoutExtension(RasterPathFileName)
        Dim RasterSuffix As String = System.IO.Path.GetExtension(RasterPathFileName) & "w"
        'Construct the W-file name with file extension changed to *.??w.
        Dim WFilePathFileName As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(RasterPathFileName), RasterName & RasterSuffix)

        Dim SR As System.IO.StreamReader
        Dim RasterCoords As Single()
        Dim RowCoord As Integer
        Dim CellCoords As String
        Dim RowCount As Integer

        Dim RasterCoordinates As Single()

        If Not System.IO.File.Exists(WFilePathFileName) Then
            ' From .tifw, this takes the first and third extension letters plus w, so t, f and w
            ' give map.tfw; .jpg gives jgw.
            RasterSuffix = RasterSuffix.Substring(1, 1) & RasterSuffix.Substring(3, 1) & "w"
            WFilePathFileName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(RasterPathFileName), RasterName & "." & RasterSuffix)
            'file name of alternate world file
            '*****************************************************************************************************
            'returned files from distributors place the raster files
            '(*.tif) in a sub-folder called tif_files. They claim they moved all the files in the root designated
            'by their customers, along with the world files (*.??w), into tif_files to facilitate data migrating.
            '*****************************************************************************************************
        End If

        ' Six slots, indexes 0 to 5, are filled in the order of the world file's lines.
        ReDim RasterCoords(5)
        If System.IO.File.Exists(WFilePathFileName) Then
            SR = System.IO.File.OpenText(WFilePathFileName)
            RowCoord = 0
            ' Reads until six values are filled, with a period for the decimal point whatever
            ' the culture. A value that does not convert to Single throws FormatException.
            Do
                ' RowCount counts every line read, blank or not, while RowCoord counts filled
                ' slots.
                RowCount += 1
                ' If the file ends before six values are read, ReadLine returns Nothing and Trim
                ' throws NullReferenceException.
                CellCoords = SR.ReadLine()
                If CellCoords.Trim() <> "" Then
                    RasterCoords(RowCoord) = Single.Parse(CellCoords.Trim(), Globalization.CultureInfo.InvariantCulture)
                ElseIf RowCount <> 100 Then
                    Continue Do
                End If

                RowCoord += 1

                ' Stops after the sixth value; any later lines are left unread.
                If RowCoord > 5 Then
                    Exit Do
                End If
                'world files, written by Autocad utility AutoWorld or GeoClick, are of pre-<cr><lf> era and end file with <cr> '
            Loop
            SR.Close()


        Else
            ' Without a world file on disk, only a GeoImage can still supply coordinates, taken
            ' from those stored in the image.
            If mSidImage Is Nothing Then
                Throw New Exception("Images must be accompanied with world files.  We were unable to find a world file for " & RasterName)
            Else
                RasterCoordinates = mSidImage.GetWorldFile.ToArray
                If RasterCoordinates Is Nothing Then
                    Throw New Exception("No world file information in file. Images must be accompanied with world files.  We were unable to find a world file for " & RasterName)
                Else
                    ' ReadWFile reads indexes 0 to 5, so the embedded array must hold at least six
                    ' values.
                    RasterCoords = RasterCoordinates
                End If
            End If
        End If

        Return RasterCoords
    End Function

    ''' <summary>
    ''' Turns the world-file values into mImageExtent and the two resolutions. Values 1 and 2 are
    ''' the rotation terms and are not read, so the extent is axis-aligned.
    ''' </summary>
    Private Sub ReadWFile()
        Dim RasterCoords As Single() = New Single(5) {}
        Dim UpperLeftPoint As New PointShape
        Dim LowerRightPoint As New PointShape
        RasterCoords = GetRasterCoordinates(mPathFileName)

        ''' Process GIS(relative) info or top-left
        ''' and bottom-right coordinates contained in the W-file.
        Dim xoffset As Double = RasterCoords(4)
        ' Values 4 and 5 are the map position of the centre of the upper-left pixel, following the
        ' world-file layout.
        Dim yoffset As Double = RasterCoords(5)

        mHorizontalResolution = RasterCoords(0)
        mVerticalResolution = RasterCoords(3)

        ' Half a pixel is subtracted in X and added in Y to move from that pixel's centre to the
        ' image's outer corner. Example: resolutions 2 and -2 with centre (1001, 5999) give the
        ' corner (1000, 6000).
        UpperLeftPoint.X = xoffset - (mHorizontalResolution / 2)
        UpperLeftPoint.Y = yoffset + (Math.Abs(mVerticalResolution) / 2)

        ' Continuing the example, a 100 by 50 image gives a lower-right corner of (1200, 5900).
        LowerRightPoint.X = UpperLeftPoint.X + mHorizontalResolution * mImageWidth
        LowerRightPoint.Y = UpperLeftPoint.Y - (Math.Abs(mVerticalResolution) * mImageHeight)

        '''Create extent defining 2 corners: upper left and lower right.
        mImageExtent.UpperLeftPoint = UpperLeftPoint.ToPointR
        mImageExtent.LowerRightPoint = LowerRightPoint.ToPointR

    End Sub
#End Region

#Region "Methods"

    ' ******************************************************************************************************
    ' WARNING:
    ' ******************************************************************************************************
    ' the PathFileName Setter is no longer used.  This should be removed in the next build
    ' ******************************************************************************************************
    Public Property PathFileName() As String
        Get
            Return mPathFileName
        End Get
        Set(ByVal value As String)
            ' Reloads the whole layer, including a new world-file read, without checking that the
            ' file exists; a missing file surfaces as whatever error the load raises.
            CreateNewLayer(value)
        End Set
    End Property

    Public ReadOnly Property ImagePath() As String
        Get
            Return mImagePath
        End Get
    End Property


    Public ReadOnly Property ImageName() As String
        Get
            Return mImageName
        End Get
    End Property


    ' ---------------------- API Ready -------------------------------
    'Returns the RectangleR Image extent of
    'a ImageLayer
    Public ReadOnly Property Extent() As RectangleR
        Get
            Return mImageExtent
        End Get
    End Property


    ''' <summary>
    ''' Clears the colour shifts, grayscale and negative. Alpha is also set to 0, which
    ''' GetImageAttributes turns into an alpha scale of 0 for standard images until SetTransparency
    ''' is called.
    ''' </summary>
    Public Sub SetDefault()
        mRed = 0
        mGreen = 0
        mBlue = 0
        mAlpha = 0
        mGrayScale = False
        mNegative = False

    End Sub

    '*****************Enables Gray Scale***********************************
    Public Property GrayScale() As Boolean
        Get
            Return mGrayScale
        End Get
        Set(ByVal value As Boolean)
            mGrayScale = value
        End Set
    End Property

    '*******************Supports negative image*******************************
    Public Property Negative() As Boolean
        Get
            Return mNegative
        End Get
        Set(ByVal Value As Boolean)
            ' Setting either value also clears the red, green and blue shifts.
            mNegative = Value
            mRed = 0
            mGreen = 0
            mBlue = 0
        End Set
    End Property

    '******************Sets Transparency on a selected layer*****************
    Public Sub SetTransparency(ByVal Alpha As Single)
        ' Clamped to 0..255: 300 becomes 255, -5 becomes 0, and 128 yields an alpha scale near 0.5
        ' in the matrix.
        If Alpha > 255 Then
            mAlpha = 255
        ElseIf Alpha < 0 Then
            mAlpha = 0
        Else
            mAlpha = Alpha
        End If
    End Sub

    Public Sub SetTranslation(ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single)
        ' Each channel is clamped to -255..255 on its own. Divided by 255 later, -255 removes a
        ' whole channel's brightness and 255 adds it.
        If Red > 255 Then
            mRed = 255
        ElseIf Red < -255 Then
            mRed = -255
        Else
            mRed = Red
        End If

        If Green > 255 Then
            mGreen = 255
        ElseIf Green < -255 Then
            mGreen = -255
        Else
            mGreen = Green
        End If

        If Blue > 255 Then
            mBlue = 255
        ElseIf Blue < -255 Then
            mBlue = -255
        Else
            mBlue = Blue
        End If

    End Sub

    ''' <summary>
    ''' Draws nothing, but still records the render time, when the image extent does not overlap
    ''' MapExtent. The branch taken depends on mImageType, which is fixed at load.
    ''' </summary>
    Friend Sub Draw(ByVal G As GraphicsX, ByVal MapExtent As StraightRectangle, ByVal MapWidth As Integer, ByVal MapHeight As Integer, ByVal MapUnit As MapLengthUnits)
        Dim RenderTimer As New Stopwatch
        Dim ImageExtent As New StraightRectangle(mImageExtent.UpperLeftPoint.X, mImageExtent.UpperLeftPoint.Y, mImageExtent.LowerRightPoint.X, mImageExtent.LowerRightPoint.Y)
        Dim width As Double
        Dim cutWidth As Double
        Dim cutHeight As Double

        '''Start the timer.
        RenderTimer.Start("")

        'Draw the image based on MapExtent
        If ImageExtent.DoesOverLap(MapExtent) Then

            If mImageType = ImageType.Standard Then
                Dim srcX As Double
                Dim srcY As Double
                Dim endX As Double
                Dim endY As Double

                If mXOffset = 0 And mYOffset = 0 Then
                    ' Linear map-to-pixel mapping: the map coordinate minus the image corner,
                    ' times pixels per map unit. Y has a negative denominator because the lower
                    ' edge lies below the upper one. Example: an image of 100 by 50 pixels at
                    ' (1000, 6000)-(1200, 5900) and a view of (1050, 5980)-(1150, 5930) give srcX
                    ' 25, srcY 10, endX 75 and endY 35.
                    srcX = (MapExtent.UpperLeftPoint.X - mImageExtent.UpperLeftPoint.X) * (mImageWidth / (mImageExtent.LowerRightPoint.X - mImageExtent.UpperLeftPoint.X))
                    srcY = (MapExtent.UpperLeftPoint.Y - mImageExtent.UpperLeftPoint.Y) * (mImageHeight / (mImageExtent.LowerRightPoint.Y - mImageExtent.UpperLeftPoint.Y))
                    endX = (MapExtent.LowerRightPoint.X - mImageExtent.UpperLeftPoint.X) * (mImageWidth / (mImageExtent.LowerRightPoint.X - mImageExtent.UpperLeftPoint.X))
                    endY = (MapExtent.LowerRightPoint.Y - mImageExtent.UpperLeftPoint.Y) * (mImageHeight / (mImageExtent.LowerRightPoint.Y - mImageExtent.UpperLeftPoint.Y))
                Else
                    Dim OffsetPointR As PointR = GetOffsetPointR(MapUnit)
                    Dim OffsetX As Double = OffsetPointR.X
                    Dim OffsetY As Double = OffsetPointR.Y
                    ' The offset is added to both image corners, so it cancels in the scale factor
                    ' and only moves the origin of the mapping.
                    srcX = (MapExtent.UpperLeftPoint.X - (mImageExtent.UpperLeftPoint.X + OffsetX)) * (mImageWidth / ((mImageExtent.LowerRightPoint.X + OffsetX) - (mImageExtent.UpperLeftPoint.X + OffsetX)))
                    srcY = (MapExtent.UpperLeftPoint.Y - (mImageExtent.UpperLeftPoint.Y + OffsetY)) * (mImageHeight / ((mImageExtent.LowerRightPoint.Y + OffsetY) - (mImageExtent.UpperLeftPoint.Y + OffsetY)))
                    endX = (MapExtent.LowerRightPoint.X - (mImageExtent.UpperLeftPoint.X + OffsetX)) * (mImageWidth / ((mImageExtent.LowerRightPoint.X + OffsetX) - (mImageExtent.UpperLeftPoint.X + OffsetX)))
                    endY = (MapExtent.LowerRightPoint.Y - (mImageExtent.UpperLeftPoint.Y + OffsetY)) * (mImageHeight / ((mImageExtent.LowerRightPoint.Y + OffsetY) - (mImageExtent.UpperLeftPoint.Y + OffsetY)))
                End If

                ' These values are not clamped, so the source rectangle may reach past the
                ' bitmap's edges when the view extends beyond the image.
                width = endX - srcX
                cutHeight = endY - srcY
                ' The bitmap is obtained again from PathFileName on every draw, so the file must
                ' still be readable when Draw runs.
                mBitmap = ImageFast.FastFromFile(PathFileName)

                Try
                    ' The cut is scaled onto the whole canvas; parts of it outside the image stay clear.
                    Using cut As New BitmapX(MapWidth, MapHeight)
                        Using cutGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(cut.ToBitmap)
                            ' The source window, in bitmap pixels, is scaled to the full MapWidth
                            ' by MapHeight destination, with the colour matrix from
                            ' GetImageAttributes applied.
                            cutGraphics.DrawImage(mBitmap, New Rectangle(0, 0, MapWidth, MapHeight), CSng(srcX), CSng(srcY), CSng(width), CSng(cutHeight), GraphicsUnit.Pixel, GetImageAttributes())
                        End Using
                        G.DrawImage(cut, New System.Drawing.Point(0, 0))
                    End Using
                Catch ex As Exception
                    ' Any drawing error is rethrown wrapped, with the original kept as the inner
                    ' exception.
                    Throw New Exception("ImageLayer.Draw Failed", ex)
                End Try

                '' --------------------------------------------------------------------
                '' Dispose the Bitmap and Free the Memory
                '' 
                mBitmap.Dispose()
                ' The bitmap is released right after drawing and a full collection is forced, so
                ' the decoded image is not kept between draws.
                System.GC.Collect()
                '' 
                '' --------------------------------------------------------------------

            ElseIf mImageType = ImageType.MrSid Then

                Dim srcX As Double
                Dim srcY As Double
                Dim endX As Double
                Dim endY As Double
                If mXOffset = 0 And mYOffset = 0 Then
                    ' The GeoImage path works in image pixels, dividing map distances by the
                    ' absolute resolutions; rows count down from the image's top edge. Example:
                    ' resolution 2, image corner (1000, 6000) and view corner (990, 5990) give
                    ' srcX -5, clamped to 0, and srcY 5.
                    srcY = (mImageExtent.UpperLeftPoint.Y - MapExtent.UpperLeftPoint.Y) / Math.Abs(mVerticalResolution)
                    endY = (mImageExtent.UpperLeftPoint.Y - MapExtent.LowerRightPoint.Y) / Math.Abs(mVerticalResolution)
                    srcX = (MapExtent.UpperLeftPoint.X - mImageExtent.UpperLeftPoint.X) / Math.Abs(mHorizontalResolution)
                    endX = (MapExtent.LowerRightPoint.X - mImageExtent.UpperLeftPoint.X) / Math.Abs(mHorizontalResolution)
                    ' Unlike the bitmap path, the window is clamped to the image, so only pixels
                    ' that exist are requested.
                    If srcY < 0 Then
                        srcY = 0
                    End If
                    If endY > mSidImage.GetHeight() Then
                        endY = mSidImage.GetHeight
                    End If
                    If srcX < 0 Then
                        srcX = 0
                    End If
                    If endX > mSidImage.GetWidth() Then
                        endX = mSidImage.GetWidth
                    End If

                    cutWidth = endX - srcX
                    cutHeight = endY - srcY

                    Dim ULLocation As New PointShape
                    Dim URLocation As New PointShape
                    Dim srcULLocation As GalriLix.Drawing.PointF
                    Dim srcURLocation As GalriLix.Drawing.PointF
                    ' The clamped window is turned back into map coordinates and then into canvas
                    ' pixels. URLocation holds the window's lower-right corner, so the difference
                    ' between the two points is the on-screen size.
                    ULLocation.X = mImageExtent.UpperLeftPoint.X + srcX * Math.Abs(mHorizontalResolution)
                    ULLocation.Y = mImageExtent.UpperLeftPoint.Y - srcY * Math.Abs(mVerticalResolution)
                    URLocation.X = mImageExtent.UpperLeftPoint.X + endX * Math.Abs(mHorizontalResolution)
                    URLocation.Y = mImageExtent.UpperLeftPoint.Y - endY * Math.Abs(mVerticalResolution)
                    srcULLocation = MapGeometry.ToCanvasCoordinates(MapExtent.ToRectangleR, MapWidth, MapHeight, ULLocation.X, ULLocation.Y)
                    srcURLocation = MapGeometry.ToCanvasCoordinates(MapExtent.ToRectangleR, MapWidth, MapHeight, URLocation.X, URLocation.Y)
                    Dim screenWidth As Integer
                    Dim screenHeight As Integer
                    screenWidth = CInt(srcURLocation.X - srcULLocation.X)
                    screenHeight = CInt(srcURLocation.Y - srcULLocation.Y)

                    ' The screen size goes in as DrawGraphObject's MapWidth and MapHeight, the
                    ' pixel window as ImageWidth and ImageHeight, its corner as ULX and ULY, and
                    ' the canvas corner as UpperLeftX and UpperLeftY.
                    DrawGraphObject(G, screenWidth, screenHeight, cutWidth, cutHeight, srcX, srcY, srcULLocation.X, srcULLocation.Y, mImageAttributes)
                Else
                    Dim OffsetPointR As PointR = GetOffsetPointR(MapUnit)
                    Dim OffsetX As Double = OffsetPointR.X
                    Dim OffsetY As Double = OffsetPointR.Y

                    ' Same steps as above, with the image origin moved by the converted offset.
                    srcY = (mImageExtent.UpperLeftPoint.Y + OffsetY - MapExtent.UpperLeftPoint.Y) / Math.Abs(mVerticalResolution)
                    endY = (mImageExtent.UpperLeftPoint.Y + OffsetY - MapExtent.LowerRightPoint.Y) / Math.Abs(mVerticalResolution)
                    srcX = (MapExtent.UpperLeftPoint.X - (mImageExtent.UpperLeftPoint.X + OffsetX)) / Math.Abs(mHorizontalResolution)
                    endX = (MapExtent.LowerRightPoint.X - (mImageExtent.UpperLeftPoint.X + OffsetX)) / Math.Abs(mHorizontalResolution)
                    If srcY < 0 Then
                        srcY = 0
                    End If
                    If endY > mSidImage.GetHeight() Then
                        endY = mSidImage.GetHeight
                    End If
                    If srcX < 0 Then
                        srcX = 0
                    End If
                    If endX > mSidImage.GetWidth() Then
                        endX = mSidImage.GetWidth
                    End If

                    cutWidth = endX - srcX
                    cutHeight = endY - srcY

                    Dim ULLocation As New PointShape
                    Dim URLocation As New PointShape
                    Dim srcULLocation As GalriLix.Drawing.PointF
                    Dim srcURLocation As GalriLix.Drawing.PointF
                    ULLocation.X = mImageExtent.UpperLeftPoint.X + OffsetX + srcX * Math.Abs(mHorizontalResolution)
                    ULLocation.Y = mImageExtent.UpperLeftPoint.Y + OffsetY - (srcY * Math.Abs(mVerticalResolution))
                    URLocation.X = mImageExtent.UpperLeftPoint.X + OffsetX + (endX * Math.Abs(mHorizontalResolution))
                    URLocation.Y = mImageExtent.UpperLeftPoint.Y + OffsetY - (endY * Math.Abs(mVerticalResolution))
                    srcULLocation = MapGeometry.ToCanvasCoordinates(MapExtent.ToRectangleR, MapWidth, MapHeight, ULLocation.X, ULLocation.Y)
                    srcURLocation = MapGeometry.ToCanvasCoordinates(MapExtent.ToRectangleR, MapWidth, MapHeight, URLocation.X, URLocation.Y)
                    Dim screenWidth As Integer
                    Dim screenHeight As Integer
                    screenWidth = CInt(srcURLocation.X - srcULLocation.X)
                    screenHeight = CInt(srcURLocation.Y - srcULLocation.Y)

                    DrawGraphObject(G, screenWidth, screenHeight, cutWidth, cutHeight, srcX, srcY, srcULLocation.X, srcULLocation.Y, mImageAttributes)
                End If

            End If
        End If
        ''-------------------------------------------------------------------
        '''Stop the timer and save results.
        RenderTimer.Done()
        setRenderTime(Math.Round(RenderTimer.ElapsedTime, 4))


        ''-------------------------------------------------------------------
    End Sub

    ' ******************************************************************************************************
    ' Public Billboard Implementation
    ' ******************************************************************************************************
    ' NOTE - Needs to be analyzed to see if this is still needed in addition to moving to Worker Class

    Public Sub DrawGraphObject(ByVal G As GraphicsX, _
                               ByVal MapWidth As Integer, _
                               ByVal MapHeight As Integer, _
                               ByVal ImageWidth As Double, _
                               ByVal ImageHeight As Double, _
                               ByVal ULX As Double, _
                               ByVal ULY As Double, _
                               ByVal UpperLeftX As Double, _
                               ByVal UpperLeftY As Double, _
                               ByVal imgAttributes As ImageAttributes)

        Dim CutWidth As Double
        Dim CutHeight As Double
        Dim ScreenPoint As PointShape
        Dim MarginFactor As Double
        Dim TotHor As Integer
        Dim TotVer As Integer
        Dim bmp As System.Drawing.Bitmap
        Dim ImgW As Single
        Dim ImgH As Single
        Dim UnCutHeight As Double
        Dim UnCutUpperLeftY As Double
        ' Splits the screen area into tiles of at most 1000 by 1000 pixels. CutHorFactor and
        ' MarginFactor count 1000-pixel steps, so CutWidth and CutHeight are the source pixels per
        ' full tile. Example: MapWidth 2500 and ImageWidth 5000 give 3 columns of 2000 source
        ' pixels each, before the last one is trimmed.
        Dim CutHorFactor As Double = MapWidth / 1000
        MarginFactor = MapHeight / 1000
        TotHor = CInt(Math.Ceiling(MapWidth / 1000))
        TotVer = CInt(Math.Ceiling(MapHeight / 1000))

        ImgW = 1000
        ImgH = 1000

        CutWidth = ImageWidth / CutHorFactor
        CutHeight = ImageHeight / MarginFactor
        UnCutHeight = CutHeight
        UnCutUpperLeftY = ULY

        ScreenPoint = New PointShape

        ''' 7th param. is destination Width, hence the ImgW/CutHorFactor operation
        For h As Integer = 0 To TotHor - 1
            ' The last column takes the remainder: in the example, 5000 - 2000*2 = 1000 source
            ' pixels are drawn onto 2500 - 2000 = 500 screen pixels.
            If h = TotHor - 1 Then
                CutWidth = ImageWidth - CutWidth * h
                ImgW = MapWidth - (ImgW * h)
            End If

            For v As Integer = 0 To TotVer - 1
                ' The last row follows the same remainder rule. Other rows restore the full-tile
                ' sizes, which the previous column's last row overwrote.
                If v = TotVer - 1 Then
                    CutHeight = ImageHeight - (CutHeight * v)
                    ImgH = MapHeight - (ImgH * v)
                Else
                    CutHeight = UnCutHeight
                    ImgH = 1000
                End If

                ' The tile's centre in source pixels is passed to GetScaledBitmap together with
                ' its source size and output size.
                ScreenPoint = New PointShape(ULX + CutWidth / 2, ULY + CutHeight / 2)
                ' ********************************************
                ' SidGeo Ignores the Image Attributes
                ' NO OFFSET
                ' ********************************************
                bmp = mSidImage.GetScaledBitmap(CInt(ScreenPoint.X), CInt(ScreenPoint.Y), CInt(CutWidth), CInt(CutHeight), CInt(ImgW), CInt(ImgH))

                ' ******************************************************************
                ' Began changing graphics to accommodate GalriLix Library
                ' ******************************************************************
                ' One Change Made in XRoss - Calling Bitmap FromHBitmap Changed to FromHBitmap

                Dim cachedImageBitmap As New BitmapX(bmp.Width, bmp.Height)
                ' The GDI handle from GetHbitmap is freed as soon as FromHBitmap has taken it, so
                ' each tile's handle lives only for this step.
                Dim hBitmap As IntPtr = bmp.GetHbitmap()
                cachedImageBitmap.FromHBitmap(hBitmap)
                DeleteObject(hBitmap)


                ' Each tile is placed 1000 screen pixels further right per column and further down
                ' per row, measured from the canvas corner.
                G.DrawImage(cachedImageBitmap, New System.Drawing.Point(CInt(UpperLeftX + 1000 * h), CInt(UpperLeftY + 1000 * v)))


                ' ******************************************************************
                ' Ended changing graphics to accommodate GalriLix Library
                ' ******************************************************************

                If v = TotVer - 1 Then
                    ULY = UpperLeftY
                Else
                    ' The next row starts where this row's source slice ended.
                    ULY = ULY + CutHeight
                End If

            Next v

            ' The next column starts after this column's source width.
            ULX = ULX + CutWidth
        Next h
        bmp.Dispose()


    End Sub


    ''' <summary>
    ''' The ImageAttributes set on the layer, else a colour matrix made of GrayScale, Negative,
    ''' SetTranslation and SetTransparency.
    ''' </summary>
    Private Function GetImageAttributes() As ImageAttributes
        If mImageAttributes IsNot Nothing Then Return mImageAttributes
        ' Standard luma weights: with GrayScale, every output channel receives the same weighted
        ' sum of red, green and blue.
        Dim Gray As Single() = {0.299F, 0.587F, 0.114F}
        Dim Shift As Single() = {mRed, mGreen, mBlue}
        ' A new ColorMatrix starts as identity, so only the cells written below change. GDI+
        ' multiplies each pixel's r, g, b, a, 1 row by it.
        Dim Matrix As New ColorMatrix
        Dim Sign As Single = 1
        Dim Offset As Single = 0
        ' Negative flips each channel to 1 minus its value, using sign -1 on the colour cells and
        ' 1 in the translation row.
        If mNegative Then
            Sign = -1
            Offset = 1
        End If
        For Row As Integer = 0 To 2
            For Col As Integer = 0 To 2
                If mGrayScale Then
                    Matrix(Row, Col) = Sign * Gray(Row)
                ElseIf Row = Col Then
                    Matrix(Row, Col) = Sign
                End If
            Next
            ' Row 4 is the translation row. Example: Negative with a red shift of 51 gives 1.2
            ' here, so a red of 0.3 becomes -0.3 + 1.2 = 0.9.
            Matrix(4, Row) = Offset + Shift(Row) / 255
        Next
        ' Alpha scale from SetTransparency; the default of 255 keeps full opacity.
        Matrix(3, 3) = mAlpha / 255
        Dim Attributes As New ImageAttributes
        Attributes.SetColorMatrix(Matrix)
        Return Attributes
    End Function

    ''' <summary>
    ''' Converts XOffset and YOffset from OffsetUnit into map units. A projected map uses a plain
    ''' unit conversion. A geographic map with a length offset converts to degrees around the
    ''' image's centre, and degree offsets on a geographic map pass through unchanged.
    ''' </summary>
    Private Function GetOffsetPointR(ByVal MapUnit As MapLengthUnits) As PointR
        Dim ImageOffsetPoint As New PointR
        Dim OffsetX As Double
        Dim OffsetY As Double
        If MapUnit <> MapLengthUnits.DecimalDegrees Then

            OffsetX = Geometry.Conversion.ConvertMeasureUnits(mXOffset, mOffsetUnit, MapUnit)
            OffsetY = Geometry.Conversion.ConvertMeasureUnits(mYOffset, mOffsetUnit, MapUnit)

        ElseIf MapUnit = MapLengthUnits.DecimalDegrees And mOffsetUnit <> MapLengthUnits.DecimalDegrees Then
            ' The degree conversions use the image centre as reference, passing the centre Y for
            ' the X offset and the centre X for the Y offset.
            Dim CenterY As Double = (mImageExtent.UpperLeftPoint.Y + mImageExtent.LowerRightPoint.Y) / 2
            Dim CenterX As Double = (mImageExtent.LowerRightPoint.X + mImageExtent.UpperLeftPoint.X) / 2
            OffsetX = DecimalDegrees.GetLongitudeDifferenceFromDistance(mXOffset, mOffsetUnit, CenterY)
            OffsetY = DecimalDegrees.GetLatitudeDifferenceFromDistance(mYOffset, mOffsetUnit, CenterX)

        ElseIf MapUnit = MapLengthUnits.DecimalDegrees And mOffsetUnit = MapLengthUnits.DecimalDegrees Then
            OffsetX = mXOffset
            OffsetY = mYOffset
        End If
        ImageOffsetPoint.X = OffsetX
        ImageOffsetPoint.Y = OffsetY
        Return ImageOffsetPoint
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Only a loaded bitmap is disposed; the GeoImage reference is just dropped.
        If mBitmap Is Nothing = False Then
            mBitmap.Dispose()
        End If

        mSidImage = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' Standard selects the single-pass bitmap path in Draw; MrSid selects the GeoImage path with
    ''' tiled drawing.
    ''' </summary>
    Private Enum ImageType
        Standard
        MrSid
    End Enum

End Class
