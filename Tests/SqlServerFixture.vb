' Shared fixture: starts the SQL Server stand-in (stubs/SqlServer) for the tests that need SQL Server.
'
' Use it by putting a test class into the collection "SqlServer" and taking the fixture in its
' constructor; ConnectionString(name) creates the database on first use and gives its connection
' string (SQL login, 127.0.0.1 and the port the stand-in took):
'
'     <Collection("SqlServer")>
'     Public Class MyTests
'         Private ReadOnly Server As SqlServerFixture
'         Public Sub New(server As SqlServerFixture)
'             Me.Server = server
'         End Sub
'         <Fact> Public Sub Works()
'             Using cn As New SqlClient.SqlConnection(Server.ConnectionString("mytests")) ...
'
' One stand-in serves the whole test run: it is started with "mono SqlServer.exe 0 <temp folder>"
' (port 0: it takes a free port and writes it on its first line) and killed, with its folder
' deleted, when the run ends. Give each test class its own database name.

Imports System.Diagnostics

<CollectionDefinition("SqlServer")>
Public Class SqlServerCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class

Public Class SqlServerFixture
    Implements IDisposable

    Private ReadOnly Server As Process
    Private ReadOnly DataFolder As String
    Private ReadOnly Created As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The port the stand-in listens on (127.0.0.1).</summary>
    Public ReadOnly Port As Integer

    Public Sub New()
        DataFolder = Path.Combine(Path.GetTempPath(), "sqlserver-standin-" & Guid.NewGuid().ToString("N"))
        Dim info As New ProcessStartInfo("mono", """" & FindServer() & """ 0 """ & DataFolder & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = False}
        Server = Process.Start(info)
        Dim first = Server.StandardOutput.ReadLine()
        If first Is Nothing OrElse Not first.StartsWith("Listening on 127.0.0.1:") Then
            Throw New InvalidOperationException("The SQL Server stand-in did not start: " & first)
        End If
        Port = Integer.Parse(first.Split(":"c)(1).Split(","c)(0))
    End Sub

    ''' <summary>The connection string of a database, which is created on first use.</summary>
    Public Function ConnectionString(ByVal database As String) As String
        SyncLock Created
            If Created.Add(database) Then
                Using cn As New SqlClient.SqlConnection(Text("master"))
                    cn.Open()
                    Using cmd As New SqlClient.SqlCommand("CREATE DATABASE [" & database & "]", cn)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            End If
        End SyncLock
        Return Text(database)
    End Function

    Private Function Text(ByVal database As String) As String
        Return "server=127.0.0.1," & Port & ";database=" & database & ";uid=sa;pwd=sa;"
    End Function

    ''' <summary>stubs/SqlServer/bin/&lt;configuration&gt;/SqlServer.exe of the checkout these tests are built in.</summary>
    Private Shared Function FindServer() As String
        ' CodeBase, not Location: the test runner may run a shadow copy
        Dim here = Path.GetDirectoryName(New Uri(GetType(SqlServerFixture).Assembly.CodeBase).LocalPath)
        Dim configuration = Path.GetFileName(here)
        Dim dir = New DirectoryInfo(here)
        While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "BackEnd.sln"))
            dir = dir.Parent
        End While
        If dir Is Nothing Then Throw New FileNotFoundException("BackEnd.sln not found above " & here)
        Dim exe = Path.Combine(dir.FullName, "stubs", "SqlServer", "bin", configuration, "SqlServer.exe")
        If Not File.Exists(exe) Then exe = Path.Combine(dir.FullName, "stubs", "SqlServer", "bin", "Debug", "SqlServer.exe")
        Return exe
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlClient.SqlConnection.ClearAllPools()
        Try
            If Not Server.HasExited Then Server.Kill()
            Server.WaitForExit(5000)
        Catch ex As InvalidOperationException
        End Try
        Server.Dispose()
        Try
            Directory.Delete(DataFolder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
