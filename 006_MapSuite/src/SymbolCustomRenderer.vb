' Hands the drawing of each record to caller code: RenderCustomRecord raises RenderCustomSymbol
' with the record number, layer and symbols passed through unchanged.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System
Imports System.ComponentModel.Design
Imports MapSuite.Geometry

'''<summary> Represents the symbol renderer with custom rendering. </summary>
<Serializable()> _
Public Class SymbolCustomRenderer
    Inherits SymbolRendererBase

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Events"
    Public Event RenderCustomSymbol(ByVal RecordNumber As Integer, ByVal Layer As Layer, ByVal Symbols As SymbolCollection)
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' With no handler attached, RaiseEvent does nothing.
    ''' </summary>
    Public Sub RenderCustomRecord(ByVal RecordNumber As Integer, ByVal Layer As Layer, ByVal Symbols As SymbolCollection)
        RaiseEvent RenderCustomSymbol(RecordNumber, Layer, Symbols)
    End Sub
#End Region

End Class
