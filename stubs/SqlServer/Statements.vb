' Part of the SQL Server stand-in (see Program.vb): splits a T-SQL batch or a procedure body into
' statements and control flow (BEGIN...END, IF...ELSE, WHILE, TRY...CATCH) for the interpreter.

Public MustInherit Class Stmt
    Public Tokens As List(Of Token)     ' the statement's own tokens
End Class

Public Class SqlStmt : Inherits Stmt : End Class            ' SELECT, INSERT, DDL, DECLARE, SET, EXEC, ...
Public Class BlockStmt : Inherits Stmt
    Public Body As New List(Of Stmt)
End Class
Public Class IfStmt : Inherits Stmt                         ' Tokens = the condition
    Public [Then] As Stmt
    Public [Else] As Stmt
End Class
Public Class WhileStmt : Inherits Stmt                      ' Tokens = the condition
    Public Body As Stmt
End Class
Public Class TryStmt : Inherits Stmt
    Public [Try] As BlockStmt
    Public [Catch] As BlockStmt
End Class
Public Class ModuleStmt : Inherits Stmt                     ' CREATE/ALTER PROCEDURE/FUNCTION/TRIGGER: the rest of the batch
    Public Source As String
End Class

Public Class StatementParser
    Private ReadOnly T As List(Of Token)
    Private ReadOnly Source As String
    Private I As Integer

    Private Shared ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "WHILE", "BEGIN", "END", "RETURN", "EXEC",
        "EXECUTE", "CREATE", "ALTER", "DROP", "USE", "PRINT", "RAISERROR", "THROW", "TRUNCATE", "COMMIT", "ROLLBACK",
        "SAVE", "BREAK", "CONTINUE", "GOTO", "GRANT", "DENY", "REVOKE", "MERGE"}

    Public Sub New(ByVal source As String)
        Me.Source = source
        T = Tokenize(source)
    End Sub

    Public Sub New(ByVal source As String, ByVal tokens As List(Of Token), ByVal start As Integer)
        Me.Source = source
        T = tokens
        I = start
    End Sub

    ''' <summary>All statements up to the end.</summary>
    Public Function ParseAll() As BlockStmt
        Dim b As New BlockStmt
        While True
            SkipSemicolons()
            If I >= T.Count Then Exit While
            b.Body.Add(ParseStatement())
        End While
        Return b
    End Function

    Private Sub SkipSemicolons()
        While I < T.Count AndAlso T(I).IsOp(";") : I += 1 : End While
    End Sub

    Private Function Peek(ByVal kw As String, Optional ByVal offset As Integer = 0) As Boolean
        Return I + offset < T.Count AndAlso T(I + offset).IsWord(kw)
    End Function

    Private Function ParseStatement() As Stmt
        SkipSemicolons()
        If I >= T.Count Then Throw New SqlError(102, "Incorrect syntax near the end of the batch.")
        Dim k = T(I)
        If k.Kind <> TokenKind.Word Then Throw New SqlError(102, "Incorrect syntax near '" & k.ToString() & "'.")
        Select Case k.Upper
            Case "BEGIN"
                If Peek("TRAN", 1) OrElse Peek("TRANSACTION", 1) OrElse Peek("DISTRIBUTED", 1) Then Return Simple()
                If Peek("TRY", 1) Then
                    Dim s As New TryStmt
                    I += 2
                    s.Try = Block("TRY")
                    If Not (Peek("BEGIN") AndAlso Peek("CATCH", 1)) Then Throw New SqlError(102, "Incorrect syntax: END TRY must be followed by BEGIN CATCH.")
                    I += 2
                    s.Catch = Block("CATCH")
                    Return s
                End If
                I += 1
                Return Block(Nothing)
            Case "IF"
                Dim s As New IfStmt
                Dim e = ConditionEnd(I + 1)
                s.Tokens = T.GetRange(I + 1, e - I - 1)
                I = e
                s.Then = ParseStatement()
                SkipSemicolons()
                If Peek("ELSE") Then
                    I += 1
                    s.Else = ParseStatement()
                End If
                Return s
            Case "WHILE"
                Dim s As New WhileStmt
                Dim e = ConditionEnd(I + 1)
                s.Tokens = T.GetRange(I + 1, e - I - 1)
                I = e
                s.Body = ParseStatement()
                Return s
            Case "CREATE", "ALTER"
                Dim j = I + 1
                If Peek("OR", 1) AndAlso Peek("ALTER", 2) Then j = I + 3
                If j < T.Count AndAlso (T(j).IsWord("PROC") OrElse T(j).IsWord("PROCEDURE") OrElse T(j).IsWord("FUNCTION") OrElse T(j).IsWord("TRIGGER")) Then
                    Dim s As New ModuleStmt
                    ' The module takes every token to the end of the batch wherever it stands,
                    ' while SQL Server rejects a CREATE PROCEDURE, FUNCTION or TRIGGER that is not
                    ' the first statement of its batch.
                    s.Tokens = T.GetRange(I, T.Count - I)
                    s.Source = Source.Substring(k.Pos)
                    I = T.Count
                    Return s
                End If
                Return Simple()
            Case "ELSE", "END"
                Throw New SqlError(156, "Incorrect syntax near the keyword '" & k.Upper & "'.")
            Case Else
                ' A statement must open with one of the listed keywords or WITH, so T-SQL that SQL
                ' Server accepts, such as OPEN, FETCH, CLOSE, DEALLOCATE, WAITFOR or a label line,
                ' raises error 102 here.
                If Not Starters.Contains(k.Text) AndAlso Not k.IsWord("WITH") Then
                    Throw New SqlError(102, "Incorrect syntax near '" & k.Text & "'.")
                End If
                Return Simple()
        End Select
    End Function

    ''' <summary>Statements up to END (END TRY / END CATCH when kind is given).</summary>
    Private Function Block(ByVal kind As String) As BlockStmt
        Dim b As New BlockStmt
        While True
            SkipSemicolons()
            If I >= T.Count Then Throw New SqlError(102, "Incorrect syntax: BEGIN without END.")
            If Peek("END") Then
                I += 1
                If kind IsNot Nothing Then
                    If Not Peek(kind) Then Throw New SqlError(102, "Incorrect syntax: expected END " & kind & ".")
                    I += 1
                End If
                Return b
            End If
            b.Body.Add(ParseStatement())
        End While
        Return b
    End Function

    ''' <summary>The first statement keyword at depth 0 after an IF/WHILE condition.</summary>
    Private Function ConditionEnd(ByVal j As Integer) As Integer
        Dim depth = 0, caseDepth = 0
        While j < T.Count
            Dim k = T(j)
            If k.IsOp("(") Then depth += 1
            If k.IsOp(")") Then depth -= 1
            If depth = 0 Then
                If k.IsWord("CASE") Then caseDepth += 1
                If k.IsWord("END") AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf caseDepth = 0 AndAlso k.Kind = TokenKind.Word AndAlso Starters.Contains(k.Text) Then
                    Return j
                End If
            End If
            j += 1
        End While
        Throw New SqlError(102, "Incorrect syntax near the end of the condition.")
    End Function

    ''' <summary>One plain statement: its tokens up to the next statement at depth 0.</summary>
    Private Function Simple() As Stmt
        Dim start = I
        Dim kind = T(I).Upper
        If kind = "WITH" Then kind = "SELECT"
        Dim seenSelect = (kind = "SELECT"), seenValues = False, seenSet = False, seenExec = False
        Dim creating = (kind = "CREATE" OrElse kind = "ALTER")
        Dim depth = 0, caseDepth = 0
        Dim j = I + 1
        If kind = "BEGIN" OrElse kind = "COMMIT" OrElse kind = "ROLLBACK" OrElse kind = "SAVE" Then
            ' BEGIN TRAN [name], COMMIT [TRAN [name]], ROLLBACK [TRAN [name]]
            While j < T.Count AndAlso Not T(j).IsOp(";") AndAlso Not (T(j).Kind = TokenKind.Word AndAlso Starters.Contains(T(j).Text)) AndAlso j - I < 3
                j += 1
            End While
            I = j
            Return New SqlStmt With {.Tokens = T.GetRange(start, j - start)}
        End If
        If kind = "SET" AndAlso j < T.Count AndAlso T(j).Kind = TokenKind.Word Then seenSet = True   ' SET option: ON/OFF ends it below
        While j < T.Count
            Dim k = T(j)
            If k.IsOp("(") Then depth += 1
            If k.IsOp(")") Then depth -= 1
            If depth = 0 AndAlso caseDepth = 0 AndAlso k.IsOp(";") Then Exit While
            If depth = 0 Then
                If k.IsWord("CASE") Then caseDepth += 1
                If k.IsWord("END") AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf caseDepth = 0 AndAlso k.Kind = TokenKind.Word AndAlso Starters.Contains(k.Text) Then
                    Dim prev = T(j - 1)
                    Dim goesOn = False
                    If k.IsWord("SELECT") Then
                        goesOn = prev.IsWord("UNION") OrElse prev.IsWord("ALL") OrElse prev.IsWord("EXCEPT") OrElse prev.IsWord("INTERSECT") OrElse
                                 (kind = "INSERT" AndAlso Not seenSelect AndAlso Not seenValues) OrElse (creating AndAlso Not seenSelect) OrElse
                                 (kind = "DECLARE" AndAlso prev.IsWord("CURSOR"))
                        seenSelect = True
                    ElseIf k.IsWord("SET") Then
                        goesOn = (kind = "UPDATE" AndAlso Not seenSet) OrElse (kind = "DELETE" AndAlso False)
                        seenSet = True
                    ElseIf k.IsWord("EXEC") OrElse k.IsWord("EXECUTE") Then
                        goesOn = kind = "INSERT" AndAlso Not seenExec AndAlso Not seenSelect AndAlso Not seenValues
                        seenExec = True
                    ElseIf (k.IsWord("INSERT") OrElse k.IsWord("UPDATE") OrElse k.IsWord("DELETE")) AndAlso T(start).IsWord("WITH") Then
                        goesOn = Not seenSelect : seenSelect = True
                    ElseIf k.IsWord("UPDATE") AndAlso (prev.IsWord("ON") OrElse prev.IsWord("FOR")) AndAlso kind <> "SET" Then
                        goesOn = True    ' ON UPDATE CASCADE, FOR UPDATE (not SET option ON, then UPDATE)
                    ElseIf k.IsWord("DELETE") AndAlso prev.IsWord("ON") AndAlso kind <> "SET" Then
                        goesOn = True
                    End If
                    If Not goesOn Then Exit While
                End If
                If k.IsWord("VALUES") Then seenValues = True
            End If
            j += 1
        End While
        I = j
        Return New SqlStmt With {.Tokens = T.GetRange(start, j - start)}
    End Function
End Class
