' Stand-in for Microsoft SQL Server: the T-SQL tokenizer and statement splitter.
Public Enum TK
    Word        ' identifier or keyword (Text as written)
    QIdent      ' [bracketed] or "quoted" identifier (Text = the name)
    Str         ' 'string' (Text = the value)
    Num         ' number
    Var         ' @variable (Text without @, lower case); @@name is a Word "@@NAME"
    Op          ' operator or punctuation other than the ones below
    LParen
    RParen
    Comma
    Dot
    Semi
    Raw         ' already translated PostgreSQL text
End Enum

Public Class Tok
    Public Kind As TK
    Public Text As String
    Public Sub New(k As TK, t As String)
        Kind = k
        Text = t
    End Sub
    Public ReadOnly Property U As String
        Get
            Return If(Kind = TK.Word, Text.ToUpperInvariant(), "")
        End Get
    End Property
    Public Function IsWord(ParamArray words As String()) As Boolean
        If Kind <> TK.Word Then Return False
        Dim up = Text.ToUpperInvariant()
        For Each w In words
            If up = w Then Return True
        Next
        Return False
    End Function
    Public Function IsOp(s As String) As Boolean
        Return Kind = TK.Op AndAlso Text = s
    End Function
    Public Overrides Function ToString() As String
        Return Kind.ToString() & ":" & Text
    End Function
End Class

