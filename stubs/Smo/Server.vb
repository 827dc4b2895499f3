' Stand-in for Microsoft.SqlServer.Management.Smo.Server and its databases collection of SQL Server
' Management Objects (SMO), whose package doesn't run on Mono: a SQL Server reached through
' System.Data.SqlClient, with the members the installer's database dialog calls.

Imports Microsoft.SqlServer.Management.Common

Namespace Microsoft.SqlServer.Management.Smo

    Public Class Server
        Friend ReadOnly ConnectionContext As ServerConnection
        Private _databases As DatabaseCollection

        ''' <summary>The server, reached with the Windows login of the current user.</summary>
        Public Sub New(ByVal name As String)
            Me.New(New ServerConnection(name))
        End Sub

        Public Sub New(ByVal serverConnection As ServerConnection)
            ConnectionContext = serverConnection
        End Sub

        ''' <summary>The databases on the server, read on first use.</summary>
        Public ReadOnly Property Databases As DatabaseCollection
            Get
                If _databases Is Nothing Then _databases = New DatabaseCollection(Me)
                Return _databases
            End Get
        End Property

        ''' <summary>The server's version, as the server gives it at login.</summary>
        Public ReadOnly Property Version As Version
            Get
                Using cn As SqlConnection = ConnectionContext.Open("master")
                    Return New Version(cn.ServerVersion)
                End Using
            End Get
        End Property
    End Class

    Public Class DatabaseCollection
        Implements IEnumerable

        Private ReadOnly _list As New List(Of Database)

        Friend Sub New(ByVal server As Server)
            Using cn As SqlConnection = server.ConnectionContext.Open("master"), cmd As New SqlCommand("SELECT name FROM sys.databases ORDER BY name", cn), reader As SqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    _list.Add(New Database(server, reader.GetString(0)))
                End While
            End Using
        End Sub

        ''' <summary>The database of that name (names compare without case), or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Database
            Get
                Return _list.Find(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Friend Sub Add(ByVal database As Database)
            _list.Add(database)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

End Namespace
