Namespace Global.TorreTo.Data.DataDefinitions

    ''' <summary>
    ''' The schema rows of a QueryBuilder: "Column" (a column name or a select expression), "Property"
    ''' (the property it maps to, DBNull for select-only expressions) and "Flags" (ColumnFlags, none by
    ''' default), in this order so rows can be added positionally.
    ''' </summary>
    Public Class SchemaTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("Schema")
            Columns.Add("Column", GetType(String))
            Columns.Add("Property", GetType(String))
            Columns.Add("Flags", GetType(Integer)).DefaultValue = 0
        End Sub

    End Class

End Namespace
