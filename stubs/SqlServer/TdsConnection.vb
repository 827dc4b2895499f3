' Part of the SQL Server stand-in (see Program.vb): one client connection speaking TDS 7.4:
' PRELOGIN (encryption not supported), LOGIN7, SQL batches, RPC calls (procedures by name,
' sp_executesql), transaction manager requests and attention; replies with result sets, DONE
' tokens, return values and status, and ERROR tokens.

Public Class TdsConnection
    Private ReadOnly Client As System.Net.Sockets.TcpClient
    Private ReadOnly Net As Stream
    Private ReadOnly Session As Session
    Private PacketSize As Integer = 4096
    Private Descriptor As Long
    Private Shared NextDescriptor As Long

    Public Sub New(ByVal client As System.Net.Sockets.TcpClient, ByVal store As Store, ByVal spid As Integer)
        Me.Client = client
        Net = client.GetStream()
        Session = New Session(store, spid)
    End Sub

    Public Sub Run()
        Session.Current = Session
        Try
            While True
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit While
                If (status And &H8) <> 0 Then Session.Reset()
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : If Not Login(msg) Then Exit While
                    Case &H1 : Batch(msg)
                    Case &H3 : Rpc(msg)
                    Case &HE : TransactionRequest(msg)
                    Case &H6
                        Dim w As New TdsWriter
                        Done(w, &HFD, &H20, 0, 0)
                        Send(w)
                    Case Else
                        Exit While
                End Select
            End While
        Catch ex As IOException
        Catch ex As System.Net.Sockets.SocketException
        Catch ex As ObjectDisposedException
        Finally
            If Session.TranCount > 0 Then
                Try
                    Session.RollbackTransaction()
                Catch
                End Try
            End If
            Session.Close()
            Client.Close()
        End Try
    End Sub

    ' ---------------------------------------------------------------- packets

    Private Sub ReadExactly(ByVal buf As Byte(), ByVal count As Integer)
        Dim got = 0
        While got < count
            Dim n = Net.Read(buf, got, count - got)
            If n = 0 Then Throw New IOException("closed")
            got += n
        End While
    End Sub

    ''' <summary>A whole message (all packets to EOM); Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim first = True
        Dim header(7) As Byte
        Do
            Try
                ReadExactly(header, 8)
            Catch ex As IOException
                If first Then Return Nothing
                Throw
            End Try
            If first Then type = header(0) : status = header(1)
            first = False
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim body(length - 9) As Byte
            ReadExactly(body, length - 8)
            ms.Write(body, 0, body.Length)
            If (header(1) And &H1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>Sends the tokens as a reply message (type 0x04) in packets.</summary>
    Private Sub Send(ByVal w As TdsWriter)
        Dim data = w.Buffer.ToArray()
        Dim max = Math.Max(512, PacketSize) - 8
        Dim offset = 0
        Dim id = 1
        Do
            Dim n = Math.Min(max, data.Length - offset)
            Dim last = offset + n >= data.Length
            Dim packet(n + 7) As Byte
            packet(0) = &H4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(6) = CByte(id And &HFF)
            Array.Copy(data, offset, packet, 8, n)
            Net.Write(packet, 0, packet.Length)
            offset += n
            id += 1
            If last Then Exit Do
        Loop
        Net.Flush()
    End Sub

    ' ---------------------------------------------------------------- tokens

    Private Shared Sub Done(ByVal w As TdsWriter, ByVal token As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long)
        w.Byte(token) : w.U16(status) : w.U16(curCmd) : w.I64(count)
    End Sub

    Private Shared Sub EnvChange(ByVal w As TdsWriter, ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        Dim body As New TdsWriter
        body.Byte(type) : body.BVarChar(newValue) : body.BVarChar(oldValue)
        w.Byte(&HE3) : w.U16(CInt(body.Buffer.Length)) : w.Bytes(body.Buffer.ToArray())
    End Sub

    Private Shared Sub Message(ByVal w As TdsWriter, ByVal token As Byte, ByVal number As Integer, ByVal state As Byte, ByVal severity As Byte, ByVal text As String)
        Dim body As New TdsWriter
        body.I32(number) : body.Byte(state) : body.Byte(severity)
        body.UsVarChar(text) : body.BVarChar("SQLSERVER-STANDIN") : body.BVarChar("") : body.I32(1)
        w.Byte(token) : w.U16(CInt(body.Buffer.Length)) : w.Bytes(body.Buffer.ToArray())
    End Sub

    Private Sub WriteResultSet(ByVal w As TdsWriter, ByVal rs As ResultSet)
        Dim types = rs.Columns.Select(Function(c) TdsType.For(c.Type)).ToList()
        w.Byte(&H81) : w.U16(rs.Columns.Count)
        For c = 0 To rs.Columns.Count - 1
            ' Every column gets the same flags, so each one is reported as nullable whatever its
            ' definition, unlike SQL Server, which reports each column's own nullability.
            w.U32(0) : w.U16(&H9)
            types(c).WriteInfo(w)
            w.BVarChar(rs.Columns(c).Name)
        Next
        For Each row In rs.Rows
            w.Byte(&HD1)
            For c = 0 To row.Length - 1
                types(c).WriteValue(w, row(c))
            Next
        Next
    End Sub

    ''' <summary>Writes what the interpreter produced; DONE tokens get the MORE bit.</summary>
    Private Sub WriteOutput(ByVal w As TdsWriter)
        For Each item In Session.Output
            If TypeOf item Is ResultSet Then
                WriteResultSet(w, CType(item, ResultSet))
            ElseIf TypeOf item Is StatementDone Then
                Dim d = CType(item, StatementDone)
                Dim status = &H1 Or If(d.Count >= 0, &H10, 0)
                Done(w, CByte(If(d.InProc, &HFF, &HFD)), status, d.CurCmd, Math.Max(0, d.Count))
            ElseIf TypeOf item Is InfoMessage Then
                Dim m = CType(item, InfoMessage)
                Message(w, &HAB, m.Number, 1, 0, m.Text)
            End If
        Next
        Session.Output.Clear()
    End Sub

    Private Sub WriteError(ByVal w As TdsWriter, ByVal ex As Exception)
        Dim e = Session.AsSqlError(ex)
        If Not (TypeOf ex Is SqlError OrElse TypeOf ex Is SqliteException) Then
            e = New SqlError(50000, "SQL Server stand-in: " & ex.GetType().Name & ": " & ex.Message)
            Console.Error.WriteLine(ex.ToString())
        End If
        Message(w, &HAA, e.Number, e.State, e.Class, e.Message)
    End Sub

    ' ---------------------------------------------------------------- requests

    Private Sub PreLogin()
        Dim w As New TdsWriter
        ' VERSION (offset 16, 6 bytes), ENCRYPTION (22, 1) = NOT_SUP, MARS (23, 1) = off
        w.Bytes({&H0, &H0, &H10, &H0, &H6, &H1, &H0, &H16, &H0, &H1, &H4, &H0, &H17, &H0, &H1, &HFF})
        w.Bytes({&HF, &H0, &H7, &HD0, &H0, &H0})
        ' This stub answers that encryption is not supported, so no TLS is ever negotiated; a
        ' client that insists on encryption fails to connect, unlike with SQL Server, which can
        ' encrypt the session.
        w.Byte(&H2)
        w.Byte(&H0)
        Send(w)
    End Sub

    Private Function Login(ByVal msg As Byte()) As Boolean
        Dim r As New TdsReader(msg)
        Dim field = Function(at As Integer) As String
                        Dim off = BitConverter.ToUInt16(msg, at), len = BitConverter.ToUInt16(msg, at + 2)
                        Return Encoding.Unicode.GetString(msg, off, len * 2)
                    End Function
        Dim requested = BitConverter.ToInt32(msg, 8)
        ' This stub takes the login name as given and never reads or checks the password, unlike
        ' SQL Server, which rejects bad credentials.
        Session.User = field(40)
        Dim database = field(68)
        If database = "" Then database = "master"
        Dim w As New TdsWriter
        Try
            Session.LoginDatabase = database
            Session.Use(database)
        Catch ex As SqlError
            Message(w, &HAA, 4060, 1, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
            Message(w, &HAA, 18456, 1, 14, "Login failed for user '" & Session.User & "'.")
            Done(w, &HFD, &H2, 0, 0)
            Send(w)
            Return False
        End Try
        EnvChange(w, 1, Session.Database, "master")
        w.Byte(&HE3) : w.U16(8) : w.Byte(7) : w.Byte(5) : w.Bytes(TdsType.DefaultCollation) : w.Byte(0)
        Dim ack As New TdsWriter
        ' The server version in this acknowledgement is fixed, whatever the client asked for.
        ack.Byte(1) : ack.Bytes({&H74, &H0, &H0, &H4}) : ack.BVarChar("Microsoft SQL Server") : ack.Bytes({&HF, &H0, &H7, &HD0})
        w.Byte(&HAD) : w.U16(CInt(ack.Buffer.Length)) : w.Bytes(ack.Buffer.ToArray())
        If requested >= 512 AndAlso requested <= 32767 Then
            EnvChange(w, 4, requested.ToString(), "4096")
            PacketSize = requested
        End If
        Done(w, &HFD, 0, 0, 0)
        Send(w)
        Return True
    End Function

    Private Sub Batch(ByVal msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim sql = Encoding.Unicode.GetString(msg, r.Pos, msg.Length - r.Pos)
        Dim w As New TdsWriter
        Dim failed = False
        Session.Output.Clear()
        Try
            Session.RunBatch(sql)
        Catch ex As Exception
            WriteOutput(w)
            WriteError(w, ex)
            failed = True
        End Try
        WriteOutput(w)
        Done(w, &HFD, If(failed, &H2, 0), 0, 0)
        Send(w)
    End Sub

    Private Sub Rpc(ByVal msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim w As New TdsWriter
        While Not r.AtEnd
            Dim name As String
            Dim nameLen = r.U16()
            If nameLen = &HFFFF Then
                Dim id = r.U16()
                ' Only the well-known ID of sp_executesql is mapped to a name. Any other ID (for
                ' example, that of sp_prepare or sp_execute) becomes a "#" name that the session
                ' has to resolve, whereas SQL Server runs those built-in procedures directly.
                name = If(id = 10, "sp_executesql", "#" & id)
            Else
                name = r.Chars(nameLen)
            End If
            r.U16()     ' option flags
            Dim args As New List(Of Argument)
            Dim types As New List(Of TdsType)
            Dim failed = False
            Try
                While Not r.AtEnd AndAlso r.Data(r.Pos) <> &HFF AndAlso r.Data(r.Pos) <> &H80
                    Dim a As New Argument
                    a.Name = r.BVarChar()
                    If a.Name = "" Then a.Name = Nothing
                    a.IsOutput = (r.Byte() And &H1) <> 0
                    Dim t = TdsType.ReadInfo(r)
                    a.Value = t.ReadValue(r)
                    args.Add(a)
                    types.Add(t)
                End While
            Catch ex As SqlError
                ' a parameter we can't read: the rest of the message can't be read either
                r.Pos = r.Data.Length
                WriteError(w, ex)
                Done(w, &HFE, &H2, &HE0, 0)
                Exit While
            End Try
            If Not r.AtEnd Then r.Pos += 1     ' batch separator: another RPC follows
            Dim more = Not r.AtEnd
            Session.Output.Clear()
            Dim status As Integer
            Try
                status = Session.ExecuteProcedure(Translator.ObjectName(name), args)
            Catch ex As Exception
                WriteOutput(w)
                WriteError(w, ex)
                failed = True
            End Try
            WriteOutput(w)
            If Not failed Then
                For n = 0 To args.Count - 1
                    Dim a = args(n)
                    If Not a.IsOutput OrElse a.Name Is Nothing Then Continue For
                    Dim t = types(n).ForReturn()
                    w.Byte(&HAC) : w.U16(n) : w.BVarChar(a.Name) : w.Byte(1) : w.U32(0) : w.U16(&H9)
                    t.WriteInfo(w)
                    t.WriteValue(w, If(a.Value Is Nothing, Nothing, t.ToSqlType().ToClr(a.Value)))
                Next
                w.Byte(&H79) : w.I32(status)
            End If
            Done(w, &HFE, If(more, &H1, 0) Or If(failed, &H2, 0), &HE0, 0)
        End While
        Send(w)
    End Sub

    Private Sub TransactionRequest(ByVal msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim request = r.U16()
        Dim w As New TdsWriter
        Try
            Select Case request
                Case 5
                    Session.BeginTransaction()
                    Descriptor = System.Threading.Interlocked.Increment(NextDescriptor)
                    w.Byte(&HE3) : w.U16(11) : w.Byte(8) : w.Byte(8) : w.I64(Descriptor) : w.Byte(0)
                Case 7, 8
                    If request = 7 Then
                        While Session.TranCount > 0 : Session.CommitTransaction() : End While
                    ElseIf Session.TranCount > 0 Then
                        Session.RollbackTransaction()
                    End If
                    w.Byte(&HE3) : w.U16(11) : w.Byte(If(request = 7, 9, 10)) : w.Byte(0) : w.Byte(8) : w.I64(Descriptor)
                    ' COMMIT/ROLLBACK ... with fBeginXact: a new transaction follows
                    r.BVarChar()
                    If Not r.AtEnd AndAlso (r.Byte() And &H1) <> 0 Then
                        Session.BeginTransaction()
                        Descriptor = System.Threading.Interlocked.Increment(NextDescriptor)
                        w.Byte(&HE3) : w.U16(11) : w.Byte(8) : w.Byte(8) : w.I64(Descriptor) : w.Byte(0)
                    End If
                ' Save-point requests only get a DONE here and change nothing, unlike SQL Server,
                ' which records the save point so that a later rollback can return to it.
                Case Else
                    ' save point and others: nothing to keep
            End Select
            Done(w, &HFD, 0, 0, 0)
        Catch ex As Exception
            WriteError(w, ex)
            Done(w, &HFD, &H2, 0, 0)
        End Try
        Send(w)
    End Sub
End Class
