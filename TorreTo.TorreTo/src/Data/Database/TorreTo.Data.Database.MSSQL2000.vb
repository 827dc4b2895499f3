Imports System
Imports System.Data
Imports System.Data.SqlClient

Namespace Data.Database
    ''' <summary>
    ''' Microsoft SQL 2000 handler
    ''' </summary>
    ''' <remarks>
    ''' Uses ADO.NET
    ''' </remarks>
    Public Class MSSQL2000
        Implements IData

        Private m_connstring As String
        Private m_Connection As SqlConnection

        ''' <summary>
        ''' Returns the ConnectionString
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Property ConnectionString() As String Implements IData.ConnectionString
            Get
                Return m_connstring.ToString
            End Get
            Set(ByVal Value As String)
                Me.m_connstring = Value
            End Set
        End Property

        ''' <summary>
        ''' executes a write query
        ''' </summary>
        ''' <param name="Expression"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExecuteNonQuery(ByVal Expression As String) As Integer Implements IData.ExecuteNonQuery
            Dim con As New SqlConnection(Me.m_connstring.ToString)
            Try
                Dim cmd As New SqlCommand(Expression, con)
                con.Open()
                cmd.CommandTimeout = 65534
                Dim result As Integer = cmd.ExecuteNonQuery
                con.Close()
                con = Nothing
                cmd = Nothing
                Return result

            Catch ex As Exception
                con.Close()
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Executes a write query, passing the values as the parameters @p0, @p1, ...
        ''' </summary>
        ''' <param name="Expression"></param>
        ''' <param name="Values"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ExecuteWithValues(ByVal Expression As String, ByVal Values() As String) As Integer
            Dim con As New SqlConnection(Me.m_connstring.ToString)
            Dim cmd As New SqlCommand(Expression, con)
            For i As Integer = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, "" & Values(i))
            Next
            Try
                con.Open()
                cmd.CommandTimeout = 65534
                Dim result As Integer = cmd.ExecuteNonQuery
                con.Close()
                con = Nothing
                cmd = Nothing
                Return result
            Catch ex As Exception
                con.Close()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Executes a Select string and return first datarow found
        ''' </summary>
        ''' <param name="Query"></param>
        ''' <returns>returns null if no valid rows found</returns>
        ''' <remarks></remarks>
        Public Function GetDataRow(ByVal Query As String) As System.Data.DataRow Implements IData.GetDataRow
            Try
                Dim con As New SqlConnection(Me.m_connstring.ToString)
                Dim da As New SqlDataAdapter(Query, con)
                Dim ds As New DataTable
                con.Open()

                Try
                    da.SelectCommand.CommandTimeout = 65534
                    da.Fill(ds)
                Catch
                    con.Close()
                    Throw
                End Try
                Dim retval As DataRow
                If ds.Rows.Count > 0 Then
                    retval = ds.Rows.Item(0)
                Else
                    retval = Nothing
                End If

                con.Close()
                con = Nothing
                da = Nothing
                ds = Nothing
                Return retval
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Executes a SELECT string And returns a DataTable containing the found records
        ''' </summary>
        ''' <param name="Query"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDataTable(ByVal Query As String) As System.Data.DataTable Implements IData.GetDataTable
            Dim con As New SqlConnection(Me.m_connstring.ToString)
            Try
                Dim da As New SqlDataAdapter(Query, con)
                Dim dt As New DataTable
                con.Open()

                da.SelectCommand.CommandTimeout = 65534
                da.Fill(dt)

                con.Close()
                con = Nothing
                da = Nothing
                If dt.Rows.Count > 0 Then
                    Return dt
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                con.Close()
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Executes the query and returns the first column of the first row found
        ''' </summary>
        ''' <param name="Query"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDataValue(ByVal Query As String) As Object Implements IData.GetDataValue
            Dim con As New SqlConnection(Me.m_connstring.ToString)
            Try
                Dim da As New SqlDataAdapter(Query, con)
                Dim dt As New DataTable
                con.Open()

                da.SelectCommand.CommandTimeout = 65534
                da.Fill(dt)

                con.Close()
                con = Nothing
                da = Nothing
                If dt.Rows.Count > 0 Then
                    Return dt.Rows.Item(0).Item(0)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                con.Close()
                Throw ex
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
            xSQL &= "delete from [" & Table & "]"
            If Not (Where = "") Then xSQL &= " Where " & Where
            If Me.ExecuteNonQuery(xSQL) > 0 Then
                Return True
            Else
                Return False
            End If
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
            If Not (Fields.Length = Values.Length) Then Throw New Exceptions.GenericException("Fields and Values length does not match.", "SimpleInsert (Table=" & Table & ",Fields()=" & Fields.Length & ",Values()=" & Values.Length & "), MSAccessDatabase.vb")

            Dim xSQL As String = ""

            xSQL &= "Insert into [" & Table & "] ("
            For Each itm As String In Fields
                xSQL &= itm & ","
            Next
            xSQL = xSQL.Substring(0, xSQL.Length - 1)

            xSQL &= ") VALUES ("
            For i As Integer = 0 To Values.Length - 1
                xSQL &= "@p" & i & ","
            Next
            xSQL = xSQL.Substring(0, xSQL.Length - 1)

            xSQL &= ")"

            If Me.ExecuteWithValues(xSQL, Values) > 0 Then
                Return True
            Else
                Return False
            End If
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
                    xSQL &= "[" & itm & "], "
                Next
                xSQL = xSQL.Substring(0, xSQL.Length - 2)
            Else
                xSQL &= "* "
            End If
            xSQL &= " from [" & Table & "]"
            If Not (Where = "") Then xSQL &= " where " & Where
            If Not (OrderBy = "") Then xSQL &= " order by " & OrderBy
            Return Me.GetDataTable(xSQL)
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
                xSQL &= "[" & Fields(i) & "]=@p" & i & ","
            Next
            xSQL = xSQL.Substring(0, xSQL.Length - 1)

            If Not (Where = "") Then xSQL &= " where " & Where

            If Me.ExecuteWithValues(xSQL, Values) > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns the databasetype
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property Database() As Datahandler.Databases Implements IData.Database
            Get
                Return Datahandler.Databases.MSSQL2000
            End Get
        End Property

        Public ReadOnly Property Connection() As System.Data.Common.DbConnection Implements IData.Connection
            Get
                If Me.m_Connection Is Nothing Then
                    Me.m_Connection = New SqlConnection(Me.ConnectionString)
                End If
                Return Me.m_Connection
            End Get
        End Property
    End Class
End Namespace
