Imports GalriLix.Drawing

Namespace PocketPCEdition
''' <summary>
''' Adds a GraphicsX surface for GalriLix drawing alongside the standard graphics.
''' </summary>
Public Class MyPaintEventArgs
    Inherits System.Windows.Forms.PaintEventArgs
#Region " TGGraphics"
    Public GraphicX As GraphicsX
    Public Sub New(ByVal GS As System.Drawing.Graphics, ByVal RT As System.Drawing.Rectangle)
        MyBase.New(GS, RT)
        ' The surface takes the rectangle's size but not its position.
        GraphicX = New GraphicsX(RT.Width, RT.Height)
    End Sub
#End Region
End Class
End Namespace