Public Module Lexer
    Public Function Lex(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf(0) : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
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
                If c <> "'"c Then i += 1
                i += 1
                Dim sb As New StringBuilder
                ' An unclosed string takes the rest of the text as its value, where SQL Server
                ' rejects the batch. The N prefix is dropped, so N'x' and 'x' give the same Str
                ' token.
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then
                            sb.Append("'"c) : i += 2
                        Else
                            i += 1 : Exit While
                        End If
                    Else
                        sb.Append(sql(i)) : i += 1
                    End If
                End While
                r.Add(New Tok(TK.Str, sb.ToString()))
            ElseIf c = "["c Then
                Dim sb As New StringBuilder
                i += 1
                ' An unclosed bracket likewise takes in the rest of the text instead of raising an
                ' error.
                While i < n
                    If sql(i) = "]"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "]"c Then
                            sb.Append("]"c) : i += 2
                        Else
                            i += 1 : Exit While
                        End If
                    Else
                        sb.Append(sql(i)) : i += 1
                    End If
                End While
                r.Add(New Tok(TK.QIdent, sb.ToString()))
            ElseIf c = """"c Then
                Dim sb As New StringBuilder
                i += 1
                While i < n
                    If sql(i) = """"c Then
                        If i + 1 < n AndAlso sql(i + 1) = """"c Then
                            sb.Append(""""c) : i += 2
                        Else
                            i += 1 : Exit While
                        End If
                    Else
                        sb.Append(sql(i)) : i += 1
                    End If
                End While
                r.Add(New Tok(TK.QIdent, sb.ToString()))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                If c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                    i += 2
                    While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                Else
                    While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                    If i + 1 < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso (Char.IsDigit(sql(i + 1)) OrElse ((sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) AndAlso i + 2 < n AndAlso Char.IsDigit(sql(i + 2)))) Then
                        i += 2
                        While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                    End If
                End If
                r.Add(New Tok(TK.Num, sql.Substring(s, i - s)))
            ElseIf c = "@"c Then
                Dim s = i
                i += 1
                If i < n AndAlso sql(i) = "@"c Then i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "@"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c) : i += 1 : End While
                Dim t = sql.Substring(s, i - s)
                If t.StartsWith("@@") Then
                    r.Add(New Tok(TK.Word, t))
                Else
                    r.Add(New Tok(TK.Var, t.Substring(1).ToLowerInvariant()))
                End If
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim s = i
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c OrElse sql(i) = "@"c) : i += 1 : End While
                r.Add(New Tok(TK.Word, sql.Substring(s, i - s)))
            ElseIf c = "("c Then
                r.Add(New Tok(TK.LParen, "(")) : i += 1
            ElseIf c = ")"c Then
                r.Add(New Tok(TK.RParen, ")")) : i += 1
            ElseIf c = ","c Then
                r.Add(New Tok(TK.Comma, ",")) : i += 1
            ElseIf c = "."c Then
                r.Add(New Tok(TK.Dot, ".")) : i += 1
            ElseIf c = ";"c Then
                r.Add(New Tok(TK.Semi, ";")) : i += 1
            Else
                ' operators; "< =", "> =", "! =" and "< >" with blanks between are one operator, as SQL Server reads them
                Dim op As String = c
                i += 1
                Dim j = i
                While j < n AndAlso (sql(j) = " "c OrElse sql(j) = vbTab(0) OrElse sql(j) = vbCr(0) OrElse sql(j) = vbLf(0)) : j += 1 : End While
                If j < n Then
                    Dim d = sql(j)
                    If (c = "<"c AndAlso (d = "="c OrElse d = ">"c)) OrElse (c = ">"c AndAlso d = "="c) OrElse (c = "!"c AndAlso (d = "="c OrElse d = "<"c OrElse d = ">"c)) Then
                        op &= d : i = j + 1
                    ElseIf (c = "+"c OrElse c = "-"c OrElse c = "*"c OrElse c = "/"c OrElse c = "%"c OrElse c = "|"c OrElse c = "&"c OrElse c = "^"c) AndAlso d = "="c AndAlso j = i Then
                        op &= d : i = j + 1
                    ElseIf c = ":"c AndAlso d = ":"c AndAlso j = i Then
                        op &= d : i = j + 1
                    End If
                End If
                r.Add(New Tok(TK.Op, op))
            End If
        End While
        Return r
    End Function

    ''' <summary>Words that start a statement in a batch that has no semicolons.</summary>
    Private ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "DECLARE", "SET", "IF", "ELSE",
        "BEGIN", "END", "EXEC", "EXECUTE", "TRUNCATE", "PRINT", "RETURN", "USE", "WHILE", "COMMIT", "ROLLBACK",
        "GRANT", "DENY", "REVOKE", "RAISERROR", "MERGE"}

    ''' <summary>Splits a batch's tokens into statements. IF's condition, ELSE, BEGIN and END are statements of their own.</summary>
    Public Function SplitStatements(toks As List(Of Tok)) As List(Of List(Of Tok))
        ' Statements are cut by the Starters list and a few rules, not by grammar. A statement
        ' that begins with a word outside that list, such as OPEN, FETCH, CLOSE, DEALLOCATE,
        ' WAITFOR or GOTO, is not split from the one before it when no semicolon separates them,
        ' though SQL Server reads it as a statement of its own.
        Dim res As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0, caseDepth = 0
        Dim first As String = ""
        Dim seenSet = False, seenSelect = False, seenValues = False, wholeBatch = False
        Dim i = 0
        While i < toks.Count
            Dim t = toks(i)
            If wholeBatch Then
                cur.Add(t) : i += 1 : Continue While
            End If
            If t.Kind = TK.LParen Then depth += 1
            If t.Kind = TK.RParen Then depth -= 1
            If t.IsWord("CASE") Then caseDepth += 1
            Dim isStart = False
            If t.Kind = TK.Semi AndAlso depth <= 0 Then
                If cur.Count > 0 Then res.Add(cur)
                cur = New List(Of Tok) : first = "" : i += 1 : Continue While
            End If
            If t.Kind = TK.Word AndAlso depth = 0 Then
                Dim u = t.U
                Dim prev As Tok = If(cur.Count > 0, cur(cur.Count - 1), Nothing)
                If u = "END" AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf u = "ELSE" AndAlso caseDepth > 0 Then
                    ' CASE ... ELSE
                ElseIf Starters.Contains(u) AndAlso cur.Count > 0 Then
                    isStart = True
                    Select Case u
                        Case "SELECT"
                            If prev IsNot Nothing AndAlso (prev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT", "AS", "DISTINCT") OrElse prev.Kind = TK.LParen) Then isStart = False
                            If first = "INSERT" AndAlso Not seenSelect AndAlso Not seenValues Then isStart = False
                            If first = "IF" OrElse first = "WHILE" Then isStart = True
                        Case "SET"
                            If first = "UPDATE" AndAlso Not seenSet Then isStart = False
                        Case "DROP", "ALTER"
                            If first = "ALTER" Then isStart = False
                        Case "EXEC", "EXECUTE"
                            If first = "INSERT" AndAlso Not seenSelect AndAlso Not seenValues Then isStart = False
                        Case "INSERT", "UPDATE", "DELETE"
                            If first = "CREATE" AndAlso cur.Count >= 2 AndAlso cur(1).IsWord("TRIGGER") Then isStart = False
                            If first = "CREATE" AndAlso prev IsNot Nothing AndAlso prev.IsWord("ON", "FOR", "AFTER", "OF", "INSTEAD") Then isStart = False
                        Case "BEGIN"
                        Case "END"
                    End Select
                    If prev IsNot Nothing AndAlso prev.IsWord("BEGIN") AndAlso first = "BEGIN" AndAlso cur.Count = 1 AndAlso u = "TRAN" Then isStart = False
                    If prev IsNot Nothing AndAlso (prev.IsWord("COMMIT", "ROLLBACK") AndAlso cur.Count = 1) Then isStart = isStart
                    If first = "IF" AndAlso cur.Count = 1 Then isStart = False
                End If
            End If
            If isStart Then
                res.Add(cur)
                cur = New List(Of Tok)
                first = ""
            End If
            If cur.Count = 0 Then
                first = t.U
                seenSet = False : seenSelect = False : seenValues = False
            Else
                If depth = 0 AndAlso t.IsWord("SET") Then seenSet = True
                If depth = 0 AndAlso t.IsWord("SELECT") Then seenSelect = True
                If depth = 0 AndAlso t.IsWord("VALUES") Then seenValues = True
            End If
            cur.Add(t)
            i += 1
            ' CREATE PROCEDURE/FUNCTION/TRIGGER: the rest of the batch is one statement
            If cur.Count = 2 AndAlso first = "CREATE" AndAlso t.IsWord("PROCEDURE", "PROC", "FUNCTION", "TRIGGER") Then wholeBatch = True
            ' BEGIN/END/ELSE stand alone (BEGIN TRAN[SACTION] and BEGIN TRY/CATCH aside)
            If cur.Count = 1 AndAlso depth = 0 AndAlso (t.IsWord("ELSE") AndAlso caseDepth = 0 OrElse t.IsWord("END") AndAlso caseDepth = 0 AndAlso Not (i < toks.Count AndAlso toks(i).IsWord("TRAN", "TRANSACTION")) OrElse t.IsWord("BEGIN") AndAlso Not (i < toks.Count AndAlso toks(i).IsWord("TRAN", "TRANSACTION", "DISTRIBUTED"))) Then
                res.Add(cur)
                cur = New List(Of Tok)
                first = ""
            End If
        End While
        If cur.Count > 0 Then res.Add(cur)
        Return res
    End Function
End Module
