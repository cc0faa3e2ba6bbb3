' Stand-in for Microsoft SQL Server: one client connection. Logs in, runs SQL batches, RPCs and
' transaction requests on its own PostgreSQL session (catalog = schema first on the search_path).
Imports System.IO
Imports System.Net.Sockets
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Serves one client connection of a SQL Server look-alike over TDS, or, when built from a catalog
''' name, loads schema files without a client. Run reads each message, answers prelogin and login,
''' then passes SQL batches, RPC calls and transaction requests to handlers that write reply tokens
''' into the shared buffer w, which is sent once the request is handled. Batches are split into
''' statements. IF, WHILE, BEGIN/END and TRY blocks are walked here, while every other statement
''' goes through Translator to PostgreSQL on this session's own connection, with the T-SQL variables
''' kept in vars and bound as parameters. The current catalog is a PostgreSQL schema placed first on
''' search_path, and a row in tsql.sessions records it until Close.
''' </summary>
Public Class SqlVar
    Public Type As SqlTypeInfo
    Public Value As Object = DBNull.Value
End Class

''' <summary>An error to report to the client as SQL Server would.</summary>
Public Class TsqlError
    Inherits Exception
    Public Number As Integer
    Public Severity As Integer
    Public Sub New(number As Integer, msg As String, Optional severity As Integer = 16)
        MyBase.New(msg)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

Public Class ReturnSignal
    Inherits Exception
End Class

Public Class ProcArg
    Public Name As String          ' without @, lower case; "" when positional
    Public SqlFn As Func(Of TxContext, String) ' translates the expression when the call uses it
    Public IsOutput As Boolean
    Public TargetVar As String     ' batch EXEC: the variable that receives the OUTPUT value
End Class

Public Class Session
    Public Shared DataSource As NpgsqlDataSource
    Public Shared Password As String = "sa"
    Public Shared Verbose As Boolean

    Private io As TdsIO
    Private client As TcpClient
    Private pg As NpgsqlConnection
    Public Catalog As String = "master"
    Private loginCatalog As String = "master"
    Private appName As String = ""
    Private inTran As Boolean
    Private tranId As Long
    Private vars As New Dictionary(Of String, SqlVar)
    Private lastRowCount As Long
    Private w As New TokenWriter
    Private doneToken As Integer = &HFD
    Private noCount As Boolean
    Private tdsVersion As UInteger = &H74000004UI
    Public Errors As New List(Of String)

    Public Sub New(c As TcpClient)
        client = c
        client.NoDelay = True
        io = New TdsIO(c.GetStream())
    End Sub

    ''' <summary>A session without a client, for loading schema files.</summary>
    Public Sub New(catalogName As String)
        pg = DataSource.OpenConnection()
        SetCatalog(catalogName, False)
    End Sub

    Public Sub Close()
        Try
            If pg IsNot Nothing Then
                Using cmd As New NpgsqlCommand("DELETE FROM tsql.sessions WHERE pid = pg_backend_pid()", pg)
                    cmd.ExecuteNonQuery()
                End Using
                pg.Dispose()
            End If
        Catch
        End Try
        pg = Nothing
    End Sub

    Private Sub Log(s As String)
        If Verbose Then Console.Error.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " [" & appName & "] " & s)
    End Sub

    ' ------------------------------------------------------------ connection loop

    Public Sub Run()
        Try
            Do
                Dim m = io.ReadMessage()
                If m Is Nothing Then Exit Do
                w = New TokenWriter
                If (m.Status And &H18) <> 0 AndAlso pg IsNot Nothing Then ResetConnection((m.Status And &H10) <> 0)
                Select Case m.Type
                    Case &H12 : Prelogin()
                    Case &H10
                        If Not Login(m.Data) Then Exit Do
                    Case &H1 : SqlBatch(m.Data)
                    Case &H3 : Rpc(m.Data)
                    Case &HE : TransactionManager(m.Data)
                    Case &H6
                        w.Done(&HFD, &H20, 0, 0)
                        io.SendMessage(4, w.Buf.ToArray())
                    Case Else
                        Log("unknown message type " & m.Type)
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("session error: " & ex.ToString())
        Finally
            Close()
            client.Close()
        End Try
    End Sub

    Private Sub Prelogin()
        Dim opts As New TokenWriter
        Dim data As Byte()() = {New Byte() {10, 50, &HF, &HA0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim off = data.Length * 5 + 1
        For k = 0 To data.Length - 1
            opts.U8(k) : opts.U8(off >> 8) : opts.U8(off And &HFF) : opts.U8(data(k).Length >> 8) : opts.U8(data(k).Length And &HFF)
            off += data(k).Length
        Next
        opts.U8(&HFF)
        For Each d In data
            opts.Bytes(d)
        Next
        io.SendMessage(4, opts.Buf.ToArray())
    End Sub

    Private Function Login(d As Byte()) As Boolean
        Dim r As New TdsReader(d)
        r.Pos = 4
        tdsVersion = CUInt(r.U32())
        Dim packetSize = CInt(r.U32())
        Dim field = Function(at As Integer) As String
                        Dim o = BitConverter.ToUInt16(d, at), l = BitConverter.ToUInt16(d, at + 2)
                        Return Encoding.Unicode.GetString(d, o, l * 2)
                    End Function
        Dim user = field(40)
        Dim po = BitConverter.ToUInt16(d, 44), pl = BitConverter.ToUInt16(d, 46)
        Dim pw(pl * 2 - 1) As Byte
        For k = 0 To pl * 2 - 1
            Dim b = d(po + k) Xor &HA5
            pw(k) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim password = Encoding.Unicode.GetString(pw)
        appName = field(48)
        Dim db = field(68)
        ' Only the login sa is accepted, with the single password from Session.Password compared
        ' case-sensitively. SQL Server checks the name against its own logins, so here any other
        ' login fails with 18456.
        If Not user.Equals("sa", StringComparison.OrdinalIgnoreCase) OrElse password <> Session.Password Then
            w.InfoOrError(True, 18456, 1, 14, "Login failed for user '" & user & "'.", "STANDIN", "", 1)
            w.Done(&HFD, 2, 0, 0)
            io.SendMessage(4, w.Buf.ToArray())
            Return False
        End If
        If db = "" Then db = "master"
        Try
            pg = DataSource.OpenConnection()
            Using cmd As New NpgsqlCommand("SELECT set_config('application_name', $1, false)", pg)
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = Left(appName, 60)})
                cmd.ExecuteNonQuery()
            End Using
            SetCatalog(db, False)
        Catch ex As TsqlError
            w.InfoOrError(True, ex.Number, 1, ex.Severity, ex.Message, "STANDIN", "", 1)
            w.Done(&HFD, 2, 0, 0)
            io.SendMessage(4, w.Buf.ToArray())
            Return False
        End Try
        loginCatalog = db
        w.EnvChange(1, db, "master")
        w.InfoOrError(False, 5701, 2, 0, "Changed database context to '" & db & "'.", "STANDIN", "", 1)
        w.EnvChangeBin(7, TokenWriter.Collation, New Byte() {})
        w.EnvChange(2, "us_english", "")
        ' LOGINACK
        Dim la As New TokenWriter
        la.U8(1)
        la.U8(CInt(tdsVersion >> 24)) : la.U8(CInt((tdsVersion >> 16) And &HFF)) : la.U8(CInt((tdsVersion >> 8) And &HFF)) : la.U8(CInt(tdsVersion And &HFF))
        la.BVarchar("Microsoft SQL Server")
        la.U8(10) : la.U8(50) : la.U8(&HF) : la.U8(&HA0)
        w.U8(&HAD) : w.U16(CInt(la.Buf.Length)) : w.Bytes(la.Buf.ToArray())
        If packetSize < 512 OrElse packetSize > 32767 Then packetSize = 4096
        w.EnvChange(4, packetSize.ToString(), "4096")
        w.Done(&HFD, 0, 0, 0)
        io.SendMessage(4, w.Buf.ToArray())
        io.PacketSize = packetSize
        Log("login " & db & " tds " & tdsVersion.ToString("X8"))
        Return True
    End Function

    ''' <summary>Makes a catalog current: its schema first on the search path.</summary>
    Private Sub SetCatalog(db As String, sendEnv As Boolean)
        Dim schema = db.ToLowerInvariant()
        Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_namespace WHERE nspname = $1", pg)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = schema})
            If CLng(cmd.ExecuteScalar()) = 0 Then
                Throw New TsqlError(4060, "Cannot open database """ & db & """ requested by the login. The login failed.", 11)
            End If
        End Using
        Using cmd As New NpgsqlCommand("SELECT set_config('search_path', quote_ident($1) || ', tsql, public', false)", pg)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = schema})
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As New NpgsqlCommand("INSERT INTO tsql.sessions (pid, dbname, login) VALUES (pg_backend_pid(), $1, 'sa') ON CONFLICT (pid) DO UPDATE SET dbname = EXCLUDED.dbname", pg)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = schema})
            cmd.ExecuteNonQuery()
        End Using
        If sendEnv AndAlso Not db.Equals(Catalog, StringComparison.OrdinalIgnoreCase) Then w.EnvChange(1, db, Catalog)
        Catalog = db
    End Sub

    Private Sub ResetConnection(keepTran As Boolean)
        vars.Clear()
        noCount = False
        Try
            If inTran AndAlso Not keepTran Then
                Exec("ROLLBACK")
                inTran = False
            End If
            If Not inTran Then Exec("DISCARD TEMP; RESET DateStyle")
            SetCatalog(loginCatalog, True)
        Catch ex As Exception
            Log("reset: " & ex.Message)
        End Try
        ' ENVCHANGE reset-connection acknowledgement
        w.U8(&HE3) : w.U16(3) : w.U8(18) : w.U8(0) : w.U8(0)
    End Sub

    Private Sub Exec(sql As String)
        Using cmd As New NpgsqlCommand(sql, pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ------------------------------------------------------------ requests

    Private Sub SqlBatch(d As Byte())
        Dim r As New TdsReader(d)
        If tdsVersion >= &H72000000UI Then r.SkipAllHeaders()
        Dim text = Encoding.Unicode.GetString(d, r.Pos, d.Length - r.Pos)
        vars = New Dictionary(Of String, SqlVar)
        doneToken = &HFD
        RunBatchReporting(text)
        w.Done(&HFD, 0, 0, 0)
        io.SendMessage(4, w.Buf.ToArray())
    End Sub

    ''' <summary>Runs a batch; an error becomes an ERROR token and ends the batch.</summary>
    Private Function RunBatchReporting(text As String) As Boolean
        ' Any error ends the rest of the batch. For many errors, such as a duplicate key, SQL
        ' Server ends only the failing statement and goes on with the next one.
        Try
            RunBatch(text)
            Return True
        Catch ex As ReturnSignal
            Return True
        Catch ex As Exception
            ReportError(ex, text)
            Return False
        End Try
    End Function

    Private Sub ReportError(ex As Exception, text As String)
        ' An error with no mapping below keeps number 50000 and PostgreSQL's own message text.
        ' Clients that test SQL Server error numbers or wording therefore see values other than
        ' SQL Server would send.
        Dim num = 50000, sev = 16
        Dim msg = ex.Message
        If TypeOf ex Is TsqlError Then
            num = CType(ex, TsqlError).Number : sev = CType(ex, TsqlError).Severity
        ElseIf TypeOf ex Is PostgresException Then
            Dim pe = CType(ex, PostgresException)
            msg = pe.MessageText
            If pe.Detail IsNot Nothing AndAlso pe.SqlState = "23505" Then msg &= " " & pe.Detail
            Select Case pe.SqlState
                Case "42P01" : num = 208
                Case "42703" : num = 207
                Case "42601" : num = 102
                Case "23505" : num = 2627
                Case "23502" : num = 515
                Case "23503" : num = 547
                Case "22P02", "22007", "22008" : num = 245
                Case "22012" : num = 8134
                Case "42P07" : num = 2714
                Case "42883" : num = 195
                Case "42702" : num = 209
                Case "22001" : num = 8152
                Case "22003" : num = 8115
            End Select
        ElseIf TypeOf ex Is NpgsqlException AndAlso ex.InnerException IsNot Nothing Then
            msg = ex.InnerException.Message
        End If
        Errors.Add(num & ": " & msg)
        Console.Error.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " [" & appName & "/" & Catalog & "] error " & num & ": " & msg & vbLf & "  batch: " & text.Replace(vbCr, " ").Replace(vbLf, " ") & If(lastPgSql IsNot Nothing, vbLf & "  pg: " & lastPgSql, ""))
        w.InfoOrError(True, num, 1, sev, msg, "STANDIN", "", 1)
        w.Done(doneToken, &H2 Or &H1, 0, 0)
        If inTran Then
            Try
                Exec("ROLLBACK TO SAVEPOINT tsql_stmt")
            Catch
            End Try
        End If
    End Sub

    Private lastPgSql As String

    Public Sub RunBatch(text As String)
        Dim stmts = Lexer.SplitStatements(Lexer.Lex(text))
        ExecRange(stmts, 0, stmts.Count)
    End Sub

    ''' <summary>Loads a T-SQL file batch by batch (GO lines); returns the errors.</summary>
    Public Function LoadTsql(text As String) As List(Of String)
        Dim batches = Text_Split(text)
        For Each b In batches
            vars = New Dictionary(Of String, SqlVar)
            RunBatchReporting(b)
        Next
        Using c As New NpgsqlCommand("SELECT tsql.resync_identity($1)", pg)
            c.Parameters.Add(New NpgsqlParameter With {.Value = Catalog.ToLowerInvariant()})
            c.ExecuteNonQuery()
        End Using
        Return Errors
    End Function

    Private Shared Function Text_Split(text As String) As List(Of String)
        Dim r As New List(Of String)
        Dim sb As New StringBuilder
        For Each line In text.Replace(vbCrLf, vbLf).Split(vbLf(0))
            If line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                r.Add(sb.ToString()) : sb.Clear()
            Else
                sb.Append(line).Append(vbLf)
            End If
        Next
        r.Add(sb.ToString())
        Return r
    End Function

    Private Function IsAlone(st As List(Of Tok), word As String) As Boolean
        Return st.Count = 1 AndAlso st(0).IsWord(word)
    End Function

    Private Function MatchingEnd(stmts As List(Of List(Of Tok)), k As Integer) As Integer
        Dim d = 0
        For j = k To stmts.Count - 1
            If IsAlone(stmts(j), "BEGIN") OrElse (stmts(j).Count = 2 AndAlso stmts(j)(0).IsWord("BEGIN") AndAlso stmts(j)(1).IsWord("TRY", "CATCH")) Then d += 1
            If IsAlone(stmts(j), "END") OrElse (stmts(j).Count = 2 AndAlso stmts(j)(0).IsWord("END") AndAlso stmts(j)(1).IsWord("TRY", "CATCH")) Then
                d -= 1
                If d = 0 Then Return j
            End If
        Next
        Return stmts.Count - 1
    End Function

    ''' <summary>Index after the statement unit at k (a block, an IF with its ELSE, a WHILE).</summary>
    Private Function UnitEnd(stmts As List(Of List(Of Tok)), k As Integer) As Integer
        If k >= stmts.Count Then Return k
        Dim st = stmts(k)
        If IsAlone(st, "BEGIN") Then Return MatchingEnd(stmts, k) + 1
        If st(0).IsWord("IF") Then
            Dim e = UnitEnd(stmts, k + 1)
            If e < stmts.Count AndAlso IsAlone(stmts(e), "ELSE") Then e = UnitEnd(stmts, e + 1)
            Return e
        End If
        If st(0).IsWord("WHILE") Then Return UnitEnd(stmts, k + 1)
        Return k + 1
    End Function

    Private Sub ExecRange(stmts As List(Of List(Of Tok)), s As Integer, e As Integer)
        Dim i = s
        While i < e
            Dim st = stmts(i)
            If st(0).IsWord("IF") Then
                Dim cond = EvalCondition(st, 1)
                Dim bodyEnd = UnitEnd(stmts, i + 1)
                Dim elseEnd = bodyEnd
                If bodyEnd < e AndAlso IsAlone(stmts(bodyEnd), "ELSE") Then elseEnd = UnitEnd(stmts, bodyEnd + 1)
                If cond Then
                    ExecRange(stmts, i + 1, bodyEnd)
                ElseIf elseEnd > bodyEnd Then
                    ExecRange(stmts, bodyEnd + 1, elseEnd)
                End If
                i = elseEnd
            ElseIf st(0).IsWord("WHILE") Then
                Dim bodyEnd = UnitEnd(stmts, i + 1)
                Dim guard = 0
                ' The loop stops silently after 1,000,000 iterations even while the condition
                ' still holds. SQL Server has no such cap and runs a WHILE until its condition
                ' fails.
                While EvalCondition(st, 1) AndAlso guard < 1000000
                    ExecRange(stmts, i + 1, bodyEnd)
                    guard += 1
                End While
                i = bodyEnd
            ElseIf IsAlone(st, "BEGIN") Then
                Dim en = MatchingEnd(stmts, i)
                ExecRange(stmts, i + 1, en)
                i = en + 1
            ElseIf IsAlone(st, "END") OrElse IsAlone(st, "ELSE") Then
                i += 1
            ElseIf st.Count = 2 AndAlso st(0).IsWord("BEGIN", "END") AndAlso st(1).IsWord("TRY", "CATCH") Then
                ' TRY/CATCH: the CATCH block is skipped (an error ends the batch)
                If st(0).IsWord("BEGIN") AndAlso st(1).IsWord("CATCH") Then
                    Dim en = MatchingEnd(stmts, i)
                    i = en + 1
                Else
                    i += 1
                End If
            Else
                ' in a transaction an error undoes only the statement, as on SQL Server
                Dim wasTran = inTran
                If wasTran Then Exec("SAVEPOINT tsql_stmt")
                ExecStatement(st)
                If wasTran AndAlso inTran Then Exec("RELEASE SAVEPOINT tsql_stmt")
                i += 1
            End If
        End While
    End Sub

    Private Function NewCtx() As TxContext
        Return New TxContext With {.RowCount = lastRowCount, .TranCount = If(inTran, 1, 0)}
    End Function

    Private Function EvalCondition(st As List(Of Tok), from As Integer) As Boolean
        If inTran Then Exec("SAVEPOINT tsql_stmt")
        Dim ctx = NewCtx()
        Dim cond = Translator.Tx(st, from, st.Count, ctx)
        Dim v = Scalar("SELECT CASE WHEN " & cond & " THEN 1 ELSE 0 END", ctx)
        If inTran Then Exec("RELEASE SAVEPOINT tsql_stmt")
        Return v IsNot Nothing AndAlso Not TypeOf v Is DBNull AndAlso Convert.ToInt32(v) = 1
    End Function

    ' ------------------------------------------------------------ PostgreSQL commands

    ''' <summary>
    ''' Opens a reader on translated SQL. String values go as untyped literals; where PostgreSQL cannot
    ''' type such a parameter (SELECT @p) the statement runs again with them as text.
    ''' </summary>
    Private Function Reader(sql As String, ctx As TxContext, ByRef c As NpgsqlCommand) As NpgsqlDataReader
        c = Cmd(sql, ctx)
        If c.Parameters.Count = 0 OrElse Not c.Parameters.Any(Function(p) p.NpgsqlDbType = NpgsqlDbType.Unknown) Then Return c.ExecuteReader()
        If inTran Then Exec("SAVEPOINT tsql_try")
        Try
            Return c.ExecuteReader()
        Catch ex As PostgresException When ex.SqlState = "42P18" OrElse ex.SqlState = "42725"
            c.Dispose()
            If inTran Then Exec("ROLLBACK TO SAVEPOINT tsql_try")
            c = Cmd(sql, ctx, True)
            Return c.ExecuteReader()
        End Try
    End Function

    Private Function Cmd(sql As String, ctx As TxContext, Optional textStrings As Boolean = False) As NpgsqlCommand
        lastPgSql = sql
        Log("pg: " & sql)
        Dim c As New NpgsqlCommand(sql, pg)
        c.CommandTimeout = 0
        If ctx IsNot Nothing Then
            For Each name In ctx.Params
                If Not vars.ContainsKey(name) Then Throw New TsqlError(137, "Must declare the scalar variable ""@" & name & """.", 15)
                Dim p = ToParam(vars(name))
                If textStrings AndAlso p.NpgsqlDbType = NpgsqlDbType.Unknown Then p.NpgsqlDbType = NpgsqlDbType.Text
                c.Parameters.Add(p)
            Next
        End If
        Return c
    End Function

    Private Shared Function ToParam(v As SqlVar) As NpgsqlParameter
        Dim p As New NpgsqlParameter
        Dim val = v.Value
        If val Is Nothing OrElse TypeOf val Is DBNull Then
            p.Value = DBNull.Value
            Select Case If(v.Type IsNot Nothing, v.Type.Family, "char")
                Case "int" : p.NpgsqlDbType = If(v.Type.PgType = "bigint", NpgsqlDbType.Bigint, NpgsqlDbType.Integer)
                Case "numeric" : p.NpgsqlDbType = NpgsqlDbType.Numeric
                Case "float" : p.NpgsqlDbType = NpgsqlDbType.Double
                Case "bit" : p.NpgsqlDbType = NpgsqlDbType.Boolean
                Case "datetime" : p.NpgsqlDbType = NpgsqlDbType.Timestamp
                Case "date" : p.NpgsqlDbType = NpgsqlDbType.Date
                Case "binary" : p.NpgsqlDbType = NpgsqlDbType.Bytea
                Case "guid" : p.NpgsqlDbType = NpgsqlDbType.Uuid
                Case Else : p.NpgsqlDbType = NpgsqlDbType.Unknown
            End Select
            Return p
        End If
        Select Case True
            Case TypeOf val Is String : p.NpgsqlDbType = NpgsqlDbType.Unknown : p.Value = val
            Case TypeOf val Is Byte : p.NpgsqlDbType = NpgsqlDbType.Smallint : p.Value = CShort(CByte(val))
            Case TypeOf val Is Short : p.NpgsqlDbType = NpgsqlDbType.Smallint : p.Value = val
            Case TypeOf val Is Integer : p.NpgsqlDbType = NpgsqlDbType.Integer : p.Value = val
            Case TypeOf val Is Long : p.NpgsqlDbType = NpgsqlDbType.Bigint : p.Value = val
            Case TypeOf val Is Decimal : p.NpgsqlDbType = NpgsqlDbType.Numeric : p.Value = val
            Case TypeOf val Is Double : p.NpgsqlDbType = NpgsqlDbType.Double : p.Value = val
            Case TypeOf val Is Single : p.NpgsqlDbType = NpgsqlDbType.Real : p.Value = val
            Case TypeOf val Is Boolean : p.NpgsqlDbType = NpgsqlDbType.Boolean : p.Value = val
            Case TypeOf val Is DateTime : p.NpgsqlDbType = NpgsqlDbType.Timestamp : p.Value = DateTime.SpecifyKind(CType(val, DateTime), DateTimeKind.Unspecified)
            Case TypeOf val Is Byte() : p.NpgsqlDbType = NpgsqlDbType.Bytea : p.Value = val
            Case TypeOf val Is Guid : p.NpgsqlDbType = NpgsqlDbType.Uuid : p.Value = val
            Case Else : p.NpgsqlDbType = NpgsqlDbType.Unknown : p.Value = TokenWriter.ToText(val)
        End Select
        Return p
    End Function

    Private Function Scalar(sql As String, ctx As TxContext) As Object
        Dim c As NpgsqlCommand = Nothing
        Try
            Using rd = Reader(sql, ctx, c)
                If rd.FieldCount > 0 AndAlso rd.Read() Then Return rd.GetValue(0)
                Return Nothing
            End Using
        Finally
            If c IsNot Nothing Then c.Dispose()
        End Try
    End Function

    ''' <summary>Runs translated SQL; result sets go to the client with DONE tokens.</summary>
    Private Sub RunAndSend(sql As String, ctx As TxContext, st As List(Of Tok), curCmd As Integer, Optional names As List(Of String) = Nothing)
        Dim affected As Long = -1
        Dim sent = False
        Dim c As NpgsqlCommand = Nothing
        Using rd = Reader(sql, ctx, c)
            Using c
                Dim first = True
                Do
                    If rd.FieldCount > 0 Then
                        Dim n = SendResultSet(rd, If(first, names, Nothing), st)
                        lastRowCount = n
                        sent = True
                        first = False
                    End If
                Loop While rd.NextResult()
                affected = rd.RecordsAffected
            End Using
        End Using
        For Each x In ctx.Extra
            Exec(x)
        Next
        If Not sent Then
            If curCmd <> 0 AndAlso affected >= 0 Then
                lastRowCount = affected
                w.Done(doneToken, If(noCount, 0, &H10) Or 1, curCmd, affected)
            Else
                w.Done(doneToken, 1, curCmd, 0)
            End If
        End If
    End Sub

    Private Function SendResultSet(rd As NpgsqlDataReader, names As List(Of String), st As List(Of Tok)) As Long
        Dim n = rd.FieldCount
        ' Every row is read into memory before anything is sent, so the client sees no row until
        ' the query has finished. SQL Server streams rows as they are produced.
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim row(n - 1) As Object
            For k = 0 To n - 1
                If rd.IsDBNull(k) Then
                    row(k) = DBNull.Value
                Else
                    Try
                        row(k) = rd.GetValue(k)
                    Catch ex As Exception
                        Try
                            row(k) = rd.GetFieldValue(Of String)(k)
                        Catch
                            row(k) = DBNull.Value
                        End Try
                    End Try
                End If
            Next
            rows.Add(row)
        End While
        ' original spelling of the names in the statement
        Dim spelled As New Dictionary(Of String, String)
        If st IsNot Nothing Then
            For Each t In st
                If (t.Kind = TK.Word OrElse t.Kind = TK.QIdent) AndAlso Not spelled.ContainsKey(t.Text.ToLowerInvariant()) Then spelled(t.Text.ToLowerInvariant()) = t.Text
            Next
        End If
        Dim useNames = names IsNot Nothing AndAlso names.Count = n
        ' tinyint columns (domain tsql.tinyint over smallint) go out as tinyint
        Dim tiny(n - 1) As Boolean
        Try
            For k = 0 To n - 1
                If rd.GetFieldType(k) Is GetType(Short) Then
                    Dim schema = rd.GetColumnSchema()
                    Dim tinyNames As HashSet(Of String) = Nothing
                    For q = 0 To n - 1
                        tiny(q) = IsTinyint(schema(q).TableOID, CInt(If(schema(q).ColumnAttributeNumber, 0S)))
                        ' an expression over a tinyint column (ISNULL(col, '')) stays tinyint
                        If Not tiny(q) AndAlso schema(q).TableOID = 0 AndAlso useNames AndAlso selectItems IsNot Nothing AndAlso rd.GetFieldType(q) Is GetType(Short) Then
                            If tinyNames Is Nothing Then tinyNames = TinyintColumns()
                            For p = selectItems(q)(0) To selectItems(q)(1) - 1
                                If (st(p).Kind = TK.Word OrElse st(p).Kind = TK.QIdent) AndAlso tinyNames.Contains(st(p).Text.ToLowerInvariant()) Then tiny(q) = True
                            Next
                        End If
                    Next
                    Exit For
                End If
            Next
        Catch
        End Try
        Dim cols As New List(Of TdsColumn)
        For k = 0 To n - 1
            Dim c As New TdsColumn
            Dim pgName = rd.GetName(k)
            If useNames Then
                c.Name = names(k)
            ElseIf pgName = "?column?" Then
                c.Name = ""
            Else
                c.Name = If(spelled.ContainsKey(pgName), spelled(pgName), pgName)
            End If
            Dim ft As Type
            Try
                ft = rd.GetFieldType(k)
            Catch
                ft = GetType(String)
            End Try
            Dim tn = ""
            Try
                tn = rd.GetDataTypeName(k)
            Catch
            End Try
            Select Case True
                Case ft Is GetType(Short) : c.Kind = If(tiny(k), "int1", "int2")
                Case ft Is GetType(Integer) : c.Kind = "int4"
                Case ft Is GetType(Long) : c.Kind = "int8"
                Case ft Is GetType(Byte) : c.Kind = "int1"
                Case ft Is GetType(Decimal)
                    c.Kind = "decimal"
                    ' The scale is the largest found among the returned values, capped at 20. SQL
                    ' Server reports the scale declared for the column or expression type.
                    Dim sc = 0
                    For Each row In rows
                        If TypeOf row(k) Is Decimal Then sc = Math.Max(sc, (Decimal.GetBits(CDec(row(k)))(3) >> 16) And &HFF)
                    Next
                    c.Scale = CByte(Math.Min(sc, 20))
                Case ft Is GetType(Double) : c.Kind = "float8"
                Case ft Is GetType(Single) : c.Kind = "float4"
                Case ft Is GetType(Boolean) : c.Kind = "bit"
                ' Date-only values and values with an offset both go out as datetime. SQL Server
                ' reports date and datetimeoffset columns under their own types.
                Case ft Is GetType(DateTime), ft Is GetType(DateTimeOffset), ft Is GetType(DateOnly) : c.Kind = "datetime"
                Case ft Is GetType(Byte()) : c.Kind = "varbinarymax"
                Case ft Is GetType(Guid) : c.Kind = "guid"
                Case Else
                    ' Every other column goes out as nvarchar(4000), or as nvarchar(max) once a
                    ' value is longer than 4000 characters, whatever type it was declared with.
                    ' SQL Server reports char, varchar and nchar columns and their lengths as
                    ' declared.
                    Dim maxLen = 1
                    For Each row In rows
                        If Not TypeOf row(k) Is DBNull Then maxLen = Math.Max(maxLen, TokenWriter.ToText(row(k)).Length)
                    Next
                    If maxLen <= 4000 Then
                        c.Kind = "nvarchar" : c.MaxChars = 4000
                    Else
                        c.Kind = "nvarcharmax"
                    End If
            End Select
            cols.Add(c)
        Next
        ' the whole result set is encoded first, so that a value that cannot be sent leaves no half result
        Dim rw As New TokenWriter
        rw.ColMetadata(cols)
        For Each row In rows
            rw.U8(&HD1)
            For k = 0 To n - 1
                rw.Value(cols(k), row(k))
            Next
        Next
        w.Bytes(rw.Buf.ToArray())
        w.Done(doneToken, &H10 Or 1, &HC1, rows.Count)
        Return rows.Count
    End Function

    Private selectItems As List(Of Integer())

    ''' <summary>Names of the tinyint columns of the current catalog.</summary>
    Private Function TinyintColumns() As HashSet(Of String)
        Dim r As New HashSet(Of String)
        Using c = DataSource.OpenConnection()
            Using cmd As New NpgsqlCommand("SELECT DISTINCT a.attname::text FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace " &
                                           "WHERE n.nspname = $1 AND a.atttypid = 'tsql.tinyint'::regtype AND NOT a.attisdropped", c)
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = Catalog.ToLowerInvariant()})
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        r.Add(rd.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    Private Shared ReadOnly tinyCache As New System.Collections.Concurrent.ConcurrentDictionary(Of Long, Boolean)

    ''' <summary>Whether a table column is of the domain tsql.tinyint (looked up once per column).</summary>
    Private Shared Function IsTinyint(tableOid As UInteger, attnum As Integer) As Boolean
        If tableOid = 0 OrElse attnum <= 0 Then Return False
        Dim key = (CLng(tableOid) << 16) Or attnum
        Dim r As Boolean
        If tinyCache.TryGetValue(key, r) Then Return r
        Using c = DataSource.OpenConnection()
            Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_attribute WHERE attrelid = $1 AND attnum = $2 AND atttypid = 'tsql.tinyint'::regtype", c)
                cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Oid, .Value = tableOid})
                cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Smallint, .Value = CShort(attnum)})
                r = CLng(cmd.ExecuteScalar()) > 0
            End Using
        End Using
        tinyCache(key) = r
        Return r
    End Function

    ' ------------------------------------------------------------ statements

    Private Sub ExecStatement(st As List(Of Tok))
        Dim u = st(0).U
        Select Case u
            Case "DECLARE" : Declare_(st) : Return
            Case "SET" : Set_(st) : Return
            Case "PRINT"
                Dim ctx = NewCtx()
                Dim v = Scalar("SELECT (" & Translator.Tx(st, 1, st.Count, ctx) & ")::text", ctx)
                w.InfoOrError(False, 0, 1, 0, If(TypeOf v Is DBNull, "", CStr(v)), "STANDIN", "", 1)
                Return
            Case "RETURN" : Throw New ReturnSignal()
            Case "USE"
                SetCatalog(st(1).Text, True)
                w.InfoOrError(False, 5701, 2, 0, "Changed database context to '" & Catalog & "'.", "STANDIN", "", 1)
                w.Done(doneToken, 1, 0, 0)
                Return
            Case "EXEC", "EXECUTE" : ExecProc(st) : Return
            Case "BEGIN", "COMMIT", "ROLLBACK", "SAVE"
                If st.Count = 1 OrElse st(1).IsWord("TRAN", "TRANSACTION", "WORK") Then
                    ' SAVE TRAN only sends DONE, and ROLLBACK TRAN with a savepoint name still
                    ' rolls back the whole transaction. SQL Server creates the savepoint and rolls
                    ' back only as far as it.
                    If u = "BEGIN" Then BeginTran() Else If u = "COMMIT" Then EndTran(True) Else If u = "ROLLBACK" Then EndTran(False)
                    w.Done(doneToken, 1, 0, 0)
                    Return
                End If
            Case "RAISERROR", "THROW"
                Dim ctx = NewCtx()
                Dim a = Translator.SplitCommas(st, If(st.Count > 1 AndAlso st(1).Kind = TK.LParen, 2, 1), If(st.Count > 1 AndAlso st(1).Kind = TK.LParen, Translator.MatchParen(st, 1), st.Count))
                Dim msg = If(a.Count > 0, Scalar("SELECT (" & Translator.Tx(st, a(0)(0), a(0)(1), ctx) & ")::text", ctx), "error")
                ' Both statements raise error 50000 at severity 16, using only the first argument
                ' as the text. SQL Server uses THROW's own error number and RAISERROR's severity,
                ' and a RAISERROR of severity 10 or less only sends a message without ending the
                ' batch.
                Throw New TsqlError(50000, CStr(msg))
            Case "GRANT", "DENY", "REVOKE"
                ' Permission statements are accepted and ignored, whereas SQL Server would change
                ' the permissions.
                w.Done(doneToken, 1, 0, 0) : Return
            Case "CREATE", "ALTER"
                If st.Count > 1 AndAlso st(1).IsWord("PROCEDURE", "PROC", "FUNCTION", "TRIGGER") Then
                    Throw New TsqlError(50000, "The SQL Server stand-in does not run T-SQL procedures, functions or triggers; load them as PostgreSQL (.pg.sql)")
                End If
            Case "SELECT"
                Dim k = 1
                If k < st.Count AndAlso st(k).IsWord("DISTINCT", "ALL") Then k += 1
                If k < st.Count AndAlso st(k).IsWord("TOP") Then k += If(k + 1 < st.Count AndAlso st(k + 1).Kind = TK.LParen, Translator.MatchParen(st, k + 1) - k + 1, 2)
                If k + 1 < st.Count AndAlso st(k).Kind = TK.Var AndAlso st(k + 1).Kind = TK.Op AndAlso st(k + 1).Text.EndsWith("=") Then
                    AssignSelect(st, k) : Return
                End If
        End Select
        Dim ctx2 = NewCtx()
        Dim sql = Translator.TranslateStatement(st, ctx2)
        If sql.Trim() = "" Then
            w.Done(doneToken, 1, 0, 0) : Return
        End If
        Dim curCmd = 0
        Select Case u
            Case "SELECT" : curCmd = &HC1
                If Translator.FindWord(st, 0, st.Count, "INTO") > 0 Then curCmd = &HC3
            Case "INSERT" : curCmd = &HC3
            Case "UPDATE" : curCmd = &HC5
            Case "DELETE" : curCmd = &HC4
            Case "MERGE" : curCmd = &HC5
        End Select
        Dim items As New List(Of Integer())
        Dim names = If(u = "SELECT", Translator.SelectListNames(st, items), Nothing)
        selectItems = If(names IsNot Nothing AndAlso items.Count = names.Count, items, Nothing)
        RunAndSend(sql, ctx2, st, curCmd, names)
        selectItems = Nothing
    End Sub

    Private Sub BeginTran()
        ' Nesting is not counted: a second BEGIN TRAN does nothing, TranCount in NewCtx is never
        ' above 1, and the first COMMIT commits everything. On SQL Server each BEGIN TRAN raises
        ' the count, and only the outermost COMMIT commits.
        If inTran Then Return
        Exec("BEGIN")
        inTran = True
        tranId += 1
        w.EnvChangeBin(8, BitConverter.GetBytes(tranId), New Byte() {})
    End Sub

    Private Sub EndTran(commit As Boolean)
        If Not inTran Then
            If Not commit Then Throw New TsqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            Return
        End If
        Exec(If(commit, "COMMIT", "ROLLBACK"))
        inTran = False
        w.EnvChangeBin(If(commit, 9, 10), New Byte() {}, BitConverter.GetBytes(tranId))
    End Sub

    Private Sub Declare_(st As List(Of Tok))
        For Each it In Translator.SplitCommas(st, 1, st.Count)
            Dim k = it(0)
            If k >= it(1) OrElse st(k).Kind <> TK.Var Then Continue For
            Dim name = st(k).Text
            k += 1
            If k < it(1) AndAlso st(k).IsWord("AS") Then k += 1
            If k < it(1) AndAlso st(k).IsWord("TABLE", "CURSOR") Then Throw New TsqlError(50000, "The SQL Server stand-in does not support table variables or cursors")
            Dim ti = Translator.MapType(st, k)
            Dim v As New SqlVar With {.Type = ti}
            vars(name) = v
            If k < it(1) AndAlso st(k).IsOp("=") Then
                Dim ctx = NewCtx()
                v.Value = Scalar("SELECT " & CastTo(Translator.Tx(st, k + 1, it(1), ctx), ti), ctx)
            End If
        Next
    End Sub

    Private Shared Function CastTo(expr As String, ti As SqlTypeInfo) As String
        If ti Is Nothing Then Return "(" & expr & ")"
        If ti.Family = "datetime" OrElse ti.Family = "date" OrElse ti.Family = "char" OrElse ti.Family = "int" OrElse ti.Family = "numeric" OrElse ti.Family = "float" Then Return Translator.ConvertTo(ti, "(" & expr & ")", Nothing)
        Return "CAST((" & expr & ") AS " & ti.PgType & ")"
    End Function

    Private Sub Set_(st As List(Of Tok))
        If st.Count >= 3 AndAlso st(1).Kind = TK.Var AndAlso st(2).Kind = TK.Op AndAlso st(2).Text.EndsWith("=") Then
            Dim name = st(1).Text
            If Not vars.ContainsKey(name) Then Throw New TsqlError(137, "Must declare the scalar variable ""@" & name & """.", 15)
            Dim ctx = NewCtx()
            Dim e = Translator.Tx(st, 3, st.Count, ctx)
            If st(2).Text.Length = 2 Then e = ctx.ParamRef(name) & " " & st(2).Text(0) & " (" & e & ")"
            vars(name).Value = Scalar("SELECT " & CastTo(e, vars(name).Type), ctx)
            Return
        End If
        If st.Count >= 3 AndAlso st(1).IsWord("NOCOUNT") Then noCount = st(2).IsWord("ON") : Return
        If st.Count >= 3 AndAlso st(1).IsWord("DATEFORMAT") Then
            Dim f = st(2).Text.ToLowerInvariant()
            Exec("SET DateStyle = 'ISO, " & If(f.StartsWith("d"), "DMY", If(f.StartsWith("y"), "YMD", "MDY")) & "'")
            Return
        End If
        If st.Count >= 4 AndAlso st(1).IsWord("IDENTITY_INSERT") AndAlso st(st.Count - 1).IsWord("OFF") Then
            Dim parts = st.GetRange(2, st.Count - 3).Where(Function(t) t.Kind <> TK.Dot).Select(Function(t) t.Text.ToLowerInvariant()).ToList()
            Dim sch = If(parts.Count >= 3 OrElse (parts.Count = 2 AndAlso parts(0) <> "dbo"), parts(0), Catalog.ToLowerInvariant())
            Using c As New NpgsqlCommand("SELECT tsql.resync_identity($1, $2)", pg)
                c.Parameters.Add(New NpgsqlParameter With {.Value = sch})
                c.Parameters.Add(New NpgsqlParameter With {.Value = parts(parts.Count - 1)})
                c.ExecuteNonQuery()
            End Using
            Return
        End If
        ' other SET options (ANSI_NULLS, QUOTED_IDENTIFIER, IDENTITY_INSERT, TRANSACTION ISOLATION LEVEL, ...) change nothing here
    End Sub

    ''' <summary>SELECT @a = expr, ... [FROM ...]: per row, in order; the variables keep the last row's values.</summary>
    Private Sub AssignSelect(st As List(Of Tok), k As Integer)
        Dim fromAt = Translator.FindWord(st, k, st.Count, "FROM")
        Dim listEnd = If(fromAt > 0, fromAt, st.Count)
        Dim items As New List(Of Integer())
        Dim names As New List(Of String)
        For Each it In Translator.SplitCommas(st, k, listEnd)
            If st(it(0)).Kind <> TK.Var Then Throw New TsqlError(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.", 15)
            Dim nm = st(it(0)).Text
            If Not vars.ContainsKey(nm) Then Throw New TsqlError(137, "Must declare the scalar variable ""@" & nm & """.", 15)
            names.Add(nm)
            items.Add(it)
        Next
        Dim ctx = NewCtx()
        Dim exprFor = Function(idx As Integer) As String
                          Dim it = items(idx)
                          Dim opTok = st(it(0) + 1)
                          Dim e = Translator.Tx(st, it(0) + 2, it(1), ctx)
                          If opTok.Text.Length = 2 Then e = ctx.ParamRef(names(idx)) & " " & opTok.Text(0) & " (" & e & ")"
                          Return CastTo(e, vars(names(idx)).Type)
                      End Function
        Dim selfRef = False
        If fromAt > 0 Then
            For q = k To listEnd - 1
                If st(q).Kind = TK.Var AndAlso names.Contains(st(q).Text) AndAlso Not (q + 1 < listEnd AndAlso st(q + 1).Kind = TK.Op AndAlso st(q + 1).Text.EndsWith("=") AndAlso (q = k OrElse st(q - 1).Kind = TK.Comma)) Then selfRef = True
                If st(q).Kind = TK.Op AndAlso st(q).Text.Length = 2 AndAlso st(q).Text.EndsWith("=") AndAlso st(q).Text <> "<=" AndAlso st(q).Text <> ">=" AndAlso st(q).Text <> "!=" Then selfRef = True
            Next
        End If
        Dim sql As String
        If Not selfRef Then
            Dim exprs As New List(Of String)
            For q = 0 To items.Count - 1
                exprs.Add(exprFor(q))
            Next
            sql = "SELECT " & String.Join(", ", exprs) & If(fromAt > 0, " " & Translator.Tx(st, fromAt, st.Count, ctx), "")
        Else
            ' fold over the ordered rows with a recursive query
            Dim orderAt = Translator.FindWord(st, fromAt, st.Count, "ORDER")
            Dim fromSql = Translator.Tx(st, fromAt, If(orderAt > 0, orderAt, st.Count), ctx)
            Dim orderSql = If(orderAt > 0, Translator.Tx(st, orderAt, st.Count, ctx), "")
            Dim init As New List(Of String), steps As New List(Of String)
            For q = 0 To names.Count - 1
                init.Add(CastTo(ctx.ParamRef(names(q)), vars(names(q)).Type) & " AS __v" & q)
            Next
            ctx.VarSubst = New Dictionary(Of String, String)
            For q = 0 To names.Count - 1
                ctx.VarSubst(names(q)) = "__acc.__v" & q
            Next
            ctx.StripQualifiers = True
            For q = 0 To names.Count - 1
                steps.Add(exprFor(q))
            Next
            ctx.StripQualifiers = False
            ctx.VarSubst = Nothing
            sql = "WITH RECURSIVE __src AS (SELECT row_number() OVER (" & orderSql & ") AS __rn, * " & fromSql & "), " &
                  "__acc AS (SELECT 0::bigint AS __rn, " & String.Join(", ", init) & " UNION ALL SELECT __src.__rn, " & String.Join(", ", steps) &
                  " FROM __acc JOIN __src ON __src.__rn = __acc.__rn + 1) SELECT " & String.Join(", ", Enumerable.Range(0, names.Count).Select(Function(q) "__v" & q)) &
                  " FROM __acc WHERE __rn > 0 ORDER BY __rn DESC LIMIT 1"
        End If
        Dim rowCount As Long = 0
        Dim c As NpgsqlCommand = Nothing
        Using rd = Reader(sql, ctx, c)
            Using c
                Dim lastRow As Object() = Nothing
                While rd.Read()
                    Dim row(names.Count - 1) As Object
                    rd.GetValues(row)
                    lastRow = row
                    rowCount += 1
                End While
                If lastRow IsNot Nothing Then
                    For q = 0 To names.Count - 1
                        vars(names(q)).Value = lastRow(q)
                    Next
                End If
            End Using
        End Using
        lastRowCount = rowCount
        w.Done(doneToken, If(noCount, 0, &H10) Or 1, &HC1, rowCount)
    End Sub

    ' ------------------------------------------------------------ procedures

    ''' <summary>EXEC proc args / EXEC (@sql) / EXEC sp_executesql inside a batch.</summary>
    Private Sub ExecProc(st As List(Of Tok))
        Dim k = 1
        Dim retVar As String = Nothing
        If k + 1 < st.Count AndAlso st(k).Kind = TK.Var AndAlso st(k + 1).IsOp("=") Then
            retVar = st(k).Text : k += 2
        End If
        If k < st.Count AndAlso (st(k).Kind = TK.LParen OrElse st(k).Kind = TK.Var) AndAlso retVar Is Nothing AndAlso (st(k).Kind = TK.LParen OrElse k + 1 >= st.Count) Then
            ' dynamic SQL
            Dim ctx = NewCtx()
            Dim text = CStr(Scalar("SELECT (" & Translator.Tx(st, k, st.Count, ctx) & ")::text", ctx))
            Dim saved = vars
            vars = New Dictionary(Of String, SqlVar)
            Try
                RunBatch(text)
            Finally
                vars = saved
            End Try
            Return
        End If
        ' name
        Dim nameParts As New List(Of String)
        While k < st.Count AndAlso (st(k).Kind = TK.Word OrElse st(k).Kind = TK.QIdent OrElse st(k).Kind = TK.Dot)
            If st(k).Kind = TK.Dot Then
                If k + 1 < st.Count AndAlso st(k + 1).Kind = TK.Dot Then nameParts.Add("dbo")
            Else
                nameParts.Add(st(k).Text)
            End If
            k += 1
            If k < st.Count AndAlso st(k).Kind <> TK.Dot AndAlso st(k - 1).Kind <> TK.Dot Then Exit While
        End While
        Dim procName = nameParts(nameParts.Count - 1)
        Dim schema As String = If(nameParts.Count >= 3, nameParts(0).ToLowerInvariant(), If(nameParts.Count = 2 AndAlso Not nameParts(0).Equals("dbo", StringComparison.OrdinalIgnoreCase), nameParts(0).ToLowerInvariant(), Nothing))
        Dim ctx2 = NewCtx()
        Dim args As New List(Of ProcArg)
        If k < st.Count Then
            For Each it In Translator.SplitCommas(st, k, st.Count)
                Dim a As New ProcArg With {.Name = ""}
                Dim s = it(0), e = it(1)
                If e - s >= 2 AndAlso st(s).Kind = TK.Var AndAlso st(s + 1).IsOp("=") Then
                    a.Name = st(s).Text : s += 2
                End If
                If e > s AndAlso st(e - 1).IsWord("OUTPUT", "OUT") Then
                    a.IsOutput = True : e -= 1
                    If st(s).Kind = TK.Var Then a.TargetVar = st(s).Text
                End If
                Dim s_ = s, e_ = e
                If e - s = 1 AndAlso st(s).Kind = TK.Word AndAlso Not st(s).IsWord("NULL", "DEFAULT") Then
                    Dim lit = Translator.Lit(st(s).Text) ' bare word arguments are strings
                    a.SqlFn = Function(cx) lit
                Else
                    a.SqlFn = Function(cx) Translator.Tx(st, s_, e_, cx)
                End If
                args.Add(a)
            Next
        End If
        If procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim vals As New List(Of Object)
            For Each a In args
                Dim cx = NewCtx()
                vals.Add(Scalar("SELECT " & a.SqlFn(cx), cx))
            Next
            Dim inner As New Dictionary(Of String, SqlVar)
            Dim defs = If(args.Count > 1, ParseParamDefs(CStr(vals(1))), New Dictionary(Of String, SqlTypeInfo))
            For q = 2 To args.Count - 1
                Dim nm = If(args(q).Name <> "", args(q).Name, defs.Keys.ElementAtOrDefault(q - 2))
                If nm Is Nothing Then Continue For
                inner(nm) = New SqlVar With {.Type = If(defs.ContainsKey(nm), defs(nm), Nothing), .Value = vals(q)}
            Next
            Dim saved = vars
            vars = inner
            Try
                RunBatch(CStr(vals(0)))
            Finally
                vars = saved
            End Try
            For q = 2 To args.Count - 1
                If args(q).IsOutput AndAlso args(q).TargetVar IsNot Nothing AndAlso inner.ContainsKey(args(q).Name) Then vars(args(q).TargetVar).Value = inner(args(q).Name).Value
            Next
            Return
        End If
        Dim outs = CallProcedure(schema, procName, args, ctx2)
        For Each a In args
            If a.IsOutput AndAlso a.TargetVar IsNot Nothing AndAlso outs.ContainsKey(a.Name) AndAlso vars.ContainsKey(a.TargetVar) Then vars(a.TargetVar).Value = outs(a.Name)
        Next
        ' The return variable always gets 0, whatever the called function returned. SQL Server
        ' stores the procedure's RETURN value there.
        If retVar IsNot Nothing AndAlso vars.ContainsKey(retVar) Then vars(retVar).Value = 0
    End Sub

    Private Shared Function ParseParamDefs(defs As String) As Dictionary(Of String, SqlTypeInfo)
        Dim r As New Dictionary(Of String, SqlTypeInfo)
        If String.IsNullOrWhiteSpace(defs) Then Return r
        Dim toks = Lexer.Lex(defs)
        For Each it In Translator.SplitCommas(toks, 0, toks.Count)
            If it(1) > it(0) AndAlso toks(it(0)).Kind = TK.Var Then
                Dim k = it(0) + 1
                If k < it(1) AndAlso toks(k).IsWord("AS") Then k += 1
                r(toks(it(0)).Text) = Translator.MapType(toks, k)
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' Calls a procedure: a PostgreSQL function or procedure of that name in the catalog (or schema tsql/public).
    ''' Arguments go by name (@x to x) or by position; OUT/INOUT arguments come back as output values;
    ''' a set-returning function sends its rows as a result set.
    ''' </summary>
    Private Function CallProcedure(schema As String, procName As String, args As List(Of ProcArg), ctx As TxContext) As Dictionary(Of String, Object)
        Dim outs As New Dictionary(Of String, Object)
        Dim info As Object() = Nothing
        Using lc As New NpgsqlCommand("SELECT n.nspname::text, p.proname::text, p.prokind::text, p.proretset, format_type(p.prorettype, NULL), " &
                                     "coalesce(p.proargnames, '{}'::text[]), coalesce(p.proargmodes::text[], '{}'::text[]), p.pronargs::int " &
                                     "FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace " &
                                     "WHERE p.proname = $1 AND (n.nspname = $2 OR ($2 IS NULL AND n.nspname = ANY (current_schemas(false)))) " &
                                     "ORDER BY array_position(current_schemas(false), n.nspname::name) LIMIT 1", pg)
            lc.Parameters.Add(New NpgsqlParameter With {.Value = procName.ToLowerInvariant()})
            lc.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Text, .Value = If(schema, CObj(DBNull.Value))})
            Using rd = lc.ExecuteReader()
                If rd.Read() Then
                    ReDim info(7)
                    rd.GetValues(info)
                End If
            End Using
        End Using
        If info Is Nothing Then Throw New TsqlError(2812, "Could not find stored procedure '" & procName & "'.")
        Dim nsp = CStr(info(0)), pname = CStr(info(1)), kind = CStr(info(2)), retset = CBool(info(3)), rettype = CStr(info(4))
        Dim argNames = CType(info(5), String()), argModes = CType(info(6), String())
        Dim nIn = CInt(info(7))
        Dim total = Math.Max(argNames.Length, nIn)
        Dim modes(total - 1) As String
        For q = 0 To total - 1
            modes(q) = If(q < argModes.Length, argModes(q), "i")
        Next
        Dim callArgs As New List(Of String)
        Dim positional = 0
        Dim anyNamed = args.Any(Function(a) a.Name <> "")
        Dim hasOut = modes.Any(Function(m) m = "o" OrElse m = "b")
        For Each a In args
            If a.Name = "" Then
                ' the n-th input argument
                Dim idx = -1, cnt = 0
                For q = 0 To total - 1
                    If modes(q) <> "t" Then
                        If cnt = positional Then idx = q : Exit For
                        cnt += 1
                    End If
                Next
                positional += 1
                If idx >= 0 AndAlso modes(idx) = "o" AndAlso kind <> "p" Then
                    ' an OUTPUT argument of a function: not passed, its value comes back
                    If idx < argNames.Length Then a.Name = argNames(idx).ToLowerInvariant()
                    Continue For
                End If
                If idx >= 0 AndAlso anyNamed AndAlso idx < argNames.Length AndAlso argNames(idx) <> "" Then
                    callArgs.Add(Translator.NamePart(argNames(idx)) & " => " & a.SqlFn(ctx))
                    a.Name = argNames(idx).ToLowerInvariant()
                Else
                    If idx >= 0 AndAlso idx < argNames.Length Then a.Name = argNames(idx).ToLowerInvariant()
                    callArgs.Add(a.SqlFn(ctx))
                End If
            Else
                Dim idx = Array.FindIndex(argNames, Function(x) x.Equals(a.Name, StringComparison.OrdinalIgnoreCase))
                If idx < 0 Then
                    Dim nm = a.Name
                    idx = Array.FindIndex(argNames, Function(x) x.TrimStart("_"c).Equals(nm, StringComparison.OrdinalIgnoreCase) OrElse x.Equals("p_" & nm, StringComparison.OrdinalIgnoreCase))
                End If
                If idx < 0 Then Throw New TsqlError(8145, "@" & a.Name & " is not a parameter for procedure " & procName & ".")
                If modes(idx) = "o" AndAlso kind <> "p" Then Continue For
                callArgs.Add(Translator.NamePart(argNames(idx)) & " => " & If(modes(idx) = "o", "NULL", a.SqlFn(ctx)))
            End If
        Next
        Dim target = Translator.NamePart(nsp) & "." & Translator.NamePart(pname) & "(" & String.Join(", ", callArgs) & ")"
        Dim sql As String
        If kind = "p" Then
            sql = "CALL " & target
        ElseIf rettype = "void" Then
            sql = "SELECT FROM " & target
        Else
            sql = "SELECT * FROM " & target
        End If
        If retset OrElse (Not hasOut AndAlso rettype <> "void" AndAlso rettype <> "record" AndAlso kind <> "p" AndAlso Not args.Any(Function(a) a.IsOutput)) Then
            RunAndSend(sql, ctx, Nothing, &HC1)
            Return outs
        End If
        Dim c As NpgsqlCommand = Nothing
        Using rd = Reader(sql, ctx, c)
            Using c
                If rd.FieldCount > 0 AndAlso rd.Read() Then
                    For q = 0 To rd.FieldCount - 1
                        outs(rd.GetName(q).ToLowerInvariant()) = If(rd.IsDBNull(q), DBNull.Value, rd.GetValue(q))
                    Next
                    ' a scalar function: its value goes to the one OUTPUT argument
                    If Not hasOut AndAlso rd.FieldCount = 1 Then
                        Dim o = args.Where(Function(a) a.IsOutput).ToList()
                        If o.Count = 1 Then outs(o(0).Name) = outs.Values.First()
                    End If
                End If
            End Using
        End Using
        Return outs
    End Function

    ''' <summary>An RPC request: sp_executesql or a stored procedure by name, with OUTPUT parameters.</summary>
    Private Sub Rpc(d As Byte())
        Dim r As New TdsReader(d)
        If tdsVersion >= &H72000000UI Then r.SkipAllHeaders()
        doneToken = &HFF
        While Not r.AtEnd
            Dim nameLen = r.U16()
            Dim procName As String
            If nameLen = &HFFFF Then
                Dim id = r.U16()
                procName = If(id = 10, "sp_executesql", "sp_" & id)
            Else
                procName = r.UStr(nameLen)
            End If
            r.U16() ' option flags
            Dim ps As New List(Of RpcParam)
            Dim readErr As Exception = Nothing
            Try
                While Not r.AtEnd AndAlso r.D(r.Pos) <> &H80 AndAlso r.D(r.Pos) <> &HFF AndAlso r.D(r.Pos) <> &HFE
                    ps.Add(RpcParam.Read(r))
                End While
            Catch ex As Exception
                readErr = ex
            End Try
            Dim more = Not r.AtEnd
            If more Then r.Pos += 1
            Dim ok = True
            Dim outValues As New Dictionary(Of String, Object)
            Try
                If readErr IsNot Nothing Then Throw readErr
                If inTran Then Exec("SAVEPOINT tsql_stmt")
                Log("rpc " & procName)
                If procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse procName.EndsWith(".sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    Dim text = TokenWriter.ToText(ps(0).Value)
                    Dim defs = If(ps.Count > 1, ParseParamDefs(If(TypeOf ps(1).Value Is DBNull, "", TokenWriter.ToText(ps(1).Value))), New Dictionary(Of String, SqlTypeInfo))
                    vars = New Dictionary(Of String, SqlVar)
                    For q = 2 To ps.Count - 1
                        Dim nm = ps(q).Name.TrimStart("@"c).ToLowerInvariant()
                        vars(nm) = New SqlVar With {.Type = If(defs.ContainsKey(nm), defs(nm), TypeFromTds(ps(q))), .Value = ps(q).Value}
                    Next
                    Try
                        RunBatch(text)
                    Catch ex As ReturnSignal
                    End Try
                    For q = 2 To ps.Count - 1
                        Dim nm = ps(q).Name.TrimStart("@"c).ToLowerInvariant()
                        If ps(q).IsOutput AndAlso vars.ContainsKey(nm) Then outValues(nm) = vars(nm).Value
                    Next
                Else
                    vars = New Dictionary(Of String, SqlVar)
                    Dim ctx = NewCtx()
                    Dim args As New List(Of ProcArg)
                    For q = 0 To ps.Count - 1
                        Dim nm = ps(q).Name.TrimStart("@"c).ToLowerInvariant()
                        Dim key = "__p" & q
                        vars(key) = New SqlVar With {.Type = TypeFromTds(ps(q)), .Value = ps(q).Value}
                        args.Add(New ProcArg With {.Name = nm, .SqlFn = Function(cx) cx.ParamRef(key), .IsOutput = ps(q).IsOutput})
                    Next
                    Dim parts = procName.Replace("[", "").Replace("]", "").Split("."c)
                    Dim schema = If(parts.Length >= 3 AndAlso parts(0) <> "", parts(0).ToLowerInvariant(), If(parts.Length = 2 AndAlso Not parts(0).Equals("dbo", StringComparison.OrdinalIgnoreCase), parts(0).ToLowerInvariant(), Nothing))
                    outValues = CallProcedure(schema, parts(parts.Length - 1), args, ctx)
                End If
            Catch ex As ReturnSignal
            Catch ex As Exception
                ok = False
                ReportError(ex, "RPC " & procName)
            End Try
            ' RETURNSTATUS, RETURNVALUEs, DONEPROC
            w.U8(&H79) : w.U32(If(ok, 0, -6))
            If ok Then
                For q = 0 To ps.Count - 1
                    Dim p = ps(q)
                    If Not p.IsOutput Then Continue For
                    Dim nm = p.Name.TrimStart("@"c).ToLowerInvariant()
                    Dim v = If(outValues.ContainsKey(nm), outValues(nm), p.Value)
                    WriteReturnValue(q, p, v)
                Next
            End If
            w.Done(&HFE, If(ok, 0, 2) Or If(more, 1, 0), &HE0, 0)
        End While
        doneToken = &HFD
        io.SendMessage(4, w.Buf.ToArray())
    End Sub

    Private Shared Function TypeFromTds(p As RpcParam) As SqlTypeInfo
        Dim ti As New SqlTypeInfo With {.Family = "char", .PgType = "citext"}
        Select Case p.TdsType
            Case &H26, &H30, &H34, &H38, &H7F
                ti.Family = "int" : ti.PgType = If(p.MaxLen = 8 OrElse p.TdsType = &H7F, "bigint", "integer")
            Case &H68, &H32 : ti.Family = "bit" : ti.PgType = "boolean"
            Case &H6D, &H3E, &H3B : ti.Family = "float" : ti.PgType = "double precision"
            Case &H6A, &H6C, &H6E, &H3C, &H7A : ti.Family = "numeric" : ti.PgType = "numeric"
            Case &H6F, &H3D, &H3A, &H2A, &H2B : ti.Family = "datetime" : ti.PgType = "timestamp(3)"
            Case &H28 : ti.Family = "date" : ti.PgType = "date"
            Case &HA5, &HAD, &H22 : ti.Family = "binary" : ti.PgType = "bytea"
            Case &H24 : ti.Family = "guid" : ti.PgType = "uuid"
        End Select
        Return ti
    End Function

    Private Sub WriteReturnValue(ordinal As Integer, p As RpcParam, v As Object)
        Dim c As New TdsColumn With {.Name = p.Name}
        Select Case p.TdsType
            Case &H26, &H30, &H34, &H38, &H7F
                Dim l = If(p.TdsType = &H26, p.MaxLen, If(p.TdsType = &H30, 1, If(p.TdsType = &H34, 2, If(p.TdsType = &H38, 4, 8))))
                c.Kind = If(l = 1, "int1", If(l = 2, "int2", If(l = 8, "int8", "int4")))
            Case &H68, &H32 : c.Kind = "bit"
            Case &H6D, &H3E, &H3B : c.Kind = "float8"
            Case &H6A, &H6C, &H6E, &H3C, &H7A
                c.Kind = "decimal"
                c.Precision = CByte(If(p.Precision > 0, p.Precision, 38))
                c.Scale = CByte(If(p.TdsType = &H6A OrElse p.TdsType = &H6C, p.Scale, 4))
            Case &H6F, &H3D, &H3A, &H28, &H2A, &H2B : c.Kind = "datetime"
            Case &HA5, &HAD, &H22 : c.Kind = "varbinarymax"
            Case &H24 : c.Kind = "guid"
            Case Else
                Dim s = If(v Is Nothing OrElse TypeOf v Is DBNull, "", TokenWriter.ToText(v))
                If p.MaxLen = &HFFFF OrElse s.Length > 4000 Then c.Kind = "nvarcharmax" Else c.Kind = "nvarchar" : c.MaxChars = 4000
        End Select
        Dim val As Object = v
        Try
            If Not (v Is Nothing OrElse TypeOf v Is DBNull) Then
                Select Case c.Kind
                    Case "int1", "int2", "int4", "int8" : val = Convert.ToInt64(v, Globalization.CultureInfo.InvariantCulture)
                    Case "bit" : val = If(TypeOf v Is String, CObj(CStr(v).Trim() = "1" OrElse CStr(v).Trim().Equals("true", StringComparison.OrdinalIgnoreCase)), Convert.ToBoolean(v))
                    Case "float8" : val = Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
                    Case "decimal" : val = Convert.ToDecimal(v, Globalization.CultureInfo.InvariantCulture)
                    Case "datetime" : val = TokenWriter.ToDateTime(v)
                End Select
            End If
        Catch
            val = DBNull.Value
        End Try
        w.U8(&HAC) : w.U16(ordinal) : w.BVarchar(p.Name) : w.U8(1) : w.U32(0) : w.U16(&H9)
        w.TypeInfo(c)
        w.Value(c, val)
    End Sub

    ''' <summary>Transaction manager request: begin, commit, rollback, save.</summary>
    Private Sub TransactionManager(d As Byte())
        Dim r As New TdsReader(d)
        If tdsVersion >= &H72000000UI Then r.SkipAllHeaders()
        Dim req = r.U16()
        Try
            Select Case req
                Case 5 : BeginTran()
                Case 7, 8
                    EndTran(req = 7)
                    If Not r.AtEnd Then
                        ' The savepoint name is read and dropped, so a rollback request that names
                        ' a savepoint set by request 9 still rolls back the whole transaction. SQL
                        ' Server rolls back only to that savepoint.
                        Dim nl = r.U8() : r.UStr(nl)
                        If Not r.AtEnd AndAlso (r.U8() And 1) = 1 Then BeginTran()
                    End If
                Case 9
                    Dim nl = r.U8()
                    Exec("SAVEPOINT " & Translator.QId("sp_" & r.UStr(nl)))
            End Select
            w.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            doneToken = &HFD
            ReportError(ex, "transaction request " & req)
            w.Done(&HFD, 2, 0, 0)
        End Try
        io.SendMessage(4, w.Buf.ToArray())
    End Sub
End Class
