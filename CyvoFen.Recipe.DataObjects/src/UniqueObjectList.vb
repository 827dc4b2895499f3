''' <summary>
''' Defines a list of unique data objects
''' </summary>
Public Class UniqueObjectList(Of T As TorreTo.Data.UniqueObject)
    Inherits TorreTo.Data.DataObjectList(Of T)

    ' Gets or sets the unique object by ID
    Default Public Overloads Property Item(ByVal ItemId As Guid) As T
        Get
            ' An unknown id gives index -1, which goes to the base indexer unchanged.
            Return MyBase.Item(Me.IndexOf(ItemId))
        End Get
        Set(ByVal Value As T)
            If Me.Contains(ItemId) Then
                MyBase.Item(Me.IndexOf(ItemId)) = Value
            Else
                Me.Add(Value)
            End If
        End Set
    End Property

    ' Returns whether the id is contained in the list
    Public Overloads Function Contains(ByVal ItemId As Guid) As Boolean
        Return Me.IndexOf(ItemId) >= 0
    End Function

    ' Returns the index of the object in the list
    Public Overloads Function IndexOf(ByVal ItemId As Guid) As Integer
        ' The first match wins. Returns -1 for an unknown id or an empty list.
        Dim Index As Integer = -1
        For Each listItem As T In Me
            If listItem.ID = ItemId Then
                ' listItem is of type T, so this calls the base IndexOf(T), not this overload.
                Index = Me.IndexOf(listItem)
                Exit For
            End If
        Next
        Return Index
    End Function

End Class
