Option Explicit On 

Namespace Geometry
    ''' <summary>
    ''' Represents abstract base class for the point shapes
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class BasePointShape
        Inherits BaseShape
        Public Sub New()
            ' Runs the BaseShape evaluation check, so this can throw.
            MyBase.New()

        End Sub
    End Class
End Namespace
