' SQL Server stand-in: stands in for Microsoft SQL Server, which the program's parts reach through
' System.Data.SqlClient and which can't be had on these machines. A small TDS 7.4 server on
' 127.0.0.1 that keeps each database as a SQLite file (Mono.Data.Sqlite with the system's
' libsqlite3) and runs the project's T-SQL on it: the statements are translated to SQLite, stored
' procedures and scalar functions are kept as their T-SQL text and interpreted.
'
'   mono SqlServer.exe <port> <data folder>
'
' Port 0 takes a free port; the first line written says which: "Listening on 127.0.0.1:<port>".
' Any SQL login (user name and password) is accepted; the login's database must exist.
' Files: Program.vb (start), TdsConnection.vb and TdsTypes.vb (protocol), Interpreter.vb and
' Statements.vb (batches, procedures), Tokenizer.vb, Translator.vb and SchemaTranslator.vb (T-SQL to
' SQLite), Functions.vb (T-SQL functions in SQLite), SqlTypes.vb (types), Store.vb (SQLite files).

Imports System.Net
Imports System.Net.Sockets

Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: mono SqlServer.exe <port> <data folder>")
            Return 2
        End If
        TsqlFunction.RegisterAll()
        Dim store As New Store(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & ", databases in " & store.Folder)
        Console.Out.Flush()
        Dim spid = 50
        While True
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            spid += 1
            Dim connection As New TdsConnection(client, store, spid)
            Dim thread As New Threading.Thread(AddressOf connection.Run) With {.IsBackground = True}
            thread.Start()
        End While
        Return 0
    End Function
End Module
