Imports System.Text
Imports TorreTo.Data.DataDefinitions

Namespace Global.TorreTo.Data

    ''' <summary>
    ''' Builds the SQL of a data object from its table, alias, joins and schema rows (see ColumnFlags).
    ''' A builder made from another one is a deep copy, so extending it leaves the source unchanged.
    ''' </summary>
    Public Class QueryBuilder

        Private m_Table As String = String.Empty
        Private m_TableAlias As String = String.Empty
        Private m_Schema As New SchemaTable
        Private m_SelectJoin As String = String.Empty
        Private m_Where As New List(Of String)
        Private m_OrderBy As New List(Of String)

        Public Sub New()
        End Sub

        Public Sub New(ByVal Source As QueryBuilder)
            If Source Is Nothing Then Return
            m_Table = Source.m_Table
            m_TableAlias = Source.m_TableAlias
            m_SelectJoin = Source.m_SelectJoin
            m_Where.AddRange(Source.m_Where)
            m_OrderBy.AddRange(Source.m_OrderBy)
            For Each dr As DataRow In Source.m_Schema.Rows
                If SchemaRules.IsLive(dr) Then m_Schema.Rows.Add(dr.ItemArray)
            Next
        End Sub

#Region " properties "

        ''' <summary>
        ''' The table name, with or without brackets.
        ''' </summary>
        Public Property Table() As String
            Get
                Return m_Table
            End Get
            Set(ByVal value As String)
                m_Table = value
            End Set
        End Property

        Public Property TableAlias() As String
            Get
                Return m_TableAlias
            End Get
            Set(ByVal value As String)
                m_TableAlias = value
            End Set
        End Property

        Public ReadOnly Property Schema() As SchemaTable
            Get
                Return m_Schema
            End Get
        End Property

        ''' <summary>
        ''' Join text placed after the table in the SELECT. Pieces are appended with a leading space.
        ''' </summary>
        Public Property SelectJoin() As String
            Get
                Return m_SelectJoin
            End Get
            Set(ByVal value As String)
                m_SelectJoin = value
            End Set
        End Property

        ''' <summary>
        ''' The ORDER BY list; setting it replaces the whole list.
        ''' </summary>
        Public Property OrderBy() As String
            Get
                Return String.Join(", ", m_OrderBy.ToArray())
            End Get
            Set(ByVal value As String)
                m_OrderBy.Clear()
                If Not String.IsNullOrEmpty(value) Then m_OrderBy.Add(value)
            End Set
        End Property

#End Region

#Region " building "

        Public Sub AppendJoin(ByVal Join As String)
            m_SelectJoin &= " " & Join
        End Sub

        ''' <summary>
        ''' Adds a condition; the conditions are joined with AND.
        ''' </summary>
        Public Sub AppendWhere(ByVal Condition As String)
            m_Where.Add(Condition)
        End Sub

        Public Sub AppendOrderBy(ByVal Order As String)
            m_OrderBy.Add(Order)
        End Sub

        ''' <summary>
        ''' "t.Column" when the table has an alias, else the column as given.
        ''' </summary>
        Public Function GetAliasedColumn(ByVal Column As String) As String
            If m_TableAlias.Length > 0 Then Return m_TableAlias & "." & Column
            Return Column
        End Function

        ''' <summary>
        ''' "t.Column" when the table has an alias, else "[Table].Column".
        ''' </summary>
        Public Function GetQualifiedColumn(ByVal Column As String) As String
            If m_TableAlias.Length > 0 Then Return m_TableAlias & "." & Column
            Return TableName & "." & Column
        End Function

        ''' <summary>
        ''' SELECT of the read rows, FROM the table with its alias and joins, then WHERE and ORDER BY
        ''' when set.
        ''' </summary>
        Public Function GetSelectQuery() As String
            Dim columns As New List(Of String)
            For Each dr As DataRow In m_Schema.Rows
                If SchemaRules.IsLive(dr) AndAlso SchemaRules.IsRead(dr) Then
                    Dim column As String = CStr(dr("Column"))
                    If SchemaRules.IsPlainColumn(column) Then column = GetAliasedColumn(column)
                    columns.Add(column)
                End If
            Next
            Dim sql As New StringBuilder("SELECT ")
            sql.Append(String.Join(", ", columns.ToArray()))
            sql.Append(" FROM ").Append(TableName)
            If m_TableAlias.Length > 0 Then sql.Append(" ").Append(m_TableAlias)
            sql.Append(m_SelectJoin)
            If m_Where.Count > 0 Then sql.Append(" WHERE (").Append(String.Join(") AND (", m_Where.ToArray())).Append(")")
            If m_OrderBy.Count > 0 Then sql.Append(" ORDER BY ").Append(OrderBy)
            Return sql.ToString()
        End Function

#End Region

        Friend ReadOnly Property TableName() As String
            Get
                If m_Table.StartsWith("[") Then Return m_Table
                Return "[" & m_Table & "]"
            End Get
        End Property


    End Class

End Namespace
