Namespace Global.TorreTo.Data

    ''' <summary>
    ''' A list of named objects that can also be searched by name (ignoring case) and by ID. The lookups
    ''' return Nothing when no item matches.
    ''' </summary>
    Public Class NamedObjectList(Of T As NamedObject)
        Inherits DataObjectList(Of T)

        Default Public Overloads ReadOnly Property Item(ByVal Name As String) As T
            Get
                Return Me.Find(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(ByVal ID As Guid) As T
            Get
                Return Me.Find(Function(x) x.ID = ID)
            End Get
        End Property

        Public Overloads Function Contains(ByVal Name As String) As Boolean
            Return Item(Name) IsNot Nothing
        End Function

        Public Overloads Function Contains(ByVal ID As Guid) As Boolean
            Return Item(ID) IsNot Nothing
        End Function

    End Class

End Namespace
