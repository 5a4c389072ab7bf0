''' <summary>
''' Abstract label renderer base for the icon renderers, adding no members.
''' </summary>
Public MustInherit Class IconRendererBase
    Inherits LabelRendererBase

End Class
