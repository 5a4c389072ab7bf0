' Keeps one symbol collection for drawing every feature the same way, and disposes those symbols
' when the renderer is disposed.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System
Imports System.ComponentModel.Design
Imports MapSuite.Geometry

''' <summary> Renders all features using the same symbol. </summary>
<Serializable()> _
Public Class SymbolRenderer
    Inherits SymbolRendererBase

#Region "Private Varaibles"
    ''' <summary>
    ''' Starts empty; the collection constructor replaces it and the single-symbol constructor adds
    ''' to it.
    ''' </summary>
    Private mSymbols As New SymbolCollection
    Private mDisposed As Boolean
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(ByVal Symbols As SymbolCollection)
        mSymbols = Symbols
    End Sub

    Public Sub New(ByVal Symbol As BaseSymbol)
        mSymbols.Add(Symbol)
    End Sub
#End Region

#Region "Public Properties"
    ''' <summary> Represents a collection of symbols used for rendering.</summary>
    Public Property Symbols() As SymbolCollection
        Get
            Return mSymbols
        End Get
        Set(ByVal value As SymbolCollection)
            mSymbols = value
        End Set
    End Property
#End Region

#Region "Dispose Sub"
    ''' <summary>
    ''' Disposes each symbol only when reached through Dispose(), then always hands on to the base
    ''' in Finally; if a symbol throws, mDisposed stays False and the exception propagates after the
    ''' base runs.
    ''' </summary>
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.mDisposed Then
            Try
                If disposing Then
                    Dim i As Integer
                    For i = 0 To Symbols.Count - 1
                        Symbols(i).Dispose()
                    Next
                End If
                mDisposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub
#End Region

End Class
