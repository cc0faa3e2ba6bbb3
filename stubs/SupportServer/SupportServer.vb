' Stand-in for the vendor's web services that 004 SupportAntenna calls; one small HTTP server that
' listens on 127.0.0.1 only:
' - the support server: GET /support/status.php?product_code=N answers the support status XML of
'   product N (support_status.xml holds the statuses; a POST of the form fields signal, reason and
'   remarks to the same address sets them, as the support desk does);
' - the SAM server: /sam_posting.php, /post_pos_users_with_encryption.php and
'   /post_customer_environment_data.php, each answered from what was posted;
' - the licence server: /license_module/license_automation.php, which always refuses (no version);
' - the IP locator: /iplocator.php under any host name. The program calls it by a fixed host name,
'   so it reaches this server as its HTTP proxy (http_proxy=http://127.0.0.1:PORT, which Mono's web
'   requests honour); the caller's country comes from the ranges in ip_countries.txt.
' Usage: dotnet SupportServer.dll [port]     (port 8787 when none is given)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Threading
Imports System.Xml.Linq

Module SupportServer
    Private ReadOnly Here As String = AppContext.BaseDirectory
    Private Port As Integer
    Private ReadOnly Statuses As New Dictionary(Of String, XElement)

    Sub Main(args As String())
        Port = If(args.Length > 0, Integer.Parse(args(0)), 8787)
        For Each p In XDocument.Load(Path.Combine(Here, "support_status.xml")).Root.Elements("product")
            Statuses(p.Attribute("code").Value) = p
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Console.WriteLine("SupportServer listening on http://127.0.0.1:" & Port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim s = client.GetStream()
                Dim lines = ReadLines(s)
                If lines.Count = 0 Then Return
                Dim parts = lines(0).Split(" "c)
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each l In lines.Skip(1)
                    Dim i = l.IndexOf(":"c)
                    If i > 0 Then headers(l.Substring(0, i).Trim()) = l.Substring(i + 1).Trim()
                Next
                If headers.GetValueOrDefault("Expect", "").ToLower() = "100-continue" Then Send(s, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                Dim body = ReadBody(s, headers)
                Dim target = parts(1)
                Dim url = If(target.StartsWith("http://"), New Uri(target), New Uri("http://127.0.0.1:" & Port & target))
                Dim query = Web.HttpUtility.ParseQueryString(url.Query)
                Dim code = 200, type = "text/xml", reply As String
                Select Case url.AbsolutePath.ToLower()
                    Case "/support/status.php"
                        reply = SupportStatus(parts(0), query("product_code"), body)
                        If reply Is Nothing Then code = 404 : reply = "unknown product"
                    Case "/license_module/license_automation.php"
                        reply = New XElement("LICENSE_RESPONSE", New XElement("STATUS", "0"),
                            New XElement("DESCRIPTION", "No licence for identity '" & query("idendity") & "': version check refused")).ToString()
                    Case "/sam_posting.php"
                        reply = SamPosting(headers, body)
                    Case "/post_pos_users_with_encryption.php"
                        type = "application/json"
                        reply = If(body.Length = 0, Json("status", "0", "message", "No user details received"), Json("status", "1", "message", "User details received"))
                    Case "/post_customer_environment_data.php"
                        type = "application/json"
                        reply = EnvironmentData(body)
                    Case "/iplocator.php"
                        type = "application/json"
                        reply = Json("country", CountryOf(CType(client.Client.RemoteEndPoint, IPEndPoint).Address))
                    Case Else
                        code = 404 : reply = "not found"
                End Select
                Console.WriteLine(parts(0) & " " & target & " -> " & code)
                Dim bytes = Encoding.UTF8.GetBytes(reply)
                Send(s, "HTTP/1.1 " & code & If(code = 200, " OK", " Not Found") & vbCrLf & "Content-Type: " & type & "; charset=utf-8" & vbCrLf &
                     "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                s.Write(bytes, 0, bytes.Length)
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>The status XML of a product; a POST sets the product's signal, reason and remarks first.</summary>
    Private Function SupportStatus(method As String, productCode As String, body As Byte()) As String
        SyncLock Statuses
            If method = "POST" Then
                Dim form = Web.HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body))
                Statuses(productCode) = New XElement("product", New XAttribute("code", productCode), New XAttribute("signal", If(form("signal"), "")),
                                                     New XAttribute("reason", If(form("reason"), "")), New XAttribute("remarks", If(form("remarks"), "")))
            End If
            Dim p As XElement = Nothing
            If productCode Is Nothing OrElse Not Statuses.TryGetValue(productCode, p) Then Return Nothing
            Return New XElement("ajax-response", New XElement("response", New XElement("item",
                New XElement("signal", p.Attribute("signal").Value), New XElement("reason", p.Attribute("reason").Value),
                New XElement("remarks", p.Attribute("remarks").Value)))).ToString()
        End SyncLock
    End Function

    ''' <summary>A posting to SAM. A JSON body is a user mapping: its "users" (codes, or objects with
    ''' user_code) come back as VALID_USERS and its customer_id gives the STORE_URL. Otherwise the
    ''' header meta_data (JSON) describes the posting and a multipart file part, if any, must be a zip.</summary>
    Private Function SamPosting(headers As Dictionary(Of String, String), body As Byte()) As String
        Dim err = "", users As New List(Of String), store = ""
        Dim type = headers.GetValueOrDefault("Content-Type", "")
        Try
            If type.StartsWith("application/json") Then
                Using doc = JsonDocument.Parse(body)
                    Dim root = doc.RootElement, arr As JsonElement, v As JsonElement
                    If root.ValueKind = JsonValueKind.Object AndAlso root.TryGetProperty("users", arr) AndAlso arr.ValueKind = JsonValueKind.Array Then
                        For Each u In arr.EnumerateArray()
                            If u.ValueKind = JsonValueKind.String Then users.Add(u.GetString())
                            If u.ValueKind = JsonValueKind.Object AndAlso u.TryGetProperty("user_code", v) Then users.Add(v.ToString())
                        Next
                    End If
                    users.RemoveAll(Function(x) x = "")
                    If root.ValueKind = JsonValueKind.Object AndAlso root.TryGetProperty("customer_id", v) AndAlso v.ToString() <> "" Then
                        store = "http://127.0.0.1:" & Port & "/store/" & Uri.EscapeDataString(v.ToString())
                    End If
                    If users.Count = 0 Then err = "No users to map"
                End Using
            Else
                Dim meta = headers.GetValueOrDefault("meta_data", "")
                If meta = "" Then
                    err = "meta_data missing"
                Else
                    JsonDocument.Parse(meta).Dispose()
                    If type.StartsWith("multipart/form-data") Then
                        Dim file = FilePart(body, type.Substring(type.IndexOf("boundary=") + 9).Trim(""""c))
                        If file Is Nothing OrElse file.Length < 4 OrElse file(0) <> &H50 OrElse file(1) <> &H4B Then err = "Attachment is not a zip archive"
                    End If
                End If
            End If
        Catch ex As JsonException
            err = "Meta data is not valid JSON"
        End Try
        Dim res As New XElement("POST_POS_RES", New XElement("STATUS", If(err = "", "SUCCESS", "FAILURE")), New XElement("ERROR_MESSAGE", err))
        If err = "" AndAlso type.StartsWith("application/json") Then
            res.Add(New XElement("VALID_USERS", String.Join(",", users)), New XElement("STORE_URL", store))
        End If
        Return res.ToString()
    End Function

    ''' <summary>The database size report: needs an identity and a size in bytes.</summary>
    Private Function EnvironmentData(body As Byte()) As String
        Try
            Using doc = JsonDocument.Parse(body)
                Dim r = doc.RootElement, v As JsonElement, size As Long
                If Not r.TryGetProperty("identity", v) OrElse v.ToString() = "" Then Return Json("status", "failure", "message", "identity missing")
                If Not r.TryGetProperty("db_size_bytes", v) OrElse Not Long.TryParse(v.ToString(), size) OrElse size < 0 Then Return Json("status", "failure", "message", "db_size_bytes missing")
                Return Json("status", "success")
            End Using
        Catch ex As JsonException
            Return Json("status", "failure", "message", "not JSON")
        End Try
    End Function

    ''' <summary>The country of the first range in ip_countries.txt ("a.b.c.d/n CC" lines) holding the address.</summary>
    Private Function CountryOf(address As IPAddress) As String
        Dim a = address.MapToIPv4().GetAddressBytes()
        For Each line In File.ReadAllLines(Path.Combine(Here, "ip_countries.txt"))
            Dim f = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If f.Length < 2 OrElse f(0).StartsWith("#") Then Continue For
            Dim net = IPAddress.Parse(f(0).Split("/"c)(0)).GetAddressBytes(), bits = Integer.Parse(f(0).Split("/"c)(1))
            Dim mask As UInteger = If(bits = 0, 0UI, UInteger.MaxValue << (32 - bits))
            If (ToUInt(a) And mask) = (ToUInt(net) And mask) Then Return f(1)
        Next
        Return ""
    End Function

    Private Function ToUInt(b As Byte()) As UInteger
        Return (CUInt(b(0)) << 24) Or (CUInt(b(1)) << 16) Or (CUInt(b(2)) << 8) Or b(3)
    End Function

    Private Function FilePart(body As Byte(), boundary As String) As Byte()
        Dim text = Encoding.Latin1.GetString(body)
        Dim start = text.IndexOf(vbCrLf & vbCrLf, text.IndexOf("filename=", StringComparison.Ordinal) + 1, StringComparison.Ordinal)
        If text.IndexOf("filename=", StringComparison.Ordinal) < 0 OrElse start < 0 Then Return Nothing
        start += 4
        Dim finish = text.IndexOf(vbCrLf & "--" & boundary, start, StringComparison.Ordinal)
        Return body.Skip(start).Take(If(finish < 0, body.Length, finish) - start).ToArray()
    End Function

    Private Function Json(ParamArray pairs As String()) As String
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return JsonSerializer.Serialize(d)
    End Function

    Private Function ReadLine(s As Stream) As String
        Dim sb As New StringBuilder()
        Do
            Dim b = s.ReadByte()
            If b < 0 Then Return If(sb.Length = 0, Nothing, sb.ToString())
            If b = 10 Then Return sb.ToString().TrimEnd(ChrW(13))
            sb.Append(ChrW(b))
        Loop
    End Function

    ''' <summary>The request line and header lines, up to the empty line.</summary>
    Private Function ReadLines(s As Stream) As List(Of String)
        Dim lines As New List(Of String)
        Do
            Dim l = ReadLine(s)
            If String.IsNullOrEmpty(l) Then Return lines
            lines.Add(l)
        Loop
    End Function

    Private Function ReadBody(s As Stream, headers As Dictionary(Of String, String)) As Byte()
        Dim ms As New MemoryStream()
        If headers.GetValueOrDefault("Transfer-Encoding", "").ToLower() = "chunked" Then
            Do
                Dim size = Convert.ToInt32(ReadLine(s).Split(";"c)(0).Trim(), 16)
                If size = 0 Then ReadLines(s) : Exit Do
                Copy(s, ms, size)
                ReadLine(s)
            Loop
        Else
            Copy(s, ms, Integer.Parse(headers.GetValueOrDefault("Content-Length", "0")))
        End If
        Return ms.ToArray()
    End Function

    Private Sub Copy(s As Stream, ms As MemoryStream, count As Integer)
        Dim buf(count - 1) As Byte, got = 0
        While got < count
            Dim n = s.Read(buf, got, count - got)
            If n = 0 Then Exit While
            got += n
        End While
        ms.Write(buf, 0, got)
    End Sub

    Private Sub Send(s As Stream, text As String)
        Dim b = Encoding.Latin1.GetBytes(text)
        s.Write(b, 0, b.Length)
    End Sub
End Module
