' Stand-in for Microsoft.SqlServer.Management.Common.ServerConnection of SQL Server Management Objects
' (SMO), whose package doesn't run on Mono: the server and login that Server and Database reach SQL
' Server with, through System.Data.SqlClient.

Namespace Microsoft.SqlServer.Management.Common

    Public Class ServerConnection
        Private ReadOnly _builder As SqlConnectionStringBuilder

        ''' <summary>A SQL Server login.</summary>
        Public Sub New(ByVal serverInstance As String, ByVal userName As String, ByVal password As String)
            _builder = New SqlConnectionStringBuilder With {.DataSource = serverInstance, .UserID = userName, .Password = password}
        End Sub

        ''' <summary>The Windows login of the current user.</summary>
        Friend Sub New(ByVal serverInstance As String)
            _builder = New SqlConnectionStringBuilder With {.DataSource = serverInstance, .IntegratedSecurity = True}
        End Sub

        ''' <summary>An open connection to a database of the server.</summary>
        Friend Function Open(ByVal database As String) As SqlConnection
            Dim builder As New SqlConnectionStringBuilder(_builder.ConnectionString) With {.InitialCatalog = database}
            Dim cn As New SqlConnection(builder.ConnectionString)
            cn.Open()
            Return cn
        End Function

        Friend Function Scalar(ByVal database As String, ByVal sql As String, ByVal ParamArray parameters() As Object) As Object
            Using cn As SqlConnection = Open(database), cmd As New SqlCommand(sql, cn)
                For i As Integer = 0 To parameters.Length - 2 Step 2
                    cmd.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Function
    End Class

End Namespace
