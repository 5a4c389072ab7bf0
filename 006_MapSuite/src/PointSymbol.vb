' Draws one map point marker in a chosen style: a pen-and-brush shape (circle, square, triangle,
' cross), a font glyph, a bitmap, or a hand-off to event handlers. The public and Friend Draw
' methods and both DrawOnGraphics overloads all call DrawPoint, which centres a Size-by-Size box
' on the location, shifts it by XOffset and YOffset, and then branches on Style. Glyph styles go
' through DrawPointSymbolCharacter. The rotated bitmap and glyph paths translate and rotate G,
' draw, and then undo both steps in reverse order. Dispose releases the brush, bitmap and font,
' and Clone copies each one that isn't null.
Imports MapSuite.Geometry
Imports GalriLix.Drawing

Public Class PointSymbol
    Inherits BaseSymbol

#Region "Constructors"
    ''' <summary>
    ''' Gives a default Circle marker a black outline three units wide and a random pastel fill, so
    ''' it is visible with no further setup.
    ''' </summary>
    Public Sub New()
        Pen = New PenX(Color.Black, 3)
        mBrush = New SolidBrushX(GetRandomColor(ColorType.Pastel))
    End Sub

    ''' <summary>
    ''' Sets only the style and a random pastel brush, and leaves Pen as the base class has it.
    ''' </summary>
    Public Sub New(ByVal Style As PointStyleEnum)
        mStyle = Style
        mBrush = New SolidBrushX(GetRandomColor(ColorType.Pastel))
    End Sub

    Public Sub New(ByVal Style As PointStyleEnum, ByVal Brush As BrushX, ByVal Size As Single)
        mStyle = Style
        mSize = Size
        mBrush = Brush
    End Sub

    Public Sub New(ByVal Style As PointStyleEnum, ByVal Pen As PenX, ByVal Brush As BrushX, ByVal Size As Single)
        mStyle = Style
        mSize = Size
        Me.Pen = Pen
        mBrush = Brush
    End Sub

    Public Sub New(ByVal Style As PointStyleEnum, ByVal Pen As PenX, ByVal Brush As BrushX, ByVal Size As Single, _
    ByVal XOffset As Single, ByVal YOffset As Single, ByVal Rotation As Single)
        mStyle = Style
        mSize = Size
        Me.Pen = Pen
        mBrush = Brush
        mXOffset = XOffset
        mYOffset = YOffset
        mRotation = Rotation
    End Sub

    ''' <summary>
    ''' Fixes the style to Character and sets no pen, because DrawPointSymbolCharacter only draws
    ''' when Pen is Nothing.
    ''' </summary>
    Public Sub New(ByVal Font As FontX, ByVal CharacterIndex As Integer, ByVal XOffset As Single, ByVal YOffset As Single, ByVal Rotation As Single)
        mStyle = PointStyleEnum.Character
        mFont = Font
        mCharacterIndex = CharacterIndex
        mXOffset = XOffset
        mYOffset = YOffset
        mRotation = Rotation
        mBrush = New SolidBrushX(GetRandomColor(ColorType.Pastel))
    End Sub

    ''' <summary>
    ''' Bitmap markers get no brush: the BitMap branch of DrawPoint uses only the image, centred on
    ''' its own width and height.
    ''' </summary>
    Public Sub New(ByVal Bitmap As BitmapX)
        mStyle = PointStyleEnum.BitMap
        mBitmap = Bitmap
    End Sub

    Public Sub New(ByVal Bitmap As BitmapX, ByVal XOffset As Single, ByVal YOffset As Single, ByVal Rotation As Single)
        mStyle = PointStyleEnum.BitMap
        mBitmap = Bitmap
        mXOffset = XOffset
        mYOffset = YOffset
        mRotation = Rotation
    End Sub
#End Region 'Constructors

#Region "Fields"
    ''' <summary>
    ''' Circle is the style used when no constructor sets one.
    ''' </summary>
    Private mStyle As PointStyleEnum = PointStyleEnum.Circle
    Private mBrush As BrushX
    ''' <summary>
    ''' Side length of the marker box, and the font size for the built-in glyph styles; 12 unless a
    ''' constructor or the Size property changes it.
    ''' </summary>
    Private mSize As Single = 12
    Private mFont As FontX
    Private mCharacterIndex As Integer
    Private mBitmap As BitmapX
    Private mYOffset As Single
    Private mXOffset As Single
    ''' <summary>
    ''' Angle in degrees: DrawPoint passes it to DegreesToRadians and to RotateTransform. A value of
    ''' 0 selects the unrotated, simpler drawing paths.
    ''' </summary>
    Private mRotation As Single
    Private mDisposed As Boolean

