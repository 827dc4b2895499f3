' Stand-in for Microsoft.SqlServer.Management.Smo.Database and its tables collection of SQL Server
' Management Objects (SMO), whose package doesn't run on Mono: a database reached through
' System.Data.SqlClient, with the members the installer's database dialog calls.

Imports System.Text.RegularExpressions

Namespace Microsoft.SqlServer.Management.Smo

    Public Class Database
        Private ReadOnly _server As Server

        Public ReadOnly Property Name As String

        ''' <summary>A database of the server; Create makes it when it doesn't exist yet.</summary>
        Public Sub New(ByVal server As Server, ByVal name As String)
            _server = server
            Me.Name = name
        End Sub

        ''' <summary>Creates the database on the server.</summary>
        Public Sub Create()
            Using cn As SqlConnection = _server.ConnectionContext.Open("master"), cmd As New SqlCommand("CREATE DATABASE [" & Name.Replace("]", "]]") & "]", cn)
                cmd.ExecuteNonQuery()
            End Using
            _server.Databases.Add(Me)
        End Sub

        ''' <summary>True for the server's own databases.</summary>
        Public ReadOnly Property IsSystemObject As Boolean
            Get
                Return Array.IndexOf({"master", "model", "msdb", "tempdb"}, Name.ToLowerInvariant()) >= 0
            End Get
        End Property

        ''' <summary>True when the login is a member of the database's db_owner role.</summary>
        Public ReadOnly Property IsDbOwner As Boolean
            Get
                Return CInt(_server.ConnectionContext.Scalar(Name, "SELECT IS_MEMBER('db_owner')")) = 1
            End Get
        End Property

        ''' <summary>The database's tables (schema dbo).</summary>
        Public ReadOnly Property Tables As TableCollection
            Get
                Return New TableCollection(Me)
            End Get
        End Property

        ''' <summary>
        ''' Runs a script in the database: batch by batch, the batches separated by lines that hold GO.
        ''' </summary>
        Public Sub ExecuteNonQuery(ByVal sqlCommands As String)
            Using cn As SqlConnection = _server.ConnectionContext.Open(Name)
                For Each batch As String In Regex.Split(sqlCommands, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim() = "" Then Continue For
                    Using cmd As New SqlCommand(batch, cn)
                        cmd.CommandTimeout = 0
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

        Friend Function Scalar(ByVal sql As String, ByVal ParamArray parameters() As Object) As Object
            Return _server.ConnectionContext.Scalar(Name, sql, parameters)
        End Function
    End Class

    Public Class TableCollection
        Private ReadOnly _database As Database

        Friend Sub New(ByVal database As Database)
            _database = database
        End Sub

        ''' <summary>True when the database has a table of that name in schema dbo.</summary>
        Public Function Contains(ByVal name As String) As Boolean
            Return CInt(_database.Scalar("SELECT COUNT(*) FROM sys.tables t JOIN sys.schemas s ON s.schema_id = t.schema_id WHERE s.name = 'dbo' AND t.name = @name", "@name", name)) > 0
        End Function
    End Class

End Namespace
