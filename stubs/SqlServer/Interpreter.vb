' Part of the SQL Server stand-in (see Program.vb): the session and its interpreter. It runs a batch
' or a stored procedure statement by statement: plain statements are translated to SQLite and run
' there; DECLARE/SET/IF/WHILE/BEGIN...END/TRY...CATCH/RETURN/EXEC, transactions, USE and
' CREATE/DROP DATABASE are carried out here. What the client gets is collected in Output.

Public Class ResultColumn
    Public Name As String
    Public Type As SqlType
End Class

Public Class ResultSet
    Public Columns As New List(Of ResultColumn)
    Public Rows As New List(Of Object())
End Class

''' <summary>A statement finished: DONE (or DONEINPROC) with its row count; Count -1 = no count.</summary>
Public Class StatementDone
    Public CurCmd As UShort
    Public Count As Long
    Public InProc As Boolean
End Class

Public Class InfoMessage
    Public Number As Integer
    Public Text As String
End Class

Public Class Variable
    Public Type As SqlType
    Public Value As Object
End Class

''' <summary>A parameter handed to a procedure: by name or position, maybe OUTPUT.</summary>
Public Class Argument
    Public Name As String
    Public Value As Object
    Public IsOutput As Boolean
    Public IsDefault As Boolean
    Public Target As String     ' the caller's variable that gets an OUTPUT value
End Class

