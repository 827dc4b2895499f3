' Part of the SQL Server stand-in (see Program.vb): translates T-SQL statements and expressions,
' given as tokens, into SQLite SQL. What has no SQLite form is mapped to the functions in
' Functions.vb; variables stay SQLite parameters (@name) that the interpreter binds.

''' <summary>What the translator asks of the session that runs the statement.</summary>
Public Interface ITranslateContext
    ''' <summary>The declared type of a variable, or Nothing.</summary>
    Function VariableType(ByVal name As String) As SqlType
    ''' <summary>True if a column of this name is declared bit in some table.</summary>
    Function IsBitColumn(ByVal name As String) As Boolean
End Interface

Public Class Translator

    Private ReadOnly Ctx As ITranslateContext
    ''' <summary>The variables (with @) that the translated text uses.</summary>
    Public ReadOnly UsedVariables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal ctx As ITranslateContext)
        Me.Ctx = ctx
    End Sub

    Private Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "AS", "ON", "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER",
        "CROSS", "GROUP", "BY", "ORDER", "HAVING", "UNION", "ALL", "DISTINCT", "CASE", "WHEN", "THEN", "ELSE", "END",
        "IS", "LIKE", "IN", "BETWEEN", "EXISTS", "INSERT", "INTO", "VALUES", "UPDATE", "SET", "DELETE", "TOP", "ASC",
        "DESC", "EXCEPT", "INTERSECT", "OVER", "PARTITION", "DEFAULT", "PERCENT", "WITH", "TIES", "ESCAPE", "OFFSET",
        "ROWS", "FETCH", "NEXT", "ONLY", "PRIMARY", "KEY", "REFERENCES", "CONSTRAINT", "UNIQUE", "CHECK", "FOREIGN"}

    Private Shared ReadOnly SysVariables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"@@IDENTITY", "@__identity"}, {"@@ROWCOUNT", "@__rowcount"}, {"@@ERROR", "@__error"},
        {"@@TRANCOUNT", "@__trancount"}, {"@@SPID", "@__spid"}, {"@@SERVERNAME", "@__servername"},
        {"@@VERSION", "@__version"}, {"@@FETCH_STATUS", "@__fetch_status"}, {"@@DATEFIRST", "@__datefirst"}}

    ' Functions renamed one to one.
    Private Shared ReadOnly Renamed As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"ISNULL", "ifnull"}, {"SUBSTRING", "substr"}, {"CHARINDEX", "tsql_charindex"}, {"STUFF", "tsql_stuff"},
        {"REPLICATE", "tsql_replicate"}, {"CONCAT", "tsql_concat"}, {"ISNUMERIC", "tsql_isnumeric"},
        {"RIGHT", "tsql_right"}, {"LEFT", "tsql_left"}, {"DATALENGTH", "tsql_datalength"}, {"COUNT_BIG", "count"},
        {"CEILING", "ceil"}, {"SQUARE", "tsql_square"}, {"DB_ID", "tsql_db_id"}, {"SPACE", "tsql_space"},
        {"DATEADD", "tsql_dateadd"}, {"DATEDIFF", "tsql_datediff"}, {"DATEPART", "tsql_datepart"}, {"DATENAME", "tsql_datename"},
        {"REVERSE", "tsql_reverse"}, {"PATINDEX", "tsql_patindex"}, {"STR", "tsql_str"}}

    Private Shared ReadOnly StringFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "LTRIM", "RTRIM", "UPPER", "LOWER", "REPLACE", "SUBSTRING", "LEFT", "RIGHT", "STUFF", "REPLICATE", "CONCAT",
        "SPACE", "DATENAME", "REVERSE", "STR", "CHAR", "NCHAR", "DB_NAME", "QUOTENAME"}

    Private Shared ReadOnly NumberFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "LEN", "COUNT", "COUNT_BIG", "SUM", "CHARINDEX", "DATEDIFF", "DATEPART", "YEAR", "MONTH", "DAY", "ABS", "ROUND",
        "FLOOR", "CEILING", "ROW_NUMBER", "RANK", "DENSE_RANK", "DATALENGTH", "ISNUMERIC", "PATINDEX", "ASCII", "UNICODE"}

    Private Shared ReadOnly DatePartFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "DATEADD", "DATEDIFF", "DATEPART", "DATENAME"}

    Public Const NowExpr As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Public Const UtcNowExpr As String = "strftime('%Y-%m-%d %H:%M:%f','now')"
    Public Const NewIdExpr As String = "upper(hex(randomblob(4))||'-'||hex(randomblob(2))||'-4'||substr(hex(randomblob(2)),2)||'-'||substr('89AB',1+(abs(random())%4),1)||substr(hex(randomblob(2)),2)||'-'||hex(randomblob(6)))"

    ' ---------------------------------------------------------------- pieces

    Private Enum PieceKind
        Operand
        Plus
        Minus
        Mul
        Other
    End Enum

    Private Class Piece
        Public Text As String
        Public Kind As PieceKind
        Public IsString As Boolean
        Public IsNumber As Boolean
        Public Sub New(ByVal text As String, ByVal kind As PieceKind, Optional ByVal isString As Boolean = False, Optional ByVal isNumber As Boolean = False)
            Me.Text = text : Me.Kind = kind : Me.IsString = isString : Me.IsNumber = isNumber
        End Sub
    End Class

    ' ---------------------------------------------------------------- entry points

    ''' <summary>Translates tokens [a, b) of a statement or expression.</summary>
    Public Function Translate(ByVal t As List(Of Token), Optional ByVal a As Integer = 0, Optional ByVal b As Integer = -1) As String
        If b < 0 Then b = t.Count
        Dim norm = NestJoins(Normalize(t, a, b))
        Return Range(norm, 0, norm.Count)
    End Function

    ''' <summary>T-SQL's nested joins, "A JOIN B JOIN C ON c1 ON c2", get the brackets SQLite needs:
    ''' "A JOIN (B JOIN C ON c1) ON c2". Each ON closes the latest JOIN still open at its depth.
    ''' SQLite can't find a column of a bracketed table whose name holds a dot, so such a table
    ''' gets an alias without dots, and the names that qualify its columns become the alias.</summary>
    Private Shared Function NestJoins(ByVal t As List(Of Token)) As List(Of Token)
        Dim opens As New Dictionary(Of Integer, Integer)      ' index -> "(" to put before it
        Dim closes As New HashSet(Of Integer)                   ' index of an ON that gets ")" before it
        Dim stacks As New List(Of Stack(Of Integer)) From {New Stack(Of Integer)}
        Dim joinCount As New List(Of Integer) From {0}          ' JOINs seen so far at each open depth
        Dim counts As New Dictionary(Of Integer, Integer)       ' JOIN index + 1 -> JOINs seen before it at its depth
        Dim depth(t.Count) As Integer
        For i = 0 To t.Count - 1
            If t(i).IsOp("(") Then stacks.Add(New Stack(Of Integer)) : joinCount.Add(0)
            If t(i).IsOp(")") AndAlso stacks.Count > 1 Then stacks.RemoveAt(stacks.Count - 1) : joinCount.RemoveAt(joinCount.Count - 1)
            depth(i) = stacks.Count
            Dim joins = stacks(stacks.Count - 1)
            If t(i).IsWord("JOIN") Then
                joinCount(joinCount.Count - 1) += 1
                If Not (i > 0 AndAlso t(i - 1).IsWord("CROSS")) Then joins.Push(i + 1) : counts(i + 1) = joinCount(joinCount.Count - 1)
            End If
            If t(i).IsWord("ON") AndAlso joins.Count > 0 Then
                Dim start = joins.Pop()
                If joinCount(joinCount.Count - 1) > counts(start) Then
                    opens(start) = If(opens.ContainsKey(start), opens(start), 0) + 1
                    closes.Add(i)
                End If
            End If
        Next
        If closes.Count = 0 Then Return t
        ' the joined tables inside brackets: dotted names without an alias get one
        Dim aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim aliased As New HashSet(Of Integer)
        For Each s In counts.Keys
            If s + 1 >= t.Count OrElse t(s).Kind <> TokenKind.Quoted OrElse Not t(s).Text.Contains(".") Then Continue For
            If t(s + 1).IsWord("AS") OrElse (t(s + 1).IsName AndAlso Not Keywords.Contains(t(s + 1).Text)) Then Continue For
            If Not opens.Keys.Any(Function(o) o <= s AndAlso depth(o) = depth(s)) Then Continue For
            aliased.Add(s)
            aliases(t(s).Text) = t(s).Text.Replace(".", "_")
        Next
        Dim r As New List(Of Token)
        For i = 0 To t.Count - 1
            If closes.Contains(i) Then r.Add(New Token(TokenKind.Op, ")"))
            If opens.ContainsKey(i) Then r.AddRange(Enumerable.Repeat(New Token(TokenKind.Op, "("), opens(i)))
            If aliased.Contains(i) Then
                r.AddRange({t(i), New Token(TokenKind.Word, "AS"), New Token(TokenKind.Quoted, aliases(t(i).Text))})
            ElseIf t(i).Kind = TokenKind.Quoted AndAlso i + 1 < t.Count AndAlso t(i + 1).IsOp(".") AndAlso aliases.ContainsKey(t(i).Text) Then
                r.Add(New Token(TokenKind.Quoted, aliases(t(i).Text), t(i).Pos))
            Else
                r.Add(t(i))
            End If
        Next
        Return r
    End Function

    ''' <summary>Index of the token that closes the bracket opened at i.</summary>
    Public Shared Function Closing(ByVal t As List(Of Token), ByVal i As Integer) As Integer
        Dim depth = 0
        For j = i To t.Count - 1
            If t(j).IsOp("(") Then depth += 1
            If t(j).IsOp(")") Then
                depth -= 1
                If depth = 0 Then Return j
            End If
        Next
        Throw New SqlError(102, "Incorrect syntax: missing ')'.")
    End Function

    Public Shared Function Quote(ByVal name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    Public Shared Function Literal(ByVal s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    ''' <summary>The object name without brackets, database and schema parts.</summary>
    Public Shared Function ObjectName(ByVal name As String) As String
        Dim parts = Tokenize(name).Where(Function(x) x.IsName).Select(Function(x) x.Text).ToList()
        If parts.Count = 0 Then Return name.Trim()
        If parts.Count >= 2 AndAlso (parts(parts.Count - 2).Equals("sys", StringComparison.OrdinalIgnoreCase) OrElse
                                     parts(parts.Count - 2).Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)) Then
            Return parts(parts.Count - 2) & "." & parts(parts.Count - 1)
        End If
        Return parts(parts.Count - 1)
    End Function

    ' ---------------------------------------------------------------- normalisation

    ''' <summary>Token-level rewrites that need no structure: names, hints, literals, system variables.</summary>
    Private Function Normalize(ByVal t As List(Of Token), ByVal a As Integer, ByVal b As Integer) As List(Of Token)
        Dim r As New List(Of Token)
        Dim i = a
        While i < b
            Dim k = t(i)
            Dim nx As Token = If(i + 1 < b, t(i + 1), Nothing)
            ' schema prefixes: [db].[dbo].x, dbo.x, sys.x, INFORMATION_SCHEMA.x
            If k.IsName AndAlso nx IsNot Nothing AndAlso nx.IsOp(".") AndAlso i + 2 < b Then
                If i + 4 < b AndAlso t(i + 2).IsName AndAlso t(i + 3).IsOp(".") AndAlso t(i + 2).Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso t(i + 4).IsName Then
                    i += 4 : Continue While  ' db.dbo.x -> x
                End If
                If i + 3 < b AndAlso t(i + 2).IsOp(".") AndAlso t(i + 3).IsName AndAlso Not (r.Count > 0 AndAlso r(r.Count - 1).IsOp(".")) Then
                    i += 3 : Continue While  ' db..x -> x
                End If
                If k.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso t(i + 2).IsName AndAlso Not (r.Count > 0 AndAlso r(r.Count - 1).IsOp(".")) AndAlso
                   Not (i + 3 < b AndAlso t(i + 3).IsOp("(") AndAlso Not (r.Count > 0 AndAlso (r(r.Count - 1).IsWord("INTO") OrElse r(r.Count - 1).IsWord("REFERENCES")))) Then
                    ' dbo.f( stays: a user function (not INSERT INTO dbo.t (columns))
                    i += 2 : Continue While
                End If
                If (k.Text.Equals("sys", StringComparison.OrdinalIgnoreCase) OrElse k.Text.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)) AndAlso t(i + 2).IsName Then
                    r.Add(New Token(TokenKind.Quoted, k.Text.ToLowerInvariant().Replace("information_schema", "INFORMATION_SCHEMA") & "." & t(i + 2).Text.ToLowerInvariant(), k.Pos))
                    i += 3 : Continue While
                End If
            End If
            ' table hints WITH (NOLOCK, ...) and bare (NOLOCK)
            If (k.IsWord("WITH") AndAlso nx IsNot Nothing AndAlso nx.IsOp("(") AndAlso i + 2 < b AndAlso IsHint(t(i + 2))) Then
                ' Table hints are skipped together with everything in their brackets, so locking
                ' and isolation hints such as NOLOCK or UPDLOCK, which SQL Server honours, change
                ' nothing in this stub.
                i = Closing(t, i + 1) + 1 : Continue While
            End If
            If k.IsOp("(") AndAlso nx IsNot Nothing AndAlso IsHint(nx) AndAlso i + 2 < b AndAlso t(i + 2).IsOp(")") Then
                i += 3 : Continue While
            End If
            If k.IsWord("COLLATE") AndAlso nx IsNot Nothing Then
                ' COLLATE and the collation name after it are dropped, so the named collation
                ' never takes effect here, whereas SQL Server compares and sorts by it.
                i += 2 : Continue While
            End If
            ' a select list's "name = expression" becomes "expression AS name"
            If k.IsName AndAlso nx IsNot Nothing AndAlso nx.IsOp("=") AndAlso InSelectList(r) Then
                Dim e = SelectItemEnd(t, i + 2, b)
                r.AddRange(Normalize(t, i + 2, e))
                r.Add(New Token(TokenKind.Word, "AS", k.Pos))
                r.Add(k)
                i = e : Continue While
            End If
            Select Case k.Kind
                Case TokenKind.SysVar
                    Dim v As String = Nothing
                    ' Only the nine @@ variables in SysVariables are known; SQL Server also has
                    ' others, such as @@LANGUAGE or @@MAX_CONNECTIONS, which this stub rejects
                    ' with error 137 as though they were undeclared.
                    If Not SysVariables.TryGetValue(k.Text, v) Then Throw New SqlError(137, "Must declare the scalar variable """ & k.Text & """.")
                    r.Add(New Token(TokenKind.Var, v, k.Pos))
                Case TokenKind.Str
                    If r.Count > 0 AndAlso r(r.Count - 1).IsWord("AS") Then
                        r.Add(New Token(TokenKind.Quoted, k.Text, k.Pos))    ' AS 'alias'
                    Else
                        r.Add(DateLiteral(k))
                    End If
                Case TokenKind.Op
                    If k.Text = "!<" Then
                        r.Add(New Token(TokenKind.Op, ">=", k.Pos))
                    ElseIf k.Text = "!>" Then
                        r.Add(New Token(TokenKind.Op, "<=", k.Pos))
                    Else
                        r.Add(k)
                    End If
                Case Else
                    ' SCOPE_IDENTITY() gets the same value as @@IDENTITY here; in SQL Server the
                    ' two differ when a trigger inserts into a table with an identity column,
                    ' because SCOPE_IDENTITY keeps to the current scope.
                    If k.IsWord("SCOPE_IDENTITY") AndAlso nx IsNot Nothing AndAlso nx.IsOp("(") Then
                        r.Add(New Token(TokenKind.Var, "@__identity", k.Pos))
                        i = Closing(t, i + 1) + 1 : Continue While
                    End If
                    r.Add(k)
            End Select
            i += 1
        End While
        ' bit columns compared with 'True'/'False'
        For j = 1 To r.Count - 2
            If r(j).IsOp("=") OrElse r(j).IsOp("<>") OrElse r(j).IsOp("!=") Then
                For Each side In {j - 1, j + 1}
                    Dim other = If(side = j - 1, j + 1, j - 1)
                    If r(side).Kind = TokenKind.Str AndAlso r(other).IsName AndAlso Ctx IsNot Nothing AndAlso Ctx.IsBitColumn(r(other).Text) Then
                        Dim s = r(side).Text.Trim()
                        If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then r(side) = New Token(TokenKind.Number, "1")
                        If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then r(side) = New Token(TokenKind.Number, "0")
                    End If
                Next
            End If
        Next
        Return r
    End Function

    ''' <summary>True when the next token starts an item of a SELECT's column list.</summary>
    Private Shared Function InSelectList(ByVal r As List(Of Token)) As Boolean
        If r.Count = 0 Then Return False
        Dim last = r(r.Count - 1)
        If Not (last.IsOp(",") OrElse last.IsWord("SELECT") OrElse last.IsWord("DISTINCT")) Then Return False
        Dim depth = 0
        For j = r.Count - 1 To 0 Step -1
            If r(j).IsOp(")") Then depth += 1
            If r(j).IsOp("(") Then
                If depth = 0 Then Return False
                depth -= 1
            End If
            If depth = 0 AndAlso r(j).Kind = TokenKind.Word AndAlso {"SELECT", "SET", "FROM", "WHERE", "BY", "VALUES", "INTO", "ON", "HAVING"}.Contains(r(j).Text.ToUpperInvariant()) Then Return r(j).IsWord("SELECT")
        Next
        Return False
    End Function

    ''' <summary>Index after the expression that starts at i: the next comma or clause at its level.</summary>
    Private Shared Function SelectItemEnd(ByVal t As List(Of Token), ByVal i As Integer, ByVal b As Integer) As Integer
        Dim depth = 0
        While i < b
            If t(i).IsOp("(") Then depth += 1
            If t(i).IsOp(")") Then
                If depth = 0 Then Return i
                depth -= 1
            End If
            If depth = 0 AndAlso (t(i).IsOp(",") OrElse (t(i).Kind = TokenKind.Word AndAlso {"FROM", "INTO", "WHERE", "GROUP", "ORDER", "UNION", "HAVING"}.Contains(t(i).Text.ToUpperInvariant()))) Then Return i
            i += 1
        End While
        Return b
    End Function

    Private Shared Function IsHint(ByVal k As Token) As Boolean
        Return k.Kind = TokenKind.Word AndAlso {"NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "READPAST", "XLOCK", "PAGLOCK", "NOWAIT", "SERIALIZABLE", "READCOMMITTED", "REPEATABLEREAD"}.Contains(k.Upper)
    End Function

    ''' <summary>A string literal that holds a date (m/d/yyyy, yyyy-mm-dd [time]) becomes the stored date form.</summary>
    Private Shared Function DateLiteral(ByVal k As Token) As Token
        Dim s = k.Text.Trim()
        If s.Length >= 8 AndAlso s.Length <= 30 AndAlso System.Text.RegularExpressions.Regex.IsMatch(s, "^(\d{1,2}/\d{1,2}/\d{4}|\d{4}-\d\d-\d\d)([ T]\d{1,2}:\d\d(:\d\d(\.\d+)?)?( ?[AaPp][Mm])?)?$") Then
            Dim d As DateTime
            If SqlType.TryDate(s, d) Then Return New Token(TokenKind.Str, d.ToString(SqlType.DateFormat, CultureInfo.InvariantCulture), k.Pos)
        End If
        Return k
    End Function

    ' ---------------------------------------------------------------- structure

    ''' <summary>Translates a normalised range: groups, functions, TOP, and + between strings.</summary>
    Private Function Range(ByVal t As List(Of Token), ByVal a As Integer, ByVal b As Integer) As String
        Dim pieces As New List(Of Piece)
        Dim limit As String = Nothing
        Dim i = a
        While i < b
            Dim k = t(i)
            Dim nx As Token = If(i + 1 < b, t(i + 1), Nothing)

            ' SELECT [DISTINCT|ALL] TOP n [PERCENT] [WITH TIES]
            If k.IsWord("SELECT") Then
                pieces.Add(New Piece("SELECT", PieceKind.Other))
                i += 1
                If i < b AndAlso (t(i).IsWord("DISTINCT") OrElse t(i).IsWord("ALL")) Then
                    pieces.Add(New Piece(t(i).Upper, PieceKind.Other))
                    i += 1
                End If
                If i < b AndAlso t(i).IsWord("TOP") Then
                    Dim n As String
                    If t(i + 1).IsOp("(") Then
                        Dim c = Closing(t, i + 1)
                        n = Range(t, i + 2, c)
                        i = c + 1
                    Else
                        n = t(i + 1).Text
                        i += 2
                    End If
                    If i < b AndAlso t(i).IsWord("PERCENT") Then
                        i += 1
                        ' Any percentage other than 100 is rejected, while SQL Server accepts any
                        ' TOP n PERCENT.
                        If n.Trim() <> "100" Then Throw New SqlError(40000, "TOP n PERCENT is not supported by the stand-in except TOP (100) PERCENT.")
                    Else
                        limit = n
                    End If
                    ' SQL Server supports TOP ... WITH TIES together with ORDER BY, but this stub
                    ' always raises an error for it.
                    If i + 1 < b AndAlso t(i).IsWord("WITH") AndAlso t(i + 1).IsWord("TIES") Then Throw New SqlError(40000, "TOP ... WITH TIES is not supported by the stand-in.")
                End If
                Continue While
            End If
            If limit IsNot Nothing AndAlso (k.IsWord("UNION") OrElse k.IsWord("EXCEPT") OrElse k.IsWord("INTERSECT")) Then
                pieces.Add(New Piece("LIMIT " & limit, PieceKind.Other))
                limit = Nothing
            End If

            If k.IsOp("(") Then
                Dim c = Closing(t, i)
                pieces.Add(New Piece("(" & Range(t, i + 1, c) & ")", PieceKind.Operand))
                i = c + 1 : Continue While
            End If

            If k.IsWord("CASE") Then
                Dim e = CaseEnd(t, i, b)
                pieces.Add(New Piece("CASE " & Range(t, i + 1, e) & " END", PieceKind.Operand))
                i = e + 1 : Continue While
            End If

            ' schema.function(...) is a user function
            If k.IsName AndAlso nx IsNot Nothing AndAlso nx.IsOp(".") AndAlso i + 3 < b AndAlso t(i + 2).IsName AndAlso t(i + 3).IsOp("(") AndAlso
               Not k.Text.StartsWith("sys.", StringComparison.OrdinalIgnoreCase) Then
                Dim c = Closing(t, i + 3)
                Dim args = Range(t, i + 4, c)
                pieces.Add(New Piece("tsql_udf(" & Literal(t(i + 2).Text) & If(args.Trim() = "", "", ", " & args) & ")", PieceKind.Operand))
                i = c + 1 : Continue While
            End If

            If k.Kind = TokenKind.Word AndAlso nx IsNot Nothing AndAlso nx.IsOp("(") AndAlso Not Keywords.Contains(k.Text) Then
                Dim c = Closing(t, i + 1)
                pieces.Add(FunctionCall(t, i, c))
                i = c + 1 : Continue While
            End If

            Select Case k.Kind
                Case TokenKind.Str
                    pieces.Add(New Piece(Literal(k.Text), PieceKind.Operand, isString:=True))
                Case TokenKind.Number
                    Dim txt = k.Text
                    If txt.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then txt = "X'" & txt.Substring(2) & If(txt.Length Mod 2 = 1, "0", "") & "'"
                    pieces.Add(New Piece(txt, PieceKind.Operand, isNumber:=True))
                Case TokenKind.Var
                    UsedVariables.Add(k.Text)
                    Dim vt = If(Ctx Is Nothing, Nothing, Ctx.VariableType(k.Text))
                    pieces.Add(New Piece(k.Text, PieceKind.Operand, vt IsNot Nothing AndAlso vt.IsText, vt IsNot Nothing AndAlso Not vt.IsText AndAlso vt.Kind <> SqlKind.DateTime AndAlso vt.Kind <> SqlKind.Guid))
                Case TokenKind.Quoted
                    pieces.Add(New Piece(Quote(k.Text), PieceKind.Operand))
                Case TokenKind.Word
                    If k.Text.StartsWith("#") Then
                        pieces.Add(New Piece(Quote(k.Text), PieceKind.Operand))
                    ElseIf k.IsWord("NULL") Then
                        pieces.Add(New Piece("NULL", PieceKind.Operand))
                    ElseIf k.IsWord("CURRENT_TIMESTAMP") Then
                        pieces.Add(New Piece(NowExpr, PieceKind.Operand))
                    ElseIf k.IsWord("SYSTEM_USER") OrElse k.IsWord("CURRENT_USER") OrElse k.IsWord("SESSION_USER") Then
                        UsedVariables.Add("@__user")
                        pieces.Add(New Piece("@__user", PieceKind.Operand, isString:=True))
                    ElseIf Keywords.Contains(k.Text) Then
                        pieces.Add(New Piece(k.Upper, PieceKind.Other))
                    Else
                        pieces.Add(New Piece(k.Text, PieceKind.Operand))
                    End If
                Case TokenKind.Op
                    Select Case k.Text
                        Case "+" : pieces.Add(New Piece("+", PieceKind.Plus))
                        Case "-" : pieces.Add(New Piece("-", PieceKind.Minus))
                        Case "*", "/", "%"
                            pieces.Add(New Piece(k.Text, PieceKind.Mul))
                        Case "."
                            pieces.Add(New Piece(".", PieceKind.Other))
                        Case Else
                            pieces.Add(New Piece(k.Text, PieceKind.Other))
                    End Select
            End Select
            i += 1
        End While
        If limit IsNot Nothing Then pieces.Add(New Piece("LIMIT " & limit, PieceKind.Other))
        Return Join(MergeOperands(pieces))
    End Function

    ''' <summary>Index of the END that closes the CASE at i.</summary>
    Private Shared Function CaseEnd(ByVal t As List(Of Token), ByVal i As Integer, ByVal b As Integer) As Integer
        Dim depth = 0
        For j = i To b - 1
            If t(j).IsWord("CASE") Then depth += 1
            If t(j).IsWord("END") Then
                depth -= 1
                If depth = 0 Then Return j
            End If
        Next
        Throw New SqlError(102, "Incorrect syntax: CASE without END.")
    End Function

    ''' <summary>Joins dotted names and products into operands, then turns + into || or tsql_add where needed.</summary>
    Private Function MergeOperands(ByVal p As List(Of Piece)) As List(Of Piece)
        ' a . b . c -> one operand;  unary minus joins its operand;  a * b -> one operand
        Dim m As New List(Of Piece)
        For Each x In p
            If m.Count >= 2 AndAlso m(m.Count - 1).Kind = PieceKind.Other AndAlso m(m.Count - 1).Text = "." AndAlso m(m.Count - 2).Kind = PieceKind.Operand AndAlso x.Kind = PieceKind.Operand Then
                Dim prev = m(m.Count - 2)
                m.RemoveRange(m.Count - 2, 2)
                m.Add(New Piece(prev.Text & "." & x.Text, PieceKind.Operand))
            ElseIf x.Kind = PieceKind.Operand AndAlso m.Count >= 1 AndAlso m(m.Count - 1).Kind = PieceKind.Minus AndAlso (m.Count = 1 OrElse m(m.Count - 2).Kind <> PieceKind.Operand) Then
                m.RemoveAt(m.Count - 1)
                m.Add(New Piece("-" & x.Text, PieceKind.Operand, isNumber:=x.IsNumber))
            ElseIf x.Kind = PieceKind.Operand AndAlso m.Count >= 2 AndAlso m(m.Count - 1).Kind = PieceKind.Mul AndAlso m(m.Count - 2).Kind = PieceKind.Operand Then
                Dim prev = m(m.Count - 2), op = m(m.Count - 1)
                m.RemoveRange(m.Count - 2, 2)
                m.Add(New Piece(prev.Text & " " & op.Text & " " & x.Text, PieceKind.Operand, isNumber:=True))
            Else
                m.Add(x)
            End If
        Next
        ' chains: operand ((+|-) operand)*
        Dim r As New List(Of Piece)
        Dim i = 0
        While i < m.Count
            If m(i).Kind = PieceKind.Operand AndAlso i + 2 < m.Count AndAlso (m(i + 1).Kind = PieceKind.Plus OrElse m(i + 1).Kind = PieceKind.Minus) AndAlso m(i + 2).Kind = PieceKind.Operand Then
                Dim ops As New List(Of Piece) From {m(i)}
                Dim signs As New List(Of PieceKind)
                Dim j = i + 1
                While j + 1 < m.Count AndAlso (m(j).Kind = PieceKind.Plus OrElse m(j).Kind = PieceKind.Minus) AndAlso m(j + 1).Kind = PieceKind.Operand
                    signs.Add(m(j).Kind)
                    ops.Add(m(j + 1))
                    j += 2
                End While
                Dim anyString = ops.Any(Function(o) o.IsString)
                Dim allNumber = ops.All(Function(o) o.IsNumber)
                Dim acc = ops(0).Text
                For s = 0 To signs.Count - 1
                    If signs(s) = PieceKind.Minus Then
                        acc = acc & " - " & ops(s + 1).Text
                    ElseIf anyString Then
                        ' A single string operand turns every + in the chain into concatenation,
                        ' unlike SQL Server, which converts the string to a number when the other
                        ' side is numeric: '1' + 1 gives 2 there but '11' here.
                        acc = acc & " || " & ops(s + 1).Text
                    ElseIf allNumber Then
                        acc = acc & " + " & ops(s + 1).Text
                    Else
                        acc = "tsql_add(" & acc & ", " & ops(s + 1).Text & ")"
                    End If
                Next
                r.Add(New Piece(acc, PieceKind.Operand, anyString, allNumber))
                i = j
            Else
                r.Add(m(i))
                i += 1
            End If
        End While
        Return r
    End Function

    Private Shared Function Join(ByVal p As List(Of Piece)) As String
        Dim sb As New StringBuilder
        For Each x In p
            If sb.Length > 0 AndAlso Not (x.Text = "," OrElse x.Text = ")" OrElse x.Text = ".") AndAlso sb(sb.Length - 1) <> "."c AndAlso sb(sb.Length - 1) <> "("c Then sb.Append(" "c)
            sb.Append(x.Text)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Splits the arguments between ( at i and ) at c on top-level commas.</summary>
    Private Shared Function Args(ByVal t As List(Of Token), ByVal i As Integer, ByVal c As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim r As New List(Of Tuple(Of Integer, Integer))
        If c = i + 1 Then Return r
        Dim depth = 0, start = i + 1
        For j = i + 1 To c - 1
            If t(j).IsOp("(") Then depth += 1
            If t(j).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso t(j).IsOp(",") Then
                r.Add(Tuple.Create(start, j))
                start = j + 1
            End If
        Next
        r.Add(Tuple.Create(start, c))
        Return r
    End Function

    ''' <summary>Reads a type name with its optional (n[,m]) at t(i); returns the index after it.</summary>
    Public Shared Function ReadType(ByVal t As List(Of Token), ByVal i As Integer, ByRef type As SqlType, Optional ByRef typeText As String = Nothing) As Integer
        Dim name = t(i).Text
        If t(i).IsName AndAlso i + 2 < t.Count AndAlso t(i + 1).IsOp(".") AndAlso t(i + 2).IsName Then
            i += 2 : name = t(i).Text    ' sys.int, dbo.x
        End If
        Dim args As New List(Of String)
        Dim j = i + 1
        If name.Equals("national", StringComparison.OrdinalIgnoreCase) OrElse name.Equals("double", StringComparison.OrdinalIgnoreCase) Then
            j += 1 : If j < t.Count AndAlso t(j - 1).IsWord("VARYING") Then j += 1
        ElseIf j < t.Count AndAlso t(j).IsWord("VARYING") Then
            j += 1
        End If
        If j < t.Count AndAlso t(j).IsOp("(") Then
            Dim c = Closing(t, j)
            For k = j + 1 To c - 1
                If Not t(k).IsOp(",") Then args.Add(t(k).Text)
            Next
            j = c + 1
        End If
        type = SqlType.Parse(name, args)
        If type Is Nothing Then Throw New SqlError(2715, "Column, parameter, or variable: Cannot find data type " & name & ".")
        typeText = name.ToLowerInvariant() & If(args.Count > 0, "(" & String.Join(",", args) & ")", "")
        Return j
    End Function

    ''' <summary>A function call name( ... ) with name at i and ) at c.</summary>
    Private Function FunctionCall(ByVal t As List(Of Token), ByVal i As Integer, ByVal c As Integer) As Piece
        Dim name = t(i).Text
        Dim up = name.ToUpperInvariant()
        Dim a = Args(t, i + 1, c)
        Dim argText = Function(n As Integer) Range(t, a(n).Item1, a(n).Item2)
        Select Case up
            Case "GETDATE", "SYSDATETIME"
                ' SYSDATETIME gets the same millisecond text as GETDATE, while SQL Server returns
                ' a datetime2 with finer fractional seconds.
                Return New Piece(NowExpr, PieceKind.Operand)
            Case "GETUTCDATE", "SYSUTCDATETIME"
                Return New Piece(UtcNowExpr, PieceKind.Operand)
            Case "NEWID"
                Return New Piece(NewIdExpr, PieceKind.Operand)
            Case "LEN"
                Return New Piece("length(rtrim(" & argText(0) & "))", PieceKind.Operand, isNumber:=True)
            Case "CAST", "TRY_CAST"
                ' CAST(expr AS type)
                Dim asAt = -1, depth = 0
                For j = i + 2 To c - 1
                    If t(j).IsOp("(") Then depth += 1
                    If t(j).IsOp(")") Then depth -= 1
                    If depth = 0 AndAlso t(j).IsWord("AS") Then asAt = j
                Next
                If asAt < 0 Then Throw New SqlError(102, "Incorrect syntax near 'CAST'.")
                Dim type As SqlType = Nothing, typeText As String = Nothing
                ReadType(t, asAt + 1, type, typeText)
                Return New Piece("tsql_convert(" & Literal(typeText) & ", " & Range(t, i + 2, asAt) & ")", PieceKind.Operand, type.IsText, type.IsWhole OrElse type.Kind = SqlKind.Float)
            Case "CONVERT", "TRY_CONVERT"
                Dim type As SqlType = Nothing, typeText As String = Nothing
                ReadType(t, a(0).Item1, type, typeText)
                Dim style = If(a.Count > 2, ", " & argText(2), "")
                Return New Piece("tsql_convert(" & Literal(typeText) & ", " & argText(1) & style & ")", PieceKind.Operand, type.IsText, type.IsWhole OrElse type.Kind = SqlKind.Float)
            Case "YEAR", "MONTH", "DAY"
                Return New Piece("tsql_datepart(" & Literal(up.ToLowerInvariant()) & ", " & argText(0) & ")", PieceKind.Operand, isNumber:=True)
            Case "OBJECT_ID"
                ' Only the first argument is used; SQL Server's optional second argument, the
                ' object type, is ignored, so a name of the wrong type still yields an id here
                ' where SQL Server returns NULL.
                Return New Piece("(SELECT object_id FROM ""sys.objects"" WHERE name = tsql_objname(" & argText(0) & "))", PieceKind.Operand, isNumber:=True)
            Case "IDENT_CURRENT"
                Return New Piece("(SELECT seq FROM sqlite_sequence WHERE name = tsql_objname(" & argText(0) & "))", PieceKind.Operand, isNumber:=True)
            Case "DB_NAME"
                UsedVariables.Add("@__dbname")
                If a.Count > 0 Then Return New Piece("tsql_db_name(" & argText(0) & ")", PieceKind.Operand, isString:=True)
                Return New Piece("@__dbname", PieceKind.Operand, isString:=True)
            Case "IS_MEMBER"
                ' every login is sysadmin here, which SQL Server maps to dbo: a member of db_owner and of no other role
                Return New Piece("(CASE WHEN lower(" & argText(0) & ") = 'db_owner' THEN 1 ELSE 0 END)", PieceKind.Operand, isNumber:=True)
            Case "USER_NAME", "SUSER_SNAME", "SUSER_NAME", "CURRENT_USER"
                ' Arguments are ignored, so USER_NAME(id) and SUSER_SNAME(sid) always give the
                ' current user, whereas SQL Server returns the name of the principal they
                ' identify.
                UsedVariables.Add("@__user")
                Return New Piece("@__user", PieceKind.Operand, isString:=True)
            Case "ERROR_MESSAGE", "ERROR_NUMBER", "ERROR_SEVERITY", "ERROR_STATE", "ERROR_LINE", "ERROR_PROCEDURE"
                Dim v = "@__" & up.ToLowerInvariant()
                UsedVariables.Add(v)
                Return New Piece(v, PieceKind.Operand, up = "ERROR_MESSAGE" OrElse up = "ERROR_PROCEDURE", up <> "ERROR_MESSAGE" AndAlso up <> "ERROR_PROCEDURE")
        End Select
        Dim sb As New StringBuilder
        Dim outName As String = Nothing
        If Not Renamed.TryGetValue(name, outName) Then outName = name
        sb.Append(outName).Append("(")
        For n = 0 To a.Count - 1
            If n > 0 Then sb.Append(", ")
            If n = 0 AndAlso DatePartFunctions.Contains(up) Then
                sb.Append(Literal(t(a(0).Item1).Text.ToLowerInvariant()))
            Else
                sb.Append(argText(n))
            End If
        Next
        sb.Append(")")
        Return New Piece(sb.ToString(), PieceKind.Operand, StringFunctions.Contains(up), NumberFunctions.Contains(up))
    End Function
End Class