#End Region 'Fields

#Region "Properties"

    Public Property Style() As PointStyleEnum
        Get
            Return mStyle
        End Get
        Set(ByVal value As PointStyleEnum)
            mStyle = value
        End Set
    End Property

    Public Property Brush() As BrushX
        Get
            Return mBrush
        End Get
        Set(ByVal value As BrushX)
            mBrush = value
        End Set
    End Property

    Public Property Size() As Single
        Get
            Return mSize
        End Get
        Set(ByVal value As Single)
            mSize = value
        End Set
    End Property

    Public Property Font() As FontX
        Get
            Return mFont
        End Get
        Set(ByVal value As FontX)
            mFont = value
        End Set
    End Property

    Public Property CharacterIndex() As Integer
        Get
            Return mCharacterIndex
        End Get
        Set(ByVal value As Integer)
            mCharacterIndex = value
        End Set
    End Property

    Public Property BitMap() As BitmapX
        Get
            Return mBitmap
        End Get
        Set(ByVal value As BitmapX)
            mBitmap = value
        End Set
    End Property

    Public Property XOffset() As Single
        Get
            Return mXOffset
        End Get
        Set(ByVal value As Single)
            mXOffset = value
        End Set
    End Property

    Public Property YOffset() As Single
        Get
            Return mYOffset
        End Get
        Set(ByVal value As Single)
            mYOffset = value
        End Set
    End Property

    Public Property Rotation() As Single
        Get
            Return mRotation
        End Get
        Set(ByVal value As Single)
            mRotation = value
        End Set
    End Property

#End Region 'Properties

#Region "Delegates and Events"

    ''' <summary>
    ''' Handler receives the unshifted location (without XOffset and YOffset), so custom drawing
    ''' must apply offsets itself if it wants them.
    ''' </summary>
    Public Delegate Sub CustomDrawEventHandler(ByVal g As GraphicsX, ByVal PointF As PointF, ByVal PointSymbol As PointSymbol)

    Public Event CustomDraw As CustomDrawEventHandler

    ''' <summary>
    ''' Same as CustomDraw plus the record number; the public Draw passes 0, and only the Friend
    ''' overload supplies a real number.
    ''' </summary>
    Public Delegate Sub CustomDrawEXEventHandler(ByVal g As GraphicsX, ByVal PointF As PointF, ByVal PointSymbol As PointSymbol, ByVal RecordNumber As Integer)

    Public Event CustomDrawEX As CustomDrawEXEventHandler
#End Region

