' Stand-in for the TA (EvveVo Alert) server and the SAM sign-in service that 007 WindowsApplication1
' calls; the real servers are not to be had. A plain HTTP service on 127.0.0.1 over a data folder:
' - /rest/trans/get/userinfo, /rest/registration/outlet/status, /rest/registration/newsignup: the
'   subscription and registration answers always refuse ("not active").
' - /rest/trans/download/config, /download/trigger, /download/gst/info: serve config.xml, trigger.xml
'   and gst.json of the data folder (what a test or a try has written there); ERROR_INFO when absent.
' - /rest/trans/check/configchange: "yes" when config.xml or trigger.xml differs from what was last
'   downloaded, else "no".
' - /rest/trans/upload/master/..., /send/smsrequest, /send/gst/smsrequest: the posted body is kept
'   (a line "path<TAB>body" appended to posted.txt in the data folder) and the answer is success.
' - /website/auth_service_login.php (SAM sign-in): always refuses.
' Usage: mono TAServer.exe [port=18707] [data folder=./tadata]
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class TAServerHost
    Private ReadOnly listener As New HttpListener
    Private ReadOnly dataDir As String
    Private ReadOnly served As New Dictionary(Of String, String)
    Private ReadOnly gate As New Object

    Public Sub New(ByVal port As Integer, ByVal dataFolder As String)
        dataDir = dataFolder
        Directory.CreateDirectory(dataDir)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Start()
        listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch
                Exit While
            End Try
            Try
                Dim body As String
                Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = r.ReadToEnd()
                End Using
                Dim status As Integer = 200
                Dim reply As String
                SyncLock gate
                    reply = Answer(ctx.Request.Url.AbsolutePath, ctx.Request.Url.Query, body, status)
                End SyncLock
                Dim bytes() As Byte = Encoding.UTF8.GetBytes(reply)
                ctx.Response.StatusCode = status
                ctx.Response.ContentType = If(reply.StartsWith("{") OrElse reply.StartsWith("["), "application/json", "application/xml")
                ctx.Response.ContentLength64 = bytes.Length
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Catch ex As Exception
                Try : ctx.Response.Abort() : Catch : End Try
            End Try
        End While
    End Sub

    Private Function Answer(ByVal urlPath As String, ByVal query As String, ByVal body As String, ByRef status As Integer) As String
        Dim p As String = urlPath.ToLowerInvariant().TrimEnd("/"c)
        Select Case True
            Case p = "/website/auth_service_login.php"
                Return "{""status"":""failed"",""error_message"":""Sign-in refused: user name or password not recognised""}"
            Case p = "/rest/trans/get/userinfo", p = "/rest/registration/outlet/status", p = "/rest/registration/newsignup"
                Return "<response><status>error</status><message>EvveVo Alert service is not active for this outlet</message></response>"
            Case p = "/rest/trans/download/config"
                Return Download("config.xml")
            Case p = "/rest/trans/download/trigger"
                Return Download("trigger.xml")
            Case p = "/rest/trans/download/gst/info"
                Dim f As String = Path.Combine(dataDir, "gst.json")
                Return If(File.Exists(f), File.ReadAllText(f), "[]")
            Case p = "/rest/trans/check/configchange"
                Dim isChanged As Boolean = Changed("config.xml") Or Changed("trigger.xml")
                Return "<response><status>" & If(isChanged, "yes", "no") & "</status></response>"
            Case p.StartsWith("/rest/trans/upload/master/"), p = "/rest/trans/send/smsrequest", p = "/rest/trans/send/gst/smsrequest"
                File.AppendAllText(Path.Combine(dataDir, "posted.txt"), urlPath & query & vbTab & body.Replace(vbCr, " ").Replace(vbLf, " ") & vbLf)
                Return "<response><status>success</status><message>Request accepted</message></response>"
        End Select
        status = 404
        Return "<ERROR_INFO><message>Unknown request " & urlPath & "</message></ERROR_INFO>"
    End Function

    Private Function Download(ByVal name As String) As String
        Dim f As String = Path.Combine(dataDir, name)
        If Not File.Exists(f) Then Return "<ERROR_INFO><message>No " & name & " has been given to this server</message></ERROR_INFO>"
        Dim text As String = File.ReadAllText(f)
        served(name) = text
        Return text
    End Function

    Private Function Changed(ByVal name As String) As Boolean
        Dim f As String = Path.Combine(dataDir, name)
        If Not File.Exists(f) Then Return False
        Return Not served.ContainsKey(name) OrElse served(name) <> File.ReadAllText(f)
    End Function
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 18707)
        Dim dir As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tadata"))
        Dim host As New TAServerHost(port, dir)
        host.Start()
        Console.WriteLine("TA server stand-in on http://127.0.0.1:" & port & "/ data " & dir)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
