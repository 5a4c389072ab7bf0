Imports MapSuite.Geometry

''' <summary>
''' Base of Layer and ImageLayer. The map engine hands every layer its map unit through Unit when
''' the layer is added and again before each draw.
''' </summary>
Public MustInherit Class BaseLayer
    Inherits GeneralBase

    Protected mUnit As MapLengthUnits = MapLengthUnits.DecimalDegrees

    ''' <summary>
    ''' The length unit of the layer's coordinates.
    ''' </summary>
    Public Property Unit() As MapLengthUnits
        Get
            Return mUnit
        End Get
        Set(ByVal Value As MapLengthUnits)
            mUnit = Value
        End Set
    End Property

End Class
