''' <summary>
''' A collection of IconValue classes with a key.
''' </summary>
''' <remarks>
''' </remarks>
Public Class IconValueCollection
    Inherits CollectionBase
    Private mKeys As Hashtable

    Public Sub New()
        Me.mKeys = New Hashtable()
    End Sub

    ''' <summary>
    ''' Adds an IconValue to the IconValueCollection.  The IconValue's Key is used as its key.
    ''' </summary>
    ''' <param name="IconValue"></param>
    ''' <remarks></remarks>
    Overloads Sub Add(ByVal IconValue As IconValueRenderer.IconValue)
        Me.mKeys.Add(IconValue.Key, IconValue)
        Me.List.Add(IconValue)
    End Sub


    Overloads Sub Add(ByVal Key As String, ByVal IconValue As IconValueRenderer.IconValue)
        Me.mKeys.Add(Key, IconValue)
        Me.List.Add(IconValue)
    End Sub

    ''' <summary>
    ''' This is the fastest remove as opposed to the key or the index.  Using this remove is highly
    ''' recommended.
    ''' </summary>
    ''' <param name="IconValue"></param>
    ''' <remarks></remarks>
    Overloads Sub Remove(ByVal IconValue As IconValueRenderer.IconValue)
        Dim indexfromvalue As Integer
        Dim indexfromkey As Integer
        Dim index As Integer

        For index = 0 To Me.List.Count - 1
            If CType(Me.List(index), IconValueRenderer.IconValue).Equals(IconValue) Then
                Me.List.RemoveAt(index)
                Exit Sub
            End If
        Next

        If Me.mKeys.ContainsValue(IconValue.Key) Then
            Me.mKeys.Remove(IconValue.Key)
            Exit Sub
        End If

        If Me.mKeys.ContainsValue(IconValue) Then
            'Find the position of the value
            For Each item As IconValueRenderer.IconValue In Me.mKeys.Values
                If item.Equals(IconValue) Then
                    Exit For
                Else
                    indexfromvalue = indexfromvalue + 1
                End If
            Next

            'Find the key based on the value offset
            For Each key As String In Me.mKeys.Keys
                If indexfromkey = indexfromvalue Then
                    Me.mKeys.Remove(key)
                    Exit For
                Else
                    indexfromkey = indexfromkey + 1
                End If
            Next
        End If
    End Sub

    Overloads Sub Remove(ByVal Key As String)
        Dim IconValue As IconValueRenderer.IconValue

        IconValue = Me.mKeys(Key)
        Me.mKeys.Remove(Key)
        If IconValue IsNot Nothing Then Remove(IconValue)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As IconValueRenderer.IconValue
        Get
            Return Me.List(index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Key As String) As IconValueRenderer.IconValue
        Get
            Return Me.mKeys(Key)
        End Get
    End Property

    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return Me.mKeys.ContainsKey(Key)
    End Function

    Public Function ContainsValue(ByVal IconValue As IconValueRenderer.IconValue) As Boolean
        Return Me.mKeys.ContainsValue(IconValue)
    End Function

    Public Sub InsertBefore(ByVal BeforeIconValue As IconValueRenderer.IconValue, ByVal IconValue As IconValueRenderer.IconValue)
        Dim index As Integer

        For index = 0 To Me.List.Count - 1
            If Me.List(index) Is BeforeIconValue Then
                Me.mKeys.Add(IconValue.Key, IconValue)
                Me.List.Insert(index, IconValue)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeIconValue As IconValueRenderer.IconValue, ByVal Key As String, ByVal IconValue As IconValueRenderer.IconValue)
        Dim index As Integer

        For index = 0 To Me.List.Count - 1
            If Me.List(index) Is BeforeIconValue Then
                Me.mKeys.Add(Key, IconValue)
                Me.List.Insert(index, IconValue)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal IconValue As IconValueRenderer.IconValue)
        Dim IconValueBefore As IconValueRenderer.IconValue
        Dim index As Integer
        'From the key get the icon value being inserted before
        IconValueBefore = Me.mKeys(BeforeKey)
        'Loop through the collection until the index is found
        For index = 0 To Me.List.Count - 1
            If Me.List(index) Is IconValueBefore Then
                Me.mKeys.Add(IconValue.Key, IconValue)
                Me.List.Insert(index, IconValue)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub InsertBefore(ByVal BeforeKey As String, ByVal Key As String, ByVal IconValue As IconValueRenderer.IconValue)
        Dim IconValueBefore As IconValueRenderer.IconValue
        Dim index As Integer
        'From the key get the icon value being inserted before
        IconValueBefore = Me.mKeys(BeforeKey)
        'Loop through the collection until the index is found
        For index = 0 To Me.List.Count - 1
            If Me.List(index) Is IconValueBefore Then
                Me.mKeys.Add(Key, IconValue)
                Me.List.Insert(index, IconValue)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterIconValue As IconValueRenderer.IconValue, ByVal IconValue As IconValueRenderer.IconValue)
        Dim index As Integer

        For index = 0 To Me.List.Count - 1
            If Me.List(index) Is AfterIconValue Then
                Me.mKeys.Add(IconValue.Key, IconValue)
                Me.List.Insert(index + 1, IconValue)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterIconValue As IconValueRenderer.IconValue, ByVal Key As String, ByVal IconValue As IconValueRenderer.IconValue)
        Dim index As Integer

        For index = 0 To Me.List.Count - 1
            If Me.List(index) Is AfterIconValue Then
                Me.mKeys.Add(Key, IconValue)
                Me.List.Insert(index + 1, IconValue)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal IconValue As IconValueRenderer.IconValue)
        Dim IconValueAfter As IconValueRenderer.IconValue
        Dim index As Integer

        'From the key get the icon value being inserted after
        IconValueAfter = Me.mKeys(AfterKey)
        'Loop through the collection until the index is found
        For index = 0 To Me.List.Count - 1
            If Me.List(index) Is IconValueAfter Then
                Me.mKeys.Add(IconValue.Key, IconValue)
                Me.List.Insert(index + 1, IconValue)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub InsertAfter(ByVal AfterKey As String, ByVal Key As String, ByVal IconValue As IconValueRenderer.IconValue)
        Dim IconValueAfter As IconValueRenderer.IconValue
        Dim index As Integer

        'From the key get the icon value being inserted after
        IconValueAfter = Me.mKeys(AfterKey)
        'Loop through the collection until the index is found
        For index = 0 To Me.List.Count - 1
            If Me.List(index) Is IconValueAfter Then
                Me.mKeys.Add(Key, IconValue)
                Me.List.Insert(index + 1, IconValue)
                Exit Sub
            End If
        Next
    End Sub

    Public ReadOnly Property Keys() As ICollection
        Get
            Return Me.mKeys.Keys
        End Get
    End Property

    Public ReadOnly Property Values() As ICollection
        Get
            Return Me.mKeys.Values
        End Get
    End Property

    Protected Overrides Sub OnClearComplete()
        Me.mKeys.Clear()
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        Dim indexfromvalue As Integer
        Dim indexfromkey As Integer

        If Me.mKeys.ContainsValue(CType(value, IconValueRenderer.IconValue).Key) Then
            Me.mKeys.Remove(CType(value, IconValueRenderer.IconValue).Key)
            Exit Sub
        End If

        If Me.mKeys.ContainsValue(value) Then
            'Find the position of the value
            For Each item As IconValueRenderer.IconValue In Me.mKeys.Values
                If item.Equals(value) Then
                    Exit For
                Else
                    indexfromvalue = indexfromvalue + 1
                End If
            Next

            'Find the key based on the value offset
            For Each key As String In Me.mKeys.Keys
                If indexfromkey = indexfromvalue Then
                    Me.mKeys.Remove(key)
                    Exit For
                Else
                    indexfromkey = indexfromkey + 1
                End If
            Next
        End If
    End Sub
End Class
