Imports MapSuite.Geometry
Imports GalriLix.Drawing

''' <summary>
''' Draws linestrings. Any style other than Regular is handed to CustomDraw handlers.
''' </summary>
Public Class LineSymbol
    Inherits BaseSymbol

#Region "Fields"
    Private mStyle As StyleType = StyleType.Regular
    Private mDisposed As Boolean
#End Region 'Fields

#Region "Constructors"
    Public Sub New(ByVal Pen As PenX)
        mStyle = StyleType.Regular
        Me.Pen = Pen
    End Sub

    Public Sub New()
        mStyle = StyleType.Regular
        Pen = New PenX(GetRandomColor(ColorType.Bright), 3)
    End Sub

    Public Sub New(ByVal StyleType As StyleType)
        mStyle = StyleType
    End Sub
#End Region 'Constructors

#Region "Properties"
    Public Property Style() As StyleType
        Get
            Return mStyle
        End Get
        Set(ByVal value As StyleType)
            mStyle = value
        End Set
    End Property
#End Region 'Properties

#Region "Delegates and Events"
    Public Delegate Sub CustomDrawEventHandler(ByVal g As GraphicsX, ByVal Points As PointF(), ByVal LineSymbol As LineSymbol)

    Public Event CustomDraw As CustomDrawEventHandler

    Public Delegate Sub CustomDrawEXEventHandler(ByVal g As GraphicsX, ByVal Points As PointF(), ByVal LineSymbol As LineSymbol, ByVal RecordNumber As Integer)

    Public Event CustomDrawEX As CustomDrawEXEventHandler
#End Region 'Delegates and Events

#Region "Methods"
    ''' <param name="PointFs">Points that define the linestring to be drawn.</param>
    Public Sub Draw(ByVal G As GraphicsX, ByVal PointFs As PointF())
        'Draw normally (no rotation ...). Just use Graphics.DrawLines
        If Style = StyleType.Regular Then
            'Draw normally (non-custom draw)
            Try
                If Not Pen Is Nothing Then
                    ' Fewer than two points throws here, and the Catch wraps it as
                    ' "LineSymbol.Draw failed". With a Nothing Pen, nothing is drawn and no error
                    ' is raised. In custom style this overload raises only CustomDraw.
                    If PointFs.Length > 1 Then
                        G.DrawLines(Pen, PointFs)
                    Else
                        Throw New Exception("Cannot draw a line symbol without specifying a pen object first.")
                    End If
                End If
            Catch ex As Exception
                Throw (New Exception("LineSymbol.Draw failed.", ex))
            End Try
        Else
            'raise the OnCustomDraw to the parent object.
            RaiseEvent CustomDraw(G, PointFs, Me)
        End If
    End Sub

    ''' <summary>
    ''' Draws the LineSymbol on the Graphics object at the bounds center.
    ''' This method is designed as a utility for creating legend icons. For example,
    ''' you might want to pass in a panel's CreateGraphics object
    ''' and use this method to draw the Symbol to the Panel's surface.
    ''' </summary>
    ''' <remarks>Here, we are only using Rectangle for its Width and Height
    ''' properties. The starting location is mapped to (0,0)</remarks>
    Public Overrides Sub DrawOnGraphics(ByVal G As GraphicsX)
        Dim Rectangle As RectangleF = G.GetBounds
        Dim PointFs As PointF() = MapGeometry.GetSamplePointFsForLineSymbol(Rectangle.Width, _
             Rectangle.Height)
        If Style = StyleType.Regular Then
            'Draw normally (non-custom draw)
            Try
                ' No point-count check here, so this depends on the sample points from
                ' MapGeometry.
                If Not Pen Is Nothing Then
                    'Draw normally (no rotation ...)
                    'Just use Graphics.DrawLines
                    G.DrawLines(Pen, PointFs)
                End If
            Catch outerEx As Exception
                Throw New Exception("LineSymbol.DrawOnGraphics failed.", outerEx)
            End Try
        Else
            'raise the OnCustomDraw to the parent object.
            RaiseEvent CustomDraw(G, PointFs, Me)
        End If
    End Sub

    Public Overrides Sub DrawOnGraphics(ByVal PointF As PointF, ByVal Width As Single, _
      ByVal Height As Single, ByVal G As GraphicsX)
        ' The sample line is shifted by the gap between the sample point position and PointF, so a
        ' line legend lines up with point legends drawn at the same PointF. With a sample point
        ' (8,8) and PointF (20,30), every vertex moves by (12,22).
        Dim newPointF As PointF = MapGeometry.GetSamplePointFForPointSymbol(Width, Height)
        'Symbolic draw style. Offset the PointFs array.
        Dim offsetX As Single = PointF.X - newPointF.X
        Dim offsetY As Single = PointF.Y - newPointF.Y

        Dim PointFs As PointF() = MapGeometry.GetSamplePointFsForLineSymbol(Width, Height)
        Dim i As Integer
        For i = 0 To PointFs.GetLength(0) - 1
            PointFs(i).X += offsetX
            PointFs(i).Y += offsetY
        Next

        If Style = StyleType.Regular Then
            'Draw normally (non-custom draw)
            Try
                If Not Pen Is Nothing Then
                    'Draw normally (no rotation ...)
                    'Just use Graphics.DrawLines
                    G.DrawLines(Pen, PointFs)
                End If
            Catch outerEx As Exception
                Throw New Exception("LineSymbol.DrawOnGraphics failed.", outerEx)
            End Try
        Else
            'raise the OnCustomDraw to the parent object.
            RaiseEvent CustomDraw(G, PointFs, Me)
        End If
    End Sub

    Friend Sub Draw(ByVal G As GraphicsX, ByVal PointFs() As PointF, _
    ByVal RecordNumber As Integer)
        If Style = StyleType.Regular Then
            'Draw normally (non-custom draw)
            Try
                If Not Pen Is Nothing Then
                    'Draw normally (no rotation ...)
                    'Just use Graphics.DrawLines
                    G.DrawLines(Pen, PointFs)
                End If
            Catch errorEx As Exception
                Throw New Exception("LineSymbol.Draw failed.", errorEx)
            End Try
        Else
            'raise the OnCustomDraw to the parent object.
            RaiseEvent CustomDraw(G, PointFs, Me)
            ' Only this overload supplies a record number, so CustomDrawEX fires only when drawing
            ' through it.
            RaiseEvent CustomDrawEX(G, PointFs, Me, RecordNumber)
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not mDisposed Then
            Try
                ' LineSymbol holds nothing of its own to free. The Pen is left to the base
                ' Dispose.
                mDisposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies Pen and Style only. Event handlers are not copied.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim targetLineSymbol As New LineSymbol(Me.mStyle)
        If Not Me.mPen Is Nothing Then
            targetLineSymbol.Pen = CType(Me.mPen.Clone, PenX)
        End If
        targetLineSymbol.Style = Me.mStyle
        Return targetLineSymbol
    End Function
#End Region 'Methods

End Class
