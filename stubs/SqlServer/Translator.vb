' Stand-in for Microsoft SQL Server: translates T-SQL statements (token lists) to PostgreSQL by rules.
' Catalogs are schemas; identifiers fold to lower case; the helper functions live in schema tsql
' (tsql_runtime.sql); @variables become $n parameters.
Imports System.Globalization

Public Class TxContext
    Public Params As New List(Of String)
    Public VarSubst As Dictionary(Of String, String)
    Public StripQualifiers As Boolean
    Public Extra As New List(Of String)
    Public RowCount As Long
    Public TranCount As Integer
    Public Function ParamRef(name As String) As String
        If VarSubst IsNot Nothing AndAlso VarSubst.ContainsKey(name) Then Return VarSubst(name)
        Dim k = Params.IndexOf(name)
        If k < 0 Then
            Params.Add(name)
            k = Params.Count - 1
        End If
        Return "$" & (k + 1).ToString()
    End Function
End Class

Public Class SqlTypeInfo
    Public PgType As String
    Public Family As String   ' char, int, numeric, float, bit, datetime, date, time, binary, guid, rowversion, other
    Public Length As Integer = -1  ' -1 none, -2 max
End Class

Public Module Translator
    Private ReadOnly Hints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NOLOCK", "READUNCOMMITTED", "UPDLOCK", "ROWLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "PAGLOCK", "READPAST",
        "NOWAIT", "INDEX", "XLOCK", "SERIALIZABLE", "REPEATABLEREAD", "READCOMMITTED", "FORCESEEK", "NOEXPAND",
        "PAD_INDEX", "STATISTICS_NORECOMPUTE", "IGNORE_DUP_KEY", "ALLOW_ROW_LOCKS", "ALLOW_PAGE_LOCKS", "FILLFACTOR",
        "DATA_COMPRESSION", "OPTIMIZE_FOR_SEQUENTIAL_KEY", "SORT_IN_TEMPDB", "ONLINE", "DROP_EXISTING", "SCHEMABINDING", "ENCRYPTION"}

    ''' <summary>Words that are never a bare alias (so "FROM t WHERE" keeps WHERE).</summary>
    Public ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "GROUP", "ORDER", "BY", "HAVING", "UNION", "ALL", "EXCEPT", "INTERSECT", "JOIN", "INNER",
        "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "ON", "AND", "OR", "NOT", "AS", "INTO", "VALUES", "SET", "WITH",
        "UPDATE", "DELETE", "INSERT", "WHEN", "THEN", "ELSE", "END", "CASE", "IS", "NULL", "IN", "LIKE", "BETWEEN",
        "EXISTS", "DISTINCT", "TOP", "OPTION", "FOR", "DESC", "ASC", "IF", "BEGIN", "DECLARE", "EXEC", "EXECUTE",
        "CREATE", "DROP", "ALTER", "TRUNCATE", "RETURN", "USING", "APPLY", "PIVOT", "UNPIVOT", "OVER", "PRINT", "USE", "WHILE"}

    ''' <summary>PostgreSQL reserved words that T-SQL code may use as plain names: they get quoted.</summary>
    Private ReadOnly PgReserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "limit", "offset", "only", "window", "both", "leading", "trailing", "array", "do", "analyse", "analyze",
        "asymmetric", "symmetric", "placing", "returning", "variadic", "lateral", "verbose", "freeze", "notnull",
        "ilike", "similar", "concurrently", "collation", "tablesample", "overlaps", "localtime", "localtimestamp",
        "current_role", "current_catalog", "current_schema", "isnull", "user"}

    Private ReadOnly TsqlFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "YEAR", "MONTH", "DAY", "LEN", "CHARINDEX", "PATINDEX", "SPACE", "REPLICATE", "STUFF", "STR", "ISNUMERIC",
        "ISDATE", "SQUARE", "DATALENGTH", "OBJECT_ID", "DB_ID", "DB_NAME", "IDENT_CURRENT", "ROUND", "SCOPE_IDENTITY",
        "FORMATDATETIME_NOT_USED"}

    Public Function QId(name As String) As String
        Return """" & name.ToLowerInvariant().Replace("""", """""") & """"
    End Function

    Public Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Private Function IsSimpleName(s As String) As Boolean
        If s.Length = 0 OrElse Not (Char.IsLetter(s(0)) OrElse s(0) = "_"c) Then Return False
        For Each c In s
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then Return False
        Next
        Return Not PgReserved.Contains(s)
    End Function

    ''' <summary>A name part as PostgreSQL spells it: lower case, quoted when needed.</summary>
    Public Function NamePart(s As String) As String
        Dim l = s.ToLowerInvariant()
        If IsSimpleName(l) AndAlso Not Keywords.Contains(l) Then Return l
        Return QId(l)
    End Function

    Public Function MatchParen(toks As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To toks.Count - 1
            If toks(j).Kind = TK.LParen Then d += 1
            If toks(j).Kind = TK.RParen Then
                d -= 1
                If d = 0 Then Return j
            End If
        Next
        Return toks.Count - 1
    End Function

    ''' <summary>Splits [s, e) at commas of depth 0.</summary>
    Public Function SplitCommas(toks As List(Of Tok), s As Integer, e As Integer) As List(Of Integer())
        Dim r As New List(Of Integer())
        Dim d = 0, st = s
        For j = s To e - 1
            Dim t = toks(j)
            If t.Kind = TK.LParen Then d += 1
            If t.Kind = TK.RParen Then d -= 1
            If t.Kind = TK.Comma AndAlso d = 0 Then
                r.Add({st, j})
                st = j + 1
            End If
        Next
        If e > st OrElse r.Count > 0 Then r.Add({st, e})
        Return r
    End Function

    Public Function FindWord(toks As List(Of Tok), s As Integer, e As Integer, ParamArray words As String()) As Integer
        Dim d = 0
        For j = s To e - 1
            Dim t = toks(j)
            If t.Kind = TK.LParen Then d += 1
            If t.Kind = TK.RParen Then d -= 1
            If d = 0 AndAlso t.IsWord(words) Then Return j
        Next
        Return -1
    End Function

    ' ---------------------------------------------------------------- types

    Public Function MapType(toks As List(Of Tok), ByRef i As Integer) As SqlTypeInfo
        Dim r As New SqlTypeInfo
        If i >= toks.Count Then
            r.PgType = "text" : r.Family = "char" : Return r
        End If
        Dim name = toks(i).Text.ToLowerInvariant()
        i += 1
        If name = "dbo" AndAlso i + 1 < toks.Count AndAlso toks(i).Kind = TK.Dot Then
            name = toks(i + 1).Text.ToLowerInvariant() : i += 2
        End If
        If (name = "double") AndAlso i < toks.Count AndAlso toks(i).IsWord("PRECISION") Then i += 1
        If (name = "national" OrElse name = "char" OrElse name = "character") AndAlso i < toks.Count AndAlso toks(i).IsWord("VARYING", "CHARACTER", "CHAR") Then
            If toks(i).IsWord("VARYING") Then name = "varchar"
            i += 1
            If i < toks.Count AndAlso toks(i).IsWord("VARYING") Then name = "varchar" : i += 1
        End If
        Dim a1 As String = Nothing, a2 As String = Nothing
        If i < toks.Count AndAlso toks(i).Kind = TK.LParen Then
            Dim cl = MatchParen(toks, i)
            Dim parts = SplitCommas(toks, i + 1, cl)
            If parts.Count > 0 AndAlso parts(0)(1) > parts(0)(0) Then a1 = toks(parts(0)(0)).Text
            If parts.Count > 1 AndAlso parts(1)(1) > parts(1)(0) Then a2 = toks(parts(1)(0)).Text
            i = cl + 1
        End If
        If a1 IsNot Nothing Then
            If a1.Equals("max", StringComparison.OrdinalIgnoreCase) Then
                r.Length = -2
            Else
                Integer.TryParse(a1, r.Length)
            End If
        End If
        Select Case name
            Case "varchar", "nvarchar", "char", "nchar", "text", "ntext", "sysname", "xml", "character", "sql_variant", "string"
                r.PgType = "citext" : r.Family = "char"
                ' Here char and nchar without a length get 1, and varchar and nvarchar get 30,
                ' wherever the type appears. SQL Server uses 30 for all four in CAST and CONVERT,
                ' and 1 in declarations. So CAST(x AS char) keeps one character here rather than
                ' thirty.
                If (name = "char" OrElse name = "nchar" OrElse name = "varchar" OrElse name = "nvarchar") AndAlso a1 Is Nothing Then r.Length = If(name.Contains("var"), 30, 1)
            Case "int", "integer" : r.PgType = "integer" : r.Family = "int"
            Case "bigint" : r.PgType = "bigint" : r.Family = "int"
            Case "smallint" : r.PgType = "smallint" : r.Family = "int"
            Case "tinyint" : r.PgType = "tsql.tinyint" : r.Family = "int"
            Case "bit" : r.PgType = "boolean" : r.Family = "bit"
            Case "decimal", "numeric", "dec"
                r.PgType = "numeric(" & If(a1, "18") & "," & If(a2, "0") & ")" : r.Family = "numeric"
                r.Length = -1
            Case "money" : r.PgType = "numeric(19,4)" : r.Family = "numeric"
            Case "smallmoney" : r.PgType = "numeric(10,4)" : r.Family = "numeric"
            Case "float"
                r.PgType = If(r.Length > 0 AndAlso r.Length <= 24, "real", "double precision") : r.Family = "float" : r.Length = -1
            Case "real" : r.PgType = "real" : r.Family = "float"
            Case "double" : r.PgType = "double precision" : r.Family = "float"
            ' datetime2, smalldatetime and datetimeoffset all become timestamp(3). The seven
            ' fractional digits of datetime2, the minute rounding of smalldatetime and the offset
            ' of datetimeoffset that SQL Server keeps are lost.
            Case "datetime", "datetime2", "smalldatetime", "datetimeoffset" : r.PgType = "timestamp(3)" : r.Family = "datetime" : r.Length = -1
            Case "date" : r.PgType = "date" : r.Family = "date"
            Case "time" : r.PgType = "time" : r.Family = "time" : r.Length = -1
            Case "uniqueidentifier" : r.PgType = "uuid" : r.Family = "guid"
            Case "varbinary", "binary", "image" : r.PgType = "bytea" : r.Family = "binary"
            ' rowversion and timestamp become a bigint, which ColumnDef feeds from a sequence and
            ' an update trigger. SQL Server uses an eight-byte binary value instead, so code that
            ' compares or converts it as binary sees a number here.
            Case "timestamp", "rowversion" : r.PgType = "bigint" : r.Family = "rowversion"
            Case Else : r.PgType = NamePart(name) : r.Family = "other"
        End Select
        Return r
    End Function

    ''' <summary>CAST/CONVERT of an already translated expression to a T-SQL type, with an optional style.</summary>
    Public Function ConvertTo(ti As SqlTypeInfo, expr As String, style As String) As String
        Dim st = If(style, "0")
        Select Case ti.Family
            Case "char"
                If ti.Length > 0 Then Return "left(tsql.to_varchar(" & expr & ", " & st & "), " & ti.Length & ")::citext"
                Return "tsql.to_varchar(" & expr & ", " & st & ")::citext"
            Case "datetime" : Return "tsql.to_datetime(" & expr & ", " & st & ")"
            Case "date" : Return "tsql.to_datetime(" & expr & ", " & st & ")::date"
            Case "int", "numeric", "float"
                Return "CAST(tsql.to_number(" & expr & ") AS " & ti.PgType & ")"
            Case Else : Return "CAST(" & expr & " AS " & ti.PgType & ")"
        End Select
    End Function

    ' ---------------------------------------------------------------- general translation

    Public Function Tx(toks As List(Of Tok), ctx As TxContext) As String
        Return Tx(toks, 0, toks.Count, ctx)
    End Function

    Public Function Tx(toks As List(Of Tok), s As Integer, e As Integer, ctx As TxContext) As String
        Dim sb As New StringBuilder
        Dim limit As String = Nothing
        Dim selStart = -1
        Dim i = s
        While i < e
            Dim t = toks(i)
            Select Case t.Kind
                Case TK.Raw
                    Add(sb, t.Text) : i += 1
                Case TK.Str
                    Add(sb, Lit(t.Text)) : i += 1
                Case TK.Num
                    If t.Text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                        Add(sb, "'\x" & t.Text.Substring(2) & "'::bytea")
                    ElseIf t.Text.Contains("e") OrElse t.Text.Contains("E") Then
                        Add(sb, t.Text & "::float8")
                    Else
                        Add(sb, t.Text)
                    End If
                    i += 1
                Case TK.Var
                    Add(sb, ctx.ParamRef(t.Text)) : i += 1
                Case TK.Comma
                    sb.Append(",") : i += 1
                Case TK.Dot
                    sb.Append(".") : i += 1
                Case TK.Semi
                    i += 1
                Case TK.RParen
                    Add(sb, ")") : i += 1
                Case TK.Op
                    Select Case t.Text
                        Case "\" : Add(sb, "0.00::numeric(19,4)")
                        Case "!<" : Add(sb, ">=")
                        Case "!>" : Add(sb, "<=")
                        Case "==" : Add(sb, "=")
                        Case Else : Add(sb, t.Text)
                    End Select
                    i += 1
                Case TK.LParen
                    Dim cl = Math.Min(MatchParen(toks, i), e - 1)
                    ' A bare table hint such as (NOLOCK) is dropped without any replacement, so
                    ' the locking behaviour SQL Server gives it has no effect here.
                    If cl > i + 1 AndAlso toks(i + 1).Kind = TK.Word AndAlso Hints.Contains(toks(i + 1).Text) AndAlso i > s AndAlso (toks(i - 1).Kind = TK.Word OrElse toks(i - 1).Kind = TK.QIdent) AndAlso Not toks(i - 1).IsWord("IN", "VALUES", "EXISTS", "AND", "OR", "NOT", "ON", "WHERE") Then
                        i = cl + 1 ' a bare table hint: t (NOLOCK)
                    Else
                        Add(sb, "(" & Tx(toks, i + 1, cl, ctx) & ")")
                        i = cl + 1
                    End If
                Case TK.QIdent, TK.Word
                    i = TxName(toks, i, e, ctx, sb, limit, selStart)
            End Select
        End While
        If limit IsNot Nothing Then sb.Append(" LIMIT " & limit)
        Return sb.ToString()
    End Function

    Private Sub Add(sb As StringBuilder, s As String)
        If sb.Length > 0 Then
            Dim last = sb(sb.Length - 1)
            If last <> "."c AndAlso last <> "("c AndAlso Not (s.Length > 0 AndAlso (s(0) = "."c)) Then sb.Append(" "c)
        End If
        sb.Append(s)
    End Sub

    Private Function TxName(toks As List(Of Tok), i As Integer, e As Integer, ctx As TxContext, sb As StringBuilder, ByRef limit As String, ByRef selStart As Integer) As Integer
        Dim t = toks(i)
        Dim nxt As Tok = If(i + 1 < e, toks(i + 1), Nothing)
        If t.Kind = TK.Word Then
            Dim u = t.U
            If u.StartsWith("@@") Then
                Select Case u
                    Case "@@DBTS" : Add(sb, "tsql.dbts()")
                    ' @@IDENTITY becomes the same call that SCOPE_IDENTITY() gets through
                    ' TsqlFunctions. In SQL Server, @@IDENTITY is not limited to the current scope
                    ' and also reflects identity values made by triggers.
                    Case "@@IDENTITY" : Add(sb, "tsql.scope_identity()")
                    Case "@@ROWCOUNT" : Add(sb, ctx.RowCount.ToString())
                    ' @@ERROR is always 0 here, while SQL Server gives the error number of the
                    ' statement just run.
                    Case "@@ERROR" : Add(sb, "0")
                    Case "@@SPID" : Add(sb, "pg_backend_pid()")
                    Case "@@TRANCOUNT" : Add(sb, ctx.TranCount.ToString())
                    Case "@@VERSION" : Add(sb, "'Microsoft SQL Server 2008 R2 (SP2) - 10.50.4000.0 (stand-in on PostgreSQL)'::citext")
                    Case "@@SERVERNAME" : Add(sb, "'STANDIN'::citext")
                    Case "@@LANGUAGE" : Add(sb, "'us_english'::citext")
                    ' @@DATEFIRST is fixed at 7 and @@LANGUAGE at us_english. In SQL Server both
                    ' follow the session's SET DATEFIRST and SET LANGUAGE.
                    Case "@@DATEFIRST" : Add(sb, "7")
                    Case "@@MAX_PRECISION" : Add(sb, "38")
                    ' Any other @@ name becomes NULL, where SQL Server rejects an undeclared
                    ' variable name with an error.
                    Case Else : Add(sb, "NULL")
                End Select
                Return i + 1
            End If
            Select Case u
                Case "SELECT"
                    selStart = sb.Length
                    Add(sb, "SELECT")
                    i += 1
                    If i < e AndAlso toks(i).IsWord("DISTINCT", "ALL") Then
                        Add(sb, toks(i).U) : i += 1
                    End If
                    If i < e AndAlso toks(i).IsWord("TOP") Then
                        i += 1
                        If i < e AndAlso toks(i).Kind = TK.LParen Then
                            Dim cl = MatchParen(toks, i)
                            limit = Tx(toks, i + 1, cl, ctx)
                            i = cl + 1
                        Else
                            limit = Tx(toks, i, i + 1, ctx)
                            i += 1
                        End If
                        ' TOP n PERCENT becomes a limit of 2147483647, so every row comes back
                        ' instead of the requested share.
                        If i < e AndAlso toks(i).IsWord("PERCENT") Then
                            limit = "(SELECT 2147483647)" : i += 1
                        End If
                        ' WITH TIES is skipped, so rows tied with the last one inside the limit
                        ' are cut off, unlike SQL Server, which returns them too.
                        If i + 1 < e AndAlso toks(i).IsWord("WITH") AndAlso toks(i + 1).IsWord("TIES") Then i += 2
                    End If
                    Return i
                Case "UNION", "EXCEPT", "INTERSECT"
                    If limit IsNot Nothing AndAlso selStart >= 0 Then
                        sb.Insert(selStart, " (")
                        sb.Append(" LIMIT " & limit & ")")
                        limit = Nothing
                    End If
                    Add(sb, u)
                    Return i + 1
                Case "WITH"
                    ' WITH (hint) and WITH hint are dropped, so locking and index hints are
                    ' ignored rather than applied.
                    If nxt IsNot Nothing AndAlso nxt.Kind = TK.LParen AndAlso i + 2 < e AndAlso toks(i + 2).Kind = TK.Word AndAlso Hints.Contains(toks(i + 2).Text) Then
                        Return MatchParen(toks, i + 1) + 1
                    End If
                    If nxt IsNot Nothing AndAlso nxt.Kind = TK.Word AndAlso Hints.Contains(nxt.Text) Then Return i + 2
                Case "CLUSTERED", "NONCLUSTERED"
                    Return i + 1
                Case "ON"
                    If nxt IsNot Nothing AndAlso (nxt.Kind = TK.QIdent OrElse nxt.Kind = TK.Word) AndAlso nxt.Text.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase) Then Return i + 2
                Case "TEXTIMAGE_ON"
                    Return i + 2
                ' COLLATE and its collation name are skipped, so the named collation has no effect
                ' on comparison or sorting here.
                Case "COLLATE"
                    Return i + 2
                Case "CURRENT_TIMESTAMP", "GETDATE"
                    If u = "CURRENT_TIMESTAMP" OrElse nxt Is Nothing OrElse nxt.Kind <> TK.LParen Then
                        Add(sb, "tsql.getdate()") : Return i + 1
                    End If
                Case "NULL"
                    Add(sb, "NULL") : Return i + 1
            End Select
        End If
        ' a name chain: a.b.c, db..t, t.*
        Dim parts As New List(Of Tok)
        parts.Add(t)
        Dim j = i + 1
        Dim star = False
        While j < e AndAlso toks(j).Kind = TK.Dot
            If j + 1 < e AndAlso (toks(j + 1).Kind = TK.Word OrElse toks(j + 1).Kind = TK.QIdent) Then
                parts.Add(toks(j + 1)) : j += 2
            ElseIf j + 1 < e AndAlso toks(j + 1).Kind = TK.Dot Then
                parts.Add(New Tok(TK.Word, "dbo")) : j += 1
            ElseIf j + 1 < e AndAlso toks(j + 1).IsOp("*") Then
                star = True : j += 2 : Exit While
            Else
                Exit While
            End If
        End While
        Dim isCall = j < e AndAlso toks(j).Kind = TK.LParen
        Dim origCount = parts.Count
        ' drop dbo / empty schema parts
        If parts.Count >= 3 AndAlso (parts(1).Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) OrElse parts(1).Text = "") Then parts.RemoveAt(1)
        If parts.Count >= 3 AndAlso parts(1).Text.Equals("sys", StringComparison.OrdinalIgnoreCase) Then parts.RemoveAt(0)
        If parts.Count = 2 AndAlso parts(0).Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso Not star Then parts.RemoveAt(0)
        Dim last = parts(parts.Count - 1).Text
        If isCall AndAlso origCount = 1 AndAlso t.Kind = TK.Word Then
            Return TxCall(toks, i, j, e, ctx, sb)
        End If
        If isCall Then
            ' a user function dbo.f(...) or db.dbo.f(...)
            Dim cl = MatchParen(toks, j)
            Dim fname = String.Join(".", parts.Select(Function(p) NamePart(p.Text)))
            Add(sb, fname & "(" & Tx(toks, j + 1, cl, ctx) & ")")
            Return cl + 1
        End If
        Dim nextTok As Tok = If(j < e, toks(j), Nothing)
        Dim lastL = last.ToLowerInvariant()
        If Not star AndAlso parts.Count <= 2 AndAlso (lastL = "sysobjects" OrElse lastL = "sysprocesses" OrElse lastL = "sysdatabases") AndAlso (parts.Count = 2 OrElse t.Kind = TK.Word) Then
            If lastL = "sysobjects" Then
                Dim cat = If(parts.Count = 2, Lit(parts(0).Text.ToLowerInvariant()), "current_schema()")
                Dim aliased = nextTok IsNot Nothing AndAlso (nextTok.IsWord("AS") OrElse nextTok.Kind = TK.QIdent OrElse (nextTok.Kind = TK.Word AndAlso Not Keywords.Contains(nextTok.Text)))
                Add(sb, "tsql.sysobjects(" & cat & ")" & If(aliased, "", " AS sysobjects"))
            Else
                Add(sb, "master." & lastL)
            End If
            Return j
        End If
        If ctx.StripQualifiers AndAlso parts.Count >= 2 AndAlso Not star Then
            parts.RemoveRange(0, parts.Count - 1)
        End If
        Dim outParts As New List(Of String)
        For k = 0 To parts.Count - 1
            Dim p = parts(k)
            If p.Text.StartsWith("#") Then
                outParts.Add("pg_temp")
                outParts.Add(NamePart(p.Text.TrimStart("#"c)))
            ElseIf p.Kind = TK.QIdent Then
                outParts.Add(QId(p.Text))
            ElseIf parts.Count = 1 Then
                ' a single word: keyword or name
                If PgReserved.Contains(p.Text) Then outParts.Add(QId(p.Text)) Else outParts.Add(p.Text)
            Else
                outParts.Add(NamePart(p.Text))
            End If
        Next
        Add(sb, String.Join(".", outParts) & If(star, ".*", ""))
        Return j
    End Function

    Private Function Args(toks As List(Of Tok), lp As Integer, ByRef cl As Integer) As List(Of Integer())
        cl = MatchParen(toks, lp)
        If cl = lp + 1 Then Return New List(Of Integer())
        Return SplitCommas(toks, lp + 1, cl)
    End Function

    Private Function TxCall(toks As List(Of Tok), i As Integer, lp As Integer, e As Integer, ctx As TxContext, sb As StringBuilder) As Integer
        Dim u = toks(i).U
        Dim cl As Integer
        Dim a = Args(toks, lp, cl)
        Dim A_ = Function(k As Integer) Tx(toks, a(k)(0), a(k)(1), ctx)
        Dim res As String = Nothing
        Select Case u
            Case "ISNULL"
                If a.Count = 2 AndAlso a(1)(1) - a(1)(0) = 1 AndAlso toks(a(1)(0)).Kind = TK.Str AndAlso toks(a(1)(0)).Text = "" Then
                    res = "tsql.isnull_blank(" & A_(0) & ")"
                ElseIf a.Count = 2 Then
                    res = "tsql.isnull(" & A_(0) & ", " & A_(1) & ")"
                End If
            Case "CONVERT", "TRY_CONVERT"
                If a.Count >= 2 Then
                    Dim p = a(0)(0)
                    Dim ti = MapType(toks, p)
                    res = ConvertTo(ti, A_(1), If(a.Count >= 3, A_(2), Nothing))
                End If
            Case "CAST", "TRY_CAST"
                Dim asAt = FindWord(toks, lp + 1, cl, "AS")
                If asAt > 0 Then
                    Dim p = asAt + 1
                    Dim ti = MapType(toks, p)
                    res = ConvertTo(ti, Tx(toks, lp + 1, asAt, ctx), Nothing)
                End If
            Case "DATEADD", "DATEDIFF", "DATEPART", "DATENAME"
                If a.Count >= 2 Then
                    Dim unitTok = toks(a(0)(0))
                    Dim rest As New List(Of String)
                    For k = 1 To a.Count - 1
                        rest.Add(A_(k))
                    Next
                    res = "tsql." & u.ToLowerInvariant() & "(" & Lit(unitTok.Text.ToLowerInvariant()) & ", " & String.Join(", ", rest) & ")"
                End If
            Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP"
                res = "tsql.getdate()"
            Case "GETUTCDATE", "SYSUTCDATETIME"
                res = "(now() AT TIME ZONE 'UTC')::timestamp(3)"
            Case "NEWID"
                res = "gen_random_uuid()"
            Case "IIF"
                If a.Count = 3 Then res = "(CASE WHEN " & A_(0) & " THEN " & A_(1) & " ELSE " & A_(2) & " END)"
            Case "CHAR", "NCHAR"
                If a.Count = 1 Then res = "chr(" & A_(0) & ")"
            Case "COUNT", "SUM"
                ' SQL Server's COUNT and SUM of int give int (PostgreSQL: bigint)
                Dim inner = Tx(toks, lp + 1, cl, ctx)
                If cl + 1 < e AndAlso toks(cl + 1).IsWord("OVER") Then
                    res = u.ToLowerInvariant() & "(" & inner & ")"
                ElseIf u = "COUNT" Then
                    res = "tsql.int4(count(" & inner & "))"
                Else
                    res = "tsql.sum(" & inner & ")"
                End If
            Case "COUNT_BIG"
                res = "count(" & Tx(toks, lp + 1, cl, ctx) & ")"
            Case "ATN2"
                res = "atan2(" & Tx(toks, lp + 1, cl, ctx) & ")"
            Case "LOG"
                If a.Count = 1 Then res = "ln(" & A_(0) & ")"
            Case "LOG10"
                res = "log(" & Tx(toks, lp + 1, cl, ctx) & ")"
            Case "SUBSTRING"
                If a.Count = 3 Then res = "substr(" & A_(0) & "::text, " & A_(1) & ", greatest(" & A_(2) & ", 0))"
            Case "LEFT", "RIGHT"
                If a.Count = 2 Then res = u.ToLowerInvariant() & "(" & A_(0) & "::text, greatest(" & A_(1) & ", 0))"
            Case "REPLACE"
                If a.Count = 3 Then res = "replace(" & A_(0) & "::citext, " & A_(1) & "::citext, " & A_(2) & "::citext)"
            Case "UPPER", "LOWER", "LTRIM", "RTRIM", "REVERSE"
                If a.Count = 1 Then res = u.ToLowerInvariant() & "(" & A_(0) & "::text)"
            Case "OBJECT_NAME"
                res = "(SELECT relname::citext FROM pg_class WHERE oid = (" & Tx(toks, lp + 1, cl, ctx) & ")::oid)"
            Case "USER_NAME", "SUSER_SNAME", "SUSER_NAME", "CURRENT_USER"
                ' The login functions always give 'sa' and HOST_NAME always gives 'localhost',
                ' whatever the session's real login or client is.
                res = "'sa'::citext"
            Case "HOST_NAME"
                res = "'localhost'::citext"
            Case "APP_NAME"
                res = "current_setting('application_name')::citext"
            ' ERROR_MESSAGE always gives an empty string, while SQL Server returns the text of the
            ' error caught by the enclosing CATCH block.
            Case "ERROR_MESSAGE"
                res = "''::citext"
        End Select
        If res Is Nothing Then
            Dim fname = If(TsqlFunctions.Contains(u), "tsql." & u.ToLowerInvariant(), If(PgReserved.Contains(toks(i).Text), QId(toks(i).Text), toks(i).Text.ToLowerInvariant()))
            res = fname & "(" & Tx(toks, lp + 1, cl, ctx) & ")"
        End If
        Add(sb, res)
        Return cl + 1
    End Function

    ' ---------------------------------------------------------------- statements

    ''' <summary>Translates one statement (not DECLARE/SET/IF/EXEC, which the session runs itself).</summary>
    Public Function TranslateStatement(st As List(Of Tok), ctx As TxContext) As String
        If st.Count = 0 Then Return ""
        Dim u = st(0).U
        If u = "SELECT" Then st = AliasAssignments(st)
        Select Case u
            Case "CREATE"
                Dim k = 1
                While k < st.Count AndAlso st(k).IsWord("UNIQUE", "CLUSTERED", "NONCLUSTERED", "OR") : k += 1 : End While
                If k < st.Count AndAlso st(k).IsWord("TABLE") Then Return CreateTable(st, ctx)
                If k < st.Count AndAlso st(k).IsWord("VIEW") Then
                    Dim asAt = FindWord(st, k, st.Count, "AS")
                    Dim head = Tx(st, 0, asAt, ctx).Replace("CREATE VIEW", "CREATE VIEW")
                    Return head & " AS " & Tx(st, asAt + 1, st.Count, ctx)
                End If
            Case "ALTER"
                If st.Count > 2 AndAlso st(1).IsWord("TABLE") Then Return AlterTable(st, ctx)
            Case "UPDATE"
                Return UpdateOrDelete(st, ctx, True)
            Case "DELETE"
                Return UpdateOrDelete(st, ctx, False)
            Case "INSERT"
                If st.Count > 1 AndAlso Not st(1).IsWord("INTO") Then
                    Dim l As New List(Of Tok)(st)
                    l.Insert(1, New Tok(TK.Word, "INTO"))
                    Return Tx(l, ctx)
                End If
            Case "TRUNCATE"
                Return Tx(st, ctx) & " RESTART IDENTITY"
        End Select
        Return Tx(st, ctx)
    End Function

    Private Function TableNameText(st As List(Of Tok), ByRef i As Integer, ctx As TxContext) As String
        Dim s = i
        i += 1
        While i + 1 < st.Count AndAlso st(i).Kind = TK.Dot
            i += 1
            If st(i).Kind = TK.Dot Then Continue While
            i += 1
        End While
        Return Tx(st, s, i, ctx)
    End Function

    Private Function CreateTable(st As List(Of Tok), ctx As TxContext) As String
        Dim k = FindWord(st, 0, st.Count, "TABLE") + 1
        Dim nameText = TableNameText(st, k, ctx)
        If k >= st.Count OrElse st(k).Kind <> TK.LParen Then Return Tx(st, ctx)
        Dim cl = MatchParen(st, k)
        Dim defs As New List(Of String)
        For Each item In SplitCommas(st, k + 1, cl)
            defs.Add(ColumnDef(st, item(0), item(1), ctx, nameText))
        Next
        Return "CREATE TABLE " & nameText & " (" & String.Join(", ", defs) & ")"
    End Function

    Private Function ColumnDef(st As List(Of Tok), s As Integer, e As Integer, ctx As TxContext, tableName As String) As String
        If e <= s Then Return ""
        If st(s).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX") Then
            ' An inline INDEX definition inside CREATE TABLE yields an empty definition, so no
            ' index is created for it.
            If st(s).IsWord("INDEX") Then Return ""
            Dim l = st.GetRange(s, e - s).Where(Function(x) Not x.IsWord("ASC", "DESC")).ToList()
            Return Tx(l, ctx)
        End If
        Dim col = st(s)
        Dim colName = If(col.Kind = TK.QIdent, QId(col.Text), NamePart(col.Text))
        If e - s = 1 AndAlso col.IsWord("TIMESTAMP") Then
            AddRowversion(ctx, tableName, "timestamp")
            Return """timestamp"" bigint NOT NULL DEFAULT nextval('tsql.dbts_seq')"
        End If
        If s + 1 < e AndAlso st(s + 1).IsWord("AS") Then
            ' computed column
            Return colName & " text GENERATED ALWAYS AS ((" & Tx(st, s + 2, e, ctx) & ")::text) STORED"
        End If
        Dim p = s + 1
        Dim ti = MapType(st, p)
        Dim rest As New List(Of Tok)
        Dim typeText = ti.PgType
        If ti.Family = "rowversion" Then
            AddRowversion(ctx, tableName, col.Text.ToLowerInvariant())
            typeText = "bigint DEFAULT nextval('tsql.dbts_seq')"
        End If
        While p < e
            Dim t = st(p)
            If t.IsWord("IDENTITY") Then
                Dim seed = "1", inc = "1"
                If p + 1 < e AndAlso st(p + 1).Kind = TK.LParen Then
                    Dim c2 = MatchParen(st, p + 1)
                    Dim a = SplitCommas(st, p + 2, c2)
                    If a.Count >= 1 Then seed = Tx(st, a(0)(0), a(0)(1), ctx)
                    If a.Count >= 2 Then inc = Tx(st, a(1)(0), a(1)(1), ctx)
                    p = c2 + 1
                Else
                    p += 1
                End If
                ' IDENTITY becomes GENERATED BY DEFAULT, so an INSERT may supply its own value.
                ' SQL Server refuses this unless SET IDENTITY_INSERT is on.
                rest.Add(New Tok(TK.Raw, "GENERATED BY DEFAULT AS IDENTITY (START WITH " & seed & " INCREMENT BY " & inc & ")"))
            ElseIf t.IsWord("ROWGUIDCOL", "SPARSE", "FILESTREAM") Then
                p += 1
            ElseIf t.IsWord("NOT") AndAlso p + 2 < e AndAlso st(p + 1).IsWord("FOR") AndAlso st(p + 2).IsWord("REPLICATION") Then
                p += 3
            Else
                rest.Add(t) : p += 1
            End If
        End While
        Return colName & " " & typeText & " " & Tx(rest, ctx)
    End Function

    Private Sub AddRowversion(ctx As TxContext, tableName As String, col As String)
        Dim trg = QId("rowversion_" & col)
        ctx.Extra.Add("CREATE TRIGGER " & trg & " BEFORE UPDATE ON " & tableName & " FOR EACH ROW EXECUTE FUNCTION tsql.rowversion_trigger(" & Lit(col) & ")")
    End Sub

    Private Function AlterTable(st As List(Of Tok), ctx As TxContext) As String
        Dim k = 2
        Dim nameText = TableNameText(st, k, ctx)
        If k >= st.Count Then Return Tx(st, ctx)
        Dim act = st(k)
        Dim head = "ALTER TABLE " & nameText & " "
        If act.IsWord("ADD") Then
            Dim parts As New List(Of String)
            For Each item In SplitCommas(st, k + 1, st.Count)
                Dim s = item(0), e = item(1)
                If st(s).IsWord("COLUMN") Then s += 1
                ' ADD CONSTRAINT x DEFAULT v FOR col
                Dim forAt = FindWord(st, s, e, "FOR")
                Dim defAt = FindWord(st, s, e, "DEFAULT")
                If st(s).IsWord("CONSTRAINT") AndAlso defAt > 0 AndAlso forAt > defAt Then
                    parts.Add("ALTER COLUMN " & Tx(st, forAt + 1, e, ctx) & " SET DEFAULT " & Tx(st, defAt + 1, forAt, ctx))
                ElseIf st(s).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                    parts.Add("ADD " & Tx(st.GetRange(s, e - s).Where(Function(x) Not x.IsWord("ASC", "DESC")).ToList(), ctx))
                Else
                    parts.Add("ADD COLUMN " & ColumnDef(st, s, e, ctx, nameText))
                End If
            Next
            Return head & String.Join(", ", parts)
        ElseIf act.IsWord("DROP") Then
            Dim s = k + 1
            Dim what = "COLUMN"
            If s < st.Count AndAlso st(s).IsWord("COLUMN", "CONSTRAINT") Then what = st(s).U : s += 1
            Dim parts As New List(Of String)
            For Each item In SplitCommas(st, s, st.Count)
                parts.Add("DROP " & what & " " & Tx(st, item(0), item(1), ctx))
            Next
            Return head & String.Join(", ", parts)
        ElseIf act.IsWord("ALTER") AndAlso k + 2 < st.Count AndAlso st(k + 1).IsWord("COLUMN") Then
            Dim colTok = st(k + 2)
            Dim colName = If(colTok.Kind = TK.QIdent, QId(colTok.Text), NamePart(colTok.Text))
            Dim p = k + 3
            Dim ti = MapType(st, p)
            Dim r = head & "ALTER COLUMN " & colName & " TYPE " & ti.PgType & " USING " & colName & "::text::" & ti.PgType
            If p + 1 < st.Count AndAlso st(p).IsWord("NOT") AndAlso st(p + 1).IsWord("NULL") Then r &= ", ALTER COLUMN " & colName & " SET NOT NULL"
            If p < st.Count AndAlso st(p).IsWord("NULL") Then r &= ", ALTER COLUMN " & colName & " DROP NOT NULL"
            Return r
        ElseIf act.IsWord("NOCHECK", "CHECK", "ENABLE", "DISABLE") Then
            ' NOCHECK, CHECK, ENABLE and DISABLE actions translate to an empty string. Enabling or
            ' disabling constraints or triggers therefore changes nothing here.
            Return ""
        End If
        Return Tx(st, ctx)
    End Function

    ''' <summary>A FROM-clause element: a table reference with its join.</summary>
    Private Class FromElem
        Public NewChain As Boolean
        Public JoinWords As String = ""
        Public RefS, RefE As Integer
        Public OnS As Integer = -1, OnE As Integer = -1
        Public [Alias] As String
        Public NameLast As String
    End Class

    Private Function ParseFrom(st As List(Of Tok), s As Integer, e As Integer) As List(Of FromElem)
        Dim r As New List(Of FromElem)
        Dim cur As New FromElem With {.NewChain = True, .RefS = s}
        Dim d = 0
        Dim j = s
        Dim state = 0 ' 0 ref, 1 on
        While j < e
            Dim t = st(j)
            If t.Kind = TK.LParen Then d += 1
            If t.Kind = TK.RParen Then d -= 1
            If d = 0 AndAlso (t.Kind = TK.Comma OrElse t.IsWord("JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS")) Then
                If state = 0 Then cur.RefE = j Else cur.OnE = j
                r.Add(cur)
                cur = New FromElem With {.NewChain = (t.Kind = TK.Comma)}
                Dim jw As New List(Of String)
                If t.Kind = TK.Comma Then
                    j += 1
                Else
                    While j < e AndAlso st(j).IsWord("INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", "JOIN")
                        jw.Add(st(j).U) : j += 1
                        If jw(jw.Count - 1) = "JOIN" Then Exit While
                    End While
                End If
                cur.JoinWords = String.Join(" ", jw)
                cur.RefS = j
                state = 0
                Continue While
            End If
            If d = 0 AndAlso state = 0 AndAlso t.IsWord("ON") Then
                cur.RefE = j
                cur.OnS = j + 1
                state = 1
            End If
            j += 1
        End While
        If state = 0 Then cur.RefE = e Else cur.OnE = e
        r.Add(cur)
        For Each f In r
            ' name and alias
            Dim k = f.RefS
            If k < f.RefE AndAlso st(k).Kind = TK.LParen Then
                k = MatchParen(st, k) + 1
            Else
                While k < f.RefE AndAlso (st(k).Kind = TK.Word OrElse st(k).Kind = TK.QIdent OrElse st(k).Kind = TK.Dot) AndAlso Not (k > f.RefS AndAlso st(k).Kind <> TK.Dot AndAlso st(k - 1).Kind <> TK.Dot)
                    If st(k).Kind <> TK.Dot Then f.NameLast = st(k).Text.ToLowerInvariant()
                    k += 1
                End While
            End If
            If k < f.RefE AndAlso st(k).IsWord("AS") Then k += 1
            If k < f.RefE AndAlso (st(k).Kind = TK.QIdent OrElse (st(k).Kind = TK.Word AndAlso Not Keywords.Contains(st(k).Text))) Then f.Alias = st(k).Text.ToLowerInvariant()
        Next
        Return r
    End Function

    ''' <summary>UPDATE x SET ... FROM ... and DELETE x FROM ...: the target moves out of the FROM list, its joins into WHERE.</summary>
    Private Function UpdateOrDelete(st As List(Of Tok), ctx As TxContext, isUpdate As Boolean) As String
        Dim k = 1
        Dim top As String = Nothing
        If k < st.Count AndAlso st(k).IsWord("TOP") Then
            Dim cl = If(st(k + 1).Kind = TK.LParen, MatchParen(st, k + 1), k + 1)
            k = cl + 1
        End If
        If Not isUpdate AndAlso k < st.Count AndAlso st(k).IsWord("FROM") Then k += 1
        Dim tStart = k
        Dim tEnd As Integer
        Dim setAt = -1, fromAt = -1, whereAt = -1
        If isUpdate Then
            setAt = FindWord(st, k, st.Count, "SET")
            If setAt < 0 Then Return Tx(st, ctx)
            tEnd = setAt
            fromAt = FindWord(st, setAt, st.Count, "FROM")
        Else
            fromAt = FindWord(st, k, st.Count, "FROM")
            tEnd = If(fromAt > 0, fromAt, FindEndOfName(st, k))
        End If
        whereAt = FindWord(st, If(fromAt > 0, fromAt, If(setAt > 0, setAt, tEnd)), st.Count, "WHERE")
        Dim optAt = FindWord(st, If(whereAt > 0, whereAt, tEnd), st.Count, "OPTION")
        Dim stmtEnd = If(optAt > 0, optAt, st.Count)
        ' the target (hints dropped)
        Dim tgtEnd = tStart
        Dim targetText = TableNameText(st, tgtEnd, ctx)
        Dim targetLast = st(tgtEnd - 1).Text.ToLowerInvariant()
        Dim targetAlias As String = Nothing
        Dim setText As String = Nothing
        If isUpdate Then
            Dim sets As New List(Of String)
            Dim setEnd = If(fromAt > 0, fromAt, If(whereAt > 0, whereAt, stmtEnd))
            For Each a In SplitCommas(st, setAt + 1, setEnd)
                Dim eq = -1
                For q = a(0) To a(1) - 1
                    If st(q).Kind = TK.Op AndAlso (st(q).Text = "=" OrElse st(q).Text.Length = 2 AndAlso st(q).Text(1) = "="c) Then eq = q : Exit For
                Next
                If eq < 0 Then sets.Add(Tx(st, a(0), a(1), ctx)) : Continue For
                Dim lhsTok = st(eq - 1)
                Dim lhs = If(lhsTok.Kind = TK.QIdent, QId(lhsTok.Text), If(lhsTok.Kind = TK.Var, Nothing, NamePart(lhsTok.Text)))
                Dim rhs = Tx(st, eq + 1, a(1), ctx)
                If lhs Is Nothing Then Continue For
                If st(eq).Text.Length = 2 Then rhs = lhs & " " & st(eq).Text(0) & " (" & rhs & ")"
                sets.Add(lhs & " = " & rhs)
            Next
            setText = String.Join(", ", sets)
        End If
        Dim whereParts As New List(Of String)
        Dim fromText As String = Nothing
        If fromAt > 0 Then
            Dim fromEnd = If(whereAt > 0, whereAt, stmtEnd)
            Dim elems = ParseFrom(st, fromAt + 1, fromEnd)
            Dim ti = elems.FindIndex(Function(f) (f.Alias IsNot Nothing AndAlso f.Alias = targetLast) OrElse (f.Alias Is Nothing AndAlso f.NameLast = targetLast))
            If ti < 0 Then ti = elems.FindIndex(Function(f) f.NameLast = targetLast)
            If ti >= 0 Then
                Dim tgt = elems(ti)
                Dim rs = tgt.RefS, re = tgt.RefS
                targetText = TableNameText(st, re, ctx)
                targetAlias = tgt.Alias
                ' inner joins of the chain become comma joins with their conditions in WHERE
                Dim chainStart = ti
                While chainStart > 0 AndAlso Not elems(chainStart).NewChain : chainStart -= 1 : End While
                Dim chainEnd = ti
                While chainEnd + 1 < elems.Count AndAlso Not elems(chainEnd + 1).NewChain : chainEnd += 1 : End While
                Dim items As New List(Of String)
                Dim curItem As New StringBuilder
                For q = 0 To elems.Count - 1
                    Dim f = elems(q)
                    Dim inChain = q >= chainStart AndAlso q <= chainEnd
                    Dim isInner = f.JoinWords = "" OrElse f.JoinWords = "JOIN" OrElse f.JoinWords = "INNER JOIN" OrElse f.JoinWords.StartsWith("CROSS")
                    If q = ti Then
                        If f.OnS >= 0 Then whereParts.Add("(" & Tx(st, f.OnS, f.OnE, ctx) & ")")
                        Continue For
                    End If
                    If f.NewChain OrElse (inChain AndAlso isInner) OrElse curItem.Length = 0 Then
                        If curItem.Length > 0 Then items.Add(curItem.ToString())
                        curItem.Clear()
                        curItem.Append(Tx(st, f.RefS, f.RefE, ctx))
                        If f.OnS >= 0 Then whereParts.Add("(" & Tx(st, f.OnS, f.OnE, ctx) & ")")
                    Else
                        curItem.Append(" " & f.JoinWords & " " & Tx(st, f.RefS, f.RefE, ctx))
                        If f.OnS >= 0 Then curItem.Append(" ON " & Tx(st, f.OnS, f.OnE, ctx))
                    End If
                Next
                If curItem.Length > 0 Then items.Add(curItem.ToString())
                If items.Count > 0 Then fromText = String.Join(", ", items)
            Else
                fromText = Tx(st, fromAt + 1, fromEnd, ctx)
            End If
        End If
        If whereAt > 0 Then whereParts.Insert(0, "(" & Tx(st, whereAt + 1, stmtEnd, ctx) & ")")
        Dim sb As New StringBuilder
        If isUpdate Then
            sb.Append("UPDATE " & targetText & If(targetAlias IsNot Nothing, " AS " & NamePart(targetAlias), "") & " SET " & setText)
            If fromText IsNot Nothing Then sb.Append(" FROM " & fromText)
        Else
            sb.Append("DELETE FROM " & targetText & If(targetAlias IsNot Nothing, " AS " & NamePart(targetAlias), ""))
            If fromText IsNot Nothing Then sb.Append(" USING " & fromText)
        End If
        If whereParts.Count > 0 Then sb.Append(" WHERE " & String.Join(" AND ", whereParts))
        Return sb.ToString()
    End Function

    Private Function FindEndOfName(st As List(Of Tok), k As Integer) As Integer
        Dim j = k
        TableNameText(st, j, New TxContext)
        Return j
    End Function

    ''' <summary>SELECT name = expr (T-SQL's alias form) becomes SELECT expr AS name.</summary>
    Public Function AliasAssignments(st As List(Of Tok)) As List(Of Tok)
        Dim items As New List(Of Integer())
        If SelectListNames(st, items) Is Nothing AndAlso items.Count = 0 Then Return st
        Dim r As List(Of Tok) = Nothing
        For k = items.Count - 1 To 0 Step -1
            Dim a = items(k)(0), b = items(k)(1)
            If b - a >= 3 AndAlso (st(a).Kind = TK.Word OrElse st(a).Kind = TK.QIdent OrElse st(a).Kind = TK.Str) AndAlso st(a + 1).IsOp("=") Then
                If r Is Nothing Then r = New List(Of Tok)(st)
                Dim aliasTok = If(st(a).Kind = TK.Str, New Tok(TK.QIdent, st(a).Text), st(a))
                r.Insert(b, aliasTok)
                r.Insert(b, New Tok(TK.Word, "AS"))
                r.RemoveRange(a, 2)
            End If
        Next
        Return If(r, st)
    End Function

    ''' <summary>Result column names as SQL Server gives them: "" for an expression without alias, else the alias or column as written.</summary>
    Public Function SelectListNames(st As List(Of Tok)) As List(Of String)
        Return SelectListNames(st, Nothing)
    End Function

    ''' <summary>Also gives each item's token range (items is filled when given).</summary>
    Public Function SelectListNames(st As List(Of Tok), items As List(Of Integer())) As List(Of String)
        Dim selAt = FindWord(st, 0, st.Count, "SELECT")
        If selAt < 0 Then Return Nothing
        Dim s = selAt + 1
        If s < st.Count AndAlso st(s).IsWord("DISTINCT", "ALL") Then s += 1
        If s < st.Count AndAlso st(s).IsWord("TOP") Then
            s += 1
            If s < st.Count AndAlso st(s).Kind = TK.LParen Then s = MatchParen(st, s) + 1 Else s += 1
            If s < st.Count AndAlso st(s).IsWord("PERCENT") Then s += 1
        End If
        Dim e = FindWord(st, s, st.Count, "FROM", "INTO", "WHERE", "GROUP", "ORDER", "UNION", "HAVING", "EXCEPT", "INTERSECT", "OPTION", "FOR")
        If e < 0 Then e = st.Count
        Dim r As New List(Of String)
        For Each it In SplitCommas(st, s, e)
            Dim a = it(0), b = it(1)
            If items IsNot Nothing Then items.Add(it)
            If b <= a Then Return Nothing
            If st(b - 1).IsOp("*") Then Return Nothing
            ' alias = expr
            If b - a >= 3 AndAlso (st(a).Kind = TK.Word OrElse st(a).Kind = TK.QIdent OrElse st(a).Kind = TK.Str) AndAlso st(a + 1).IsOp("=") AndAlso Not st(a).Text.StartsWith("@") Then
                r.Add(st(a).Text) : Continue For
            End If
            Dim lastT = st(b - 1)
            Dim isName = (lastT.Kind = TK.Word AndAlso Not Keywords.Contains(lastT.Text)) OrElse lastT.Kind = TK.QIdent OrElse (lastT.Kind = TK.Str AndAlso b - a >= 2)
            If isName AndAlso b - a >= 2 Then
                Dim prevT = st(b - 2)
                If prevT.Kind = TK.Dot Then
                    ' a.b: check that all is a chain
                    Dim chain = True
                    For q = a To b - 1
                        If Not (st(q).Kind = TK.Dot OrElse st(q).Kind = TK.Word OrElse st(q).Kind = TK.QIdent) Then chain = False
                    Next
                    r.Add(If(chain, lastT.Text, ""))
                Else
                    r.Add(lastT.Text)
                End If
            ElseIf isName AndAlso lastT.Kind <> TK.Str Then
                r.Add(lastT.Text)
            Else
                r.Add("")
            End If
        Next
        Return r
    End Function
End Module
