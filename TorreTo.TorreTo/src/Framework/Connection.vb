Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Global.TorreTo.Data.Connectivity

    ''' <summary>
    ''' The data objects' connection to the recipe database (SQL Server). Each call opens its own
    ''' connection. A failing statement is traced and gives Nothing or False.
    ''' </summary>
    Public Class Connection

        Private Shared s_ConnectionString As String = Nothing

        ''' <summary>
        ''' The connection string "Recipe" of the application's configuration, unless a host has set
        ''' one here.
        ''' </summary>
        Public Shared Property ConnectionString() As String
            Get
                If s_ConnectionString IsNot Nothing Then Return s_ConnectionString
                Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("Recipe")
                If setting Is Nothing Then Return Nothing
                Return setting.ConnectionString
            End Get
            Set(ByVal value As String)
                s_ConnectionString = value
            End Set
        End Property

        Public Function ExecuteDataTable(ByVal Sql As String, ByVal ParamArray Parameters() As DbParameter) As DataTable
            Try
                Using con As New SqlConnection(ConnectionString), cmd As New SqlCommand(Sql, con)
                    AddParameters(cmd, Parameters)
                    Dim dt As New DataTable
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    Return dt
                End Using
            Catch ex As DbException
                Trace.WriteLine(ex.Message & " in: " & Sql, "TorreTo.Data")
                Return Nothing
            End Try
        End Function

        Public Function ExecuteScalar(ByVal Sql As String, ByVal ParamArray Parameters() As DbParameter) As Object
            Try
                Using con As New SqlConnection(ConnectionString), cmd As New SqlCommand(Sql, con)
                    AddParameters(cmd, Parameters)
                    con.Open()
                    Return cmd.ExecuteScalar()
                End Using
            Catch ex As DbException
                Trace.WriteLine(ex.Message & " in: " & Sql, "TorreTo.Data")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs the commands in one transaction, each with (a copy of) all the parameters. Returns True
        ''' when the transaction is committed; on an error it is rolled back.
        ''' </summary>
        Public Function ExecuteTransaction(ByVal Commands As IEnumerable(Of String), ByVal Parameters() As DbParameter) As Boolean
            Dim current As String = String.Empty
            Try
                Using con As New SqlConnection(ConnectionString)
                    con.Open()
                    Using tx As SqlTransaction = con.BeginTransaction()
                        For Each current In Commands
                            Using cmd As New SqlCommand(current, con, tx)
                                AddParameters(cmd, Parameters)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                        tx.Commit()
                    End Using
                End Using
                Return True
            Catch ex As DbException
                Trace.WriteLine(ex.Message & " in: " & current, "TorreTo.Data")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs one statement and returns the number of rows it changed. Errors are thrown.
        ''' </summary>
        Friend Function ExecuteNonQuery(ByVal Sql As String, ByVal ParamArray Parameters() As DbParameter) As Integer
            Using con As New SqlConnection(ConnectionString), cmd As New SqlCommand(Sql, con)
                AddParameters(cmd, Parameters)
                con.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Shared Sub AddParameters(ByVal cmd As SqlCommand, ByVal Parameters() As DbParameter)
            If Parameters Is Nothing Then Return
            For Each p As DbParameter In Parameters
                ' A parameter can belong to one command only, so each command gets its own copy.
                If p IsNot Nothing Then cmd.Parameters.Add(CType(DirectCast(p, ICloneable).Clone(), DbParameter))
            Next
        End Sub

    End Class

End Namespace
