' Sends alert values and bill acknowledgements to a remote SMS service as small XML POSTs, then
' records the outcome in local tables and logs. CreateTrigger works out one figure for an alert
' code (from accounting calls or a stored query), while SendBillAck sends an alert XML that
' generatealert's SAX parse places in shared CommonVariable fields. Both build the same smsrequest
' URL, call WRequest, and treat a reply starting with "error" as a failed connection. They then
' load the reply into the shared CommonVariable.cmn_xd before reading its status and message.
' WRequest and PingTrueserver append each exchange to WEBREQ.txt in the application folder.
Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports MSXML2


Partial Friend Class clsProcess
    ''' <summary>
    ''' Works out one value for the alert detail code dtlCode, wraps it in an sms XML request, and
    ''' posts it. The result is True only when the server's status is "success". Failures and
    ''' exceptions give False, and a "failed" status also writes the server message onto scheduler
    ''' log row SH_ID.
    ''' </summary>
    Private Function CreateTrigger(ByVal SH_ID As Integer, ByVal hdrCode As Integer, ByVal dtlCode As Integer) As Boolean
        Dim dt As New DataTable
        Dim field_name As String
        Dim field_caption As String
        Dim from_tab As String
        Dim where_cond As String
        Dim audidbname As String
        Dim qry As String

        Dim isDBNameEnabled As Boolean
        Dim requestdata As String, response As String
        Dim msstatus As Double
        Dim RESURL As String
        from_tab = ""
        where_cond = ""
        audidbname = ""
        qry = ""
        isDBNameEnabled = True
        field_caption = ""
        CommonVariable.alertsxmlstr = ""
        Try

            ' Codes 30, 31 and 5003 call GetRecdPaidAmount with type "R", "P" or "E", and codes
            ' 5001 and 5002 call GetGroupBalance. Each needs CreateAccObject first so that
            ' CommonVariable.AccountsDLL is set.
            If dtlCode = 30 Then

                CreateAccObject()
                msstatus = CommonVariable.AccountsDLL.GetRecdPaidAmount(1, Now.Date, "R", "", "", 0)
                field_caption = "AMOUNT"
            ElseIf dtlCode = 31 Then

                CreateAccObject()
                msstatus = CommonVariable.AccountsDLL.GetRecdPaidAmount(1, Now.Date, "P", "", "", 0)
                field_caption = "AMOUNT"
            ElseIf dtlCode = 5001 Then

                CreateAccObject()
                ' The balance text is negated, so a "-1500" balance is sent as 1500.
                msstatus = Val(CommonVariable.AccountsDLL.GetGroupBalance(13, Now.Date)) * -1
                field_caption = "AMOUNT"
            ElseIf dtlCode = 5002 Then

                CreateAccObject()
                msstatus = Val(CommonVariable.AccountsDLL.GetGroupBalance(12, Now.Date)) * -1
                field_caption = "AMOUNT"
            ElseIf dtlCode = 5003 Then

                CreateAccObject()
                msstatus = CommonVariable.AccountsDLL.GetRecdPaidAmount(1, Now.Date, "E", "", "", 0)
                field_caption = "AMOUNT"
            ElseIf dtlCode = 5004 Then
                ' Code 5004 is sent entirely by sendAllPartyOutstndOverview, which supplies the
                ' result and skips the shared send below.
                CreateTrigger = sendAllPartyOutstndOverview(SH_ID)
                Exit Function
            Else
                ' Any other code reads its query parts from ALERT_QRY_EXEC for the current product
                ' and uses only the first row. With no row, the value stays 0.
                dt = CommonVariable.SQLCONN.GetDataTable("Select * from ALERT_QRY_EXEC where AQE_ACD_ID=" & dtlCode & " and   AQE_PRODUCT_ID = " & CommonVariable.PRODUCTCODE, Nothing)
                If dt.Rows.Count > 0 Then
                    field_name = Trim(dt.Rows(0).Item("AQE_COLUMN_NAME"))
                    field_caption = Trim(dt.Rows(0).Item("AQE_COLUMN_CAPTION"))
                    from_tab = Trim(dt.Rows(0).Item("AQE_FROM_TAB"))
                    where_cond = Trim(dt.Rows(0).Item("AQE_WHERE_COND"))
                    audidbname = Trim(IIf(IsDBNull(dt.Rows(0).Item("AQE_AUD_DB")), "", dt.Rows(0).Item("AQE_AUD_DB")))

                    If field_name <> "" Then
                        qry = " Select " & field_name & " "
                    End If

                    ' With an audit database name, e.g. "AUD" and table "T", the source becomes "
                    ' from AUD.dbo.T ". Without one, the table name is used as stored.
                    If audidbname <> "" Then
                        If isDBNameEnabled = True Then
                            If audidbname <> "" And from_tab <> "" Then
                                qry = qry & " from " & audidbname & ".dbo." & from_tab & " "
                            End If
                        Else
                            If audidbname <> "" And from_tab <> "" Then
                                qry = qry & " from " & CommonVariable.AuditDBName & from_tab & " "
                            End If
                        End If
                    Else
                        If isDBNameEnabled = True Then
                            If from_tab <> "" Then
                                qry = qry & " from " & from_tab & " "
                            End If
                        Else
                            If from_tab <> "" Then
                                qry = qry & " from " & CommonVariable.dbname & "." & from_tab & " "
                            End If
                        End If

                    End If


                    If where_cond <> "" Then
                        qry = qry & " where " & where_cond
                    End If
                    ' A row whose column, table and condition are all blank leaves qry empty and
                    ' sends 0 rather than running a query.
                    If qry = "" Then
                        msstatus = 0
                    Else
                        If CommonVariable.PRODUCTCODE = products.TAC Then
                            ' The whole query is upper-cased, including any literals in the stored
                            ' condition, and then every STRCONDB placeholder becomes the fetched
                            ' database name plus a dot.
                            qry = Replace(UCase(qry), "STRCONDB", CommonVariable.fetchDBName & ".", 1)
                        End If
                        ' An empty or null result reads as 0; a negative one keeps its sign, e.g.
                        ' "-250" reads as -250.
                        msstatus = Val(CommonVariable.SQLCONN.GetValueFromTbl(qry, True, Nothing, 30) & "")
                    End If

                End If

            End If

            ' Whole numbers lose their fraction and other values are rounded to two places. For
            ' example, 1500.0 is sent as "1500" and 1234.567 as "1234.57".
            If IsNumeric(msstatus) Then
                If msstatus = Int(msstatus) Then
                    msstatus = Int(msstatus)
                Else
                    msstatus = Math.Round(msstatus, 2)
                End If

            End If
            ' For code 30 with a value of 1500, this gives
            ' <sms><type>30</type><attributeValue><entry><key>AMOUNT</key><value>1500</value></entry></attributeValue></sms>.
            requestdata = "<sms><type>" & dtlCode & "</type>" &
                    "<attributeValue><entry><key>" & field_caption & "</key><value>" & msstatus & "</value></entry></attributeValue></sms>"

            RESURL = CommonVariable.TAserverPath + "/rest/trans/send/smsrequest?" & "service_user_id=" & CommonVariable.CustId & "&passcode=" & CommonVariable.PassCode & "&orderno=" & CommonVariable.OrdNo
            response = WRequest(RESURL, "POST", requestdata, "*/*")
            ' WRequest's failure text begins with "error", so this marks the server inactive, logs
            ' it, and returns the default False.
            If response.ToString.StartsWith("error") Then
                CommonVariable.IsserverActive = False
                Call ErrorHandler.WriteErrorLog(response.ToString.ToLower, False, "clsProcess", "CreateTrigger", False)
                Exit Function
            End If
            ' A "not active" reply also clears IsserverActive, but processing still goes on to
            ' read the status below.
            If response.ToString.Contains("not active") Then
                CommonVariable.IsserverActive = False
                CommonVariable.cmn_xd.LoadXml(response)
                Dim errormessage As String
                errormessage = CommonVariable.clsprs.getXMLValue("message")
                Call ErrorHandler.WriteErrorLog(response.ToString.ToLower, True, "clsProcess", "CreateTrigger", True)
            Else
                CommonVariable.IsserverActive = True
            End If
            ' The reply must be loaded into the shared cmn_xd before the status and message
            ' lookups that follow.
            CommonVariable.cmn_xd.LoadXml(response)
            If getXMLValue("status") = "success" Then
                CreateTrigger = True
            ElseIf getXMLValue("status") = "failed" Then
                ' Single quotes in the server message are doubled before going into SQL, so
                ' "can't" is stored as "can''t".
                CommonVariable.SQLCONN.ExecuteQry("UPDATE TA_scheduler_lOG SET ASL_DETAIL = '" & Replace(CStr(getXMLValue("message")), "'", "''") & "' WHERE ASL_ID = " & SH_ID, True, Nothing, 30)
                CreateTrigger = False
            Else
                Call ErrorHandler.WriteErrorLog(getXMLValue("message").ToString, False, "clsProcess", "CreateTrigger", False)

                CreateTrigger = False
            End If
        Catch ex As Exception
            ' Any exception is only logged, and the function returns its default False.
            Call ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "CreateTrigger", False)
        Finally
            dt = Nothing


        End Try
    End Function
    ''' <summary>
    ''' Parses an alert XML message and sends it as SMS, and possibly as email, then records the
    ''' outcome on alert_product_notify row aid using con. The result is set to True at the start
    ''' and never changed, so the outcome is found in the row's status: C, F or B.
    ''' </summary>
    Private Function SendBillAck(ByVal apnmessage As String, ByVal Id As Integer, ByVal apntranyear As String, ByVal aid As Long, ByVal con As classConnection) As Boolean
        Dim RESURL As String
        Dim strresponse As String
        Dim requestdata As String, response As String
        Dim errormessage As String
        Try

            SendBillAck = True
            ' The shared XML string and alert id are reset first, so values from an earlier call
            ' cannot be sent again. The parse below is the only step here that can fill them, and
            ' only when the message contains "</ALERTS>".
            CommonVariable.alertsxmlstr = ""
            CommonVariable.PalertId = 0
            If InStr(apnmessage, "</ALERTS>") <> 0 Then generatealert(apnmessage, 0, "")
            If CommonVariable.alertsxmlstr = "" Then
                con.ExecuteQry("update alert_product_notify set apn_status='F',apn_complete_time=getdate(),APN_ALERT_ID=" & CommonVariable.PalertId & ",APN_DELIVERY_DESC='Query returned empty record set' where aid=" & aid & "", True, Nothing, 30)
                Exit Function
            End If
            RESURL = CommonVariable.TAserverPath + "/rest/trans/send/smsrequest?" & "service_user_id=" & CommonVariable.CustId & "&passcode=" & CommonVariable.PassCode & "&orderno=" & CommonVariable.OrdNo
            requestdata = "<sms>" & CommonVariable.alertsxmlstr & "</sms>"
            strresponse = ""
            ' When SMS is switched off, the row is marked 'B' and neither SMS nor email is tried.
            If CommonVariable.ISSMSEnabled = 1 Then
                ' An alert whose SMS flag is zero is marked 'F' with "Disabled option". The email
                ' check below still runs.
                If get_SMSactiveSts(CommonVariable.PalertId) <> 0 Then
                    response = WRequest(RESURL, "POST", requestdata, "*/*")


                    ' A connection error leaves early, so the row is not updated and email is not
                    ' tried.
                    If response.ToString.StartsWith("error") Then
                        CommonVariable.IsserverActive = False
                        Call ErrorHandler.WriteErrorLog(response.ToString.ToLower, False, "clsProcess", "SendBillAck", False)
                        Exit Function
                    End If

                    ' A "not active" reply logs the server message, and then End stops the whole
                    ' application at once.
                    If response.ToString.Contains("not active") Then
                        CommonVariable.IsserverActive = False
                        CommonVariable.cmn_xd.LoadXml(response)
                        errormessage = CommonVariable.clsprs.getXMLValue("message")
                        Call ErrorHandler.WriteErrorLog(errormessage, False, "clsProcess", "SendBillAck", False)
                        End
                    Else
                        CommonVariable.IsserverActive = True
                    End If

                    CommonVariable.cmn_xd.LoadXml(response)
                    If getXMLValue("status") = "success" Then
                        con.ExecuteQry("update alert_product_notify set apn_status='C',apn_complete_time=getdate(),APN_ALERT_ID=" & CommonVariable.PalertId & ",APN_DELIVERY_DESC='Success' where aid=" & aid & "", True, Nothing, 30)
                    ElseIf getXMLValue("status") = "failed" Or getXMLValue("status") = "error" Then
                        ' Both "failed" and "error" statuses mark the row 'F' and store the server
                        ' message with its quotes doubled. Any other status is only logged and
                        ' leaves the row as it was.
                        con.ExecuteQry("update alert_product_notify set apn_status='F',apn_complete_time=getdate(),APN_ALERT_ID=" & CommonVariable.PalertId & ",APN_DELIVERY_DESC='" & Replace(CStr(getXMLValue("message")), "'", "''") & "' where aid=" & aid & "", True, Nothing, 30)
                    Else
                        Call ErrorHandler.WriteErrorLog(getXMLValue("message").ToString, False, "clsProcess", "SendBillAck", False)
                    End If
                Else
                    con.ExecuteQry("update alert_product_notify set apn_status='F',apn_complete_time=getdate(),APN_ALERT_ID=" & CommonVariable.PalertId & ",APN_DELIVERY_DESC='Disabled option' where aid=" & aid & "", True, Nothing, 30)
                End If

                ' Email needs both the alert's email flag and the global email switch. The same
                ' alert XML is wrapped in an <A> root before it is passed to Send_Mail.
                If get_EMAILactiveSts(CommonVariable.PalertId) <> 0 Then
                    If CommonVariable.ISEmailEnabled = 1 Then
                        Send_Mail(CommonVariable.PalertId, "<A>" & CommonVariable.alertsxmlstr & "</A>")
                    End If
                End If
            Else
                con.ExecuteQry("update alert_product_notify set apn_status='B',apn_complete_time=getdate(),APN_ALERT_ID=" & CommonVariable.PalertId & ",APN_DELIVERY_DESC='SMS blocked as the user diasbled SMS Configuration. ' where aid=" & aid & "", True, Nothing, 30)
            End If


        Catch ex As Exception
            Call ErrorHandler.WriteErrorLog(ex.Message, False, "clsProcess", "SendBillAck", False)
        Finally
            CommonVariable.cmn_nod = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Feeds data through an MSXML SAX reader, with a clsCommonparser instance as the content
    ''' handler. The parser is given a back-reference to the reader. The roi and tranyear parameters
    ''' are not read, and parse errors are logged rather than raised.
    ''' </summary>
    Private Sub generatealert(ByVal data As String, Optional roi As Integer = 0, Optional ByVal tranyear As String = "")
        Dim parser As Object
        Dim Reader As MSXML2.SAXXMLReader30 = New MSXML2.SAXXMLReader30Class
        Try
            parser = New clsCommonparser
            Reader.contentHandler = parser
            parser.ReaderCtrl = Reader
            Reader.parse(data)
        Catch ex As Exception
            Call ErrorHandler.WriteErrorLog(ex.Message, False, "clsProcess", "generatealert", False)
        Finally
            Reader = Nothing
            parser = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sends a request (GET by default) to the URL in msg and returns the response body. On any
    ''' exception it returns "error occurred: " followed by the message, the same prefix that
    ''' callers test for.
    ''' </summary>
    Public Function PingTrueserver(ByVal msg As [String], Optional ByVal webreqtype As String = "GET") As [String]
        Dim objHttpRequest As HttpWebRequest = Nothing
        Dim objHttpResponse As HttpWebResponse
        Dim strResult As String
        Dim objStrmReader As StreamWriter = Nothing
        Dim objStrmWriter As StreamWriter
        strResult = Nothing
        Dim requestData As ArrayList = New ArrayList
        Dim streamData As String = String.Empty
        Dim status = "something"
        Try
            objHttpRequest = TryCast(WebRequest.Create(msg), HttpWebRequest)
            objHttpRequest.Method = webreqtype
            objHttpRequest.ServicePoint.Expect100Continue = False
            objHttpRequest.ContentType = "application/xml"
            objHttpRequest.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.9.2.6) Gecko/20100625 Firefox/3.6.6 GTB7.1 ( .NET CLR 3.5.30729; .NET4.0E)"
            objHttpRequest.KeepAlive = True
            If objHttpRequest Is Nothing Then
                Throw New NullReferenceException("request is not a http request")
            End If
            objHttpRequest.ServicePoint.Expect100Continue = False
            objHttpResponse = DirectCast(objHttpRequest.GetResponse(), HttpWebResponse)
            Using responseStream As Stream = objHttpResponse.GetResponseStream()
                Using objSReader As New StreamReader(responseStream)
                    strResult = objSReader.ReadToEnd()
                End Using
                responseStream.Dispose()
            End Using
            PingTrueserver = strResult
            ' Each successful call appends the request URL and the reply to WEBREQ.txt in the
            ' application directory.
            objStrmWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\WEBREQ.txt", True)
            objStrmWriter.WriteLine("Req = " & msg & "  == Res=" & strResult)
            objStrmWriter.Close()
            objHttpResponse.Close()
            PingTrueserver = strResult
            objHttpRequest = Nothing
        Catch e As Exception
            objStrmWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\WEBREQ.txt", True)
            strResult = "error occurred: " & e.Message
            PingTrueserver = strResult
            objStrmWriter.Close()
        Finally
            objHttpResponse = Nothing
            objHttpRequest = Nothing
            objStrmReader = Nothing
            objStrmWriter = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Sends method to URL with an XML body when method is POST and returns the reply text. On any
    ''' exception it returns "error occurred: " followed by the message, which the send methods
    ''' above detect with StartsWith("error").
    ''' </summary>
    Public Function WRequest(ByVal URL As [String], ByVal method As String, ByVal POSTdata As [String], Optional ByVal accepttype As String = "*/*") As [String]
        Dim responseData As [String] = ""
        Dim encoding As New ASCIIEncoding()
        Dim hwrequest As HttpWebRequest
        Dim hwresponse As HttpWebResponse
        Dim objStrmWriter As StreamWriter
        ' The passcode value is masked for the log, so "...&passcode=abc&orderno=9" is logged as
        ' "...&passcode=****&orderno=9".
        Dim logURL As String = Regex.Replace(URL & "", "(passcode=)[^&]*", "$1****", RegexOptions.IgnoreCase)
        Try
            hwrequest = DirectCast(WebRequest.Create(URL), HttpWebRequest)
            hwrequest.Accept = accepttype
            hwrequest.AllowAutoRedirect = True
            hwrequest.UserAgent = "http_requester/0.1"
            ' The timeout is in milliseconds, so 6000000 allows up to 100 minutes.
            hwrequest.Timeout = 6000000
            hwrequest.Method = method
            hwrequest.ServicePoint.Expect100Continue = False
            If hwrequest.Method = "POST" Then
                hwrequest.ContentType = "application/xml"
                ' The body is encoded as ASCII, so any non-ASCII character in POSTdata reaches the
                ' server as '?'.
                Dim postBytes As Byte() = encoding.GetBytes(POSTdata)
                hwrequest.ContentLength = postBytes.Length
                Dim requestStream As Stream = hwrequest.GetRequestStream()
                requestStream.Write(postBytes, 0, postBytes.Length)
                requestStream.Close()
            End If
            hwresponse = DirectCast(hwrequest.GetResponse(), HttpWebResponse)
            ' Only a 200 reply has its body read, so any other status that does not throw returns
            ' an empty string.
            If hwresponse.StatusCode = HttpStatusCode.OK Then
                Dim responseStream As StreamReader = New StreamReader(hwresponse.GetResponseStream())
                responseData = responseStream.ReadToEnd()
            End If
            objStrmWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\WEBREQ.txt", True)
            objStrmWriter.WriteLine("URL = " & logURL & "  :: POST DATA = " & POSTdata & "  :: Res=" & responseData)
            objStrmWriter.Close()
            hwresponse.Close()
            WRequest = responseData
        Catch e As Exception
            ' The failed exchange is still logged, with whatever reply text was read before the
            ' exception, often none.
            objStrmWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\WEBREQ.txt", True)
            objStrmWriter.WriteLine("URL = " & logURL & "  :: POST DATA = " & POSTdata & "  :: Res=" & responseData)
            responseData = "error occurred: " & e.Message
            WRequest = responseData
            objStrmWriter.Close()
        Finally
            hwrequest = Nothing
            hwresponse = Nothing
            responseData = Nothing
            objStrmWriter = Nothing
            encoding = Nothing
        End Try
    End Function

End Class
