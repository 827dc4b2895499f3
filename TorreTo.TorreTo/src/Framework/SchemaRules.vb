Namespace Global.TorreTo.Data

    ''' <summary>
    ''' How a schema row of a QueryBuilder is used (see ColumnFlags).
    ''' </summary>
    Friend NotInheritable Class SchemaRules

        ''' <summary>
        ''' Decides from a schema row's Property and Flags columns how that row takes part in
        ''' queries. The key and flag tests feed IsRead, which feeds IsFilled. IsInserted and
        ''' IsUpdated also need a property and a plain column. ResultName and IsPlainColumn look
        ''' only at the column text. The private constructor leaves only the shared members for use.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function IsLive(ByVal dr As DataRow) As Boolean
            ' Deleted or detached rows count as absent from the schema.
            Return dr.RowState <> DataRowState.Deleted AndAlso dr.RowState <> DataRowState.Detached
        End Function

        Public Shared Function PropertyName(ByVal dr As DataRow) As String
            If dr.IsNull("Property") Then Return String.Empty
            Return CStr(dr("Property"))
        End Function

        Public Shared Function Flags(ByVal dr As DataRow) As ColumnFlags
            ' A NULL Flags value counts as no flags, which makes the row a default one that is
            ' read and, with a property and a plain column, inserted and updated.
            If dr.IsNull("Flags") Then Return 0
            Return CType(Convert.ToInt32(dr("Flags")), ColumnFlags)
        End Function

        Public Shared Function IsKey(ByVal dr As DataRow) As Boolean
            ' A property named ID is the key whatever its flags, and flags Key alone (4) make a
            ' key too.
            If String.Equals(PropertyName(dr), "ID", StringComparison.OrdinalIgnoreCase) Then Return True
            Return (Flags(dr) And (ColumnFlags.PrimaryKey Or ColumnFlags.Identity Or ColumnFlags.Key)) <> 0
        End Function

        Public Shared Function IsRead(ByVal dr As DataRow) As Boolean
            Return IsKey(dr) OrElse Flags(dr) = 0 OrElse (Flags(dr) And (ColumnFlags.LoadQuery Or ColumnFlags.Calculated)) <> 0
        End Function

        ''' <summary>
        ''' Rows whose property is set from a result column: the read rows and the AlwaysRead ones.
        ''' </summary>
        Public Shared Function IsFilled(ByVal dr As DataRow) As Boolean
            Return PropertyName(dr).Length > 0 AndAlso (IsRead(dr) OrElse (Flags(dr) And ColumnFlags.AlwaysRead) <> 0)
        End Function

        Public Shared Function IsInserted(ByVal dr As DataRow) As Boolean
            If PropertyName(dr).Length = 0 OrElse Not IsPlainColumn(CStr(dr("Column"))) Then Return False
            Return IsKey(dr) OrElse Flags(dr) = 0 OrElse (Flags(dr) And ColumnFlags.Insert) <> 0
        End Function

        Public Shared Function IsUpdated(ByVal dr As DataRow) As Boolean
            ' The key is never updated, even with the Update flag, because Save puts it in the
            ' WHERE of the update instead.
            If PropertyName(dr).Length = 0 OrElse Not IsPlainColumn(CStr(dr("Column"))) OrElse IsKey(dr) Then Return False
            Return Flags(dr) = 0 OrElse (Flags(dr) And ColumnFlags.Update) <> 0
        End Function

        ''' <summary>
        ''' The name a select item has in the result: its alias after AS, else the column itself.
        ''' </summary>
        Public Shared Function ResultName(ByVal Column As String) As String
            ' Example: "r.Name AS [Title]" gives Title after the brackets are trimmed, and
            ' "r.Name" gives Name, the part after the last dot.
            Dim i As Integer = Column.ToUpperInvariant().LastIndexOf(" AS ")
            If i >= 0 Then Column = Column.Substring(i + 4)
            Column = Column.Trim().Trim("'"c, """"c, "["c, "]"c)
            i = Column.LastIndexOf(".")
            If i >= 0 Then Column = Column.Substring(i + 1)
            Return Column
        End Function

        Public Shared Function IsPlainColumn(ByVal Column As String) As Boolean
            ' Empty text, a call, text with spaces, a qualified name, a star or a bracketed name
            ' is not plain, so it is never aliased, inserted, updated or used as the key.
            Return Column.Length > 0 AndAlso Column.IndexOfAny(New Char() {"("c, " "c, "."c, "*"c, "["c}) < 0
        End Function

    End Class

End Namespace