#Region "Methods"
    Public Sub Draw(ByVal G As GraphicsX, ByVal PointFLocation As PointF)
        ' Public entry without a record number, so CustomDrawEX handlers see 0.
        DrawPoint(G, PointFLocation, 0)
    End Sub

    ''' <summary>
    ''' Draws the PointSymbol on the Graphics object at center of the bounds.
    ''' This method is designed as a utility for creating legend icons. For 
    ''' example, you might want to pass in a panel's CreateGraphics object
    ''' and use this method to draw the Symbol to the Panel's surface. 
    ''' </summary>
    ''' <remarks>Here, we are only using Rectangle for its Width and Height 
    ''' properties. The starting location is mapped to (0,0)</remarks>
    Public Overrides Sub DrawOnGraphics(ByVal G As GraphicsX)
        ' Only the bounds' size is used; the sample point is computed from width and height, so
        ' the symbol sits at the same spot however G's origin is placed.
        Dim Rectangle As RectangleF = G.GetBounds
        Dim PointF As PointF = MapGeometry.GetSamplePointFForPointSymbol(Rectangle.Width, Rectangle.Height)
        DrawPoint(G, PointF, 0)
    End Sub

    Public Overrides Sub DrawOnGraphics(ByVal PointF As PointF, ByVal Width As Single, _
      ByVal Height As Single, ByVal G As GraphicsX)
        DrawPoint(G, PointF, 0)
    End Sub

    ''' <summary>
    ''' Draws the point symbol on GraphicsX.
    ''' </summary>
    '''<param name="PointFLocation">Location (in GraphicsX' coordinate system) to draw the symbol.</param>
    '''<param name="G">GraphicsX object to draw the symbol on.</param>
    Friend Sub Draw(ByVal G As GraphicsX, ByVal PointFLocation As PointF, ByVal RecordNumber As Integer)
        DrawPoint(G, PointFLocation, RecordNumber)
    End Sub

    ''' <summary>
    ''' Central renderer: every public draw path ends here with a location in G's coordinates and a
    ''' record number used only by CustomDrawEX.
    ''' </summary>
    Private Sub DrawPoint(ByVal G As GraphicsX, ByVal PointFLocation As PointF, ByVal RecordNumber As Integer)
        ' Width and height both come from Size, so the box is always square and Width can stand in
        ' for Height below.
        Dim SizeF As New SizeF(Size, Size)
        Dim DrawPointF As New PointF
        ' Moves from the centre to the top-left corner of the box, then adds the offsets. Example:
        ' Size 12 at (100, 50) with offsets (2, -3) gives (100 - 6 + 2, 50 - 6 - 3) = (96, 41), so
        ' the box spans 96 to 108 across and 41 to 53 down.
        DrawPointF.X = PointFLocation.X - SizeF.Width / 2 + XOffset
        DrawPointF.Y = PointFLocation.Y - SizeF.Width / 2 + YOffset

        'Switch the point style and draw using GDI.
        Select Case Style
            Case PointStyleEnum.Custom
                ' Both events fire, CustomDraw first, so a handler attached to both would draw
                ' twice.
                RaiseEvent CustomDraw(G, PointFLocation, Me)
                RaiseEvent CustomDrawEX(G, PointFLocation, Me, RecordNumber)
            Case PointStyleEnum.Circle
                'The Circle marker style is drawn with Pen and Brush.
                If Not Pen Is Nothing Then
                    ' The outline is drawn before the fill, so the fill covers the inner half of
                    ' the pen stroke; each part is skipped independently when its pen or brush is
                    ' Nothing.
                    G.DrawEllipse(Pen, DrawPointF.X, DrawPointF.Y, SizeF.Width, SizeF.Height)
                End If
                If Not Brush Is Nothing Then
                    G.FillEllipse(Brush, DrawPointF.X, DrawPointF.Y, SizeF.Width, SizeF.Height)
                End If
            Case PointStyleEnum.Square
                'If Rotation = 0 then use DrawRectangle. But if Rotation <> 0 then
                'rotate the square around its center and draw with DrawPolygon.
                If Rotation = 0 Then
                    If Not Pen Is Nothing Then
                        G.DrawRectangle(Pen, DrawPointF.X, DrawPointF.Y, SizeF.Width, SizeF.Height)
                    End If
                    If Not Brush Is Nothing Then
                        G.FillRectangle(Brush, DrawPointF.X, DrawPointF.Y, SizeF.Width, SizeF.Height)
                    End If
                Else
                    Dim PointFs(3) As PointF
                    ' RotateSquare turns the box corners by Rotation, and the result replaces the
                    ' four-element array declared above; the polygon calls then draw the turned
                    ' shape.
                    PointFs = MapGeometry.RotateSquare(DrawPointF.X, DrawPointF.Y, SizeF.Width, SizeF.Height, Rotation)
                    If Not Pen Is Nothing Then
                        G.DrawPolygon(Pen, PointFs)
                    End If
                    If Not Brush Is Nothing Then
                        G.FillPolygon(Brush, PointFs)
                    End If
                End If
            Case PointStyleEnum.Triangle
                'Store the points that define the triangle.
                Dim Points(2) As PointF
                ' Apex at the top middle, base along the bottom edge. With the box at (96, 41) and
                ' size 12 the vertices are (102, 41), (96, 53) and (108, 53).
                Points(0).X = DrawPointF.X + SizeF.Width / 2
                Points(0).Y = DrawPointF.Y
                Points(1).X = DrawPointF.X
                Points(1).Y = DrawPointF.Y + SizeF.Height
                Points(2).X = DrawPointF.X + SizeF.Width
                Points(2).Y = DrawPointF.Y + SizeF.Height


                If Rotation = 0 Then
                    If Not Pen Is Nothing Then G.DrawPolygon(Pen, Points)
                    If Not Brush Is Nothing Then G.FillPolygon(Brush, Points)
                Else
                    Dim RotatedPoints(2) As PointF
                    RotatedPoints = MapGeometry.RotateTriangle(Points, Rotation)
                    If Not Pen Is Nothing Then G.DrawPolygon(Pen, RotatedPoints)
                    If Not Brush Is Nothing Then G.FillPolygon(Brush, RotatedPoints)
                End If
            Case PointStyleEnum.Cross
                ' Points1 and Points2 are full-length vertical and horizontal strokes through the
                ' box centre, drawn with Pen.
                Dim Points1(1) As PointF
                Dim Points2(1) As PointF
                Points1(0).X = DrawPointF.X + SizeF.Width / 2
                Points1(0).Y = DrawPointF.Y
                Points1(1).X = DrawPointF.X + SizeF.Width / 2
                Points1(1).Y = DrawPointF.Y + SizeF.Height

                Points2(0).X = DrawPointF.X
                Points2(0).Y = DrawPointF.Y + SizeF.Height / 2
                Points2(1).X = DrawPointF.X + SizeF.Width
                Points2(1).Y = DrawPointF.Y + SizeF.Height / 2

                Dim Points3(1) As PointF
                Dim Points4(1) As PointF

                ' Points3 and Points4 run from 10% to 90% of the box, so the brush-coloured
                ' strokes sit inside the pen strokes. For size 12 they span 1.2 to 10.8 from the
                ' box edge, for example 97.2 to 106.8 across.
                Points3(0).X = DrawPointF.X + SizeF.Width / 2
                Points3(0).Y = DrawPointF.Y + SizeF.Height * 0.1F
                Points3(1).X = DrawPointF.X + SizeF.Width / 2
                Points3(1).Y = DrawPointF.Y + SizeF.Height * 0.9F

                Points4(0).X = DrawPointF.X + SizeF.Width * 0.1F
                Points4(0).Y = DrawPointF.Y + SizeF.Height / 2
                Points4(1).X = DrawPointF.X + SizeF.Width * 0.9F
                Points4(1).Y = DrawPointF.Y + SizeF.Height / 2

                'If rotation Then Rotate lines about their midpoint and then draw them.
                If Rotation = 0 Then
                    If Not Pen Is Nothing Then
                        G.DrawLine(Pen, Points1(0), Points1(1))
                        G.DrawLine(Pen, Points2(0), Points2(1))
                    End If
                    If Not Brush Is Nothing Then
                        ' A cross has no area to fill, so the brush colour is turned into a
                        ' temporary pen. The CType requires Brush to be a SolidBrushX, and Using
                        ' disposes the pen after both lines are drawn.
                        Using BrushPen As New PenX(CType(Brush, SolidBrushX).Color)
                            G.DrawLine(BrushPen, Points3(0), Points3(1))
                            G.DrawLine(BrushPen, Points4(0), Points4(1))
                        End Using
                    End If
                Else
                    If Not Pen Is Nothing Then
                        Dim RotatedPoint1(1) As PointF
                        Dim RotatedPoint2(1) As PointF
                        ' Each stroke is rotated by RotateLine, then drawn from its two returned
                        ' endpoints.
                        RotatedPoint1 = MapGeometry.RotateLine(Points1, Rotation)
                        RotatedPoint2 = MapGeometry.RotateLine(Points2, Rotation)
                        G.DrawLine(Pen, RotatedPoint1(0), RotatedPoint1(1))
                        G.DrawLine(Pen, RotatedPoint2(0), RotatedPoint2(1))
                    End If
                    If Not Brush Is Nothing Then
                        Dim RotatedPoint1(1) As PointF
                        Dim RotatedPoint2(1) As PointF
                        RotatedPoint1 = MapGeometry.RotateLine(Points3, Rotation)
                        RotatedPoint2 = MapGeometry.RotateLine(Points4, Rotation)
                        Using BrushPen As New PenX(CType(Brush, SolidBrushX).Color)
                            G.DrawLine(BrushPen, RotatedPoint1(0), RotatedPoint1(1))
                            G.DrawLine(BrushPen, RotatedPoint2(0), RotatedPoint2(1))
                        End Using
                    End If
                End If

            Case PointStyleEnum.Star2
                ' The glyph font is built at Size and disposed right after drawing. PointFLocation
                ' is passed unshifted because DrawPointSymbolCharacter applies centring and
                ' offsets itself.
                Using F As New FontX("Wingdings", Size, FontStyle.Regular)
                    DrawPointSymbolCharacter(PointFLocation, F, 181, G)
                End Using

            Case PointStyleEnum.Diamond
                Using F As New FontX("Wingdings", Size, FontStyle.Regular)
                    DrawPointSymbolCharacter(PointFLocation, F, 116, G)
                End Using

            Case PointStyleEnum.Diamond2
                Using F As New FontX("Wingdings", Size, FontStyle.Regular)
                    DrawPointSymbolCharacter(PointFLocation, F, 117, G)
                End Using

            Case PointStyleEnum.ThickArrow
                Using F As New FontX("Wingdings", Size, FontStyle.Regular)
                    DrawPointSymbolCharacter(PointFLocation, F, 233, G)
                End Using

            Case PointStyleEnum.ThinArrow
                Using F As New FontX("Wingdings", Size, FontStyle.Regular)
                    DrawPointSymbolCharacter(PointFLocation, F, 225, G)
                End Using

            Case PointStyleEnum.Star
                Using F As New FontX("Wingdings", Size, FontStyle.Regular)
                    DrawPointSymbolCharacter(PointFLocation, F, 171, G)
                End Using

            Case PointStyleEnum.Character
                'Draw the PointSymbol using one of the font characters. GDI Plus uses Cartesian
                'coordinates to draw Font characters. The origin is the top left corner; X increases 
                'from left to right and Y increases from top to bottom.
                DrawPointSymbolCharacter(PointFLocation, Font, CharacterIndex, G)

            Case PointStyleEnum.BitMap
                If Rotation = 0 Then
                    ' Centres on the bitmap's own width and height rather than Size, so Size has
                    ' no effect on bitmap markers.
                    DrawPointF.X = PointFLocation.X - CSng(BitMap.Width / 2) + XOffset
                    DrawPointF.Y = PointFLocation.Y - CSng(BitMap.Height / 2) + YOffset
                    G.DrawImage(BitMap, New Point(DrawPointF.X, DrawPointF.Y))
                Else
                    'Rotate the Image around its center, prior to drawing to 
                    'Graphics. The calculations are based on rotating about the
                    'mid-point of the origin and the (dX, dY) point, and also 
                    'translating by (xTrans, yTrans).
                    'The idea is apply rotation on the left and top edges 
                    'of the bitmap, calculate the distance from the rotated rectangle's 
                    'origin and then apply the translation.

                    Dim DrawPointF0 As New PointF
                    Dim RotateRadians, TranslateX, TranslateY As Double
                    Dim dX As Single = BitMap.Width
                    Dim dY As Single = BitMap.Height

                    'Location of the image center, moved by the offsets.
                    DrawPointF0.X = PointFLocation.X + XOffset
                    DrawPointF0.Y = PointFLocation.Y + YOffset

                    'Calculate the location relative to 0,0
                    DrawPointF.X = DrawPointF0.X - BitMap.Width / 2
                    DrawPointF.Y = DrawPointF0.Y - BitMap.Height / 2

                    'Convert current rotation degrees to radians for cos/sin.
                    'Calculate slope radians.
                    Dim rDegrees As Double = MapSuite.Geometry.Conversion.DegreesToRadians(Rotation)
                    ' dX over dY is the angle between the box's vertical side and its diagonal,
                    ' and rTotal is half the diagonal, the distance from the centre to a corner.
                    Dim rAtan As Double = Math.Atan(dX / dY)
                    Dim rTotal As Double = Math.Sqrt(((dX ^ 2) + (dY ^ 2)) / 4)
                    ' Subtracting from 2π takes the rotation in the opposite sense before adding
                    ' the diagonal angle; sine and cosine then give where the top-left corner
                    ' moves.
                    Dim rMinus As Double = (Math.PI * 2) - rDegrees

                    'Set rotation and translation.
                    RotateRadians = rAtan + rMinus
                    ' Worked case, 20 by 20 bitmap at 90 degrees: rAtan is π/4 and rTotal is about
                    ' 14.142. RotateRadians is 7π/4, so TranslateX = 10 + 10 = 20 and TranslateY =
                    ' 10 - 10 = 0, which moves the origin to the top-right of the image box. At 0
                    ' degrees both translations are 0.
                    TranslateX = dX / 2 - (rTotal * Math.Sin(RotateRadians))
                    TranslateY = dY / 2 - (rTotal * Math.Cos(RotateRadians))
                    ' The translate must come before the rotate so the image turns about the
                    ' shifted origin; the image is then drawn at (0, 0) in that frame.
                    G.TranslateTransform(DrawPointF.X + TranslateX, DrawPointF.Y + TranslateY)
                    G.RotateTransform(Rotation)
                    G.DrawImage(BitMap, New Point(0, 0))
                    ' Undoes the rotation and then the translation, in reverse order, so G's
                    ' transform is back as it was for the next symbol drawn.
                    G.RotateTransform(-Rotation)
                    G.TranslateTransform(-(DrawPointF.X + TranslateX), -(DrawPointF.Y + TranslateY))
                End If
        End Select
    End Sub

    Private Sub DrawPointSymbolCharacter(ByVal PointFLocation As PointF, ByVal Font As FontX, ByVal CharacterIndex As Integer, ByVal G As GraphicsX)
        ' Font size converted to pixels with G's horizontal DPI; the glyph is treated as a square
        ' box of that side, centred on the location plus the offsets.
        Dim CharSizeInPixels As Single = MapSuite.Geometry.Conversion.GetNumberOfPixels(G.DpiX, Font.Unit, Font.Size)
        Dim PointF As New PointF
        Dim PointF0, DrawPointF As New PointF
        Try
            Dim W, H As Single
            W = CharSizeInPixels
            H = CharSizeInPixels
            ' Centre of the glyph after the offsets; PointF0 is the top-left of the glyph box,
            ' used as the base for the rotated transform.
            PointF.X = PointFLocation.X + XOffset
            PointF.Y = PointFLocation.Y + YOffset
            'Location relative to 0,0
            PointF0.X = PointF.X - CharSizeInPixels / 2
            PointF0.Y = PointF.Y - CharSizeInPixels / 2
            'Location relative to actual point location (modded by offsets)
            DrawPointF.X = PointFLocation.X - CharSizeInPixels / 2 + XOffset
            DrawPointF.Y = PointFLocation.Y - CharSizeInPixels / 2 + YOffset

            'Draw without rotation
            If Rotation = 0 Then
                ' Glyphs are drawn only with the brush; a non-null Pen raises an exception, which
                ' the Catch below wraps.
                If Pen Is Nothing Then
                    ' Convert.ToChar turns the index into a single character and throws for values
                    ' outside 0 to 65535; the Catch below wraps that error too.
                    G.DrawString(CStr(Convert.ToChar(CharacterIndex)), Font, Brush, DrawPointF.X, DrawPointF.Y)
                Else
                    Throw New Exception("PointSymbol.DrawPoint does not support Pens on PocketPC")
                End If
            Else 'Draw with specified Rotation
                'Rotate the Image around its center, 
                'prior to drawing to Graphics. 
                'Rotate and translate. Apply rotation on top and left edges. 
                'Rotate point is distance from the rotated rectangle's origin.
                Dim TranslateX, TranslateY As Double
                Dim dX As Single = W
                Dim dY As Single = H

                'Convert degrees to radians for cos/sin. Calculate slope radians.
                Dim r As Double = MapSuite.Geometry.Conversion.DegreesToRadians(Me.Rotation)
                ' Same corner-tracking maths as the rotated bitmap, with a square W by W box, so
                ' rAtan is always π/4 here.
                Dim rAtan As Double = Math.Atan(dX / dY)
                Dim rTotal As Double = Math.Sqrt(((Math.Pow(dX, 2) + Math.Pow(dY, 2)) / 4))
                Dim rMinus As Double = (Math.PI * 2) - r

                'Set rotation and translation.
                Dim RotateRadians As Double = rAtan + rMinus
                TranslateX = dX / 2 - (rTotal * Math.Sin(RotateRadians))
                TranslateY = dY / 2 - (rTotal * Math.Cos(RotateRadians))
                ' Moves G's origin so that drawing the string at (0, 0) after rotating keeps the
                ' glyph over its unrotated box.
                G.TranslateTransform(PointF0.X + TranslateX, PointF0.Y + TranslateY)
                G.RotateTransform(Rotation)
                If Pen Is Nothing Then
                    G.DrawString(CStr(Convert.ToChar(CharacterIndex)), Font, Brush, 0, 0)
                Else
                    Throw New Exception("PointSymbol.DrawPoint does not support Pens on PocketPC")
                End If
                ' Restores G's transform in reverse order of the calls above.
                G.RotateTransform(-Rotation)
                G.TranslateTransform(-(PointF0.X + TranslateX), -(PointF0.Y + TranslateY))
            End If
        Catch Ex As Exception
            ' Every failure in this method is rethrown with the same message and the cause kept as
            ' the inner exception.
            Throw (New Exception("PointSymbol.DrawPoint failed.", Ex))
        End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes repeated Dispose calls do nothing, so the resources are released and the
        ' base class is called only once.
        If Not mDisposed Then
            Try
                ' Brush, bitmap and font are disposed only when called with disposing True; Pen is
                ' left to the base class.
                If disposing Then
                    If Not mBrush Is Nothing Then mBrush.Dispose()
                    If Not mBitmap Is Nothing Then mBitmap.Dispose()
                    If Not mFont Is Nothing Then Me.mFont.Dispose()
                End If
                mDisposed = True
            Finally
                ' Finally makes sure the base class still disposes even if releasing a resource
                ' throws.
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub

    Public Overrides Function Clone() As Object
        ' The brush is passed as Nothing and set afterwards, so each property below is set in one
        ' place.
        Dim targetPointSymbol As New PointSymbol(Me.mStyle, Nothing, Me.mSize)
        If Not Me.mBitmap Is Nothing Then
            ' Each non-null resource is copied with its own Clone instead of sharing the
            ' reference, so disposing the original doesn't go through the clone's fields.
            targetPointSymbol.BitMap = CType(Me.BitMap.Clone, BitmapX)
        End If
        If Not Me.mBrush Is Nothing Then
            targetPointSymbol.Brush = CType(Me.Brush.Clone, BrushX)
        End If
        targetPointSymbol.CharacterIndex = mCharacterIndex
        If Not Me.mFont Is Nothing Then
            targetPointSymbol.Font = CType(Me.Font.Clone, FontX)
        End If
        If Not Me.mPen Is Nothing Then
            targetPointSymbol.Pen = CType(Me.Pen.Clone, PenX)
        End If
        targetPointSymbol.Rotation = Me.mRotation
        targetPointSymbol.Size = Me.mSize
        targetPointSymbol.Style = Me.mStyle
        targetPointSymbol.XOffset = Me.mXOffset
        targetPointSymbol.YOffset = Me.mYOffset
        ' Event handlers on the original are not carried over; the new instance starts with none.
        Return targetPointSymbol
    End Function
#End Region 'Methods

End Class
