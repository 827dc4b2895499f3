' Part of the SQL Server stand-in (see Program.vb): AFTER triggers. CREATE TRIGGER keeps the T-SQL
' text in __tsql_modules (type TR). When an INSERT, UPDATE or DELETE changes a table with triggers
' for that action, temporary SQLite triggers copy the rows it changed into temporary tables, and
' after the statement each T-SQL trigger body runs with "inserted" and "deleted" naming them. A
' trigger that fails undoes its statement. Triggers nest (up to 32 levels); a trigger does not fire
' itself again while it runs.

Partial Public Class Session

    ''' <summary>A trigger parsed: its table, its actions and where its body starts.</summary>
    Private Class TriggerDef
        Public Name As String
        Public Table As String
        Public Actions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Source As String
        Public Tokens As List(Of Token)
        Public BodyStart As Integer
    End Class

    Private Shared ReadOnly ParsedTriggers As New Dictionary(Of String, TriggerDef)
    Private ReadOnly RunningTriggers As New List(Of String)

    ''' <summary>CREATE|ALTER TRIGGER name ON table {AFTER|FOR} INSERT, UPDATE, DELETE [NOT FOR REPLICATION] AS body</summary>
    Private Shared Function ParseTrigger(ByVal source As String) As TriggerDef
        SyncLock ParsedTriggers
            Dim d As TriggerDef = Nothing
            If ParsedTriggers.TryGetValue(source, d) Then Return d
        End SyncLock
        Dim t = Tokenize(source)
        Dim def As New TriggerDef With {.Source = source, .Tokens = t}
        Dim i = If(t(1).IsWord("OR"), 3, 1)
        i = Translator.ReadName(t, i + 1, def.Name)
        If i >= t.Count OrElse Not t(i).IsWord("ON") Then Throw New SqlError(102, "Incorrect syntax: ON expected in CREATE TRIGGER.")
        i = Translator.ReadName(t, i + 1, def.Table)
        While i < t.Count AndAlso Not t(i).IsWord("AS")
            If t(i).IsWord("INSTEAD") Then Throw New SqlError(40000, "INSTEAD OF triggers are not supported by the SQL Server stand-in.")
            If t(i).IsWord("INSERT") OrElse t(i).IsWord("UPDATE") OrElse t(i).IsWord("DELETE") Then def.Actions.Add(t(i).Upper)
            i += 1
        End While
        If i >= t.Count OrElse def.Actions.Count = 0 Then Throw New SqlError(102, "Incorrect syntax: actions and AS expected in CREATE TRIGGER.")
        def.BodyStart = i + 1
        Dim check = New StatementParser(source, t, def.BodyStart).ParseAll()     ' a body that can't be parsed fails now
        SyncLock ParsedTriggers
            ParsedTriggers(source) = def
        End SyncLock
        Return def
    End Function

    ''' <summary>The triggers of a table for an action (INSERT, UPDATE or DELETE), but for those running.</summary>
    Private Function TriggersOn(ByVal table As String, ByVal action As String) As List(Of TriggerDef)
        Dim r As New List(Of TriggerDef)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT definition FROM __tsql_modules WHERE type = 'TR'"
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim def = ParseTrigger(rd.GetString(0))
                    If def.Table.Equals(table, StringComparison.OrdinalIgnoreCase) AndAlso def.Actions.Contains(action) AndAlso
                       Not RunningTriggers.Contains(def.Name, StringComparer.OrdinalIgnoreCase) Then r.Add(def)
                End While
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Drops the triggers of a table that is dropped.</summary>
    Private Sub DropTriggersOf(ByVal table As String)
        Dim names As New List(Of String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT definition FROM __tsql_modules WHERE type = 'TR'"
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim def = ParseTrigger(rd.GetString(0))
                    If def.Table.Equals(table, StringComparison.OrdinalIgnoreCase) Then names.Add(def.Name)
                End While
            End Using
        End Using
        For Each name In names
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = "DELETE FROM __tsql_modules WHERE name = @n"
                cmd.Parameters.Add(New SqliteParameter("@n", name))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>Runs a write on a table and then the table's triggers for the action; returns the write's row count.</summary>
    Private Function Fire(ByVal table As String, ByVal action As String, ByVal write As Func(Of Long)) As Long
        Dim triggers = TriggersOn(table, action)
        If triggers.Count = 0 Then Return write()
        Dim level = RunningTriggers.Count + 1
        If level > 32 Then Throw New SqlError(217, "Maximum stored procedure, function, trigger, or view nesting level exceeded (limit 32).")
        Dim inserted = "__inserted_" & level, deleted = "__deleted_" & level, capture = "__capture_" & level
        Dim cols As New List(Of String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT name FROM pragma_table_info(@t)"
            cmd.Parameters.Add(New SqliteParameter("@t", table))
            Using rd = cmd.ExecuteReader()
                While rd.Read() : cols.Add(Translator.Quote(rd.GetString(0))) : End While
            End Using
        End Using
        Dim newRow = String.Join(", ", cols.Select(Function(c) "NEW." & c)), oldRow = String.Join(", ", cols.Select(Function(c) "OLD." & c))
        Dim q = Translator.Quote(table)
        Store.Run(Conn, "SAVEPOINT " & capture & ";" &
            "DROP TABLE IF EXISTS temp." & inserted & "; CREATE TEMP TABLE " & inserted & " AS SELECT * FROM main." & q & " WHERE 0;" &
            "DROP TABLE IF EXISTS temp." & deleted & "; CREATE TEMP TABLE " & deleted & " AS SELECT * FROM main." & q & " WHERE 0;" &
            "CREATE TEMP TRIGGER " & capture & "_i AFTER INSERT ON main." & q & " BEGIN INSERT INTO " & inserted & " VALUES (" & newRow & "); END;" &
            "CREATE TEMP TRIGGER " & capture & "_u AFTER UPDATE ON main." & q & " BEGIN INSERT INTO " & inserted & " VALUES (" & newRow & "); INSERT INTO " & deleted & " VALUES (" & oldRow & "); END;" &
            "CREATE TEMP TRIGGER " & capture & "_d AFTER DELETE ON main." & q & " BEGIN INSERT INTO " & deleted & " VALUES (" & oldRow & "); END;")
        Dim dropCapture = "DROP TRIGGER temp." & capture & "_i; DROP TRIGGER temp." & capture & "_u; DROP TRIGGER temp." & capture & "_d;"
        Dim count As Long
        Dim identityBefore As Object
        Try
            count = write()
            identityBefore = Identity
            Store.Run(Conn, dropCapture)
            For Each def In triggers
                RunTrigger(def, level)
            Next
            Store.Run(Conn, "DROP TABLE temp." & inserted & "; DROP TABLE temp." & deleted & "; RELEASE " & capture & ";")
        Catch ex As Exception When TypeOf ex Is SqlError OrElse TypeOf ex Is SqliteException
            Try
                Store.Run(Conn, "ROLLBACK TO " & capture & "; RELEASE " & capture & ";")
            Catch ex2 As SqliteException
            End Try
            Throw
        End Try
        Identity = identityBefore
        RowCount = count
        Return count
    End Function

    ''' <summary>Runs a trigger's body at a nesting level, "inserted" and "deleted" naming that level's rows.</summary>
    Private Sub RunTrigger(ByVal def As TriggerDef, ByVal level As Integer)
        ' the body's own tokens, with inserted/deleted where they name a table (after FROM/JOIN, or before ".")
        Dim t As New List(Of Token)(def.Tokens)
        For i = def.BodyStart To t.Count - 1
            If (t(i).IsWord("inserted") OrElse t(i).IsWord("deleted")) AndAlso
               ((i > 0 AndAlso (t(i - 1).IsWord("FROM") OrElse t(i - 1).IsWord("JOIN"))) OrElse (i + 1 < t.Count AndAlso t(i + 1).IsOp("."))) Then
                t(i) = New Token(TokenKind.Quoted, "__" & t(i).Text.ToLowerInvariant() & "_" & level, t(i).Pos, t(i).Length)
            End If
        Next
        Dim body = New StatementParser(def.Source, t, def.BodyStart).ParseAll()
        Scopes.Push(NewScope())
        RunningTriggers.Add(def.Name)
        Depth += 1
        Dim noCountBefore = NoCount
        Try
            Execute(body)
        Finally
            NoCount = noCountBefore
            Depth -= 1
            RunningTriggers.RemoveAt(RunningTriggers.Count - 1)
            Scopes.Pop()
        End Try
    End Sub
End Class
