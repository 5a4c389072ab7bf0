' Draws a map scale bar onto a supplied graphics surface. UpdateScale places the bar in a chosen
' corner or at ScreenLocation and measures the real-world length of a fixed 392-pixel span along
' the bar's top edge. It then turns a fixed list of round distances into pixel offsets from the
' zero tick, for the two unit families of the current unit system. Refresh, called at the end of
' UpdateScale, has the Get...Points functions keep the offsets that fall between LOWERX and
' MaxWidth and lie far enough apart, and picks the family whose farthest kept tick reaches
' farther. It then draws the optional mask, the alternating band built by GetRectangleCollection,
' the ticks and the labels. The offset structures, mRefresh, mMeaningfullScale and mFontRatio
' carry state from one step to the next, so each draw uses only what the preceding UpdateScale
' wrote.
Option Strict On

Imports MapSuite.Geometry

Public Class ScaleBar : Implements IDisposable

   ''' <summary>
   ''' Pixel offsets from the zero tick for round distances in feet, one field per distance named by
   ''' its suffix, so v10 holds 10 ft. UpdateScale fills them for the Imperial system and
   ''' GetFeetPoints reads them. If the 392-pixel span measures 10,560 ft, v1000 is 1000 × 392 /
   ''' 10560 ≈ 37.1 px.
   ''' </summary>
   Friend Structure FeetValues
      Friend v10 As Double
      Friend v20 As Double
      Friend v30 As Double
      Friend v40 As Double
      Friend v50 As Double
      Friend v100 As Double
      Friend v200 As Double
      Friend v300 As Double
      Friend v400 As Double
      Friend v500 As Double
      Friend v1000 As Double
      Friend v2000 As Double
   End Structure

   ''' <summary>
   ''' Miles counterpart of FeetValues: v01 to v05 hold 0.1 to 0.5 miles, and the other suffixes
   ''' hold whole miles. With a span of 2 miles, v05 is 0.5 × 392 / 2 = 98 px and v1 is 196 px.
   ''' </summary>
   Friend Structure MilesValues
      Friend v01 As Double
      Friend v02 As Double
      Friend v03 As Double
      Friend v04 As Double
      Friend v05 As Double
      Friend v1 As Double
      Friend v2 As Double
      Friend v3 As Double
      Friend v4 As Double
      Friend v5 As Double
      Friend v10 As Double
      Friend v20 As Double
      Friend v30 As Double
      Friend v40 As Double
      Friend v50 As Double
      Friend v100 As Double
      Friend v200 As Double
      Friend v300 As Double
      Friend v400 As Double
      Friend v500 As Double
      Friend v1000 As Double
      Friend v2000 As Double
      Friend v4000 As Double
   End Structure

   ''' <summary>
   ''' Metre counterpart, read by GetMetersPoints. If the span measures 2,000 m, v500 is 500 × 392 /
   ''' 2000 = 98 px.
   ''' </summary>
   Friend Structure MetersValues
      Friend v10 As Double
      Friend v20 As Double
      Friend v30 As Double
      Friend v40 As Double
      Friend v50 As Double
      Friend v100 As Double
      Friend v200 As Double
      Friend v300 As Double
      Friend v400 As Double
      Friend v500 As Double
      Friend v1000 As Double
   End Structure

   ''' <summary>
   ''' Kilometre counterpart, read by GetKiloMetersPoints. A 2 km span gives v1 = 392 / 2 = 196 px
   ''' and v2 = 392 px.
   ''' </summary>
   Friend Structure KiloMetersValues
      Friend v1 As Double
      Friend v2 As Double
      Friend v3 As Double
      Friend v4 As Double
      Friend v5 As Double
      Friend v10 As Double
      Friend v20 As Double
      Friend v30 As Double
      Friend v40 As Double
      Friend v50 As Double
      Friend v100 As Double
      Friend v200 As Double
      Friend v300 As Double
      Friend v400 As Double
      Friend v500 As Double
      Friend v1000 As Double
      Friend v2000 As Double
      Friend v4000 As Double
   End Structure

   Private mExtentLength As Double
   Private mFeetValue As Double

   ''' <summary>
   ''' Fills the even-numbered band rectangles. Through the 1-pixel pen that Refresh builds from it,
   ''' it also draws the ticks, the rectangle outlines and the band edges.
   ''' </summary>
   Private mBarBrush As GalriLix.Drawing.BrushX
   ''' <summary>
   ''' Refresh builds a new solid brush from this colour for every label and disposes it before
   ''' returning.
   ''' </summary>
   Private mTextColor As Color
   ''' <summary>
   ''' Fills the mask rectangle behind the bar. It is read only when mHasMask is True and the band
   ''' has at least two rectangles.
   ''' </summary>
   Private mMaskBrush As GalriLix.Drawing.BrushX
   Private mHasMask As Boolean
   ''' <summary>
   ''' Pen for the four edges of the mask rectangle.
   ''' </summary>
   Private mMaskContour As GalriLix.Drawing.PenX
   ''' <summary>
   ''' Written by UpdateScale. For a degree map it is False when the bar spans 180 or more degrees
   ''' of longitude, and Refresh then draws nothing.
   ''' </summary>
   Private mMeaningfullScale As Boolean
   Private mVisible As Boolean
   ''' <summary>
   ''' Top-left corner of the bar in canvas pixels. Labels are drawn at its Y, and the zero tick
   ''' sits LEFTSTART pixels to the right of its X.
   ''' </summary>
   Private mScreenLocation As GalriLix.Drawing.PointF
   Private mScaleBarLocation As ScaleBarLocationEnum
   Private mFont As GalriLix.Drawing.FontX
   ''' <summary>
   ''' Height of the band in pixels. It also lengthens the ticks and the mask.
   ''' </summary>
   Private mThickness As Integer
   ''' <summary>
   ''' Picks which two families UpdateScale recomputes and Refresh draws: feet and miles for
   ''' Imperial, metres and kilometres for Metric.
   ''' </summary>
   Private mMapUnitSystem As UnitSystem

   ''' <summary>
   ''' These are structures, so every offset starts at 0, and the LOWERX test rejects 0 in all
   ''' Get...Points functions.
   ''' </summary>
   Private mFeetValues As FeetValues
   Private mMilesValues As MilesValues
   Private mMetersValues As MetersValues
   Private mKiloMetersValues As KiloMetersValues

   ''' <summary>
   ''' Written by every UpdateScale call that gets past the pole check, and read only by Refresh.
   ''' </summary>
   Private mRefresh As Boolean
   ''' <summary>
   ''' Font size divided by FONTMARGIN and rounded by CInt; for the default 9-point font it is
   ''' CInt(1.8) = 2. It is added to every vertical position below the labels, so a larger font
   ''' pushes the band down.
   ''' </summary>
   Private mFontRatio As Integer
   ''' <summary>
   ''' Exclusive upper limit, in pixels from the zero tick, for a tick to be kept. An Integer field
   ''' starts at 0, so until MaxWidth is set no candidate passes and Refresh returns with an empty
   ''' table.
   ''' </summary>
   Private mMaxWidth As Integer

   ''' <summary>
   ''' The minimum tick offset.
   ''' </summary>
   Private Const LOWERX As Integer = 30
   ''' <summary>
   ''' Smallest pixel distance allowed between a candidate tick and the next candidate. When a pair
   ''' is closer than this, the pruning loops in the Get...Points functions drop the earlier tick of
   ''' the pair.
   ''' </summary>
   Private Const INCREMENTGAP As Integer = 35
   ''' <summary>
   ''' LEFTSTART is the corner margin and the gap from Location to the zero tick.
   ''' </summary>
   Private Const LEFTSTART As Integer = 10
   Private Const YPOSITION As Integer = 25
   Private Const YSTRING As Integer = 35
   ''' <summary>
   ''' Pixel gap between the top of the band and the point where the ticks end above it; the zero
   ''' tick is exactly this long. It also adds to the mask height.
   ''' </summary>
   Private Const YDENT As Integer = 4

   ''' <summary>
   ''' Used as the divisor for mFontRatio, and as a pixel margin below the labels and at the bottom
   ''' of the mask.
   ''' </summary>
   Private Const FONTMARGIN As Integer = 5
   ''' <summary>
   ''' Size of the default sans-serif font that Refresh creates when Font is Nothing.
   ''' </summary>
   Private Const FONTSIZE As Integer = 9

   ''' <summary>
   ''' BARSCALEWIDTH places the bar in the right-hand corners.
   ''' </summary>
   Private Const BARSCALEWIDTH As Integer = 400
   ''' <summary>
   ''' Used with LEFTSTART to lift the bar off the bottom edge in the lower corners. On a canvas 600
   ''' pixels high the top becomes 600 − (32 + 10) = 558.
   ''' </summary>
   Private Const BARSCALEHEIGHT As Integer = 32

   ''' <summary>
   ''' Only the four corner values make UpdateScale overwrite ScreenLocation. Any other value leaves
   ''' ScreenLocation as it was last set.
   ''' </summary>
   Public Property Location() As ScaleBarLocationEnum
      Get
         Return mScaleBarLocation
      End Get
      Set(ByVal Value As ScaleBarLocationEnum)
         mScaleBarLocation = Value
      End Set
   End Property

   ''' <summary>
   ''' When False, UpdateScale returns before reading the extent, so no state changes and nothing is
   ''' drawn.
   ''' </summary>
   Public Property Visible() As Boolean
      Get
         Return mVisible
      End Get
      Set(ByVal Value As Boolean)
         mVisible = Value
      End Set
   End Property

   ''' <summary>
   ''' A change takes effect on the next UpdateScale, which recomputes only the two families of the
   ''' new system.
   ''' </summary>
   Public Property UnitFamily() As UnitSystem
      Get
         Return mMapUnitSystem
      End Get
      Set(ByVal Value As UnitSystem)
         mMapUnitSystem = Value
      End Set
   End Property

   ''' <summary>
   ''' A font set here is used for drawing and sets the vertical layout through mFontRatio. Dispose
   ''' does not release it.
   ''' </summary>
   Public Property Font() As GalriLix.Drawing.FontX
      Get
         Return mFont
      End Get
      Set(ByVal Value As GalriLix.Drawing.FontX)
         mFont = Value
      End Set
   End Property

   Public Property Thickness() As Integer
      Get
         Return mThickness
      End Get
      Set(ByVal Value As Integer)
         mThickness = Value
      End Set
   End Property

   Public Property MaxWidth() As Integer
      Get
         Return mMaxWidth
      End Get
      Set(ByVal Value As Integer)
         mMaxWidth = Value
      End Set
   End Property

   ''' <summary>
   ''' Pixel span whose world length UpdateScale measures. It is the multiplier in every tick
   ''' offset, while corner placement uses BARSCALEWIDTH instead.
   ''' </summary>
   Private ReadOnly Property Width() As Integer
      Get
         Return 392
      End Get
   End Property

   Private ReadOnly Property Height() As Integer
      Get
         Return BARSCALEHEIGHT
      End Get
   End Property

   ''' <summary>
   ''' Dispose releases the brush assigned here, so that brush must not be used elsewhere after this
   ''' bar is disposed.
   ''' </summary>
   Public Property BarBrush() As GalriLix.Drawing.BrushX
      Get
         Return mBarBrush
      End Get
      Set(ByVal Value As GalriLix.Drawing.BrushX)
         mBarBrush = Value
      End Set
   End Property

   Public Property TextColor() As Color
      Get
         Return mTextColor
      End Get
      Set(ByVal Value As Color)
         mTextColor = Value
      End Set
   End Property

   Public Property MaskBrush() As GalriLix.Drawing.BrushX
      Get
         Return mMaskBrush
      End Get
      Set(ByVal Value As GalriLix.Drawing.BrushX)
         mMaskBrush = Value
      End Set
   End Property

   ''' <summary>
   ''' Turns on the mask drawn behind the bar. When it is on, MaskBrush and MaskContour are used as
   ''' well.
   ''' </summary>
   Public Property HasMask() As Boolean
      Get
         Return mHasMask
      End Get
      Set(ByVal Value As Boolean)
         mHasMask = Value
      End Set
   End Property

   Public Property MaskContour() As GalriLix.Drawing.PenX
      Get
         Return mMaskContour
      End Get
      Set(ByVal Value As GalriLix.Drawing.PenX)
         mMaskContour = Value
      End Set
   End Property

   ''' <summary>
   ''' Read as the bar's top-left corner only when Location is not a corner value. For corner
   ''' values, UpdateScale replaces it with the computed position, and this getter then returns that
   ''' position.
   ''' </summary>
   Public Property ScreenLocation() As GalriLix.Drawing.PointF
      Get
         Return mScreenLocation
      End Get
      Set(ByVal Value As GalriLix.Drawing.PointF)
         mScreenLocation = Value
      End Set
   End Property

   ''' <summary>
   ''' Measures the map distance under the bar, turns each round distance of the current unit system
   ''' into a pixel offset, and draws into G through Refresh. Extent is the visible world rectangle,
   ''' CanvasWidth and CanvasHeight are its size in pixels, and MapUnit is the unit of Extent's
   ''' coordinates. Refresh reads only what this method leaves in the fields, so it runs as part of
   ''' every redraw.
   ''' </summary>
   Friend Sub UpdateScale(ByVal MapUnit As MapLengthUnits, ByVal Extent As RectangleR, ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer, ByVal G As GalriLix.Drawing.GraphicsX)
      '<if there is no Visible BarScale return>
      If Not mVisible Then
         Exit Sub
      End If

      Dim P0W As New PointR
      Dim PmaxW As PointR
      Dim BarLength As Double
      Dim ExtentLength As Double
      Dim SpecialWorldWidth As Double
      Dim Top As Integer
      Dim Left As Integer
      Dim Right As Integer


      ' 0. Set in a corner if needed
      Select Case (mScaleBarLocation)
         ' Corner placement keeps a LEFTSTART margin from both canvas edges. On an 800 × 600
         ' canvas, LowerRight gives X = 800 − (400 + 10) = 390 and Y = 600 − (32 + 10) = 558.
         Case ScaleBarLocationEnum.Lowerleft
            mScreenLocation.X = LEFTSTART
            mScreenLocation.Y = CanvasHeight - (BARSCALEHEIGHT + LEFTSTART)

         Case ScaleBarLocationEnum.LowerRight
            mScreenLocation.X = CanvasWidth - (BARSCALEWIDTH + LEFTSTART)
            mScreenLocation.Y = CanvasHeight - (BARSCALEHEIGHT + LEFTSTART)

         Case ScaleBarLocationEnum.UpperLeft
            mScreenLocation.X = LEFTSTART
            mScreenLocation.Y = LEFTSTART

         Case ScaleBarLocationEnum.UpperRight
            mScreenLocation.X = CanvasWidth - (BARSCALEWIDTH + LEFTSTART)
            mScreenLocation.Y = LEFTSTART
      End Select

      '' 1. Convert Screen to World coordinates
      Top = CInt(mScreenLocation.Y)
      Left = CInt(mScreenLocation.X)
      Right = CInt(mScreenLocation.X) + Width

      ' Both ends of the measured span lie on the bar's top edge, Width pixels apart (Right is
      ' Left + 392). The world difference between them is therefore the distance those 392 pixels
      ' cover at that height.
      P0W = MapGeometry.ToWorldCoordinates(Extent, CanvasWidth, CanvasHeight, Left, Top, 0F)
      PmaxW = MapGeometry.ToWorldCoordinates(Extent, CanvasWidth, CanvasHeight, Right, Top, 0F)

      ' For degree maps the method returns when the bar's top edge is at or beyond latitude ±90.
      ' mRefresh and every offset table stay as they were, and nothing is drawn.
      If MapUnit = MapLengthUnits.DecimalDegrees AndAlso (P0W.Y >= 90 Or P0W.Y <= -90) Then
         Exit Sub
      End If
      'for geo coord, extent Len is in geoface
      If MapUnit <> MapLengthUnits.DecimalDegrees Then

         mMeaningfullScale = True

         ' For projected units, the extent width and the bar's span are plain X differences in
         ' MapUnit, and the scale always counts as meaningful.
         ExtentLength = Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X
         BarLength = PmaxW.X - P0W.X
      Else
         ' For degree units, both distances are measured in kilometres along latitude P0W.Y: once
         ' across the whole extent and once between the bar's two ends. SpecialWorldWidth keeps
         ' the raw longitude span for the test below.
         SpecialWorldWidth = PmaxW.X - P0W.X
         ExtentLength = DecimalDegrees.GetDistanceFromDecimalDegrees(Extent.UpperLeftPoint.X, P0W.Y, Extent.LowerRightPoint.X, P0W.Y, MapLengthUnits.kilometres)
         BarLength = DecimalDegrees.GetDistanceFromDecimalDegrees(P0W.X, P0W.Y, PmaxW.X, PmaxW.Y, MapLengthUnits.kilometres)

         ' From here on BarLength is in kilometres, so the conversions below read it that way.
         ' MapUnit is a ByVal copy, so the caller's value is unchanged.
         MapUnit = MapLengthUnits.kilometres
         'if increase the view port size and the degree.Y is less than 180, we can get the correct Extent.Width
         'otherwise, we still use this old methode
         If (P0W.Y < 90 And P0W.Y > -90 And SpecialWorldWidth < 180) Then
            ' The pole exit above has already limited P0W.Y to the range −90 to 90, so only the
            ' longitude span decides this test. A span of 180 degrees or more leaves
            ' mMeaningfullScale False.
            mMeaningfullScale = True
         Else
            mMeaningfullScale = False
         End If

      End If

      ' Each offset is round distance × Width / bar length in that unit, which is the number of
      ' pixels that distance takes at this scale. For a 2-mile bar, v1 = 392 / 2 = 196 px and v01
      ' = 19.6 px. Every field of a family has the same divisor, so when it is positive the
      ' offsets rise with the distance.
      Select Case (mMapUnitSystem)
         Case UnitSystem.Imperial
            mFeetValues.v10 = (10 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v20 = (20 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v30 = (30 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v40 = (40 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v50 = (50 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v100 = (100 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v200 = (200 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v300 = (300 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v400 = (400 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v500 = (500 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v1000 = (1000 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)
            mFeetValues.v2000 = (2000 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.feet)

            mMilesValues.v01 = 0.1 * Width / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v02 = 0.2 * Width / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v03 = 0.3 * Width / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v04 = 0.4 * Width / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v05 = 0.5 * Width / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v1 = (1 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v2 = (2 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v3 = (3 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v4 = (4 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v5 = (5 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v10 = (10 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v20 = (20 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v30 = (30 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v40 = (40 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v50 = (50 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v100 = (100 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v200 = (200 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v300 = (300 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v400 = (400 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v500 = (500 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v1000 = (1000 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v2000 = (2000 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)
            mMilesValues.v4000 = (4000 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.miles)

         ' Metric follows the same pattern. A 2,000 m bar gives v500 = 500 × 392 / 2000 = 98 px,
         ' and in kilometres v1 = 392 / 2 = 196 px.
         Case UnitSystem.Metric
            mMetersValues.v10 = (10 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)
            mMetersValues.v20 = (20 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)
            mMetersValues.v30 = (30 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)
            mMetersValues.v40 = (40 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)
            mMetersValues.v50 = (50 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)
            mMetersValues.v100 = (100 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)
            mMetersValues.v200 = (200 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)
            mMetersValues.v300 = (300 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)
            mMetersValues.v400 = (400 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)
            mMetersValues.v500 = (500 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)
            mMetersValues.v1000 = (1000 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.metres)

            mKiloMetersValues.v1 = (1 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v2 = (2 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v3 = (3 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v4 = (4 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v5 = (5 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v10 = (10 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v20 = (20 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v30 = (30 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v40 = (40 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v50 = (50 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v100 = (100 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v200 = (200 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v300 = (300 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v400 = (400 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v500 = (500 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v1000 = (1000 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v2000 = (2000 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
            mKiloMetersValues.v4000 = (4000 * Width) / Conversion.ConvertMeasureUnits(BarLength, MapUnit, MapLengthUnits.kilometres)
      End Select

      mExtentLength = ExtentLength

      ' The 10 ft or 10 m tick lying more than 350 px out means no round value fits on the bar,
      ' so Refresh draws nothing. Only the family for mMapUnitSystem was recomputed above. The
      ' other family keeps its last values, which are 0 before its first use, and takes no
      ' part in this test.
      If (mMapUnitSystem = UnitSystem.Imperial AndAlso mFeetValues.v10 > 350) Or (mMapUnitSystem = UnitSystem.Metric AndAlso mMetersValues.v10 > 350) Then
         mRefresh = False
      Else
         mRefresh = True
      End If

      ' Runs on every visible call that passes the pole check, even when mRefresh or
      ' mMeaningfullScale is False. In that case Refresh only prepares the font, the text brush
      ' and mFontRatio, and then returns.
      Refresh(G, mScreenLocation)
   End Sub

   ''' <summary>
   ''' Chooses the unit family and draws the bar into G, with Location as its top-left corner. Every
   ''' vertical position derives from Location.Y: labels at Location.Y, tick tops at + Font.Size +
   ''' FONTMARGIN + mFontRatio, the band top YDENT lower and the band bottom a further mThickness
   ''' lower. With a 9-point font and Thickness 4 these are +0, +16, +20 and +24.
   ''' </summary>
   Private Sub Refresh(ByVal G As GalriLix.Drawing.GraphicsX, ByVal Location As GalriLix.Drawing.PointF)
      ' mFont is created only when none is set. A font set through the Font property is
      ' therefore kept for drawing.
      If mFont Is Nothing Then
         mFont = New GalriLix.Drawing.FontX(FontFamily.GenericSansSerif.ToString, FONTSIZE, FontStyle.Regular)
      End If
      Dim myEnumerator As IDictionaryEnumerator
      Dim j As Integer

      Dim stringItem As String

      Dim i As Integer
      Dim PStartW As GalriLix.Drawing.PointF()
      Dim PEndW As GalriLix.Drawing.PointF()
      Dim ZeroLocation As GalriLix.Drawing.PointF
      Dim RectangleItems As ArrayList
      Dim StringBrush As New GalriLix.Drawing.SolidBrushX(mTextColor)

      Dim ScaleTable As Hashtable
      ' Must be set before GetRectangleCollection runs, because that function reads it for the
      ' band's Y. With 9 pt this is CInt(9 / 5) = 2.
      mFontRatio = CInt(mFont.Size / FONTMARGIN)
      Dim ScalbartoBeUsed As String

      'calculate offset of scale underline
      Dim Xoffset As Integer
      Dim PointLength As Integer
      Dim FirstRect As Integer
      Dim MaskWidth As Integer
      Dim RectanProperty As Rectangle
      Dim NameStringSize As Size

      Try
         If mRefresh Then
            If mMeaningfullScale = True Then
               ' The zero tick sits LEFTSTART pixels right of Location, and each table key is an
               ' offset from this point.
               ZeroLocation.X = LEFTSTART + Location.X
               ZeroLocation.Y = YPOSITION + Location.Y

               Select Case mMapUnitSystem
                  Case UnitSystem.Imperial
                     ' Both imperial tables are built and then compared by their farthest tick.
                     Dim FeetHashtable As Hashtable = GetFeetPoints()
                     Dim MilesHashtable As Hashtable = GetMilesPoints()
                     Dim valueFeet As Double
                     Dim valueMiles As Double
                     ' A Hashtable enumerates in no key order, so the largest key is found by a
                     ' full scan. The first entry (i = 0) seeds the maximum, and an empty table
                     ' leaves it at 0.
                     myEnumerator = FeetHashtable.GetEnumerator()
                     Do While myEnumerator.MoveNext()
                        If i = 0 Then
                           valueFeet = CDbl(myEnumerator.Key)
                        End If
                        If valueFeet < CDbl(myEnumerator.Key) Then
                           valueFeet = CDbl(myEnumerator.Key)
                        End If
                        i += 1
                     Loop
                     i = 0
                     myEnumerator = MilesHashtable.GetEnumerator()
                     Do While myEnumerator.MoveNext()
                        If i = 0 Then
                           valueMiles = CDbl(myEnumerator.Key)
                        End If
                        If valueMiles < CDbl(myEnumerator.Key) Then
                           valueMiles = CDbl(myEnumerator.Key)
                        End If
                        i += 1
                     Loop
                     i = 0
                     ' The family whose farthest kept tick lies farther right is drawn. Equal
                     ' maxima, including two empty tables, pick Miles. For example, feet ticks at
                     ' 37.1 and 74.2 px against miles ticks at 98 and 196 px choose Miles.
                     If valueMiles >= valueFeet Then
                        ScaleTable = MilesHashtable
                        ' An empty chosen table means no tick fits, so nothing is drawn. The
                        ' Finally block still disposes StringBrush.
                        If ScaleTable.Count = 0 Then
                           Exit Sub
                        End If
                        'set scalebar rectangle
                        RectangleItems = GetRectangleCollection(ScaleTable, Location)
                        ScalbartoBeUsed = "Miles"
                     Else
                        ScaleTable = FeetHashtable
                        If ScaleTable.Count = 0 Then
                           Exit Sub
                        End If

                        'set scalebar rectangle
                        RectangleItems = GetRectangleCollection(ScaleTable, Location)
                        ScalbartoBeUsed = "Feet"
                     End If

                  Case UnitSystem.Metric

                     Dim MetersHashTable As Hashtable = GetMetersPoints()
                     Dim KiliometersHashtable As Hashtable = GetKiloMetersPoints()

                     Dim valueMeters As Double
                     Dim valueKM As Double

                     myEnumerator = MetersHashTable.GetEnumerator()
                     While myEnumerator.MoveNext
                        If i = 0 Then
                           valueMeters = CDbl(myEnumerator.Key)
                        End If
                        If valueMeters < CDbl(myEnumerator.Key) Then
                           valueMeters = CDbl(myEnumerator.Key)
                        End If
                        i += 1
                     End While
                     i = 0

                     myEnumerator = KiliometersHashtable.GetEnumerator()
                     Do While myEnumerator.MoveNext()
                        If i = 0 Then
                           valueKM = CDbl(myEnumerator.Key)
                        End If
                        If valueKM < CDbl(myEnumerator.Key) Then
                           valueKM = CDbl(myEnumerator.Key)
                        End If
                        i += 1
                     Loop
                     i = 0

                     ' Here equal maxima pick Meters, unlike the Imperial case. For example, 1,000
                     ' m and 1 km both at 196 px draw Meters.
                     If valueKM > valueMeters Then
                        ScaleTable = KiliometersHashtable
                        If ScaleTable.Count = 0 Then
                           Exit Sub
                        End If
                        'set scalebar rectangle
                        RectangleItems = GetRectangleCollection(ScaleTable, Location)
                        ScalbartoBeUsed = "KM"
                     Else
                        ScaleTable = MetersHashTable
                        If ScaleTable.Count = 0 Then
                           Exit Sub
                        End If
                        'set scalebar rectangle
                        RectangleItems = GetRectangleCollection(ScaleTable, Location)
                        ScalbartoBeUsed = "Meters"
                     End If

               End Select

               'set mask area for maximum string length
               If RectangleItems.Count >= 2 AndAlso mHasMask Then

                  ' GetRectangleCollection returns one rectangle more than the table has ticks,
                  ' and both branches above exit on an empty table. The enclosing test therefore
                  ' depends on HasMask alone. Xoffset is a fixed extra width per unit label, added
                  ' to the mask beyond the last tick.
                  Select Case ScalbartoBeUsed
                     Case "Miles", "Feet" : Xoffset = 29
                     Case "Meters" : Xoffset = 37
                     Case "KM" : Xoffset = 22
                  End Select

                  ' With two or more ticks, the last rectangle starts at the second-to-last tick
                  ' and is half the last gap wide. X + 2 × width therefore lands on the last tick,
                  ' within CInt rounding.
                  If RectangleItems.Count >= 3 Then
                     PointLength = RectangleItems.Count - 1
                     RectanProperty = DirectCast(RectangleItems.Item(PointLength), Rectangle)
                     FirstRect = RectanProperty.Width * 2
                     RectanProperty = DirectCast(RectangleItems.Item(PointLength), Rectangle)
                     MaskWidth = RectanProperty.X
                  ElseIf RectangleItems.Count = 2 Then
                     PointLength = RectangleItems.Count - 1
                     RectanProperty = DirectCast(RectangleItems.Item(PointLength), Rectangle)
                     FirstRect = RectanProperty.Width * 3
                     RectanProperty = DirectCast(RectangleItems.Item(PointLength), Rectangle)
                     MaskWidth = RectanProperty.X
                  End If

                  j = MaskWidth + FirstRect + Xoffset
                  ' Worked example: a last rectangle at X 118 with width 49 gives 118 + 98 = 216,
                  ' the last tick. Miles adds 29 for 245, and a label 30 px wide adds 15. With
                  ' Location.X at 10, the mask is CInt(260 − 10) = 250 px wide.
                  Dim Lastnumber As Double = MaskWidth + FirstRect + Xoffset
                  NameStringSize = G.MeasureString(ScalbartoBeUsed, mFont)
                  Dim LastAddWidth As Integer = CInt(Lastnumber + (NameStringSize.Width / 2) - Location.X)

                  '<create maskrectangle>
                  G.FillRectangle(mMaskBrush, New RectangleF(CInt(Location.X), CInt(Location.Y), LastAddWidth, mFont.Size + FONTMARGIN + YDENT + mFontRatio + mThickness + FONTMARGIN))
                  ' The mask filled just above stacks label size, margin, YDENT, mFontRatio, band
                  ' thickness and a bottom margin: 9 + 5 + 4 + 2 + 4 + 5 = 29 px for a 9-point
                  ' font and Thickness 4. It is painted before the bar so that the bar and labels
                  ' appear over it. These four lines trace its top, right, bottom and left edges.
                  G.DrawLine(mMaskContour, Location.X, Location.Y, Location.X + LastAddWidth, Location.Y)
                  G.DrawLine(mMaskContour, Location.X + LastAddWidth, Location.Y, Location.X + LastAddWidth, Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio + mThickness + FONTMARGIN)
                  G.DrawLine(mMaskContour, Location.X + LastAddWidth, Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio + mThickness + FONTMARGIN, Location.X, Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio + mThickness + FONTMARGIN)
                  G.DrawLine(mMaskContour, Location.X, Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio + mThickness + FONTMARGIN, Location.X, Location.Y)
               End If


               ' One-pixel pen in the bar brush, used for rectangle outlines, ticks and band
               ' edges, and disposed after the unit label is drawn.
               Dim scalebarPen As GalriLix.Drawing.PenX = New GalriLix.Drawing.PenX(mBarBrush, 1)
               If RectangleItems.Count >= 1 Then

                  ' Every rectangle is outlined, and those at even positions are also filled, so
                  ' rectangles 0, 2, 4… are solid and 1, 3, 5… are hollow. i is 0 here because the
                  ' table scans above reset it. It is reset again afterwards because the tick loop
                  ' below uses it as an index.
                  For Each RectList As Rectangle In RectangleItems
                     Dim Recta As Rectangle = RectList
                     G.DrawRectangle(scalebarPen, Recta)
                     If (i Mod 2 = 0) Then
                        G.FillRectangle(mBarBrush, Recta)
                     End If
                     i += 1
                  Next
                  i = 0

               End If

               ' The zero tick is only YDENT long, running from the band top up to where the other
               ' ticks end. The "0" label sits 5 px to its left at Location.Y.
               G.DrawLine(scalebarPen, ZeroLocation.X, Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio, ZeroLocation.X, Location.Y + mFont.Size + FONTMARGIN + mFontRatio)

               G.DrawString("0", mFont, StringBrush, ZeroLocation.X - 5, Location.Y)

               ' One start point and one end point per tick. The enumerator returns ticks in hash
               ' order, so XOrderedList collects their X values and is sorted afterwards to find
               ' the rightmost tick.
               PStartW = New GalriLix.Drawing.PointF(ScaleTable.Count - 1) {}
               PEndW = New GalriLix.Drawing.PointF(ScaleTable.Count - 1) {}

               Dim XOrderedList As Single() = New Single(ScaleTable.Count - 1) {}
               myEnumerator = ScaleTable.GetEnumerator()
               Do While myEnumerator.MoveNext()
                  ' Tick X is the key, an unrounded pixel offset, added to the zero tick's X. Each
                  ' tick runs from the band bottom up to YDENT above the band top.
                  PStartW(i).X = CSng(CDbl(myEnumerator.Key) + ZeroLocation.X)
                  PStartW(i).Y = Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio + mThickness

                  PEndW(i).X = CSng(CDbl(myEnumerator.Key) + ZeroLocation.X)
                  PEndW(i).Y = Location.Y + mFont.Size + FONTMARGIN + mFontRatio
                  XOrderedList(i) = PStartW(i).X

                  'Draw the stickler and number
                  G.DrawLine(scalebarPen, PStartW(i), PEndW(i))
                  ' Each label is drawn 6 px left of its tick at Location.Y, the same row as "0".
                  G.DrawString(CStr(myEnumerator.Value), mFont, StringBrush, PEndW(i).X - 6, Location.Y)
                  stringItem = CStr(myEnumerator.Value)
                  i += 1
               Loop
               Array.Sort(XOrderedList)
               ' After sorting, the last element is the rightmost tick. The band's top and bottom
               ' edges run from the zero tick to it, and the unit name is drawn 3 px to its right
               ' at the band top.
               If i > 0 Then
                  'draw the scalebar text e.g. miles
                  G.DrawLine(scalebarPen, ZeroLocation.X, Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio, XOrderedList(ScaleTable.Count - 1), Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio)
                  G.DrawLine(scalebarPen, ZeroLocation.X, Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio + mThickness, XOrderedList(ScaleTable.Count - 1), Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio + mThickness)
                  G.DrawString(ScalbartoBeUsed, mFont, StringBrush, XOrderedList(ScaleTable.Count - 1) + 3, Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio)
               End If
               scalebarPen.Dispose()
            Else
               Exit Sub
            End If
         Else
            Exit Sub
         End If
      Catch ex As Exception
         ' Any failure, including one from the Get...Points functions or GetRectangleCollection,
         ' is rethrown with the original as the inner exception. The Exit Sub paths inside Try
         ' also pass through Finally.
         Throw New Exception("ScaleBar.Refresh failed.", ex)
      Finally
         StringBrush.Dispose()
      End Try
   End Sub

   ''' <summary>
   ''' Builds the feet tick table. Each offset strictly between LOWERX and mMaxWidth becomes a key
   ''' (pixels from the zero tick) with its label as value, tested in ascending distance order.
   ''' Ticks too close to the next candidate are then dropped, and the table may come back empty.
   ''' Distinct multiples of one divisor give distinct keys, so Add never meets a duplicate key.
   ''' </summary>
   Private Function GetFeetPoints() As Hashtable
      '<declare a hashtable to store the feet value and its String value>
      Dim HashList As New Hashtable()
      '<add 18 values>
      Dim FeetValues(17) As Double

      Dim differ As Double()

      Dim p As Integer
      Dim p1 As Integer
      ' Example with MaxWidth 300 and a 10,560 ft bar: v1000 ≈ 37.1 and v2000 ≈ 74.2 pass, while
      ' v500 ≈ 18.6 fails the LOWERX bound.
      If mFeetValues.v10 > LOWERX AndAlso mFeetValues.v10 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v10
         HashList.Add(FeetValues(p), "10")
         p += 1
      End If

      If mFeetValues.v20 > LOWERX AndAlso mFeetValues.v20 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v20
         HashList.Add(FeetValues(p), "20")
         p += 1
      End If

      If mFeetValues.v30 > LOWERX AndAlso mFeetValues.v30 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v30
         HashList.Add(FeetValues(p), "30")
         p += 1
      End If

      If mFeetValues.v40 > LOWERX AndAlso mFeetValues.v40 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v40
         HashList.Add(FeetValues(p), "40")
         p += 1
      End If

      If mFeetValues.v50 > LOWERX AndAlso mFeetValues.v50 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v50
         HashList.Add(FeetValues(p), "50")
         p += 1
      End If

      If mFeetValues.v100 > LOWERX AndAlso mFeetValues.v100 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v100
         HashList.Add(FeetValues(p), "100")
         p += 1
      End If

      If mFeetValues.v200 > LOWERX AndAlso mFeetValues.v200 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v200
         HashList.Add(FeetValues(p), "200")
         p += 1
      End If

      If mFeetValues.v300 > LOWERX AndAlso mFeetValues.v300 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v300
         HashList.Add(FeetValues(p), "300")
         p += 1
      End If

      If mFeetValues.v400 > LOWERX AndAlso mFeetValues.v400 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v400
         HashList.Add(FeetValues(p), "400")
         p += 1
      End If

      If mFeetValues.v500 > LOWERX AndAlso mFeetValues.v500 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v500
         HashList.Add(FeetValues(p), "500")
         p += 1
      End If

      If mFeetValues.v1000 > LOWERX AndAlso mFeetValues.v1000 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v1000
         HashList.Add(FeetValues(p), "1,000")
         p += 1
      End If


      If mFeetValues.v2000 > LOWERX AndAlso mFeetValues.v2000 < mMaxWidth Then
         FeetValues(p) = mFeetValues.v2000
         HashList.Add(FeetValues(p), "2,000")
         p += 1
      End If

      ' differ gets one slot per kept candidate, and the loop below writes at most p − 1 of them.
      differ = New Double(HashList.Count - 1) {}

      '<remove the Key and Value set if they are too short for double String characters.>
      While p1 <= p - 2
         ' p1 walks the candidates in the order they were added and compares each with the next
         ' candidate, not with the next surviving tick. The last candidate is never removed, and
         ' with fewer than two candidates nothing is removed. In the example, 74.2 − 37.1 = 37.1 ≥
         ' 35, so both ticks stay.
         differ(p1) = FeetValues(p1 + 1) - FeetValues(p1)
         If differ(p1) < INCREMENTGAP Then
            HashList.Remove(FeetValues(p1))
         End If
         p1 += 1
      End While

      Return HashList
   End Function

   ''' <summary>
   ''' Same method as GetFeetPoints, over the 23 mile distances from 0.1 to 4,000. Labels below 10
   ''' carry one decimal place, and larger ones have no thousands separator.
   ''' </summary>
   Private Function GetMilesPoints() As Hashtable
      Dim HashList As New Hashtable()
      Dim MilesValues(20) As Double

      Dim differ As Double()
      Dim p As Integer
      Dim p1 As Integer

      ' With MaxWidth 300 and a 2-mile bar, the candidates are 39.2, 58.8, 78.4, 98 and 196 px.
      ' 19.6 (0.1 mi) is under LOWERX, and 392 (2 mi) is not under MaxWidth.
      If mMilesValues.v01 > LOWERX AndAlso mMilesValues.v01 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v01
         HashList.Add(MilesValues(p), "0.1")
         p += 1
      End If

      If mMilesValues.v02 > LOWERX AndAlso mMilesValues.v02 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v02
         HashList.Add(MilesValues(p), "0.2")
         p += 1
      End If

      If mMilesValues.v03 > LOWERX AndAlso mMilesValues.v03 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v03
         HashList.Add(MilesValues(p), "0.3")
         p += 1
      End If

      If mMilesValues.v04 > LOWERX AndAlso mMilesValues.v04 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v04
         HashList.Add(MilesValues(p), "0.4")
         p += 1
      End If

      If mMilesValues.v05 > LOWERX AndAlso mMilesValues.v05 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v05
         HashList.Add(MilesValues(p), "0.5")
         p += 1
      End If

      If mMilesValues.v1 > LOWERX AndAlso mMilesValues.v1 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v1
         HashList.Add(MilesValues(p), "1.0")
         p += 1
      End If

      If mMilesValues.v2 > LOWERX AndAlso mMilesValues.v2 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v2
         HashList.Add(MilesValues(p), "2.0")
         p += 1
      End If

      If mMilesValues.v3 > LOWERX AndAlso mMilesValues.v3 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v3
         HashList.Add(MilesValues(p), "3.0")
         p += 1
      End If

      If mMilesValues.v4 > LOWERX AndAlso mMilesValues.v4 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v4
         HashList.Add(MilesValues(p), "4.0")
         p += 1
      End If

      If mMilesValues.v5 > LOWERX AndAlso mMilesValues.v5 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v5
         HashList.Add(MilesValues(p), "5.0")
         p += 1
      End If

      If mMilesValues.v10 > LOWERX AndAlso mMilesValues.v10 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v10
         HashList.Add(MilesValues(p), "10")
         p += 1
      End If

      If mMilesValues.v20 > LOWERX AndAlso mMilesValues.v20 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v20
         HashList.Add(MilesValues(p), "20")
         p += 1
      End If

      If mMilesValues.v30 > LOWERX AndAlso mMilesValues.v30 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v30
         HashList.Add(MilesValues(p), "30")
         p += 1
      End If

      If mMilesValues.v40 > LOWERX AndAlso mMilesValues.v40 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v40
         HashList.Add(MilesValues(p), "40")
         p += 1
      End If

      If mMilesValues.v50 > LOWERX AndAlso mMilesValues.v50 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v50
         HashList.Add(MilesValues(p), "50")
         p += 1
      End If

      If mMilesValues.v100 > LOWERX AndAlso mMilesValues.v100 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v100
         HashList.Add(MilesValues(p), "100")
         p += 1
      End If

      If mMilesValues.v200 > LOWERX AndAlso mMilesValues.v200 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v200
         HashList.Add(MilesValues(p), "200")
         p += 1
      End If

      If mMilesValues.v300 > LOWERX AndAlso mMilesValues.v300 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v300
         HashList.Add(MilesValues(p), "300")
         p += 1
      End If

      If mMilesValues.v400 > LOWERX AndAlso mMilesValues.v400 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v400
         HashList.Add(MilesValues(p), "400")
         p += 1
      End If

      If mMilesValues.v500 > LOWERX AndAlso mMilesValues.v500 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v500
         HashList.Add(MilesValues(p), "500")
         p += 1
      End If

      If mMilesValues.v1000 > LOWERX AndAlso mMilesValues.v1000 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v1000
         HashList.Add(MilesValues(p), "1000")
         p += 1
      End If

      If mMilesValues.v2000 > LOWERX AndAlso mMilesValues.v2000 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v2000
         HashList.Add(MilesValues(p), "2000")
         p += 1
      End If

      If mMilesValues.v4000 > LOWERX AndAlso mMilesValues.v4000 < mMaxWidth Then
         MilesValues(p) = mMilesValues.v4000
         HashList.Add(MilesValues(p), "4000")
         p += 1
      End If

      differ = New Double(HashList.Count - 1) {}

      ' In that example the first three gaps are 19.6 px, so 39.2, 58.8 and 78.4 are removed. The
      ' 98 px gap keeps 98, and 196 stays as the last candidate, leaving "0.5" and "1.0".
      While p1 <= p - 2
         differ(p1) = MilesValues(p1 + 1) - MilesValues(p1)
         If differ(p1) < INCREMENTGAP Then
            HashList.Remove(MilesValues(p1))
         End If
         p1 += 1
      End While

      Return HashList
   End Function

   ''' <summary>
   ''' Same selection for the 11 metre distances from 10 to 1,000, called only for the Metric
   ''' system.
   ''' </summary>
   Private Function GetMetersPoints() As Hashtable
      Dim HashList As New Hashtable()
      Dim MetersValues(10) As Double

      Dim differ As Double()

      Dim p As Integer
      Dim p1 As Integer

      ' A 2,000 m bar with MaxWidth 300 yields candidates at 39.2, 58.8, 78.4, 98 and 196 px; v100
      ' = 19.6 fails LOWERX.
      If mMetersValues.v10 > LOWERX AndAlso mMetersValues.v10 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v10
         HashList.Add(MetersValues(p), "10")
         p += 1
      End If

      If mMetersValues.v20 > LOWERX AndAlso mMetersValues.v20 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v20
         HashList.Add(MetersValues(p), "20")
         p += 1
      End If

      If mMetersValues.v30 > LOWERX AndAlso mMetersValues.v30 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v30
         HashList.Add(MetersValues(p), "30")
         p += 1
      End If

      If mMetersValues.v40 > LOWERX AndAlso mMetersValues.v40 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v40
         HashList.Add(MetersValues(p), "40")
         p += 1
      End If

      If mMetersValues.v50 > LOWERX AndAlso mMetersValues.v50 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v50
         HashList.Add(MetersValues(p), "50")
         p += 1
      End If

      If mMetersValues.v100 > LOWERX AndAlso mMetersValues.v100 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v100
         HashList.Add(MetersValues(p), "100")
         p += 1
      End If

      If mMetersValues.v200 > LOWERX AndAlso mMetersValues.v200 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v200
         HashList.Add(MetersValues(p), "200")
         p += 1
      End If

      If mMetersValues.v300 > LOWERX AndAlso mMetersValues.v300 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v300
         HashList.Add(MetersValues(p), "300")
         p += 1
      End If

      If mMetersValues.v400 > LOWERX AndAlso mMetersValues.v400 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v400
         HashList.Add(MetersValues(p), "400")
         p += 1
      End If

      If mMetersValues.v500 > LOWERX AndAlso mMetersValues.v500 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v500
         HashList.Add(MetersValues(p), "500")
         p += 1
      End If

      If mMetersValues.v1000 > LOWERX AndAlso mMetersValues.v1000 < mMaxWidth Then
         MetersValues(p) = mMetersValues.v1000
         HashList.Add(MetersValues(p), "1,000")
         p += 1
      End If

      differ = New Double(HashList.Count - 1) {}
      ' As with miles, pruning in that example leaves 98 ("500") and 196 ("1,000").
      While p1 <= p - 2
         differ(p1) = MetersValues(p1 + 1) - MetersValues(p1)
         If differ(p1) < INCREMENTGAP Then
            HashList.Remove(MetersValues(p1))
         End If
         p1 += 1
      End While
      Return HashList
   End Function

   ''' <summary>
   ''' Same selection for the 18 kilometre distances from 1 to 4,000. For degree maps BarLength is
   ''' already in kilometres, so these offsets come directly from the distance returned by
   ''' GetDistanceFromDecimalDegrees.
   ''' </summary>
   Private Function GetKiloMetersPoints() As Hashtable
      Dim HashList As New Hashtable()
      Dim KiloMetersValues(17) As Double

      Dim differ As Double()

      Dim p As Integer
      Dim p1 As Integer

      ' With a 2 km bar and MaxWidth 300, only v1 = 196 px passes; v2 = 392 is too wide, so the
      ' table holds the single tick "1".
      If mKiloMetersValues.v1 > LOWERX AndAlso mKiloMetersValues.v1 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v1
         HashList.Add(KiloMetersValues(p), "1")
         p += 1
      End If

      If mKiloMetersValues.v2 > LOWERX AndAlso mKiloMetersValues.v2 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v2
         HashList.Add(KiloMetersValues(p), "2")
         p += 1
      End If


      If mKiloMetersValues.v3 > LOWERX AndAlso mKiloMetersValues.v3 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v3
         HashList.Add(KiloMetersValues(p), "3")
         p += 1
      End If

      If mKiloMetersValues.v4 > LOWERX AndAlso mKiloMetersValues.v4 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v4
         HashList.Add(KiloMetersValues(p), "4")
         p += 1
      End If

      If mKiloMetersValues.v5 > LOWERX AndAlso mKiloMetersValues.v5 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v5
         HashList.Add(KiloMetersValues(p), "5")
         p += 1
      End If

      If mKiloMetersValues.v10 > LOWERX AndAlso mKiloMetersValues.v10 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v10
         HashList.Add(KiloMetersValues(p), "10")
         p += 1
      End If

      If mKiloMetersValues.v20 > LOWERX AndAlso mKiloMetersValues.v20 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v20
         HashList.Add(KiloMetersValues(p), "20")
         p += 1
      End If

      If mKiloMetersValues.v30 > LOWERX AndAlso mKiloMetersValues.v30 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v30
         HashList.Add(KiloMetersValues(p), "30")
         p += 1
      End If

      If mKiloMetersValues.v40 > LOWERX AndAlso mKiloMetersValues.v40 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v40
         HashList.Add(KiloMetersValues(p), "40")
         p += 1
      End If

      If mKiloMetersValues.v50 > LOWERX AndAlso mKiloMetersValues.v50 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v50
         HashList.Add(KiloMetersValues(p), "50")
         p += 1
      End If

      If mKiloMetersValues.v100 > LOWERX AndAlso mKiloMetersValues.v100 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v100
         HashList.Add(KiloMetersValues(p), "100")
         p += 1
      End If

      If mKiloMetersValues.v200 > LOWERX AndAlso mKiloMetersValues.v200 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v200
         HashList.Add(KiloMetersValues(p), "200")
         p += 1
      End If

      If mKiloMetersValues.v300 > LOWERX AndAlso mKiloMetersValues.v300 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v300
         HashList.Add(KiloMetersValues(p), "300")
         p += 1
      End If

      If mKiloMetersValues.v400 > LOWERX AndAlso mKiloMetersValues.v400 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v400
         HashList.Add(KiloMetersValues(p), "400")
         p += 1
      End If

      If mKiloMetersValues.v500 > LOWERX AndAlso mKiloMetersValues.v500 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v500
         HashList.Add(KiloMetersValues(p), "500")
         p += 1
      End If

      If mKiloMetersValues.v1000 > LOWERX AndAlso mKiloMetersValues.v1000 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v1000
         HashList.Add(KiloMetersValues(p), "1,000")
         p += 1
      End If

      If mKiloMetersValues.v2000 > LOWERX AndAlso mKiloMetersValues.v2000 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v2000
         HashList.Add(KiloMetersValues(p), "2,000")
         p += 1
      End If

      If mKiloMetersValues.v4000 > LOWERX AndAlso mKiloMetersValues.v4000 < mMaxWidth Then
         KiloMetersValues(p) = mKiloMetersValues.v4000
         HashList.Add(KiloMetersValues(p), "4,000")
         p += 1
      End If

      differ = New Double(HashList.Count - 1) {}

      ' A single candidate skips this loop (p − 2 < 0). A one-tick table therefore reaches
      ' Refresh, where GetRectangleCollection gives it two rectangles.
      While p1 <= p - 2
         differ(p1) = KiloMetersValues(p1 + 1) - KiloMetersValues(p1)
         If differ(p1) < INCREMENTGAP Then
            HashList.Remove(KiloMetersValues(p1))
         End If
         p1 += 1
      End While
      Return HashList
   End Function

   ''' <summary>
   ''' Returns the band's rectangles from left to right. The first two cover about the first and
   ''' second quarter of the zero-to-first-tick segment. After that, one rectangle per gap starts at
   ''' each tick except the last and covers the first half of that gap. A table of n ticks yields n
   ''' + 1 rectangles. The table must not be empty, since Diffarray(0) is read, and mFont and
   ''' mFontRatio must already be set, because the band's Y uses them.
   ''' </summary>
   Private Function GetRectangleCollection(ByVal PointTable As Hashtable, ByVal Location As GalriLix.Drawing.PointF) As ArrayList
      Dim myEnumerator As IDictionaryEnumerator
      Dim RectangleCollection As New ArrayList()
      Dim j As Integer
      Dim FirstDiff As Integer
      Dim SecondDiff As Integer
      Dim RectangleRegion As Rectangle
      Dim Diffarray As Integer()
      Diffarray = New Integer(PointTable.Count - 1) {}
      Try
         myEnumerator = PointTable.GetEnumerator()


         'sort array small to big array
         'the Diffarray[] is used to record two points distance, they are sorted with value
         While myEnumerator.MoveNext()
            ' CInt rounds each key to a whole pixel before shifting it to canvas X. Rectangle
            ' edges can therefore sit up to half a pixel away from the ticks, which use the
            ' unrounded key.
            Diffarray(j) = CInt(myEnumerator.Key) + LEFTSTART + CInt(Location.X)
            j += 1
         End While
         ' Sorting gives the left-to-right order that Hashtable enumeration does not.
         Array.Sort(Diffarray)
         j = 0

         ' FirstDiff is half the first tick's offset. For example, ticks at keys 98 and 196 with
         ' Location.X 10 give Diffarray = {118, 216} and FirstDiff = 49.
         FirstDiff = CInt((Diffarray(0) - (LEFTSTART + CInt(Location.X))) / 2)


         'add first rectangle
         RectangleRegion = New Rectangle(LEFTSTART + CInt(Location.X), CInt(Location.Y + mFont.Size + FONTMARGIN + YDENT + mFontRatio), CInt(FirstDiff / 2), mThickness)
         ' The first rectangle starts at the zero tick on the band top. In the example it is
         ' CInt(49 / 2) = 24 px wide, because CInt rounds halves to even.
         RectangleCollection.Add(RectangleRegion)

         'add second rectangle
         RectangleRegion.X = CInt(LEFTSTART + FirstDiff / 2) + CInt(Location.X)
         ' The second rectangle keeps the same width and starts at CInt(10 + 24.5) + 10 = 44 in
         ' the example. Rectangle is a structure, so each Add stores a copy, and later changes to
         ' RectangleRegion leave the stored entries unchanged.
         RectangleCollection.Add(RectangleRegion)

         'add remain rectangles
         While j < PointTable.Count - 1
            ' For each pair of neighbouring ticks, a rectangle starts at the left tick and spans
            ' half the gap. In the example this gives X 118 and width CInt(98 / 2) = 49, making
            ' three rectangles for two ticks.
            SecondDiff = CInt((Diffarray(j + 1) - Diffarray(j)) / 2)
            RectangleRegion.Width = SecondDiff
            RectangleRegion.X = Diffarray(j)
            'add rectangle
            RectangleCollection.Add(RectangleRegion)
            j += 1
         End While

         Return RectangleCollection
      Catch ex As Exception
         Throw New Exception("ScaleBar.GetRectangleCollection failed.", ex)
      End Try
   End Function

#Region "IDisposable Support"
   ''' <summary>
   ''' Guards Dispose(Boolean) so that the objects are released at most once.
   ''' </summary>
   Private disposed As Boolean = False

   ''' <summary>
   ''' Disposes the drawing objects that were set. A second call does nothing.
   ''' </summary>
   Private Sub Dispose(ByVal disposing As Boolean)
      ' The brushes and pen released here are the ones assigned through BarBrush, MaskBrush and
      ' MaskContour, so a caller that shares them must stop using them once this bar is disposed.
      ' The font is not touched here, and the text brush is disposed by Refresh itself.
      If (Not Me.disposed) Then
         If disposing Then
            If Not mBarBrush Is Nothing Then mBarBrush.Dispose()
            If Not mMaskBrush Is Nothing Then mMaskBrush.Dispose()
            If Not mMaskContour Is Nothing Then mMaskContour.Dispose()
         End If
      End If
      Me.disposed = True
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
      Dispose(True)
      ' Tells the garbage collector that this instance needs no finalization after an explicit
      ' Dispose.
      GC.SuppressFinalize(Me)
   End Sub
#End Region

End Class