Partial Public Class Session
    Implements ITranslateContext

    <ThreadStatic> Public Shared Current As Session

    Public ReadOnly Store As Store
    Public Database As String
    Public LoginDatabase As String
    Public User As String = "dbo"
    Public Spid As Integer
    Public NoCount As Boolean
    Public TranCount As Integer
    Public Output As New List(Of Object)
    ''' <summary>An error raised inside a SQLite function call, thrown once the statement returns.</summary>
    Public PendingError As SqlError

    Private ReadOnly Connections As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
    Private Scopes As New Stack(Of Dictionary(Of String, Variable))
    Private Identity As Object
    Private RowCount As Long
    Private LastError As SqlError
    Private Depth As Integer         ' procedure nesting: > 0 inside EXEC / RPC
    Private ReturnValue As Object
    Private ReadOnly BitColumns As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Modules As New Dictionary(Of String, BlockStmt)

    Private Enum Flow
        Normal
        Break
        [Continue]
        [Return]
    End Enum

    Public Sub New(ByVal store As Store, ByVal spid As Integer)
        Me.Store = store
        Me.Spid = spid
        Scopes.Push(NewScope())
    End Sub

    Private Shared Function NewScope() As Dictionary(Of String, Variable)
        Return New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>The connection of the current database.</summary>
    Public ReadOnly Property Conn As SqliteConnection
        Get
            Dim c As SqliteConnection = Nothing
            If Not Connections.TryGetValue(Database, c) Then
                c = Store.Open(Database)
                Connections(Database) = c
            End If
            Return c
        End Get
    End Property

    Public Sub Use(ByVal database As String)
        If Not Store.Exists(database) Then Throw New SqlError(911, "Database '" & database & "' does not exist. Make sure that the name is entered correctly.")
        Me.Database = database
        Dim c = Conn
    End Sub

    ''' <summary>Back to the state after login (pooled connection reused).</summary>
    Public Sub Reset()
        If TranCount > 0 Then RollbackTransaction()
        Database = LoginDatabase
        NoCount = False
        Scopes = New Stack(Of Dictionary(Of String, Variable))
        Scopes.Push(NewScope())
    End Sub

    Public Sub Close()
        For Each c In Connections.Values
            Try
                c.Close()
            Catch
            End Try
        Next
        Connections.Clear()
    End Sub

    ' ------------------------------------------------------------------ transactions

    Public Sub BeginTransaction()
        ' Only the current database's connection opens a transaction, so statements run after USE
        ' in another database commit at once and a later ROLLBACK cannot undo them; in SQL Server
        ' a transaction spans every database the session touches.
        If TranCount = 0 Then Store.Run(Conn, "BEGIN")
        TranCount += 1
    End Sub

    Public Sub CommitTransaction()
        If TranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        TranCount -= 1
        If TranCount = 0 Then Store.Run(Conn, "COMMIT")
    End Sub

    Public Sub RollbackTransaction()
        If TranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        TranCount = 0
        For Each c In Connections.Values
            Try
                Store.Run(c, "ROLLBACK")
            Catch ex As SqliteException
            End Try
        Next
    End Sub

    ' ------------------------------------------------------------------ entry points

    ''' <summary>Runs a SQL batch (a GO line separates batches too).</summary>
    Public Sub RunBatch(ByVal sql As String)
        ' SQL Server itself rejects GO as syntax. Here GO splits the batch, and all parts share
        ' one variable scope, so a variable declared before GO is still visible after it, unlike
        ' in SQL Server tools, where each batch starts without variables.
        For Each part In System.Text.RegularExpressions.Regex.Split(sql, "^\s*GO\s*$", System.Text.RegularExpressions.RegexOptions.Multiline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If part.Trim() = "" Then Continue For
            Dim block = New StatementParser(part).ParseAll()
            ' Any error leaves this loop, skipping the rest of this part and every later part; in
            ' SQL Server many errors, such as a duplicate key or RAISERROR with severity 16, end
            ' only their statement and the batch goes on.
            Run(block)
        Next
    End Sub

    Private Sub Run(ByVal block As BlockStmt)
        Current = Me
        Execute(block)
    End Sub

    ' ------------------------------------------------------------------ statements

    Private Function Execute(ByVal s As Stmt) As Flow
        If TypeOf s Is BlockStmt Then
            For Each x In CType(s, BlockStmt).Body
                Dim f = Execute(x)
                If f <> Flow.Normal Then Return f
            Next
            Return Flow.Normal
        End If
        If TypeOf s Is IfStmt Then
            Dim x = CType(s, IfStmt)
            If Condition(x.Tokens) Then Return Execute(x.Then)
            If x.Else IsNot Nothing Then Return Execute(x.Else)
            Return Flow.Normal
        End If
        If TypeOf s Is WhileStmt Then
            Dim x = CType(s, WhileStmt)
            While Condition(x.Tokens)
                Dim f = Execute(x.Body)
                If f = Flow.Break Then Exit While
                If f = Flow.Return Then Return f
            End While
            Return Flow.Normal
        End If
        If TypeOf s Is TryStmt Then
            Dim x = CType(s, TryStmt)
            Dim outputCount = Output.Count
            Try
                Return Execute(x.Try)
            Catch ex As Exception When TypeOf ex Is SqlError OrElse TypeOf ex Is SqliteException
                ' LastError is never cleared, so ERROR_MESSAGE() and the other ERROR_ functions
                ' still return it after the CATCH block ends, and @@ERROR keeps its number through
                ' later statements that succeed; SQL Server gives NULL outside CATCH and resets
                ' @@ERROR after each statement.
                LastError = AsSqlError(ex)
                Return Execute(x.Catch)
            End Try
        End If
        If TypeOf s Is ModuleStmt Then
            CreateModule(CType(s, ModuleStmt))
            Return Flow.Normal
        End If
        Return Plain(s.Tokens)
    End Function

    Private Function Plain(ByVal t As List(Of Token)) As Flow
        Dim first = t(0).Upper
        Select Case first
            Case "DECLARE" : DeclareVariables(t)
            Case "SET" : SetStatement(t)
            Case "RETURN"
                If t.Count > 1 Then ReturnValue = Evaluate(t, 1, t.Count)
                Return Flow.Return
            Case "BREAK" : Return Flow.Break
            Case "CONTINUE" : Return Flow.Continue
            Case "EXEC", "EXECUTE" : Exec(t)
            Case "PRINT"
                Output.Add(New InfoMessage With {.Number = 0, .Text = SqlType.ToText(If(Evaluate(t, 1, t.Count), ""))})
            Case "RAISERROR" : RaiseError(t)
            Case "THROW"
                If t.Count = 1 Then
                    ' Because LastError outlives its CATCH block, a bare THROW after that block
                    ' has ended rethrows the old error here, while SQL Server raises 10704.
                    If LastError IsNot Nothing Then Throw LastError
                    Throw New SqlError(10704, "To rethrow an error, a THROW statement must be used inside a CATCH block.")
                End If
                Dim parts = SplitCommas(t, 1, t.Count)
                Throw New SqlError(CInt(SqlType.ToLong(Evaluate(t, parts(0).Item1, parts(0).Item2))), SqlType.ToText(Evaluate(t, parts(1).Item1, parts(1).Item2)))
            Case "BEGIN" : BeginTransaction()
            Case "COMMIT" : CommitTransaction()
            Case "ROLLBACK" : RollbackTransaction()
            ' No savepoint is kept, so ROLLBACK TRANSACTION with a savepoint name undoes the whole
            ' transaction and sets the count to 0, while SQL Server rolls back only to the
            ' savepoint and leaves @@TRANCOUNT as it was.
            Case "SAVE", "GRANT", "DENY", "REVOKE"
                ' savepoints and permissions: nothing to keep
            Case "USE" : Use(t(1).Text)
            Case "GOTO", "MERGE"
                Throw New SqlError(40000, first & " is not supported by the SQL Server stand-in.")
            Case Else
                Query(t)
        End Select
        Return Flow.Normal
    End Function

    ''' <summary>SELECT, INSERT, UPDATE, DELETE and data definition.</summary>
    Private Sub Query(ByVal t As List(Of Token))
        t = New List(Of Token)(t)     ' the statement may be a cached procedure's: change a copy
        Dim first = t(0).Upper
        Dim second = If(t.Count > 1, t(1).Upper, "")
        Dim tr As New Translator(Me)
        Select Case first
            Case "CREATE", "ALTER", "DROP"
                Definition(t, tr)
                Done(0, -1)
                Return
            Case "TRUNCATE"
                Dim name As String = Nothing
                Translator.ReadName(t, 2, name)
                ' DELETE leaves SQLite's AUTOINCREMENT counter as it was, so new identity values
                ' carry on after the old ones, while SQL Server's TRUNCATE TABLE restarts the
                ' identity at its seed.
                NonQuery("DELETE FROM " & Translator.Quote(name), tr, 0)
                Done(0, -1)
                Return
            Case "INSERT"
                If Not t(1).IsWord("INTO") Then t.Insert(1, New Token(TokenKind.Word, "INTO"))
                If t.Any(Function(x) x.IsWord("EXEC") OrElse x.IsWord("EXECUTE")) Then Throw New SqlError(40000, "INSERT ... EXEC is not supported by the SQL Server stand-in.")
                Dim table As String = Nothing
                Translator.ReadName(t, 2, table)
                Dim n = Fire(table, first, Function()
                                               Dim c = NonQuery(tr.Translate(t), tr, 0)
                                               If HasIdentity(table) Then Identity = LastRowId()
                                               Return c
                                           End Function)
                Done(&HC3, n)
                Return
            Case "UPDATE"
                Dim table As String = Nothing
                Translator.ReadName(t, 1, table)
                Done(&HC5, Fire(table, first, Function() NonQuery(tr.Translate(t), tr, 0)))
                Return
            Case "DELETE"
                If Not t(1).IsWord("FROM") Then t.Insert(1, New Token(TokenKind.Word, "FROM"))
                Dim table As String = Nothing
                Translator.ReadName(t, 2, table)
                Done(&HC4, Fire(table, first, Function() NonQuery(tr.Translate(t), tr, 0)))
                Return
        End Select
        ' SELECT (or WITH ... SELECT), maybe assigning variables
        Dim targets = AssignmentTargets(t)
        Dim sql = tr.Translate(t)
        Dim rs = Fetch(sql, tr, SelectItemTypes(t))
        Dim unnamed = UnnamedItems(t)
        If unnamed IsNot Nothing AndAlso unnamed.Count = rs.Columns.Count Then
            For c = 0 To unnamed.Count - 1
                If unnamed(c) Then rs.Columns(c).Name = ""     ' SQL Server names no expression without an alias
            Next
        End If
        RowCount = rs.Rows.Count
        If targets IsNot Nothing Then
            If rs.Rows.Count > 0 Then
                Dim lastRow = rs.Rows(rs.Rows.Count - 1)
                For c = 0 To targets.Count - 1
                    Assign(targets(c), lastRow(c), True)
                Next
            End If
            Return
        End If
        Output.Add(rs)
        Done(&HC1, rs.Rows.Count)
    End Sub

    Private Sub Done(ByVal curCmd As UShort, ByVal count As Long)
        If count >= 0 Then RowCount = count
        Output.Add(New StatementDone With {.CurCmd = curCmd, .Count = If(NoCount, -1, count), .InProc = Depth > 0})
    End Sub

    ' ------------------------------------------------------------------ running SQL on SQLite

    Private Function Command(ByVal sql As String, ByVal tr As Translator) As SqliteCommand
        Dim cmd = Conn.CreateCommand()
        cmd.CommandText = sql
        For Each v In tr.UsedVariables
            cmd.Parameters.Add(New SqliteParameter(v, If(VariableValue(v), DBNull.Value)))
        Next
        Return cmd
    End Function

    Private Function NonQuery(ByVal sql As String, ByVal tr As Translator, ByVal dummy As Integer) As Long
        Using cmd = Command(sql, tr)
            Dim n = cmd.ExecuteNonQuery()
            ThrowPending()
            Return n
        End Using
    End Function

    Private Sub ThrowPending()
        If PendingError IsNot Nothing Then
            Dim e = PendingError
            PendingError = Nothing
            Throw e
        End If
    End Sub

    Private Function LastRowId() As Object
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT last_insert_rowid()"
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function HasIdentity(ByVal table As String) As Boolean
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name = @n AND sql LIKE '%AUTOINCREMENT%'"
            cmd.Parameters.Add(New SqliteParameter("@n", table))
            Return CLng(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>Runs a query and reads its rows; hints give types of select items SQLite can't tell.</summary>
    Private Function Fetch(ByVal sql As String, ByVal tr As Translator, ByVal hints As List(Of SqlType)) As ResultSet
        Dim rs As New ResultSet
        Dim raw As New List(Of Object())
        Using cmd = Command(sql, tr)
            Using r = cmd.ExecuteReader()
                Dim types(r.FieldCount - 1) As SqlType
                For c = 0 To r.FieldCount - 1
                    types(c) = SqlType.FromDecl(r.GetDataTypeName(c))
                    If types(c) Is Nothing AndAlso hints IsNot Nothing AndAlso c < hints.Count Then types(c) = hints(c)
                    rs.Columns.Add(New ResultColumn With {.Name = r.GetName(c), .Type = types(c)})
                Next
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    For c = 0 To r.FieldCount - 1
                        row(c) = If(r.IsDBNull(c), Nothing, r.GetValue(c))
                    Next
                    raw.Add(row)
                End While
            End Using
        End Using
        ThrowPending()
        For c = 0 To rs.Columns.Count - 1
            Dim col = rs.Columns(c)
            If col.Type Is Nothing Then
                Dim ci = c
                col.Type = SqlType.Infer(raw.Select(Function(row) row(ci)))
            End If
        Next
        For Each row In raw
            Dim o(row.Length - 1) As Object
            For c = 0 To row.Length - 1
                o(c) = rs.Columns(c).Type.ToClr(row(c))
            Next
            rs.Rows.Add(o)
        Next
        Return rs
    End Function

    ''' <summary>The value of an expression [a, b), computed by SQLite.</summary>
    Public Function Evaluate(ByVal t As List(Of Token), ByVal a As Integer, ByVal b As Integer) As Object
        If b - a = 1 AndAlso t(a).Kind = TokenKind.Var Then Return VariableValue(t(a).Text)
        If b - a = 1 AndAlso t(a).Kind = TokenKind.Str Then Return t(a).Text
        Dim tr As New Translator(Me)
        Using cmd = Command("SELECT " & tr.Translate(t, a, b), tr)
            Dim v = cmd.ExecuteScalar()
            ThrowPending()
            Return If(TypeOf v Is DBNull, Nothing, v)
        End Using
    End Function

    Private Function Condition(ByVal t As List(Of Token)) As Boolean
        Dim tr As New Translator(Me)
        Using cmd = Command("SELECT CASE WHEN " & tr.Translate(t) & " THEN 1 ELSE 0 END", tr)
            Dim v = CLng(cmd.ExecuteScalar())
            ThrowPending()
            Return v = 1
        End Using
    End Function

    ' ------------------------------------------------------------------ variables

    Public Function VariableType(ByVal name As String) As SqlType Implements ITranslateContext.VariableType
        Dim v As Variable = Nothing
        If Scopes.Peek().TryGetValue(name, v) Then Return v.Type
        Return Nothing
    End Function

    Private Function VariableValue(ByVal name As String) As Object
        Select Case name.ToLowerInvariant()
            Case "@__identity" : Return Identity
            Case "@__rowcount" : Return RowCount
            Case "@__error" : Return If(LastError Is Nothing, 0L, CLng(LastError.Number))
            Case "@__trancount" : Return CLng(TranCount)
            Case "@__spid" : Return CLng(Spid)
            Case "@__servername" : Return "SQLSERVER-STANDIN"
            Case "@__version" : Return "Microsoft SQL Server 2019 (stand-in on SQLite)"
            ' This stays 7 because SET DATEFIRST is ignored here, while in SQL Server that setting
            ' changes it.
            Case "@__datefirst" : Return 7L
            Case "@__dbname" : Return Database
            Case "@__user" : Return User
            Case "@__error_message" : Return If(LastError Is Nothing, Nothing, LastError.Message)
            Case "@__error_number" : Return If(LastError Is Nothing, Nothing, CObj(CLng(LastError.Number)))
            Case "@__error_severity" : Return If(LastError Is Nothing, Nothing, CObj(CLng(LastError.Class)))
            Case "@__error_state" : Return If(LastError Is Nothing, Nothing, CObj(CLng(LastError.State)))
            ' ERROR_LINE is always 1 and ERROR_PROCEDURE always NULL here, while SQL Server gives
            ' the failing line and the name of the procedure or trigger it ran in.
            Case "@__error_line" : Return If(LastError Is Nothing, Nothing, CObj(1L))
            Case "@__error_procedure" : Return Nothing
        End Select
        Dim v As Variable = Nothing
        If Scopes.Peek().TryGetValue(name, v) Then Return v.Value
        Throw New SqlError(137, "Must declare the scalar variable """ & name & """.")
    End Function

    Private Sub Assign(ByVal name As String, ByVal value As Object, Optional ByVal fromClr As Boolean = False)
        Dim v As Variable = Nothing
        If Not Scopes.Peek().TryGetValue(name, v) Then Throw New SqlError(137, "Must declare the scalar variable """ & name & """.")
        v.Value = v.Type.ToStore(value)
    End Sub

    ''' <summary>DECLARE @a type [= value], ...</summary>
    Private Sub DeclareVariables(ByVal t As List(Of Token))
        For Each part In SplitCommas(t, 1, t.Count)
            Dim i = part.Item1
            If t(i).Kind <> TokenKind.Var Then Throw New SqlError(40000, "Only scalar variables can be declared in the SQL Server stand-in (no cursors or table variables).")
            Dim name = t(i).Text
            i += 1
            If t(i).IsWord("AS") Then i += 1
            If t(i).IsWord("TABLE") OrElse t(i).IsWord("CURSOR") Then Throw New SqlError(40000, "Table variables and cursors are not supported by the SQL Server stand-in.")
            Dim type As SqlType = Nothing
            i = Translator.ReadType(t, i, type)
            ' Running DECLARE again, in a loop or for a name already declared, replaces the
            ' variable with a new one holding NULL; SQL Server rejects a second declaration in a
            ' batch (error 134) and keeps a looped variable's value from pass to pass.
            Scopes.Peek()(name) = New Variable With {.Type = type}
            If i < part.Item2 AndAlso t(i).IsOp("=") Then Assign(name, Evaluate(t, i + 1, part.Item2))
        Next
    End Sub

    ''' <summary>SET @v = value, SET @v += value, or a SET option.</summary>
    Private Sub SetStatement(ByVal t As List(Of Token))
        If t(1).Kind = TokenKind.Var Then
            Dim name = t(1).Text
            Dim op = t(2).Text
            If op = "=" Then
                Assign(name, Evaluate(t, 3, t.Count))
            Else
                ' SET @v += x  ->  @v = @v + x
                Dim e As New List(Of Token) From {t(1), New Token(TokenKind.Op, op.Substring(0, 1)), New Token(TokenKind.Op, "(")}
                e.AddRange(t.GetRange(3, t.Count - 3))
                e.Add(New Token(TokenKind.Op, ")"))
                Assign(name, Evaluate(e, 0, e.Count))
            End If
            Return
        End If
        Select Case t(1).Upper
            Case "NOCOUNT" : NoCount = t(2).IsWord("ON")
            ' These options are accepted and have no effect: with XACT_ABORT ON an error still
            ' leaves the transaction open, while SQL Server rolls it back.
            Case Else
                ' ANSI_NULLS, QUOTED_IDENTIFIER, XACT_ABORT, IDENTITY_INSERT, TRANSACTION ISOLATION LEVEL, ...
        End Select
    End Sub

    ''' <summary>SELECT @a = x, @b = y ...: the variables, and the tokens without "@a =".</summary>
    Private Function AssignmentTargets(ByVal t As List(Of Token)) As List(Of String)
        If Not t(0).IsWord("SELECT") Then Return Nothing
        Dim targets As New List(Of String)
        Dim i = 1
        Dim depth = 0
        Dim itemStart = True
        While i < t.Count
            Dim k = t(i)
            If k.IsOp("(") Then depth += 1
            If k.IsOp(")") Then depth -= 1
            If depth = 0 AndAlso (k.IsWord("FROM") OrElse k.IsWord("WHERE") OrElse k.IsWord("UNION") OrElse k.IsWord("ORDER") OrElse k.IsWord("GROUP")) Then Exit While
            If itemStart AndAlso depth = 0 AndAlso k.Kind = TokenKind.Var AndAlso i + 1 < t.Count AndAlso t(i + 1).IsOp("=") Then
                targets.Add(k.Text)
                t.RemoveRange(i, 2)
                itemStart = False
                Continue While
            End If
            itemStart = depth = 0 AndAlso k.IsOp(",")
            i += 1
        End While
        Return If(targets.Count > 0, targets, Nothing)
    End Function

    ''' <summary>Types of the outer select items that are a lone variable (SQLite can't tell them).</summary>
    Private Function SelectItemTypes(ByVal t As List(Of Token)) As List(Of SqlType)
        If Not t(0).IsWord("SELECT") Then Return Nothing
        Dim r As New List(Of SqlType)
        Dim i = 1
        If i < t.Count AndAlso (t(i).IsWord("DISTINCT") OrElse t(i).IsWord("ALL")) Then i += 1
        For Each item In SplitCommas(t, i, t.Count, True)
            Dim n = item.Item2 - item.Item1
            If n >= 1 AndAlso t(item.Item1).Kind = TokenKind.Var AndAlso (n = 1 OrElse t(item.Item1 + 1).IsWord("AS") OrElse (n = 2 AndAlso t(item.Item1 + 1).IsName)) Then
                r.Add(VariableType(t(item.Item1).Text))
            Else
                r.Add(Nothing)
            End If
        Next
        Return r
    End Function

    ''' <summary>For each outer select item: True if it is an expression without alias; Nothing with a *.</summary>
    Private Shared Function UnnamedItems(ByVal t As List(Of Token)) As List(Of Boolean)
        If Not t(0).IsWord("SELECT") Then Return Nothing
        Dim i = 1
        If i < t.Count AndAlso (t(i).IsWord("DISTINCT") OrElse t(i).IsWord("ALL")) Then i += 1
        If i < t.Count AndAlso t(i).IsWord("TOP") Then
            i += If(i + 1 < t.Count AndAlso t(i + 1).IsOp("("), Translator.Closing(t, i + 1) - i + 1, 2)
            If i < t.Count AndAlso t(i).IsWord("PERCENT") Then i += 1
        End If
        Dim r As New List(Of Boolean)
        For Each item In SplitCommas(t, i, t.Count, True)
            Dim a = item.Item1, b = item.Item2
            If b <= a Then Return Nothing
            If t(b - 1).IsOp("*") Then Return Nothing
            While b - a > 2 AndAlso t(a).IsOp("(") AndAlso Translator.Closing(t, a) = b - 1
                a += 1 : b -= 1     ' (x) is named as x
            End While
            Dim dotted = True
            For j = a To b - 1
                If Not (If((j - a) Mod 2 = 0, t(j).IsName, t(j).IsOp("."))) Then dotted = False
            Next
            Dim last = t(b - 1), prev = If(b - 2 >= a, t(b - 2), Nothing)
            Dim aliased = (last.IsName OrElse last.Kind = TokenKind.Str) AndAlso prev IsNot Nothing AndAlso
                (prev.IsWord("AS") OrElse prev.IsOp(")") OrElse prev.Kind = TokenKind.Number OrElse prev.Kind = TokenKind.Str OrElse prev.IsName)
            Dim assigned = b - a > 2 AndAlso t(a).IsName AndAlso t(a + 1).IsOp("=")
            r.Add(Not (dotted OrElse aliased OrElse assigned))
        Next
        Return r
    End Function

    ''' <summary>Top-level comma-separated parts of [a, b); with stopAtClause, up to FROM/WHERE/...</summary>
    Public Shared Function SplitCommas(ByVal t As List(Of Token), ByVal a As Integer, ByVal b As Integer, Optional ByVal stopAtClause As Boolean = False) As List(Of Tuple(Of Integer, Integer))
        Dim r As New List(Of Tuple(Of Integer, Integer))
        Dim depth = 0, start = a
        For j = a To b - 1
            If t(j).IsOp("(") Then depth += 1
            If t(j).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso stopAtClause AndAlso (t(j).IsWord("FROM") OrElse t(j).IsWord("WHERE") OrElse t(j).IsWord("INTO") OrElse t(j).IsWord("UNION") OrElse t(j).IsWord("ORDER") OrElse t(j).IsWord("GROUP")) Then
                b = j : Exit For
            End If
            If depth = 0 AndAlso t(j).IsOp(",") Then
                r.Add(Tuple.Create(start, j))
                start = j + 1
            End If
        Next
        If b > start Then r.Add(Tuple.Create(start, b))
        Return r
    End Function

    ' ------------------------------------------------------------------ data definition

    Private Sub Definition(ByVal t As List(Of Token), ByVal tr As Translator)
        Dim i = 1
        If t(0).IsWord("CREATE") AndAlso (t(1).IsWord("UNIQUE") OrElse t(1).IsWord("CLUSTERED") OrElse t(1).IsWord("NONCLUSTERED")) Then
            For Each s In tr.CreateIndex(t) : Store.Run(Conn, s) : Next
            Return
        End If
        Dim what = t(1).Upper
        If t(0).IsWord("DROP") Then
            Drop(t)
            Return
        End If
        Select Case what
            Case "DATABASE"
                ' ALTER DATABASE is accepted and does nothing here, while SQL Server applies the
                ' options it names.
                If t(0).IsWord("ALTER") Then Return
                Store.Create(t(2).Text)
                Store.RefreshDatabases(Conn)
            Case "TABLE"
                If t(0).IsWord("ALTER") Then
                    Dim table As String = Nothing, col As String = Nothing, dflt As String = Nothing
                    For Each s In tr.AlterTable(t, table, col, dflt) : Store.Run(Conn, s) : Next
                    If col IsNot Nothing Then SetDefault(table, col, dflt)
                Else
                    For Each s In tr.CreateTable(t) : Store.Run(Conn, s) : Next
                End If
                BitColumns.Remove(Database)
            Case "INDEX"
                For Each s In tr.CreateIndex(t) : Store.Run(Conn, s) : Next
            Case "VIEW"
                For Each s In tr.CreateView(t) : RunTranslated(s, tr) : Next
            Case "SCHEMA", "USER", "LOGIN", "ROLE", "STATISTICS", "TYPE", "SYNONYM"
                Throw New SqlError(40000, "CREATE/ALTER " & what & " is not supported by the SQL Server stand-in.")
            Case Else
                Throw New SqlError(102, "Incorrect syntax near '" & t(1).Text & "'.")
        End Select
    End Sub

    Private Sub RunTranslated(ByVal sql As String, ByVal tr As Translator)
        Using cmd = Command(sql, tr)
            cmd.ExecuteNonQuery()
            ThrowPending()
        End Using
    End Sub

    ''' <summary>DROP TABLE/VIEW/PROCEDURE/FUNCTION/INDEX/DATABASE [IF EXISTS] names.</summary>
    Private Sub Drop(ByVal t As List(Of Token))
        Dim what = t(1).Upper
        Dim i = 2
        Dim ifExists = False
        If i + 1 < t.Count AndAlso t(i).IsWord("IF") AndAlso t(i + 1).IsWord("EXISTS") Then ifExists = True : i += 2
        Dim names As New List(Of String)
        While i < t.Count
            Dim name As String = Nothing
            i = Translator.ReadName(t, i, name)
            If i + 1 < t.Count AndAlso t(i).IsWord("ON") Then     ' DROP INDEX ix ON table
                Dim table As String = Nothing
                i = Translator.ReadName(t, i + 1, table)
                name = table & "." & name
            End If
            names.Add(name)
            If i < t.Count AndAlso t(i).IsOp(",") Then i += 1 Else Exit While
        End While
        For Each name In names
            Select Case what
                Case "TABLE", "VIEW"
                    If Not ifExists AndAlso Not ObjectExists(name, If(what = "TABLE", "table", "view")) Then
                        Throw New SqlError(3701, "Cannot drop the " & what.ToLowerInvariant() & " '" & name & "', because it does not exist or you do not have permission.")
                    End If
                    Store.Run(Conn, "DROP " & what & " IF EXISTS " & Translator.Quote(name))
                    DropProperties(name)
                    If what = "TABLE" Then DropTriggersOf(name)
                    BitColumns.Remove(Database)
                Case "INDEX"
                    If Not name.Contains(".") Then Throw New SqlError(159, "Must specify the table name and index name for the DROP INDEX statement.")
                    Store.Run(Conn, "DROP INDEX IF EXISTS " & Translator.Quote(name))
                Case "PROC", "PROCEDURE", "FUNCTION", "TRIGGER"
                    Using cmd = Conn.CreateCommand()
                        ' Rows match by name alone, so DROP FUNCTION can remove a procedure and
                        ' DROP PROCEDURE a function or trigger, while SQL Server fails when the
                        ' object is of another type.
                        cmd.CommandText = "DELETE FROM __tsql_modules WHERE name = @n"
                        cmd.Parameters.Add(New SqliteParameter("@n", name))
                        If cmd.ExecuteNonQuery() = 0 AndAlso Not ifExists Then
                            Throw New SqlError(3701, "Cannot drop the " & what.ToLowerInvariant() & " '" & name & "', because it does not exist or you do not have permission.")
                        End If
                    End Using
                    DropProperties(name)
                Case "DATABASE"
                    ' The database is dropped even when it is the session's current one, while SQL
                    ' Server refuses to drop a database in use (error 3702).
                    For Each c In Connections.Where(Function(x) x.Key.Equals(name, StringComparison.OrdinalIgnoreCase)).ToList()
                        c.Value.Close()
                        Connections.Remove(c.Key)
                    Next
                    If ifExists AndAlso Not Store.Exists(name) Then Continue For
                    Store.Drop(name)
                Case Else
                    Throw New SqlError(40000, "DROP " & what & " is not supported by the SQL Server stand-in.")
            End Select
        Next
    End Sub

    Private Function ObjectExists(ByVal name As String, ByVal type As String) As Boolean
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE type = @t AND name = @n"
            cmd.Parameters.Add(New SqliteParameter("@t", type))
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            Return CLng(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private Sub DropProperties(ByVal name As String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "DELETE FROM __tsql_properties WHERE objname = @n"
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>ALTER TABLE ... ADD DEFAULT x FOR col: SQLite can't alter a column, so the table is rebuilt.</summary>
    Private Sub SetDefault(ByVal table As String, ByVal column As String, ByVal dflt As String)
        Dim sql As String
        Dim indexes As New List(Of String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT sql FROM sqlite_master WHERE tbl_name = @n AND sql IS NOT NULL ORDER BY type = 'table' DESC"
            cmd.Parameters.Add(New SqliteParameter("@n", table))
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Throw New SqlError(4902, "Cannot find the object """ & table & """.")
                sql = r.GetString(0)
                While r.Read() : indexes.Add(r.GetString(0)) : End While
            End Using
        End Using
        ' the definitions are ours: "col" TSQL_X ..., separated by top-level commas
        Dim t = Tokenize(sql)
        Dim open = t.FindIndex(Function(x) x.IsOp("("))
        Dim defs = SplitCommas(t, open + 1, Translator.Closing(t, open))
        Dim sb As New StringBuilder("CREATE TABLE " & Translator.Quote(table & "__rebuild") & " (")
        Dim first = True
        For Each d In defs
            Dim text = sql.Substring(t(d.Item1).Pos, t(d.Item2 - 1).Pos + t(d.Item2 - 1).Length - t(d.Item1).Pos)
            If t(d.Item1).Kind = TokenKind.Quoted AndAlso t(d.Item1).Text.Equals(column, StringComparison.OrdinalIgnoreCase) Then
                Dim p = text.IndexOf(" DEFAULT (", StringComparison.OrdinalIgnoreCase)
                If p >= 0 Then text = text.Substring(0, p)
                ' A DEFAULT the column already has is replaced here, while SQL Server fails with
                ' error 1781 because a default is already bound to the column.
                text &= " DEFAULT (" & dflt & ")"
            End If
            sb.Append(If(first, "", ", ")).Append(text)
            first = False
        Next
        sb.Append(")")
        Store.Run(Conn, sb.ToString())
        Store.Run(Conn, "INSERT INTO " & Translator.Quote(table & "__rebuild") & " SELECT * FROM " & Translator.Quote(table))
        Store.Run(Conn, "DROP TABLE " & Translator.Quote(table))
        Store.Run(Conn, "ALTER TABLE " & Translator.Quote(table & "__rebuild") & " RENAME TO " & Translator.Quote(table))
        For Each ix In indexes : Store.Run(Conn, ix) : Next
    End Sub

    Public Function IsBitColumn(ByVal name As String) As Boolean Implements ITranslateContext.IsBitColumn
        Dim cols As HashSet(Of String) = Nothing
        If Not BitColumns.TryGetValue(Database, cols) Then
            cols = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = "SELECT c.name FROM sqlite_master m JOIN pragma_table_info(m.name) c WHERE m.type = 'table' AND c.type = 'TSQL_BIT'"
                Using r = cmd.ExecuteReader()
                    While r.Read() : cols.Add(r.GetString(0)) : End While
                End Using
            End Using
            BitColumns(Database) = cols
        End If
        Return cols.Contains(name)
    End Function

    ' ------------------------------------------------------------------ procedures and functions

    Private Sub CreateModule(ByVal s As ModuleStmt)
        Dim t = s.Tokens
        Dim i = 1
        If t(1).IsWord("OR") Then i = 3
        Dim kind = t(i).Upper
        Dim name As String = Nothing
        Translator.ReadName(t, i + 1, name)
        Dim type = If(kind = "FUNCTION", "FN", If(kind = "TRIGGER", "TR", "P"))
        Dim sql = If(t(0).IsWord("ALTER") OrElse t(1).IsWord("OR"), "INSERT OR REPLACE", "INSERT") & " INTO __tsql_modules (name, type, definition) VALUES (@n, @t, @d)"
        If t(0).IsWord("ALTER") AndAlso Not ModuleExists(name) Then Throw New SqlError(208, "Invalid object name '" & name & "'.")
        If t(0).IsWord("CREATE") AndAlso Not t(1).IsWord("OR") AndAlso (ModuleExists(name) OrElse ObjectExists(name, "table") OrElse ObjectExists(name, "view")) Then
            Throw New SqlError(2714, "There is already an object named '" & name & "' in the database.")
        End If
        If kind = "TRIGGER" Then
            Dim table = ParseTrigger(s.Source).Table
            If Not ObjectExists(table, "table") Then Throw New SqlError(8197, "The object '" & table & "' does not exist or is invalid for this operation.")
        Else
            ParseModule(s.Source)     ' a body that can't be parsed fails now, as in SQL Server
        End If
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            cmd.Parameters.Add(New SqliteParameter("@t", type))
            cmd.Parameters.Add(New SqliteParameter("@d", s.Source))
            cmd.ExecuteNonQuery()
        End Using
        Done(0, -1)
    End Sub

    Private Function ModuleExists(ByVal name As String) As Boolean
        Return ModuleSource(name) IsNot Nothing
    End Function

    Private Function ModuleSource(ByVal name As String) As String
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT definition FROM __tsql_modules WHERE name = @n"
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse TypeOf v Is DBNull, Nothing, CStr(v))
        End Using
    End Function

    ''' <summary>A procedure or function parsed: its parameters and its body.</summary>
    Private Class ModuleDef
        Public Params As New List(Of ParamDef)
        Public Returns As SqlType
        Public Body As BlockStmt
        Public Name As String
    End Class

    Private Class ParamDef
        Public Name As String
        Public Type As SqlType
        Public DefaultTokens As List(Of Token)
        Public IsOutput As Boolean
    End Class

    Private Shared ReadOnly Parsed As New Dictionary(Of String, ModuleDef)

    Private Function ParseModule(ByVal source As String) As ModuleDef
        SyncLock Parsed
            Dim m As ModuleDef = Nothing
            If Parsed.TryGetValue(source, m) Then Return m
        End SyncLock
        Dim t = Tokenize(source)
        Dim def As New ModuleDef
        Dim i = 1
        If t(1).IsWord("OR") Then i = 3
        Dim isFunction = t(i).IsWord("FUNCTION")
        i = Translator.ReadName(t, i + 1, def.Name)
        If i < t.Count AndAlso t(i).IsOp(";") Then i += 2       ' ;1 numbered procedures
        Dim paren = i < t.Count AndAlso t(i).IsOp("(")
        If paren Then i += 1
        While i < t.Count AndAlso t(i).Kind = TokenKind.Var
            Dim p As New ParamDef With {.Name = t(i).Text}
            i += 1
            If t(i).IsWord("AS") Then i += 1
            i = Translator.ReadType(t, i, p.Type)
            While i < t.Count AndAlso Not t(i).IsOp(",") AndAlso Not t(i).IsOp(")") AndAlso Not t(i).IsWord("AS") AndAlso Not t(i).IsWord("WITH") AndAlso Not t(i).IsWord("RETURNS")
                If t(i).IsOp("=") Then
                    Dim e = i + 1
                    If t(e).IsOp("-") Then e += 1
                    p.DefaultTokens = t.GetRange(i + 1, e - i)
                    i = e + 1
                    Continue While
                End If
                If t(i).IsWord("OUTPUT") OrElse t(i).IsWord("OUT") Then p.IsOutput = True
                i += 1
            End While
            def.Params.Add(p)
            If i < t.Count AndAlso t(i).IsOp(",") Then i += 1
        End While
        If paren AndAlso i < t.Count AndAlso t(i).IsOp(")") Then i += 1
        If isFunction Then
            If Not t(i).IsWord("RETURNS") Then Throw New SqlError(102, "Incorrect syntax: RETURNS expected in CREATE FUNCTION.")
            If t(i + 1).Kind = TokenKind.Var OrElse t(i + 1).IsWord("TABLE") Then Throw New SqlError(40000, "Table-valued functions are not supported by the SQL Server stand-in.")
            i = Translator.ReadType(t, i + 1, def.Returns)
        End If
        While i < t.Count AndAlso Not t(i).IsWord("AS") : i += 1 : End While   ' WITH options
        If i >= t.Count Then Throw New SqlError(102, "Incorrect syntax: AS expected in CREATE " & If(isFunction, "FUNCTION", "PROCEDURE") & ".")
        def.Body = New StatementParser(source, t, i + 1).ParseAll()
        SyncLock Parsed
            Parsed(source) = def
        End SyncLock
        Return def
    End Function

    ''' <summary>Runs a stored procedure; sets OUTPUT arguments; returns the RETURN value.</summary>
    Public Function CallProcedure(ByVal name As String, ByVal args As List(Of Argument)) As Integer
        Dim source = ModuleSource(name)
        If source Is Nothing Then Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
        Dim def = ParseModule(source)
        Dim scope = BindParameters(def, args, name)
        Scopes.Push(scope)
        Depth += 1
        ReturnValue = Nothing
        Dim status As Integer
        Dim noCountBefore = NoCount      ' SET options made inside a procedure end with it
        Try
            ' TranCount is not compared before and after the call, so a procedure that leaves a
            ' transaction open returns normally, while SQL Server raises error 266.
            Execute(def.Body)
            status = If(ReturnValue Is Nothing, 0, CInt(SqlType.ToLong(ReturnValue)))
        Finally
            NoCount = noCountBefore
            Depth -= 1
            Scopes.Pop()
        End Try
        For Each a In args
            ' The value is copied back whenever the caller marked the argument OUTPUT, whether or
            ' not the parameter was declared OUTPUT; SQL Server raises error 8162 in that case.
            If a.IsOutput AndAlso a.Name IsNot Nothing Then a.Value = scope(a.Name).Value
        Next
        Return status
    End Function

    ''' <summary>Runs a scalar user function (called by SQLite through tsql_udf).</summary>
    Public Function CallFunction(ByVal name As String, ByVal values As Object()) As Object
        Dim source = ModuleSource(name)
        If source Is Nothing Then Throw New SqlError(4121, "Cannot find either column ""dbo"" or the user-defined function ""dbo." & name & """.")
        Dim def = ParseModule(source)
        Dim args = values.Select(Function(v) New Argument With {.Value = v}).ToList()
        Dim scope = BindParameters(def, args, name)
        Scopes.Push(scope)
        Depth += 1
        ReturnValue = Nothing
        Dim outputCount = Output.Count
        Try
            ' The body may run any statement, INSERT and PRINT included, and its output is thrown
            ' away; SQL Server refuses such side effects in a function at CREATE time.
            Execute(def.Body)
            Return def.Returns.ToStore(ReturnValue)
        Finally
            Depth -= 1
            Scopes.Pop()
            Output.RemoveRange(outputCount, Output.Count - outputCount)
        End Try
    End Function

    Private Function BindParameters(ByVal def As ModuleDef, ByVal args As List(Of Argument), ByVal name As String) As Dictionary(Of String, Variable)
        Dim scope = NewScope()
        For n = 0 To def.Params.Count - 1
            Dim p = def.Params(n)
            Dim a As Argument = Nothing
            For Each x In args
                If x.Name IsNot Nothing AndAlso x.Name.Equals(p.Name, StringComparison.OrdinalIgnoreCase) Then a = x
            Next
            If a Is Nothing AndAlso n < args.Count AndAlso args(n).Name Is Nothing Then
                a = args(n)
                a.Name = p.Name
            End If
            Dim value As Object
            ' A missing argument takes the parameter's default for functions too, while SQL Server
            ' makes a scalar function's caller pass DEFAULT explicitly.
            If a Is Nothing OrElse a.IsDefault Then
                If p.DefaultTokens Is Nothing Then
                    Throw New SqlError(201, "Procedure or function '" & name & "' expects parameter '" & p.Name & "', which was not supplied.")
                End If
                value = Evaluate(p.DefaultTokens, 0, p.DefaultTokens.Count)
            Else
                value = a.Value
            End If
            scope(p.Name) = New Variable With {.Type = p.Type, .Value = p.Type.ToStore(Storable(value))}
        Next
        ' Only named arguments are checked, so extra positional arguments are ignored, while SQL
        ' Server fails with error 8144 for too many arguments.
        For Each x In args
            If x.Name IsNot Nothing AndAlso Not scope.ContainsKey(x.Name) Then
                Throw New SqlError(8145, x.Name & " is not a parameter for procedure " & name & ".")
            End If
        Next
        Return scope
    End Function

    ''' <summary>EXEC [@r =] proc args | EXEC (string) | EXEC sp_executesql ...</summary>
    Private Sub Exec(ByVal t As List(Of Token))
        Dim i = 1
        If t(i).IsOp("(") Then
            Dim c = Translator.Closing(t, i)
            Dim sql = SqlType.ToText(Evaluate(t, i + 1, c))
            Scopes.Push(NewScope())
            Try
                Execute(New StatementParser(sql).ParseAll())
            Finally
                Scopes.Pop()
            End Try
            Return
        End If
        Dim resultVar As String = Nothing
        If t(i).Kind = TokenKind.Var AndAlso i + 1 < t.Count AndAlso t(i + 1).IsOp("=") Then
            resultVar = t(i).Text
            i += 2
        End If
        Dim name As String = Nothing
        If t(i).Kind = TokenKind.Var Then
            name = Translator.ObjectName(SqlType.ToText(VariableValue(t(i).Text)))
            i += 1
        Else
            i = Translator.ReadName(t, i, name)     ' [Recipe.GetRecipeDetail] keeps its dot
        End If
        Dim args As New List(Of Argument)
        For Each part In SplitCommas(t, i, t.Count)
            Dim a As New Argument
            Dim s = part.Item1, e = part.Item2
            If t(s).Kind = TokenKind.Var AndAlso s + 1 < e AndAlso t(s + 1).IsOp("=") Then
                a.Name = t(s).Text
                s += 2
            End If
            If e - 1 > s AndAlso (t(e - 1).IsWord("OUTPUT") OrElse t(e - 1).IsWord("OUT")) Then
                a.IsOutput = True
                e -= 1
            End If
            If e - s = 1 AndAlso t(s).IsWord("DEFAULT") Then
                a.IsDefault = True
            ElseIf e - s = 1 AndAlso t(s).Kind = TokenKind.Word AndAlso Not t(s).IsWord("NULL") Then
                a.Value = t(s).Text      ' an unquoted word is a string
            Else
                a.Value = Evaluate(t, s, e)
            End If
            If a.IsOutput AndAlso t(s).Kind = TokenKind.Var Then a.Target = t(s).Text
            args.Add(a)
        Next
        Dim status = ExecuteProcedure(name, args)
        For Each a In args
            If a.Target IsNot Nothing Then Assign(a.Target, a.Value)
        Next
        If resultVar IsNot Nothing Then Assign(resultVar, CLng(status))
    End Sub

    ''' <summary>A procedure by name, system procedures included; returns the RETURN value.</summary>
    Public Function ExecuteProcedure(ByVal name As String, ByVal args As List(Of Argument)) As Integer
        If name.StartsWith("sys.", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(4)
        Select Case name.ToLowerInvariant()
            Case "sp_executesql"
                If args.Count = 0 Then Throw New SqlError(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.")
                Dim sql = SqlType.ToText(args(0).Value)
                Dim params = args.Skip(If(args.Count > 1 AndAlso args(1).Name Is Nothing, 2, 1)).ToList()
                Dim declared = If(args.Count > 1 AndAlso args(1).Name Is Nothing, SqlType.ToText(args(1).Value), "")
                Dim types = DeclaredParameters(declared)
                For n = 0 To params.Count - 1
                    If params(n).Name Is Nothing AndAlso n < types.Count Then params(n).Name = types(n).Item1
                Next
                Dim scope = NewScope()
                For Each p In params
                    Dim type = types.Where(Function(x) x.Item1.Equals(p.Name, StringComparison.OrdinalIgnoreCase)).Select(Function(x) x.Item2).FirstOrDefault()
                    If type Is Nothing Then type = ValueType(p.Value)
                    scope(p.Name) = New Variable With {.Type = type, .Value = type.ToStore(Storable(p.Value))}
                Next
                Scopes.Push(scope)
                Depth += 1
                Dim noCountBefore = NoCount
                Try
                    Execute(New StatementParser(sql).ParseAll())
                Finally
                    NoCount = noCountBefore
                    Depth -= 1
                    Scopes.Pop()
                End Try
                For Each p In params
                    If p.IsOutput Then p.Value = scope(p.Name).Value
                Next
                Return 0
            Case "sp_addextendedproperty", "sp_updateextendedproperty", "sp_dropextendedproperty"
                Dim value = Function(n As String, pos As Integer) As String
                                Dim a = args.FirstOrDefault(Function(x) x.Name IsNot Nothing AndAlso x.Name.Equals(n, StringComparison.OrdinalIgnoreCase))
                                If a Is Nothing AndAlso pos < args.Count AndAlso args(pos).Name Is Nothing Then a = args(pos)
                                Return If(a Is Nothing OrElse a.Value Is Nothing, Nothing, SqlType.ToText(a.Value))
                            End Function
                Dim isDrop = name.ToLowerInvariant() = "sp_dropextendedproperty"
                Dim propName = value("@name", 0)
                ' Only @name, @value and @level1name are read and the level types are ignored, so
                ' a property on a column is kept against its table, sharing names with the table's
                ' own properties; SQL Server keeps each level apart.
                Dim objName = If(isDrop, value("@level1name", 4), value("@level1name", 5))
                If objName Is Nothing Then objName = ""
                Using cmd = Conn.CreateCommand()
                    Select Case name.ToLowerInvariant()
                        Case "sp_addextendedproperty"
                            If objName <> "" AndAlso Not ModuleExists(objName) AndAlso Not ObjectExists(objName, "table") AndAlso Not ObjectExists(objName, "view") Then
                                Throw New SqlError(15135, "Object is invalid. Extended properties are not permitted on '" & objName & "', or the object does not exist.")
                            End If
                            cmd.CommandText = "INSERT INTO __tsql_properties (objname, name, value) VALUES (@o, @n, @v)"
                        Case "sp_updateextendedproperty"
                            ' Updating or dropping a property that does not exist changes no row
                            ' and succeeds here, while SQL Server raises error 15217.
                            cmd.CommandText = "UPDATE __tsql_properties SET value = @v WHERE objname = @o AND name = @n"
                        Case Else
                            cmd.CommandText = "DELETE FROM __tsql_properties WHERE objname = @o AND name = @n"
                    End Select
                    cmd.Parameters.Add(New SqliteParameter("@o", objName))
                    cmd.Parameters.Add(New SqliteParameter("@n", propName))
                    cmd.Parameters.Add(New SqliteParameter("@v", If(isDrop, Nothing, value("@value", 1))))
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As SqliteException
                        Throw New SqlError(15233, "Property cannot be added. Property '" & propName & "' already exists for '" & objName & "'.")
                    End Try
                End Using
                Return 0
        End Select
        Return CallProcedure(name, args)
    End Function

    ''' <summary>"@a int, @b nvarchar(10) OUTPUT" -> names and types.</summary>
    Private Shared Function DeclaredParameters(ByVal text As String) As List(Of Tuple(Of String, SqlType))
        Dim r As New List(Of Tuple(Of String, SqlType))
        If String.IsNullOrWhiteSpace(text) Then Return r
        Dim t = Tokenize(text)
        For Each part In SplitCommas(t, 0, t.Count)
            Dim i = part.Item1
            If t(i).Kind <> TokenKind.Var Then Continue For
            Dim type As SqlType = Nothing
            Dim j = i + 1
            If t(j).IsWord("AS") Then j += 1
            Translator.ReadType(t, j, type)
            r.Add(Tuple.Create(t(i).Text, type))
        Next
        Return r
    End Function

    ' ------------------------------------------------------------------ helpers

    ''' <summary>The T-SQL type of a .NET value from the client.</summary>
    Public Shared Function ValueType(ByVal v As Object) As SqlType
        If TypeOf v Is Long Then Return New SqlType(SqlKind.BigInt)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return New SqlType(SqlKind.Int)
        If TypeOf v Is Boolean Then Return New SqlType(SqlKind.Bit)
        If TypeOf v Is Double OrElse TypeOf v Is Single Then Return New SqlType(SqlKind.Float)
        If TypeOf v Is Decimal Then Return New SqlType(SqlKind.Decimal) With {.Precision = 38, .Scale = 10}
        If TypeOf v Is DateTime Then Return New SqlType(SqlKind.DateTime)
        If TypeOf v Is Guid Then Return New SqlType(SqlKind.Guid)
        If TypeOf v Is Byte() Then Return New SqlType(SqlKind.VarBinary)
        Return New SqlType(SqlKind.NVarChar)
    End Function

    ''' <summary>A .NET value in the form SQLite keeps.</summary>
    Public Shared Function Storable(ByVal v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Return ValueType(v).ToStore(v)
    End Function

    Private Sub RaiseError(ByVal t As List(Of Token))
        Dim s = If(t(1).IsOp("("), 2, 1)
        Dim e = If(t(1).IsOp("("), Translator.Closing(t, 1), t.Count)
        Dim parts = SplitCommas(t, s, e)
        Dim first = Evaluate(t, parts(0).Item1, parts(0).Item2)
        Dim severity = If(parts.Count > 1, CInt(SqlType.ToLong(Evaluate(t, parts(1).Item1, parts(1).Item2))), 16)
        Dim state = If(parts.Count > 2, CByte(SqlType.ToLong(Evaluate(t, parts(2).Item1, parts(2).Item2)) And 255), CByte(1))
        Dim msg = SqlType.ToText(first)
        Dim number = 50000
        ' A numeric message id gives the text "Error n" here, while SQL Server looks the number up
        ' in sys.messages and raises error 18054 when it is missing.
        If TypeOf first Is Long Then number = CInt(first) : msg = "Error " & number
        ' %s, %d, %i arguments
        Dim argIndex = 3
        ' Width and flags are matched but dropped, and every value is written as plain text: '%5d'
        ' with 7 gives '7' and '%x' with 255 gives '255', while SQL Server pads the first and
        ' writes 'ff' for the second.
        msg = System.Text.RegularExpressions.Regex.Replace(msg, "%[-+ 0#]*\d*[sdiuxX]", Function(m)
                                                                                           If argIndex >= parts.Count Then Return "(null)"
                                                                                           Dim v = Evaluate(t, parts(argIndex).Item1, parts(argIndex).Item2)
                                                                                           argIndex += 1
                                                                                           Return If(v Is Nothing, "(null)", SqlType.ToText(v))
                                                                                       End Function)
        If severity <= 10 Then
            Output.Add(New InfoMessage With {.Number = number, .Text = msg})
        Else
            ' Severity is capped at 25 and thrown as an ordinary error; in SQL Server severities
            ' above 18 need WITH LOG and sysadmin rights, and 20 and above end the connection.
            Throw New SqlError(number, msg, CByte(Math.Min(severity, 25)), state)
        End If
    End Sub

    ''' <summary>An error from SQLite in the form SQL Server gives it.</summary>
    Public Shared Function AsSqlError(ByVal ex As Exception) As SqlError
        If TypeOf ex Is SqlError Then Return CType(ex, SqlError)
        Dim msg = ex.Message.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
        Dim m As System.Text.RegularExpressions.Match
        m = System.Text.RegularExpressions.Regex.Match(msg, "no such table: (?:main\.)?(.+)$")
        If m.Success Then Return New SqlError(208, "Invalid object name '" & m.Groups(1).Value & "'.")
        m = System.Text.RegularExpressions.Regex.Match(msg, "no such column: (.+)$")
        If m.Success Then Return New SqlError(207, "Invalid column name '" & m.Groups(1).Value & "'.")
        m = System.Text.RegularExpressions.Regex.Match(msg, "(UNIQUE|PRIMARY KEY) constraint failed: ([^.]+)\.")
        If m.Success Then Return New SqlError(2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key in object 'dbo." & m.Groups(2).Value & "'.", 14)
        m = System.Text.RegularExpressions.Regex.Match(msg, "NOT NULL constraint failed: ([^.]+)\.(.+)$")
        If m.Success Then Return New SqlError(515, "Cannot insert the value NULL into column '" & m.Groups(2).Value & "', table '" & m.Groups(1).Value & "'; column does not allow nulls.")
        m = System.Text.RegularExpressions.Regex.Match(msg, "(?:table|view|index) ""?([^ ""]+)""? already exists")
        If m.Success Then Return New SqlError(2714, "There is already an object named '" & m.Groups(1).Value & "' in the database.")
        m = System.Text.RegularExpressions.Regex.Match(msg, "no such function: (.+)$")
        If m.Success Then Return New SqlError(195, "'" & m.Groups(1).Value & "' is not a recognized built-in function name.", 15)
        If msg.Contains("syntax error") Then Return New SqlError(102, "Incorrect syntax (" & msg & ").", 15)
        Return New SqlError(50000, msg)
    End Function
End Class
