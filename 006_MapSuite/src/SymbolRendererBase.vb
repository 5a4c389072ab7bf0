Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System
Imports System.ComponentModel.Design
Imports MapSuite.Geometry

''' <summary> Serves as a base class for all symbol renderers. </summary>
<Serializable()> _
Public MustInherit Class SymbolRendererBase
    Inherits RendererBase

#Region "Contructors"
    ''' <summary>
    ''' Adds nothing to RendererBase. It is the common type for the symbol renderers in this
    ''' folder.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

End Class
