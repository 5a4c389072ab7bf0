''' <summary>
''' A typed list of DatabaseColumn objects kept in the CollectionBase inner list, where Add appends,
''' Remove drops by position, and the default indexer casts the stored entry back, passing a Nothing
''' entry through as Nothing.
''' </summary>
Public Class DatabaseColumns
    Inherits CollectionBase

    Public Sub Add(ByVal DatabaseColumn As DatabaseColumn)
        List.Add(DatabaseColumn)
    End Sub

    Public Sub Remove(ByVal Index As Integer)
        List.RemoveAt(Index)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As DatabaseColumn
        Get
            Dim myDatabaseColumn As Object = Me.List(index)
            If myDatabaseColumn Is Nothing Then Return Nothing Else Return DirectCast(myDatabaseColumn, DatabaseColumn)
        End Get
    End Property
End Class
