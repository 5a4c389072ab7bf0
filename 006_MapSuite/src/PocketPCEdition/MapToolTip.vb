' Holds the settings for a map tooltip and tells listeners when they change. Setting Enabled
' raises IsEnabled, and setting StartDelay or DisplayTime raises TimeChanged with both timing
' values. The other properties are plain stored values with no events. The constructor calls
' SetLabel, so a new instance already has a light-yellow Label as its HoverControl.
Imports System.Windows.Forms

Namespace PocketPCEdition
Public Class MapToolTip
#Region " Events "

    Public Event IsEnabled(ByVal IsEnabled As Boolean)
    Public Event TimeChanged(ByVal StartDelay As Integer, ByVal mDisplayTime As Integer)

#End Region

#Region " Constructor "


    ''' <summary>
    ''' Declared Friend, so only code in the same assembly can create instances.
    ''' </summary>
    Friend Sub New()
        SetLabel()
    End Sub

#End Region

#Region " Variables "

    ''' <summary>
    ''' Defaults are a start delay of 1500, a display time of 4000, an X offset of 0 and a Y offset
    ''' of 22.
    ''' </summary>
    Private mStartDelay As Integer = 1500
    Private mDiplayTime As Integer = 4000
    Private mXOffset As Integer = 0
    Private mYOffset As Integer = 22

    Private mHoverControl As Control
    Private mEnabled As Boolean = False
    Private mLayerName As String = ""
    Private mFieldName As String = ""
    Private mIncludeMapShapes As Boolean = False

#End Region

#Region " Properties "

    Public Property IncludeMapShapes() As Boolean
        Get
            Return mIncludeMapShapes
        End Get
        Set(ByVal Value As Boolean)
            mIncludeMapShapes = Value
        End Set
  End Property
    Public Property LayerName() As String
        Get
            Return mLayerName
        End Get
        Set(ByVal Value As String)
            mLayerName = Value
        End Set
  End Property
    Public Property FieldName() As String
        Get
            Return mFieldName
        End Get
        Set(ByVal Value As String)
            mFieldName = Value
        End Set
  End Property
    Public Property Enabled() As Boolean
        Get
            Return mEnabled
        End Get
        Set(ByVal Value As Boolean)
            mEnabled = Value
            ' Raised on every set, even when the value is unchanged.
            RaiseEvent IsEnabled(Value)
        End Set
  End Property
    Public Property StartDelay() As Integer
        Get
            Return mStartDelay
        End Get
        Set(ByVal value As Integer)
            mStartDelay = value
            ' TimeChanged always carries both timings, so a listener gets the full pair whichever
            ' setter fired it.
            RaiseEvent TimeChanged(value, mDiplayTime)
        End Set
    End Property
    Public Property DisplayTime() As Integer
        Get
            Return mDiplayTime
        End Get
        Set(ByVal value As Integer)
            mDiplayTime = value
            RaiseEvent TimeChanged(mStartDelay, value)
        End Set
    End Property
    Public Property HoverControl() As Control
        Get
            Return mHoverControl
        End Get
        Set(ByVal value As Control)
            mHoverControl = value
        End Set
    End Property
    Public Property XOffset() As Integer
        Get
            Return mXOffset
        End Get
        Set(ByVal value As Integer)
            mXOffset = value
        End Set
    End Property
    Public Property YOffset() As Integer
        Get
            Return mYOffset
        End Get
        Set(ByVal value As Integer)
            mYOffset = value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' The Label is stored in mHoverControl before its BackColor is set, but both refer to one
    ''' object, so reading HoverControl shows the yellow background.
    ''' </summary>
    Private Sub SetLabel()
        Dim lblToolTip As New Label
        mHoverControl = lblToolTip
        lblToolTip.BackColor = System.Drawing.Color.LightYellow
    End Sub

#End Region

End Class
End Namespace
