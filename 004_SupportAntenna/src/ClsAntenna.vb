' Holds one product's support settings, fetches two XML documents over the network and exposes
' selected nodes from them as hashtables. GetStatus loads the status feed into xd from the support
' URL, with the product code appended when it is nonzero, and GetMessage reads signal, reason and
' remarks from it. ConnectSAM loads the version-check address held in InputFile into xd1, and
' GetVersionMessage reads the license response fields from it. Each reader must follow its loader,
' because until then the field still holds the empty document created with the instance, and every
' value comes back as an empty string. Failures are logged rather than thrown, and Wrequest
' separately performs a proxy-aware GET that returns the raw response text.
Imports System.Xml
Imports System.Net
Imports System.IO

Public Class ClsAntenna
    Dim ProductName As String
    Dim ProductCode As Long
    Dim Caption As String
    Dim SupportURL As String
    Dim RefreshInterval As Long
    Dim InputFile As String
    ''' <summary>
    ''' Status document filled by GetStatus; it is set to Nothing when no network is reported, which
    ''' makes GetMessage return an empty hashtable.
    ''' </summary>
    Dim xd As New XmlDocument
    ''' <summary>
    ''' Version-check document filled by ConnectSAM and read by GetVersionMessage.
    ''' </summary>
    Dim xd1 As New XmlDocument
    ''' <summary>
    ''' Numeric form of the last signal value read by GetMessage, written through Common.ObjAntenna.
    ''' </summary>
    Dim LastSignalStrength As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Main passes strings here, and they are converted implicitly to the Long parameters, so an
    ''' empty or non-numeric RefreshInterval from the config throws at this point and is caught by
    ''' Main.
    ''' </summary>
    Public Sub New(ByVal Pcode As Long, ByVal pname As String, ByVal URL As String, ByVal caption As String, ByVal RefreshInterval As Long, ByVal InputFile As String)
        Me._ProductCode = Pcode
        Me._productName = pname
        Me._SupportURL = URL
        Me._Caption = caption
        Me._RefreshInterval = RefreshInterval
        Me._InputFile = InputFile
    End Sub

    Property _productName() As String
        Get
            Return ProductName
        End Get
        Set(ByVal value As String)
            ProductName = value
        End Set
    End Property
    Private Property _ProductCode() As Long
        Get
            Return ProductCode
        End Get
        Set(ByVal value As Long)
            ProductCode = value
        End Set
    End Property
    Private Property _SupportURL() As String
        Get
            Return SupportURL
        End Get
        Set(ByVal value As String)
            SupportURL = value
        End Set
    End Property
    Property _Caption() As String
        Get
            Return Me.Caption
        End Get
        Set(ByVal value As String)
            Me.Caption = value
        End Set
    End Property
    Property _LastSignalStrength() As Integer
        Get
            Return Me.LastSignalStrength
        End Get
        Set(ByVal value As Integer)
            Me.LastSignalStrength = value
        End Set
    End Property
    Property _RefreshInterval() As Long
        Get
            Return Me.RefreshInterval
        End Get
        Set(ByVal value As Long)
            Me.RefreshInterval = value
        End Set
    End Property
    Property _InputFile() As String
        Get
            Return Me.InputFile
        End Get
        Set(ByVal value As String)
            Me.InputFile = value
        End Set
    End Property

    Sub GetStatus()
        xd = New XmlDocument
        Try
            If IsConnectionAvailable() Then
                If Me.ProductCode <> 0 Then
                    ' The code is appended as text, e.g. a URL ending in "code=" with code 42
                    ' becomes "...code=42"; a code of 0 loads the URL unchanged.
                    xd.Load(_SupportURL & Me._ProductCode)
                Else
                    xd.Load(_SupportURL)
                End If

            Else
                ' Clearing the document, rather than leaving it empty, makes GetMessage skip
                ' parsing and return no keys at all.
                xd = Nothing
                ErrorHandler.WriteErrorLog("Internet connection not available", True, "ClsAntenna", "GetStatus", False)
            End If
        Catch ex As Exception
            ' A failed load leaves xd as the fresh empty document, so GetMessage then yields empty
            ' strings and a signal of 0. Messages containing 503 are logged with the flag False
            ' instead of True.
            If ex.Message.Contains("503") Then
                ErrorHandler.WriteErrorLog(ex.Message, False, "ClsAntenna", "GetStatus", False)
            Else
                ErrorHandler.WriteErrorLog(ex.Message, True, "ClsAntenna", "GetStatus", False)
            End If
        End Try
    End Sub
    ' Sub Connect GFT Server
    Sub ConnectSAM()
        xd1 = New XmlDocument
        Try
            xd1.Load(InputFile)
        Catch ex As Exception
            ' Connection failures are logged with False and all others with True; in either case
            ' xd1 stays empty and GetVersionMessage returns empty strings.
            If ex.Message.Contains("Unable to connect to the remote server") Then
                ErrorHandler.WriteErrorLog(ex.Message, False, "ClsAntenna", "ConnectSAM", False)
            Else
                ErrorHandler.WriteErrorLog(ex.Message, True, "ClsAntenna", "ConnectSAM", False)
            End If

        End Try
    End Sub

    Function GetVersionMessage() As Hashtable
        Dim ht As New Hashtable
        Try
            If xd1 Is Nothing Then
                Return ht
            Else
                ' Each Add uses a distinct key, so no duplicate-key exception arises, and missing
                ' nodes become empty strings through ReadXmlNode.
                ht.Add("VerUpdStat", Common.ObjAntenna.ReadXmlNode(xd1, "LICENSE_RESPONSE/STATUS"))
                ht.Add("NewVersion", Common.ObjAntenna.ReadXmlNode(xd1, "LICENSE_RESPONSE/LATEST_VERSION"))
                ht.Add("ReleaseNotes", Common.ObjAntenna.ReadXmlNode(xd1, "LICENSE_RESPONSE/RELEASE_NOTES"))
                ht.Add("DownloadLink", Common.ObjAntenna.ReadXmlNode(xd1, "LICENSE_RESPONSE/DOWNLOAD_LINK"))
                ht.Add("Description", Common.ObjAntenna.ReadXmlNode(xd1, "LICENSE_RESPONSE/DESCRIPTION"))

                Return ht
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "ClsAntenna", "GetVersionMessage", False)
            Return ht
        End Try
    End Function

    Function GetMessage() As Hashtable
        Dim ht As New Hashtable
        Try

            If xd Is Nothing Then
                Return ht
            Else
                Dim signal As String = Common.ObjAntenna.ReadXmlNode(xd, "ajax-response/response/item/signal")
                ' Val parses the leading number, so "75" gives 75 while "" or "n/a" gives 0; the
                ' value is stored on the shared Common.ObjAntenna rather than on this instance.
                Common.ObjAntenna._LastSignalStrength = Val(signal)
                ht.Add("signal", signal)
                Dim reason As String = Common.ObjAntenna.ReadXmlNode(xd, "ajax-response/response/item/reason")
                ht.Add("reason", reason)
                Dim remarks As String = Common.ObjAntenna.ReadXmlNode(xd, "ajax-response/response/item/remarks")
                ht.Add("remarks", remarks)

                Return ht
            End If

        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "ClsAntenna", "GetMessage", False)
            Return ht
        End Try
    End Function

    ''' <summary>
    ''' Returns the inner text of the first node that matches the XPath. It returns an empty string
    ''' for a Nothing document, no match or any exception such as an invalid path, so callers never
    ''' test for Nothing.
    ''' </summary>
    Private Function ReadXmlNode(ByVal xd As XmlDocument, ByVal XmlPath As String) As String
        Try
            If xd Is Nothing Then
                Return ""
            End If
            Dim x As XmlNode = xd.SelectSingleNode(XmlPath)

            If x Is Nothing Then
                Return ""
            Else
                Return x.InnerText()
            End If

        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "ClsAntenna", "ReadXmlNode", False)
            Return ""
        End Try
    End Function

    ' Web request sending method using GET (Request) message and returns a xml response (Response)
    Function Wrequest(ByVal msg As String) As String
        Dim req As HttpWebRequest = Nothing
        Dim resStream As StreamWriter = Nothing
        Dim strResponse As String = Nothing
        Dim writer As StreamWriter
        Dim res As HttpWebResponse

        Try
            ' Only HTTP(S) addresses produce an HttpWebRequest here, and every failure from this
            ' point is turned into the returned error text by the catch block.
            req = TryCast(Net.WebRequest.Create(msg), Net.HttpWebRequest)
            req.Method = WebRequestMethods.Http.Get
            req.ServicePoint.Expect100Continue = False
            req.ContentType = "application/xml"
            req.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.9.2.6) Gecko/20100625 Firefox/3.6.6 GTB7.1 ( .NET CLR 3.5.30729; .NET4.0E)"
            req.KeepAlive = True
            If req Is Nothing Then
                Throw New System.NullReferenceException("request is not a http request")
            End If


            Dim pxserveraddress As String = ""

            Dim regKey As Microsoft.Win32.RegistryKey

            ' Reads the current user's Internet Settings so that this request goes through the
            ' same proxy as the system.
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", True)

            Dim IsProxy As String = ""
            If Not regKey Is Nothing Then

                ' Find the proxy server value to see if there is a proxy server
                IsProxy = regKey.GetValue("ProxyEnable")
                pxserveraddress = regKey.GetValue("ProxyServer")

                If IsProxy = "1" AndAlso Not String.IsNullOrEmpty(pxserveraddress) AndAlso pxserveraddress.IndexOf(":") > 0 Then
                    ' The value is split at the first colon: "proxyhost:8080" has its colon at
                    ' index 9, which gives the host Left 9 = "proxyhost" and the port Right(14-9-1
                    ' = 4) = "8080". A non-numeric port part makes CInt throw, and the method then
                    ' returns the error text.
                    Dim myproxy As Net.WebProxy = New Net.WebProxy(Left(pxserveraddress, pxserveraddress.IndexOf(":")), CInt(Right(pxserveraddress, pxserveraddress.Length - pxserveraddress.IndexOf(":") - 1)))

                    req.Proxy = myproxy
                End If
            End If

            req.ServicePoint.Expect100Continue = False


            ' GetResponse throws a WebException for HTTP error statuses, and those also end in the
            ' catch block.
            res = CType(req.GetResponse(), Net.HttpWebResponse)
            Using datastream As Stream = res.GetResponseStream()
                Using reader As New StreamReader(datastream)
                    strResponse = reader.ReadToEnd()
                End Using
                datastream.Dispose()
            End Using

            ' Every successful exchange is appended to WEBREQ.txt beside the executable, with the
            ' request URL and the full response.
            writer = New StreamWriter(My.Application.Info.DirectoryPath & "\WEBREQ.txt", True)
            writer.WriteLine("Req = " & msg & "  == Res=" & strResponse)
            writer.Close()
            res.Close()

            req = Nothing
            Return strResponse

        Catch objEx As System.Exception

            writer = New StreamWriter(My.Application.Info.DirectoryPath & "\WEBREQ.txt", True)


            ' Failures are reported in-band: callers receive text that begins with "error
            ' occurred: " instead of an exception, so they must check for that prefix.
            strResponse = "error occurred: " & objEx.Message
            ErrorHandler.WriteErrorLog(objEx.Message, True, "ClsAntenna", "Wrequest", False)

            writer.Close()
            Return strResponse

        Finally
            res = Nothing
            req = Nothing
            resStream = Nothing
            writer = Nothing
        End Try
    End Function

End Class
