' Stand-in for Microsoft SQL Server: a TDS listener on 127.0.0.1 (port 1433 by default) that accepts the
' login "sa" (password from SQLSERVER_PASSWORD, default "sa"), translates each T-SQL batch and runs it on
' PostgreSQL (SQLSERVER_PGCONN). Every SQL Server catalog is a schema of one PostgreSQL database.
'   SqlServer [--port 1433] [--verbose]             listen
'   SqlServer --load catalog=file.sql [...]          (re)create catalogs from schema files and exit
' Start and stop it with sqlserver.sh.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Npgsql

Module Program
    Function Main(args As String()) As Integer
        Dim port = 1433
        Dim load As New List(Of String)
        Dim loading = False
        For k = 0 To args.Length - 1
            Select Case args(k)
                Case "--port" : port = Integer.Parse(args(k + 1)) : k += 1
                Case "--verbose" : Session.Verbose = True
                Case "--load" : loading = True
                Case Else : If args(k).Contains("=") Then load.Add(args(k))
            End Select
        Next
        Dim connStr = If(Environment.GetEnvironmentVariable("SQLSERVER_PGCONN"), "Host=127.0.0.1;Port=54320;Username=postgres;Database=sqlserver")
        Session.Password = If(Environment.GetEnvironmentVariable("SQLSERVER_PASSWORD"), "sa")
        If Environment.GetEnvironmentVariable("SQLSERVER_VERBOSE") = "1" Then Session.Verbose = True
        ' the helper functions, operators and views the translation relies on
        Using c As New NpgsqlConnection(connStr)
            c.Open()
            Using cmd As New NpgsqlCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "tsql_runtime.sql")), c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Session.DataSource = NpgsqlDataSource.Create(connStr)
        If loading OrElse load.Count > 0 AndAlso Not args.Contains("--port") Then Return LoadCatalogs(load)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start(100)
        Console.Error.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim s As New Session(client)
            Dim t As New Thread(AddressOf s.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ''' <summary>catalog=path: the first file of a catalog re-creates it; .pg.sql files run as PostgreSQL, others as T-SQL.</summary>
    Function LoadCatalogs(items As List(Of String)) As Integer
        Dim done As New HashSet(Of String)
        Dim failed = 0
        For Each it In items
            Dim eq = it.IndexOf("="c)
            Dim cat = it.Substring(0, eq), file_ = it.Substring(eq + 1)
            Dim schema = cat.ToLowerInvariant()
            Using c = Session.DataSource.OpenConnection()
                If done.Add(schema) AndAlso schema <> "master" Then
                    Using cmd As New NpgsqlCommand("DROP SCHEMA IF EXISTS " & Translator.QId(schema) & " CASCADE; CREATE SCHEMA " & Translator.QId(schema), c)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                If file_.EndsWith(".pg.sql", StringComparison.OrdinalIgnoreCase) OrElse file_.EndsWith(".pgsql", StringComparison.OrdinalIgnoreCase) Then
                    Try
                        Using cmd As New NpgsqlCommand("SELECT set_config('search_path', quote_ident($1) || ', tsql, public', false)", c)
                            cmd.Parameters.Add(New NpgsqlParameter With {.Value = schema})
                            cmd.ExecuteNonQuery()
                        End Using
                        Using cmd As New NpgsqlCommand(File.ReadAllText(file_), c)
                            cmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        Console.Error.WriteLine(file_ & ": " & ex.Message)
                        failed += 1
                    End Try
                    Continue For
                End If
            End Using
            Dim s As New Session(cat)
            Dim errs = s.LoadTsql(File.ReadAllText(file_))
            s.Close()
            For Each e In errs
                Console.Error.WriteLine(file_ & ": " & e)
            Next
            failed += errs.Count
        Next
        Return If(failed > 0, 1, 0)
    End Function
End Module
