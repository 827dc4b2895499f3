' Part of the SQL Server stand-in (see Program.vb): splits T-SQL text into tokens.

Public Enum TokenKind
    Word        ' a bare name or keyword
    Quoted      ' [name] or "name"
    Str         ' 'text' or N'text'
    Number
    Var         ' @name
    SysVar      ' @@name
    Op          ' punctuation and operators
End Enum

Public Class Token
    Public Kind As TokenKind
    Public Text As String       ' the value: a name without brackets, a string without quotes
    Public Pos As Integer       ' offset in the source
    Public Length As Integer    ' length in the source
    Public Unicode As Boolean   ' N'...'

    Public Sub New(ByVal kind As TokenKind, ByVal text As String, Optional ByVal pos As Integer = 0, Optional ByVal length As Integer = 0)
        Me.Kind = kind
        Me.Text = text
        Me.Pos = pos
        Me.Length = length
    End Sub

    ''' <summary>True for a bare word equal to kw (any case).</summary>
    Public Function IsWord(ByVal kw As String) As Boolean
        Return Kind = TokenKind.Word AndAlso String.Equals(Text, kw, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsOp(ByVal op As String) As Boolean
        Return Kind = TokenKind.Op AndAlso Text = op
    End Function

    ''' <summary>A bare or quoted name.</summary>
    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = TokenKind.Word OrElse Kind = TokenKind.Quoted
        End Get
    End Property

    Public ReadOnly Property Upper As String
        Get
            Return Text.ToUpperInvariant()
        End Get
    End Property

    Public Overrides Function ToString() As String
        Select Case Kind
            Case TokenKind.Quoted : Return "[" & Text & "]"
            Case TokenKind.Str : Return If(Unicode, "N", "") & "'" & Text.Replace("'", "''") & "'"
            Case Else : Return Text
        End Select
    End Function
End Class

Public Module Tokenizer

    Private ReadOnly TwoCharOps As String() = {"<>", "!=", ">=", "<=", "!<", "!>", "||", "+=", "-=", "*=", "/="}

    ''' <summary>
    ''' Reads a string literal or bracketed name from i (just past its opening character) to its
    ''' closing character, a doubled closing character standing for itself; i ends past the close.
    ''' </summary>
    Private Function ReadDelimited(ByVal sql As String, ByRef i As Integer, ByVal close As Char, ByVal unclosed As String) As String
        Dim sb As New StringBuilder
        While True
            If i >= sql.Length Then Throw New SqlError(105, unclosed & sb.ToString() & "'.")
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                    sb.Append(close) : i += 2
                Else
                    i += 1 : Return sb.ToString()
                End If
            Else
                sb.Append(sql(i)) : i += 1
            End If
        End While
        Return Nothing
    End Function

    Public Function Tokenize(ByVal sql As String) As List(Of Token)
        Dim list As New List(Of Token)
        Dim i = 0
        Dim n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> ControlChars.Lf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                ' In this stub an unclosed block comment silently runs to the end of the text,
                ' whereas SQL Server reports a missing end-comment mark.
                Dim depth = 0
                Do
                    If i + 1 < n AndAlso sql(i) = "/"c AndAlso sql(i + 1) = "*"c Then
                        depth += 1 : i += 2
                    ElseIf i + 1 < n AndAlso sql(i) = "*"c AndAlso sql(i + 1) = "/"c Then
                        depth -= 1 : i += 2
                    Else
                        i += 1
                    End If
                Loop While depth > 0 AndAlso i < n
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                Dim start = i
                Dim uni = c <> "'"c
                If uni Then i += 1
                i += 1
                Dim text = ReadDelimited(sql, i, "'"c, "Unclosed quotation mark after the character string '")
                list.Add(New Token(TokenKind.Str, text, start, i - start) With {.Unicode = uni})
            ElseIf c = "["c Then
                Dim start = i
                i += 1
                Dim text = ReadDelimited(sql, i, "]"c, "Unclosed bracket after '")
                list.Add(New Token(TokenKind.Quoted, text, start, i - start))
            ElseIf c = """"c Then
                Dim start = i
                ' The first following double quote always closes the name here, so a doubled quote
                ' inside it is not read as one quote, and double-quoted text is never a string
                ' literal, unlike SQL Server, which allows both.
                Dim e = sql.IndexOf(""""c, i + 1)
                If e < 0 Then Throw New SqlError(105, "Unclosed quotation mark.")
                list.Add(New Token(TokenKind.Quoted, sql.Substring(i + 1, e - i - 1), start, e + 1 - start))
                i = e + 1
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim start = i
                If c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                    i += 2
                    While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                Else
                    While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                    If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) Then
                        i += 2
                        While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                    End If
                End If
                list.Add(New Token(TokenKind.Number, sql.Substring(start, i - start), start, i - start))
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim start = i
                Dim kind = TokenKind.Word
                If c = "@"c Then
                    kind = TokenKind.Var
                    If i + 1 < n AndAlso sql(i + 1) = "@"c Then kind = TokenKind.SysVar : i += 1
                End If
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "@"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c)
                    i += 1
                End While
                list.Add(New Token(kind, sql.Substring(start, i - start), start, i - start))
            Else
                Dim start = i
                Dim op As String = c
                If i + 1 < n AndAlso TwoCharOps.Contains(sql.Substring(i, 2)) Then op = sql.Substring(i, 2)
                i += op.Length
                list.Add(New Token(TokenKind.Op, op, start, op.Length))
            End If
        End While
        Return list
    End Function

    ''' <summary>The source text from token a to token b (inclusive).</summary>
    Public Function SourceText(ByVal sql As String, ByVal a As Token, ByVal b As Token) As String
        Return sql.Substring(a.Pos, b.Pos + b.Length - a.Pos)
    End Function
End Module
