''' <summary>
''' Start step of the portal (003_CyvoFen/start.sh): creates a database on the SQL server and runs
''' T-SQL scripts on it, batch by batch (batches end at GO lines).
'''
'''   mono RunSql.exe "server=127.0.0.1,PORT;uid=...;pwd=...;" database script.sql...
''' </summary>
Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: mono RunSql.exe <connection string> <database> <script>...")
            Return 2
        End If
        Using cn As New SqlConnection(args(0) & "database=master;")
            cn.Open()
            Using cmd As New SqlCommand("CREATE DATABASE [" & args(1).Replace("]", "]]") & "]", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Using cn As New SqlConnection(args(0) & "database=" & args(1) & ";")
            cn.Open()
            For i As Integer = 2 To args.Length - 1
                For Each batch As String In Regex.Split(File.ReadAllText(args(i)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim() = "" Then Continue For
                    Using cmd As New SqlCommand(batch, cn)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
        Return 0
    End Function

End Module
