Imports System
Imports System.Data
Imports System.Data.OleDb

Namespace Data.Database
    ''' <summary>
    ''' Microsoft Acces Database handler
    ''' </summary>
    ''' <remarks>
    ''' Uses OleDB
    ''' </remarks>
    Public Class MSAccess
        Implements IData

        ''' <summary>
        ''' Default connection string, used until ConnectionString is assigned. Every query method
        ''' reads this field when it builds its own OleDbConnection, so a new value only affects
        ''' calls made after it is set.
        ''' </summary>
        Private m_connstring As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=c:\cyvofen\lpad\lpad.mdb"
        Private m_Connection As OleDbConnection

        ''' <summary>
        ''' Returns the ConnectionString
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ConnectionString() As String Implements IData.ConnectionString
            Get
                Return m_connstring
            End Get
            Set(ByVal Value As String)
                ' No check is made here; an invalid string only surfaces when a later call opens
                ' its connection.
                m_connstring = Value
            End Set
        End Property

        ''' <summary>
        ''' executes a write query
        ''' </summary>
        ''' <param name="Expression"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExecuteNonQuery(ByVal Expression As String) As Integer Implements IData.ExecuteNonQuery
            ' Each call opens and closes its own connection, so calls share no open connection or
            ' transaction with each other or with the Connection property.
            Dim con As New OleDbConnection(m_connstring)
            Dim cmd As OleDbCommand = Nothing
            Try
            con.Open()
            If Not (con.State = ConnectionState.Open) Then Return False
            cmd = New OleDbCommand(Expression, con)
            ' The result is the number of rows the statement affected, as reported by the
            ' provider, and is passed straight back to the caller.
            Dim result As Integer = cmd.ExecuteNonQuery
            con.Close()
            cmd = Nothing
            ' On the success path both references are cleared after Close, so the Finally block
            ' only disposes them when an exception or an early return leaves them set.
            con = Nothing
            Return result
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                If con IsNot Nothing Then con.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Executes a Select string and return first datarow found
        ''' </summary>
        ''' <param name="Query"></param>
        ''' <returns>returns null if no valid rows found</returns>
        ''' <remarks></remarks>
        Public Function GetDataRow(ByVal Query As String) As System.Data.DataRow Implements IData.GetDataRow
            Dim con As New OleDbConnection(m_connstring)
            Dim _row As DataRow = Nothing
            Dim ds As New DataTable
            Dim da As OleDbDataAdapter = Nothing

            Try
            con.Open()
            ' If the connection is not open, the method returns Nothing, the same value the caller
            ' gets when the query finds no rows.
            If Not (con.State = ConnectionState.Open) Then Return Nothing
            da = New OleDbDataAdapter(Query, con)
            ' Fill runs on the already open connection and leaves it open, which is why Close is
            ' still called below.
            da.Fill(ds)
            If Not (ds Is Nothing) Then
                If ds.Rows.Count >= 1 Then
                    ' Only the first row is kept; a query matching zero rows leaves _row as
                    ' Nothing. Later rows are ignored, so an ORDER BY in Query decides which row
                    ' comes back.
                    _row = ds.Rows.Item(0)
                End If
            End If
            con.Close()
            da = Nothing
            con = Nothing
            Return _row
            Finally
                If da IsNot Nothing Then da.Dispose()
                If con IsNot Nothing Then con.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Executes a SELECT string And returns a DataTable containing the found records
        ''' </summary>
        ''' <param name="Query"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDataTable(ByVal Query As String) As System.Data.DataTable Implements IData.GetDataTable
            Dim con As New OleDbConnection(m_connstring)
            Dim ds As New DataTable

            Try
            con.Open()
            If Not (con.State = ConnectionState.Open) Then Return Nothing
            Dim da As New OleDbDataAdapter(Query, con)

            ' Fill adds the result's columns even when no rows match, so an empty result still
            ' comes back as a DataTable with zero rows, not Nothing.
            da.Fill(ds)
            con.Close()
            da = Nothing
            con = Nothing
            Return ds
            Finally
                If con IsNot Nothing Then con.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Executes the query and returns the first column of the first row found
        ''' </summary>
        ''' <param name="Query"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDataValue(ByVal Query As String) As Object Implements IData.GetDataValue
            Dim con As New OleDbConnection(m_connstring)
            Dim ds As New DataTable
            Dim _obj As Object = Nothing

            Try
            con.Open()
            If Not (con.State = ConnectionState.Open) Then Return Nothing
            Dim da As New OleDbDataAdapter(Query, con)

            da.Fill(ds)

            If Not (ds Is Nothing) Then
                If ds.Rows.Count >= 1 Then
                    ' Takes the first column of the first row. A database NULL in that cell comes
                    ' back as DBNull.Value rather than Nothing, so callers must test for both.
                    _obj = ds.Rows.Item(0).Item(0)
                End If
            End If

            con.Close()
            da = Nothing
            con = Nothing
            Return _obj
            Finally
                If con IsNot Nothing Then con.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Executes a simple deletion
        ''' </summary>
        ''' <param name="Table">name of table</param>
        ''' <param name="Where">Additional WHERE restrictions</param>
        ''' <returns></returns>
        ''' <remarks>Returns true on succes</remarks>
        Public Function SimpleDelete(ByVal Table As String, Optional ByVal Where As String = "") As Boolean Implements IData.SimpleDelete
            Dim xSQL As String = ""
            ' The table name is wrapped in brackets so names containing spaces work.
            xSQL &= "delete from [" & Table & "]"
            ' Where is appended verbatim as SQL. With the default empty Where, no filter is added
            ' and every row of the table is deleted.
            If Not (Where = "") Then xSQL &= " Where " & Where

            Dim con As New OleDbConnection(m_connstring)
            Try
            con.Open()
            If Not (con.State = ConnectionState.Open) Then Return 0

            Dim cmd As New OleDbCommand(xSQL, con)
            Dim result As Integer = cmd.ExecuteNonQuery
            con.Close()
            cmd = Nothing
            con = Nothing
            ' Success means at least one row was removed; a Where that matches nothing returns
            ' False even though the statement ran.
            If result > 0 Then
                Return True
            Else
                Return False
            End If
            Finally
                If con IsNot Nothing Then con.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Executes a simple insertion
        ''' </summary>
        ''' <param name="Table">name of table</param>
        ''' <param name="Fields">Array of fields</param>
        ''' <param name="Values">Array of values</param>
        ''' <returns></returns>
        ''' <remarks>Returns true on succes</remarks>
        Public Function SimpleInsert(ByVal Table As String, ByVal Fields() As String, ByVal Values() As String) As Boolean Implements IData.SimpleInsert
            ' Checked before any SQL is built, because fields and values are paired by position.
            ' For example, 2 fields with 3 values throws GenericException and leaves the table
            ' unchanged.
            If Not (Fields.Length = Values.Length) Then Throw New Exceptions.GenericException("Fields and Values length does not match.", "SimpleInsert (Table=" & Table & ",Fields()=" & Fields.Length & ",Values()=" & Values.Length & "), MSAccessDatabase.vb")

            Dim xSQL As String = ""

            xSQL &= "Insert into [" & Table & "] ("
            For Each itm As String In Fields
                xSQL &= itm & ","
            Next
            ' Drops the trailing comma left by the loop. For example, Fields {"Name","Age"} gives
            ' "Insert into [T] (Name,Age" here.
            xSQL = xSQL.Substring(0, xSQL.Length - 1)

            xSQL &= ") VALUES ("
            For Each itm As String In Values
                ' One positional placeholder per value, so two values give "VALUES (?,?)". The
                ' values themselves are bound as parameters below rather than written into the SQL
                ' text.
                xSQL &= "?,"
            Next
            xSQL = xSQL.Substring(0, xSQL.Length - 1)

            xSQL &= ")"

            Dim con As New OleDbConnection(m_connstring)
            Try
            con.Open()
            If Not (con.State = ConnectionState.Open) Then Return 0

            Dim cmd As New OleDbCommand(xSQL, con)
            For Each itm As String In Values
                ' OleDb binds "?" placeholders by order of addition, not by name, so Values(0)
                ' fills the first placeholder. Prefixing "" turns a Nothing entry into an empty
                ' string, and every value is sent as text.
                cmd.Parameters.AddWithValue("?", "" & itm)
            Next
            Dim result As Integer = cmd.ExecuteNonQuery
            con.Close()
            cmd = Nothing
            con = Nothing
            ' True only when the provider reports at least one inserted row.
            If result > 0 Then
                Return True
            Else
                Return False
            End If
            Finally
                If con IsNot Nothing Then con.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Executes a simple selection
        ''' </summary>
        ''' <param name="Table">name of table</param>
        ''' <param name="Fields">Array of fields</param>
        ''' <param name="Where">Additional WHERE restrictions</param>
        ''' <returns>A DataTable containing the returned records</returns>
        ''' <remarks></remarks>
        Public Function SimpleQuery(ByVal Table As String, Optional ByVal Fields() As String = Nothing, Optional ByVal Where As String = "", Optional ByVal OrderBy As String = "") As System.Data.DataTable Implements IData.SimpleQuery
            Dim xSQL As String = ""

            xSQL &= "Select "
            If Not (Fields Is Nothing) Then
                For Each itm As String In Fields
                    ' Each requested column is bracketed and followed by ", ". When Fields is
                    ' Nothing the else branch selects every column with "*".
                    xSQL &= "[" & itm & "], "
                Next
                ' Removes the two characters ", " after the last column. For example, {"a","b"}
                ' gives "Select [a], [b]".
                xSQL = xSQL.Substring(0, xSQL.Length - 2)
            Else
                xSQL &= "* "
            End If
            xSQL &= "from [" & Table & "]"
            ' Where and OrderBy are inserted as raw SQL text and must already be valid for the
            ' provider; an empty string leaves out the clause.
            If Not (Where = "") Then xSQL &= " where " & Where
            If Not (OrderBy = "") Then xSQL &= " order by " & OrderBy

            Dim con As New OleDbConnection(m_connstring)
            Dim dt As New DataTable
            Try
            con.Open()
            If Not (con.State = ConnectionState.Open) Then Return Nothing

            Dim da As New OleDbDataAdapter(xSQL, con)
            ' The returned table is filled from the built statement. As in GetDataTable, an empty
            ' result gives a table with zero rows.
            da.Fill(dt)

            con.Close()
            da = Nothing
            con = Nothing

            Return dt
            Finally
                If con IsNot Nothing Then con.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Executes a simple update
        ''' </summary>
        ''' <param name="Table">name of table</param>
        ''' <param name="Fields">Array of fields</param>
        ''' <param name="Values">Array of values</param>
        ''' <param name="Where">Additional WHERE restrictions</param>
        ''' <returns></returns>
        ''' <remarks>Returns true on succes</remarks>
        Public Function SimpleUpdate(ByVal Table As String, ByVal Fields() As String, ByVal Values() As String, Optional ByVal Where As String = "") As Boolean Implements IData.SimpleUpdate
            If Not (Fields.Length = Values.Length) Then Throw New Exceptions.GenericException("Fields and Values length does not match.", "SimpleUpdate (Table=" & Table & ",Fields()=" & Fields.Length & ",Values()=" & Values.Length & ",Where=" & Where & "), MSAccessDatabase.vb")

            Dim xSQL As String = ""

            xSQL &= "update [" & Table & "] set "
            For i As Integer = 0 To Fields.Length - 1
                ' Builds "[field]=?" pairs in array order. For example, Fields {"A","B"} gives
                ' "update [T] set [A]=?,[B]=?" once the trailing comma is removed.
                xSQL &= "[" & Fields(i) & "]=?,"
            Next
            xSQL = xSQL.Substring(0, xSQL.Length - 1)

            If Not (Where = "") Then xSQL &= " where " & Where

            Dim con As New OleDbConnection(m_connstring)
            Try
            con.Open()
            If Not (con.State = ConnectionState.Open) Then Return 0

            Dim cmd As New OleDbCommand(xSQL, con)
            For i As Integer = 0 To Fields.Length - 1
                ' Parameters are added in the same index order as the placeholders above, so
                ' Values(i) is written to Fields(i).
                cmd.Parameters.AddWithValue("?", "" & Values(i))
            Next
            Dim result As Integer = cmd.ExecuteNonQuery
            con.Close()
            cmd = Nothing
            con = Nothing
            ' With an empty Where every row is updated; the result is True whenever the provider
            ' reports at least one row changed.
            If result > 0 Then
                Return True
            Else
                Return False
            End If
            Finally
                If con IsNot Nothing Then con.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Returns the databasetype
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Database() As Datahandler.Databases Implements IData.Database
            Get
                ' Fixed tag that identifies this handler as the Access implementation, whatever
                ' the connection string holds.
                Return Datahandler.Databases.MSAccess
            End Get
        End Property

        Public ReadOnly Property Connection() As System.Data.Common.DbConnection Implements IData.Connection
            Get
                ' Created lazily on first access from the ConnectionString value at that moment
                ' and then reused. A later change to ConnectionString does not reach this cached
                ' object, and it is neither opened here nor used by this class's query methods.
                If Me.m_Connection Is Nothing Then
                    Me.m_Connection = New OleDbConnection(Me.ConnectionString)
                End If
                Return Me.m_Connection
            End Get
        End Property

    End Class
End Namespace
