''' <summary>
''' Provides information needed to render a dot-density map, which is a classic way to produce maps 
''' that show the density of population or specific traits. A dot-density map uses two colors: a 
''' background color and a dot color. Just as pixels produce a halftone effect on a computer monitor, 
''' dots are used by the dot-density thematic map to show where a feature is concentrated and where 
''' it is sparse, providing a visual indication of the mapped feature's density.
''' </summary>
''' <remarks></remarks>
Public Class DotDensityRenderer
    Inherits SymbolRendererBase
    Private mValueField As String
    Private mPointSymbol As PointSymbol
    Private mDotValueRatio As Single = 1.0F
    ''' <summary>
    ''' Initializes a new instance of the DotDensityRenderer class.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the DotDensityRenderer class.
    ''' </summary>
    ''' <param name="ValueField"></param>
    ''' <param name="PointSymbol"></param>
    ''' <param name="DotValueRatio"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ValueField As String, ByVal PointSymbol As PointSymbol, ByVal DotValueRatio As Single)
        Me.mValueField = ValueField
        Me.mPointSymbol = PointSymbol
        Me.mDotValueRatio = DotValueRatio
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the DotDensityRenderer class.
    ''' </summary>
    ''' <param name="ValueField"></param>
    ''' <param name="PointSymbol"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ValueField As String, ByVal PointSymbol As PointSymbol)
        Me.mValueField = ValueField
        Me.mPointSymbol = PointSymbol
    End Sub

    ''' <summary>
    ''' Gets or sets the column name in a feature layer's attribute table used to draw the dot density data.
    ''' This column should contain integers or doubles.
    ''' </summary>
    ''' <value>String</value>
    ''' <remarks></remarks>
    Public Property ValueField() As String
        Get
            Return Me.mValueField
        End Get
        Set(ByVal Value As String)
            Me.mValueField = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the the symbol used to draw each point in the dot density render.
    ''' </summary>
    ''' <value>PointSymbol</value>
    ''' <remarks></remarks>
    Public Property PointSymbol() As PointSymbol
        Get
            Return Me.mPointSymbol
        End Get
        Set(ByVal Value As PointSymbol)
            Me.mPointSymbol = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the density - the ratio used to match the number of features each dot represents (1:N).
    ''' </summary>
    ''' <value>Single</value>
    ''' <remarks></remarks>
    Public Property DotValueRatio() As Single
        Get
            Return Me.mDotValueRatio
        End Get
        Set(ByVal Value As Single)
            Me.mDotValueRatio = Value
        End Set
    End Property

End Class
