Imports System.Data.SqlClient

''' <summary>
''' Data helpers used throughout the portal: safe conversions of database values, filling tables
''' into data sets and relating them, and closing streams and connections without errors.
''' </summary>
Public Module DataUtil

    ''' <summary>
    ''' Nothing and DBNull give "".
    ''' </summary>
    Public Function DBStr(ByVal Value As Object) As String
        If IsNothing(Value) OrElse IsDBNull(Value) Then Return ""
        Return CStr(Value)
    End Function

    ''' <summary>
    ''' Nothing, DBNull and values that do not convert give 0.
    ''' </summary>
    Public Function DBInt(ByVal Value As Object) As Integer
        Try
            If IsNothing(Value) OrElse IsDBNull(Value) Then Return 0
            Return CInt(Value)
        Catch ex As Exception
        End Try
        Return 0
    End Function

    Public Function DBDbl(ByVal Value As Object) As Double
        Try
            If IsNothing(Value) OrElse IsDBNull(Value) Then Return 0
            Return CDbl(Value)
        Catch ex As Exception
        End Try
        Return 0
    End Function

    Public Function DBBool(ByVal Value As Object) As Boolean
        Try
            If IsNothing(Value) OrElse IsDBNull(Value) Then Return False
            Return CBool(Value)
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Closes and disposes a connection, reader, stream or anything else that has Close or
    ''' Dispose; errors are ignored.
    ''' </summary>
    Public Sub SafeClose(ByVal Item As Object)
        If IsNothing(Item) Then Return
        Try
            Item.Close()
        Catch ex As Exception
        End Try
        Try
            If TypeOf Item Is IDisposable Then DirectCast(Item, IDisposable).Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs the query and fills its rows into the table TableName of the data set, which is
    ''' created when missing; with no data set, a table of its own is returned. The connection is
    ''' opened and closed by the fill when it was closed; CloseConnection also closes one that was
    ''' left open.
    ''' </summary>
    Public Function AddTable(ByVal DataSet As DataSet, ByVal TableName As String, ByVal Sql As String, ByVal Connection As SqlConnection, Optional ByVal CloseConnection As Boolean = True) As DataTable
        Dim table As DataTable
        If IsNothing(DataSet) Then
            table = New DataTable(TableName)
        ElseIf DataSet.Tables.Contains(TableName) Then
            table = DataSet.Tables(TableName)
        Else
            table = DataSet.Tables.Add(TableName)
        End If
        Using adapter As New SqlDataAdapter(Sql, Connection)
            adapter.Fill(table)
        End Using
        If CloseConnection AndAlso Connection.State <> ConnectionState.Closed Then Connection.Close()
        Return table
    End Function

    ''' <summary>
    ''' Relates ChildTable.ChildColumn to ParentTable.ParentColumn, without constraints, so child
    ''' rows without a parent stay. An empty name gives the relation a generated one.
    ''' </summary>
    Public Function AddRelationship(ByVal DataSet As DataSet, ByVal ChildTable As String, ByVal ChildColumn As String, ByVal ParentTable As String, ByVal ParentColumn As String, ByVal RelationName As String) As DataRelation
        Dim parent As DataColumn = DataSet.Tables(ParentTable).Columns(ParentColumn)
        Dim child As DataColumn = DataSet.Tables(ChildTable).Columns(ChildColumn)
        Dim relation As New DataRelation(If(RelationName = "", Nothing, RelationName), parent, child, False)
        DataSet.Relations.Add(relation)
        Return relation
    End Function

End Module
