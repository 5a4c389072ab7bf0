Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System
Imports System.ComponentModel.Design
Imports MapSuite.Geometry

''' <summary>
''' Shared state for renderers: Active, Name and OverrideSymbology. The derived classes shown
''' release their own resources and call Dispose(Boolean) on this class last, from Finally.
''' </summary>
<Serializable()> _
Public MustInherit Class RendererBase
    Inherits GeneralBase
    Implements IDisposable

#Region "Private Varaibles"
    Private mActive As Boolean = True
    Private mName As String
    Private mOverrideSymbology As Boolean
    ''' <summary>
    ''' Private, so each derived class keeps its own disposed flag as well.
    ''' </summary>
    Private mDisposed As Boolean
#End Region

#Region "Dispose Sub"
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Holds no resources and only marks the instance disposed, so overrides must release their
    ''' own before calling it.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal Disposing As Boolean)
        If Not Me.mDisposed Then
        End If
        Me.mDisposed = True
    End Sub
#End Region

#Region "Public Properties"
    ''' <summary>Gets or sets custom label styles override custom symbol style settings.</summary>
    ''' <value> A Boolean - True if the label style overrides symbol settings.</value>
    ''' <remarks></remarks>
    Public Property OverrideSymbology() As Boolean
        Get
            Return mOverrideSymbology
        End Get
        Set(ByVal value As Boolean)
            mOverrideSymbology = value
        End Set
    End Property

    ''' <summary> Gets or sets whether the rendering is active or not.</summary>
    ''' <value> Boolean - True if the symbol is used to rendering otherwise, False.</value>
    Public Property [Active]() As Boolean
        Get
            Return mActive
        End Get
        Set(ByVal value As Boolean)
            mActive = value
        End Set
    End Property

    ''' <summary> Gets or set the label renderer name.</summary>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
#End Region

End Class
