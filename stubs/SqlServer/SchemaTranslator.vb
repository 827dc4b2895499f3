' Part of the SQL Server stand-in (see Program.vb): translates T-SQL data definition (CREATE TABLE,
' CREATE INDEX, CREATE VIEW, ALTER TABLE) into SQLite statements.

Partial Public Class Translator

    ''' <summary>The object name written at t(i) (dotted parts, brackets); returns the index after it.</summary>
    Public Shared Function ReadName(ByVal t As List(Of Token), ByVal i As Integer, ByRef name As String) As Integer
        Dim parts As New List(Of String)
        parts.Add(t(i).Text)
        i += 1
        While i + 1 < t.Count AndAlso t(i).IsOp(".")
            If t(i + 1).IsOp(".") Then i += 1 : Continue While
            parts.Add(t(i + 1).Text)
            i += 2
        End While
        name = parts(parts.Count - 1)
        If parts.Count >= 2 AndAlso (parts(parts.Count - 2).Equals("sys", StringComparison.OrdinalIgnoreCase)) Then name = "sys." & name
        Return i
    End Function

    ''' <summary>CREATE TABLE name ( definitions ) [ON ...]: the SQLite statements that make it.</summary>
    Public Function CreateTable(ByVal t As List(Of Token)) As List(Of String)
        Dim name As String = Nothing
        Dim i = ReadName(t, 2, name)
        If Not t(i).IsOp("(") Then Throw New SqlError(102, "Incorrect syntax near '" & t(i).Text & "'.")
        Dim c = Closing(t, i)
        Dim defs = Args(t, i, c)
        Dim cols As New List(Of String)
        Dim constraints As New List(Of String)
        Dim identity As String = Nothing
        Dim seed As Long = 1
        ' the identity column first: a table PRIMARY KEY on it then needs no clause of its own
        For Each d In defs
            If IsTableConstraint(t, d.Item1) Then Continue For
            Dim colSql As String = Nothing, isIdentity As Boolean, s As Long = 1
            cols.Add(ColumnDef(t, d.Item1, d.Item2, isIdentity, s))
            If isIdentity Then identity = t(d.Item1).Text : seed = s
        Next
        For Each d In defs
            If Not IsTableConstraint(t, d.Item1) Then Continue For
            Dim tc = TableConstraint(t, d.Item1, d.Item2, identity)
            If tc IsNot Nothing Then constraints.Add(tc)
        Next
        Dim temp = name.StartsWith("#")
        Dim r As New List(Of String)
        r.Add("CREATE " & If(temp, "TEMP ", "") & "TABLE " & Quote(name) & " (" & String.Join(", ", cols.Concat(constraints)) & ")")
        If identity IsNot Nothing AndAlso seed <> 1 Then
            r.Add("INSERT INTO sqlite_sequence(name, seq) VALUES (" & Literal(name) & ", " & (seed - 1) & ")")
        End If
        Return r
    End Function

    Private Shared Function IsTableConstraint(ByVal t As List(Of Token), ByVal i As Integer) As Boolean
        Dim k = t(i)
        Return k.Kind = TokenKind.Word AndAlso (k.IsWord("CONSTRAINT") OrElse k.IsWord("PRIMARY") OrElse k.IsWord("UNIQUE") OrElse
            k.IsWord("FOREIGN") OrElse k.IsWord("CHECK") OrElse k.IsWord("INDEX"))
    End Function

    ''' <summary>One column definition [a, b) in SQLite form.</summary>
    Public Function ColumnDef(ByVal t As List(Of Token), ByVal a As Integer, ByVal b As Integer, ByRef isIdentity As Boolean, ByRef seed As Long) As String
        Dim colName = t(a).Text
        Dim type As SqlType = Nothing
        Dim i = ReadType(t, a + 1, type)
        Dim parts As New List(Of String)
        isIdentity = False
        While i < b
            Dim k = t(i)
            If k.IsWord("IDENTITY") Then
                isIdentity = True
                i += 1
                If i < b AndAlso t(i).IsOp("(") Then
                    Dim c = Closing(t, i)
                    ' Only the seed of IDENTITY(seed, increment) is read and the increment is
                    ' ignored, so values step by one, unlike SQL Server, which steps by the given
                    ' increment.
                    If c > i + 1 Then seed = CLng(Val(t(i + 1).Text))
                    i = c + 1
                End If
            ElseIf k.IsWord("NOT") AndAlso i + 1 < b AndAlso t(i + 1).IsWord("NULL") Then
                parts.Add("NOT NULL") : i += 2
            ElseIf k.IsWord("NOT") AndAlso i + 2 < b AndAlso t(i + 1).IsWord("FOR") Then
                i += 3     ' NOT FOR REPLICATION
            ElseIf k.IsWord("NULL") Then
                i += 1
            ElseIf k.IsWord("CONSTRAINT") OrElse k.IsWord("COLLATE") Then
                ' A COLLATE clause is skipped, so a declared column collation has no effect here,
                ' unlike SQL Server, which applies it.
                i += 2
            ElseIf k.IsWord("PRIMARY") Then
                parts.Add("PRIMARY KEY") : i += 2
            ElseIf k.IsWord("UNIQUE") Then
                parts.Add("UNIQUE") : i += 1
            ElseIf k.IsWord("DEFAULT") Then
                Dim e = ExpressionEnd(t, i + 1, b)
                parts.Add("DEFAULT (" & Translate(t, i + 1, e) & ")")
                i = e
            ElseIf k.IsWord("CHECK") Then
                Dim c = Closing(t, i + 1)
                parts.Add("CHECK (" & Translate(t, i + 2, c) & ")")
                i = c + 1
            ElseIf k.IsWord("REFERENCES") Then
                ' REFERENCES and its ON DELETE/ON UPDATE actions are read past and dropped, so the
                ' column's foreign key is not enforced, unlike SQL Server.
                Dim refName As String = Nothing
                i = ReadName(t, i + 1, refName)
                If i < b AndAlso t(i).IsOp("(") Then i = Closing(t, i) + 1
                While i + 2 < b + 1 AndAlso i < b AndAlso t(i).IsWord("ON")
                    i += 2
                    If i < b AndAlso (t(i).IsWord("NO") OrElse t(i).IsWord("SET")) Then i += 1
                    i += 1
                End While
            Else
                i += 1     ' CLUSTERED, NONCLUSTERED, ASC, DESC, ROWGUIDCOL, SPARSE, ...
            End If
        End While
        ' An identity column always becomes the SQLite primary key, whatever its declared type,
        ' whereas in SQL Server IDENTITY alone makes no key.
        If isIdentity Then Return Quote(colName) & " INTEGER PRIMARY KEY AUTOINCREMENT"
        Dim sql = Quote(colName) & " " & type.Decl()
        If type.IsText OrElse type.Kind = SqlKind.Guid Then sql &= " COLLATE NOCASE"
        If parts.Count > 0 Then sql &= " " & String.Join(" ", parts)
        Return sql
    End Function

    ''' <summary>The end of a DEFAULT value: a group, a call, a signed number or one token.</summary>
    Private Shared Function ExpressionEnd(ByVal t As List(Of Token), ByVal i As Integer, ByVal b As Integer) As Integer
        If t(i).IsOp("(") Then Return Closing(t, i) + 1
        If t(i).IsOp("-") OrElse t(i).IsOp("+") Then Return i + 2
        If t(i).Kind = TokenKind.Word AndAlso i + 1 < b AndAlso t(i + 1).IsOp("(") Then Return Closing(t, i + 1) + 1
        Return i + 1
    End Function

    ''' <summary>The column names listed in the group that opens at t(i).</summary>
    Private Shared Function ColumnList(ByVal t As List(Of Token), ByVal i As Integer, ByRef after As Integer) As List(Of String)
        Dim c = Closing(t, i)
        Dim r As New List(Of String)
        For j = i + 1 To c - 1
            If t(j).IsName AndAlso Not t(j).IsWord("ASC") AndAlso Not t(j).IsWord("DESC") Then r.Add(t(j).Text)
        Next
        after = c + 1
        Return r
    End Function

    Private Function TableConstraint(ByVal t As List(Of Token), ByVal a As Integer, ByVal b As Integer, ByVal identity As String) As String
        Dim i = a
        If t(i).IsWord("CONSTRAINT") Then i += 2
        Dim after As Integer
        If t(i).IsWord("PRIMARY") OrElse t(i).IsWord("UNIQUE") Then
            Dim unique = t(i).IsWord("UNIQUE")
            While Not t(i).IsOp("(") : i += 1 : End While
            Dim cols = ColumnList(t, i, after)
            If identity IsNot Nothing AndAlso Not unique Then
                If cols.Count = 1 AndAlso cols(0).Equals(identity, StringComparison.OrdinalIgnoreCase) Then Return Nothing
                ' With an identity column present, a table PRIMARY KEY on other columns is kept
                ' only as UNIQUE, so those columns still accept NULL, which a SQL Server primary
                ' key forbids.
                unique = True
            End If
            Return If(unique, "UNIQUE", "PRIMARY KEY") & " (" & String.Join(", ", cols.Select(Function(x) Quote(x))) & ")"
        End If
        If t(i).IsWord("CHECK") Then
            Dim c = Closing(t, i + 1)
            Return "CHECK (" & Translate(t, i + 2, c) & ")"
        End If
        Return Nothing    ' FOREIGN KEY and INDEX: not kept (SQLite would not enforce the keys)
    End Function

    ''' <summary>CREATE [UNIQUE] [CLUSTERED|NONCLUSTERED] INDEX name ON table (columns) ...</summary>
    Public Function CreateIndex(ByVal t As List(Of Token)) As List(Of String)
        Dim unique = t.Take(4).Any(Function(x) x.IsWord("UNIQUE"))
        Dim i = 1
        While Not t(i).IsWord("INDEX") : i += 1 : End While
        Dim indexName = t(i + 1).Text
        Dim table As String = Nothing
        i = ReadName(t, i + 3, table)
        Dim after As Integer
        Dim cols = ColumnList(t, i, after)
        ' IF NOT EXISTS turns a repeated index name into a silent no-op, where SQL Server raises
        ' an error.
        Return New List(Of String) From {"CREATE " & If(unique, "UNIQUE ", "") & "INDEX IF NOT EXISTS " & Quote(table & "." & indexName) &
            " ON " & Quote(table) & " (" & String.Join(", ", cols.Select(Function(x) Quote(x))) & ")"}
    End Function

    ''' <summary>CREATE/ALTER VIEW name [(columns)] [WITH ...] AS select.</summary>
    Public Function CreateView(ByVal t As List(Of Token)) As List(Of String)
        Dim name As String = Nothing
        Dim i = ReadName(t, 2, name)
        Dim colList = ""
        If t(i).IsOp("(") Then
            Dim after As Integer
            colList = " (" & String.Join(", ", ColumnList(t, i, after).Select(Function(x) Quote(x))) & ")"
            i = after
        End If
        While Not t(i).IsWord("AS") : i += 1 : End While
        Dim r As New List(Of String)
        If t(0).IsWord("ALTER") Then r.Add("DROP VIEW IF EXISTS " & Quote(name))
        r.Add("CREATE VIEW " & Quote(name) & colList & " AS " & Translate(t, i + 1, t.Count))
        Return r
    End Function

    ''' <summary>ALTER TABLE: ADD columns and DROP COLUMN are carried out; a DEFAULT constraint is
    ''' returned through addDefault (the store rebuilds the table); other constraints are not kept.</summary>
    Public Function AlterTable(ByVal t As List(Of Token), ByRef table As String, ByRef defaultColumn As String, ByRef defaultSql As String) As List(Of String)
        Dim i = ReadName(t, 2, table)
        Dim r As New List(Of String)
        If i < t.Count AndAlso t(i).IsWord("WITH") Then i += 2      ' WITH CHECK / WITH NOCHECK
        If i >= t.Count Then Return r
        If t(i).IsWord("ADD") Then
            i += 1
            ' ALTER TABLE ADD CONSTRAINT only has an effect for DEFAULT and for PRIMARY KEY or
            ' UNIQUE, the latter as a unique index; CHECK and FOREIGN KEY added this way are
            ' ignored, unlike SQL Server.
            If t(i).IsWord("CONSTRAINT") OrElse IsTableConstraint(t, i) OrElse t(i).IsWord("DEFAULT") Then
                Dim j = i
                If t(j).IsWord("CONSTRAINT") Then j += 2
                If t(j).IsWord("DEFAULT") Then
                    Dim e = ExpressionEnd(t, j + 1, t.Count)
                    defaultSql = Translate(t, j + 1, e)
                    If e + 1 < t.Count AndAlso t(e).IsWord("FOR") Then defaultColumn = t(e + 1).Text
                ElseIf t(j).IsWord("PRIMARY") OrElse t(j).IsWord("UNIQUE") Then
                    While Not t(j).IsOp("(") : j += 1 : End While
                    Dim after As Integer
                    Dim cols = ColumnList(t, j, after)
                    r.Add("CREATE UNIQUE INDEX IF NOT EXISTS " & Quote(table & "." & String.Join("_", cols)) & " ON " & Quote(table) & " (" & String.Join(", ", cols.Select(Function(x) Quote(x))) & ")")
                End If
                Return r
            End If
            For Each d In Args(t, i - 1, t.Count)
                Dim isIdentity As Boolean, seed As Long
                r.Add("ALTER TABLE " & Quote(table) & " ADD COLUMN " & ColumnDef(t, d.Item1, d.Item2, isIdentity, seed))
            Next
        ElseIf t(i).IsWord("DROP") AndAlso i + 1 < t.Count AndAlso t(i + 1).IsWord("COLUMN") Then
            For j = i + 2 To t.Count - 1
                If t(j).IsName Then r.Add("ALTER TABLE " & Quote(table) & " DROP COLUMN " & Quote(t(j).Text))
            Next
        End If
        ' ALTER COLUMN, DROP CONSTRAINT, CHECK/NOCHECK CONSTRAINT: nothing to do in SQLite
        Return r
    End Function
End Class
