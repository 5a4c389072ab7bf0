''' <summary>
''' Base of the keyed classes: symbols, renderers, thresholds, map shapes, layers and the nested
''' value and break classes. Every keyed collection stores its items under Key, so Key starts as a
''' new Guid and is unique until a caller replaces it with a name of its own.
''' </summary>
Public MustInherit Class GeneralBase

    Private mKey As String = Guid.NewGuid().ToString()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The key under which a collection stores this object. Change it before the object is added,
    ''' since a collection keeps the key it was given.
    ''' </summary>
    Public Property Key() As String
        Get
            Return mKey
        End Get
        Set(ByVal Value As String)
            mKey = Value
        End Set
    End Property

End Class
