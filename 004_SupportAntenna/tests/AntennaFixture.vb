' Prepares one shared environment for the antenna tests. It writes the SQL Server and local
' settings to the registry, starts the local support server on port 8787 unless something already
' listens there, and routes web requests through that server. It then sets the module globals and
' builds ObjAntenna from SupportAntenna.config. The registry must be written first, because
' initializeConnectionObject and getLocalData read it. Helpers run parameterised SQL on antennadb,
' queue and read post_to_crm rows, post a status to the server, call private methods by
' reflection, launch the program under mono and read ErrorLog.txt.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test classes marked with this collection name share one fixture instance, built once and
''' disposed after the last of them.
''' </summary>
<CollectionDefinition("antenna")>
Public Class AntennaCollection
    Implements ICollectionFixture(Of AntennaFixture)
End Class

''' <summary>Sets up what Main sets up: the local settings (catalog antennadb, loaded from
''' 004_SupportAntenna/db by .ci/run), the product's connection, the SupportServer stand-in on
''' 127.0.0.1:8787 (the port the shipped config names) and ObjAntenna from SupportAntenna.config.</summary>
Public Class AntennaFixture
    Implements IDisposable
    Public Const Db As String = "antennadb"
    Public Const Server As String = "http://127.0.0.1:8787"
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
    ''' <summary>
    ''' Stays Nothing when a server was already listening, so Dispose leaves a server it did not
    ''' start running.
    ''' </summary>
    Private ReadOnly web As Process

    Public Sub New()
        Using k = Registry.CurrentUser.CreateSubKey("Software\AlreLin_RPOS6")
            k.SetValue("DataSourceConnectInstanceName", "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
            k.SetValue("Pwd", If(Environment.GetEnvironmentVariable("SQLSERVER_PASSWORD"), "sa"))
            k.Flush()
        End Using
        Using k = Registry.CurrentUser.CreateSubKey("Software\Evvevo\LOCAL")
            k.SetValue("DBName", Db)
            k.SetValue("GFTSERVER", Server)
            k.Flush()
        End Using
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run").Close() ' there on every Windows machine
        If Not Listening() Then
            Dim root = Folder
            ' Climbs parent folders until one holds stubs\SupportServer; if none does, root
            ' becomes Nothing at the top and Path.Combine throws.
            While Not Directory.Exists(Path.Combine(root, "stubs", "SupportServer"))
                root = Path.GetDirectoryName(root)
            End While
            ' Takes the first SupportServer.dll found anywhere under bin, whatever its build
            ' configuration, and passes 8787 as its port.
            web = Process.Start(New ProcessStartInfo("dotnet", """" & Directory.GetFiles(Path.Combine(root, "stubs", "SupportServer", "bin"), "SupportServer.dll", SearchOption.AllDirectories).First() & """ 8787") With {.UseShellExecute = False})
            ' Polls up to 100 times at 200 ms, about 20 seconds; if the server never listens,
            ' setup carries on and the tests fail when they call it.
            For i = 1 To 100
                If Listening() Then Exit For
                Threading.Thread.Sleep(200)
            Next
        End If
        ' The IP locator is called by its host name; it is reached through the stand-in as proxy.
        WebRequest.DefaultWebProxy = New WebProxy(Server, True)

        modApplicationPropertyInit_dotNet.InitApplicationPrep("RPOS6")
        initializeConnectionObject("RPOS6")
        Apppath = Folder
        SAMserverPath = getLocalData("GFTSERVER", "LOCAL")
        strVersion = "6.0.1" : strIdentity = "ID1" : strEidentity = "EID1"
        Dim cfg = Path.Combine(Folder, "SupportAntenna.config")
        ' Val turns a ProductCode text that is not numeric into 0.
        ObjAntenna = New ClsAntenna(Val(ReadXmlNode(cfg, "/SupportAntenna/ProductCode")), ReadXmlNode(cfg, "/SupportAntenna/ProductName"),
                                    ReadXmlNode(cfg, "/SupportAntenna/SupportURL"), ReadXmlNode(cfg, "/SupportAntenna/Caption"),
                                    ReadXmlNode(cfg, "/SupportAntenna/RefreshInterval"),
                                    SAMserverPath & "/license_module/license_automation.php?idendity=ID1&eidendity=EID1&version=6.0.1&purpose=version_check")
    End Sub

    Private Shared Function Listening() As Boolean
        Try
            ' A completed connect means something accepts on the port; any SocketException is read
            ' as nothing listening.
            Using c As New TcpClient("127.0.0.1", 8787)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>Runs one statement with @p0.. parameters; returns the first value.</summary>
    Public Function Sql(text As String, ParamArray args() As Object) As Object
        ' Opens a new connection per call, named "tests"; ExecuteScalar gives Nothing when the
        ' statement returns no row.
        Using cn As New SqlConnection(getConnectionString(Db, "tests")), cmd As New SqlCommand(text, cn)
            For i = 0 To args.Length - 1
                ' A Nothing argument becomes DBNull, because a parameter whose Value is Nothing
                ' counts as not supplied.
                cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function AddPost(purpose As String, meta As String, Optional attachment As Byte() = Nothing) As Integer
        ' SqlBinary.Null makes a missing attachment a binary null; DBNull through AddWithValue
        ' would be typed as nvarchar, which SQL Server does not convert to varbinary implicitly.
        Sql("insert into post_to_crm (ptc_purpose, ptc_meta_data, ptc_attachment, ptc_status) values (@p0, @p1, @p2, 'P')", purpose, meta,
            If(attachment, CObj(Data.SqlTypes.SqlBinary.Null)))
        ' Counts on the newest id being this row, which holds while tests run one at a time.
        Return CInt(Sql("select max(ptc_id) from post_to_crm"))
    End Function

    Public Function Post(id As Integer) As String
        ' A row with status P and null remarks gives "P|"; with no such row the result is Nothing.
        Return CStr(Sql("select ptc_status + '|' + isnull(ptc_remarks, '') from post_to_crm where ptc_id = @p0", id))
    End Function

    ''' <summary>The support desk sets a product's status on the stand-in.</summary>
    Public Sub SetStatus(signal As String, reason As String, remarks As String)
        Using wc As New WebClient()
            wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            ' reason and remarks are URL-escaped but signal is not, so signal must be a plain
            ' token.
            wc.UploadString(Server & "/support/status.php?product_code=6", "signal=" & signal & "&reason=" & Uri.EscapeDataString(reason) & "&remarks=" & Uri.EscapeDataString(remarks))
        End Using
    End Sub

    Public Shared Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
        ' Finds only non-public instance methods, and an exception inside the method arrives
        ' wrapped in a TargetInvocationException.
        Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
    End Function

    ''' <summary>Starts SupportAntenna.exe as the README does (Mono, proxy to the stand-in).</summary>
    Public Function StartProgram(args As String, Optional withDisplay As Boolean = True) As Process
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Folder, "SupportAntenna.exe") & """ " & args) With {.UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono resolve Windows-style paths and file-name case.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("http_proxy") = Server
        psi.EnvironmentVariables("no_proxy") = "127.0.0.1,localhost"
        ' Without DISPLAY the program runs with no X display.
        If Not withDisplay Then psi.EnvironmentVariables.Remove("DISPLAY")
        Return Process.Start(psi)
    End Function

    Public Function Log() As String
        Dim f = Path.Combine(Folder, "ErrorLog.txt")
        ' Gives "" before anything has been logged.
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the server only if this fixture started it and it is still running.
        If web IsNot Nothing AndAlso Not web.HasExited Then web.Kill()
    End Sub
End Class
