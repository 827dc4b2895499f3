' Stand-in for System.Data.Sql.SqlDataSourceEnumerator, whose GetDataSources Mono leaves unimplemented
' (NotImplementedException). It asks the SQL Server Browser service (SQL Server Resolution Protocol,
' UDP port 1434) of this machine for its instances; the real one broadcasts the same question on the
' network, which these machines don't reach. No answer gives an empty table.
' Compiled into the installer (CyvoFen.Portal.Installer) itself: a second assembly declaring this
' type beside System.Data would make the installer's reference to it ambiguous.

Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace Global.System.Data.Sql

    Public NotInheritable Class SqlDataSourceEnumerator

        Public Shared ReadOnly Property Instance As New SqlDataSourceEnumerator

        Private Sub New()
        End Sub

        ''' <summary>One row per instance: ServerName, InstanceName (empty for the default instance), IsClustered, Version.</summary>
        Public Function GetDataSources() As DataTable
            Dim table As New DataTable("SqlDataSources")
            For Each column As String In {"ServerName", "InstanceName", "IsClustered", "Version"}
                table.Columns.Add(column, GetType(String))
            Next
            Dim answer As Byte()
            Using client As New UdpClient(AddressFamily.InterNetwork)
                client.Client.ReceiveTimeout = 1000
                Try
                    client.Connect(IPAddress.Loopback, 1434)
                    client.Send({3}, 1)    ' CLNT_UCAST_EX: all instances of the machine
                    answer = client.Receive(Nothing)
                Catch ex As SocketException
                    Return table
                End Try
            End Using
            ' SVR_RESP: 0x05, the size (2 bytes), then "ServerName;A;InstanceName;B;IsClustered;No;Version;V;...;;" for each instance
            If answer.Length < 3 OrElse answer(0) <> 5 Then Return table
            For Each server As String In Encoding.ASCII.GetString(answer, 3, answer.Length - 3).Split({";;"}, StringSplitOptions.RemoveEmptyEntries)
                Dim fields As String() = server.Split(";"c)
                Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To fields.Length - 2 Step 2
                    values(fields(i)) = fields(i + 1)
                Next
                If Not values.ContainsKey("ServerName") Then Continue For
                Dim instanceName As String = If(values.ContainsKey("InstanceName"), values("InstanceName"), "")
                If instanceName.Equals("MSSQLSERVER", StringComparison.OrdinalIgnoreCase) Then instanceName = ""
                table.Rows.Add(values("ServerName"), instanceName, If(values.ContainsKey("IsClustered"), values("IsClustered"), ""), If(values.ContainsKey("Version"), values("Version"), ""))
            Next
            Return table
        End Function

    End Class

End Namespace
