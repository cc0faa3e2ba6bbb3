' Reads startup settings from an XML config file or a text file in the application directory. It
' maps the configured product name to a product code, an executable name and three database names,
' then opens the SQL connections that other code reaches through shared fields. LoadFromXML or
' LoadServerPath must run before createconnection and before the two service-query methods,
' because those branch on PRODUCT_NAME and build their URL from TAserverPath. getSMSExpiry and
' AlertSMSExpiry query the same user-info REST endpoint, parse the XML reply into the shared
' cmn_xd document, and raise desktop alerts about SMS balance and validity; AlertSMSExpiry can end
' the application. PurgeNotificationTable trims alert_product_notify on the main connection and,
' when the trac database is present, on the second connection as well.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.Data.OleDb
Partial Friend Class clsProcess    
    Private showInfo As New Infragistics.Win.Misc.UltraDesktopAlertShowWindowInfo
    Private dtIdfr As New DataTable
    Public Sub LoadFromXML()
        Dim xdoc As XmlDocument
        Dim xnode As XmlNode
        Dim xlist As XmlNodeList

        xdoc = New XmlDocument
        Try
            ' The config is looked up only in the application directory. If the file is absent,
            ' nothing is set and nothing is logged, so the shared fields keep their earlier
            ' values.
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\TACC_Config.XML") Then
                xdoc.Load(My.Application.Info.DirectoryPath & "\TACC_Config.XML")
                xlist = xdoc.SelectNodes("/TACC/Product/name")
                ' Each setting takes the inner text of the last child of the first matched node.
                ' If a path matches nothing, Item(0) is Nothing, so the exception jumps to the
                ' Catch and every later setting is skipped.
                For Each xnode In xlist.Item(0).ChildNodes
                    PRODUCT_NAME = xnode.InnerText
                Next
                xlist = xdoc.SelectNodes("/TACC/Sever/ServerPath")
                For Each xnode In xlist.Item(0).ChildNodes
                    TAserverPath = xnode.InnerText
                Next
                xlist = xdoc.SelectNodes("/TACC/Sever/StorePath")
                For Each xnode In xlist.Item(0).ChildNodes
                    StorePath = xnode.InnerText
                Next
                xlist = xdoc.SelectNodes("/TACC/orderno/no")
                For Each xnode In xlist.Item(0).ChildNodes
                    OrderNo = xnode.InnerText
                Next
                xlist = xdoc.SelectNodes("/TACC/MasterCount/Count")
                For Each xnode In xlist.Item(0).ChildNodes
                    ' Blank count text is skipped, so uploadlimit keeps its earlier value instead
                    ' of taking an empty string.
                    If Trim(xnode.InnerText) <> "" Then
                        uploadlimit = xnode.InnerText
                    End If
                Next
                ' Only these three names are recognized; any other name leaves PRODUCTCODE and
                ' BaseProductExeName unchanged.
                If PRODUCT_NAME = "RPOS7" Then
                    PRODUCTCODE = 5
                    BaseProductExeName = "AlreLinRPOS"
                ElseIf PRODUCT_NAME = "RPOS6" Then
                    PRODUCTCODE = 3
                    BaseProductExeName = "AlreLinRPOS"
                ElseIf PRODUCT_NAME = "DE" Then
                    PRODUCTCODE = 1
                    BaseProductExeName = "AlreLinDE"
                End If
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "LoadFromXML", True)
        Finally
            xdoc = Nothing
            xlist = Nothing
            xnode = Nothing
        End Try
    End Sub
    Public Sub createconnection()
        ' Uses the same three names as LoadFromXML, so PRODUCT_NAME must already be loaded. An
        ' unrecognized name leaves dbname, TracDBName and AuditDBName at their earlier values.
        If PRODUCT_NAME = "RPOS7" Then
            dbname = "RPOS7"
            TracDBName = "RPOS7TracDB"
            AuditDBName = "MedAudDBRPOS7"
        ElseIf PRODUCT_NAME = "RPOS6" Then
            dbname = "Medishopdb"
            TracDBName = "RPOSTracDB"
            AuditDBName = "rposauditdb"
        ElseIf PRODUCT_NAME = "DE" Then
            dbname = "AlreLin"
            TracDBName = "DETracDB"
            AuditDBName = "MedAudDBDE"
        End If
        InitApplicationPrep(PRODUCT_NAME)
        ' If connection setup reports failure, the End statement terminates the whole application
        ' at once.
        If Not initializeConnectionObject(PRODUCT_NAME) Then
            End
        End If
        SQLCONN = New classConnection(dbname)
        If PRODUCT_NAME = "DE" Then
            ' The count of companymast rows with tracinstall = 1 is used as a flag: 0 leaves the
            ' trac connection unopened, and any other count opens it. For other products
            ' IsDETracPresent keeps its earlier value.
            IsDETracPresent = SQLCONN.GetValueFromTbl("select count(*) from Alrelin..companymast where isnull(tracinstall,0) = 1", True, Nothing, 30)
        End If
        If IsDETracPresent Then
            ' TRAN_SQLCONN is created only here, which is why PurgeNotificationTable checks
            ' IsDETracPresent before touching it.
            TRAN_SQLCONN = New classConnection(TracDBName)
        End If

    End Sub
    Sub getSMSExpiry()
        Dim xn As String
        Try
            Dim err As String
            ' The reply is either text beginning with "error" or an XML document.
            xn = PingTrueserver(TAserverPath & "/rest/trans/get/userinfo?service_user_id=" & CustId & "&passcode=" & PassCode & "&orderno=" & OrdNo, "GET")
            ' An "error"-prefixed reply marks the server inactive and returns before any XML
            ' parsing.
            If xn.StartsWith("error") Then
                IsserverActive = False
                WriteErrorLog(xn.ToString().ToLower(), False, "clsProcess", "getSMSExpiry", False)
                Exit Sub
            End If
            IsserverActive = True
            ' The reply is parsed into the shared cmn_xd document before the getXMLValue lookups
            ' that follow.
            cmn_xd.LoadXml(xn)
            err = getXMLValue("error")
            ' An error element raises an alert and a log entry but does not stop processing.
            If err IsNot Nothing Then
                ShowAlert("Server Response:" & err, "DradeRa service", Infragistics.Win.DefaultableBoolean.[True], True)
                WriteErrorLog(err, True, "clsProcess", "getSMSExpiry", False)
            End If
            If getXMLValue("businessname") <> "" Then
                ' When notification is 1, the alert adds the push-notification balance and
                ' validity; otherwise it shows only the SMS figures.
                If getXMLValue("notification") = 1 Then
                    ShowAlert("Balance SMS count : " & getXMLValue("smsavailable") & vbNewLine & "Valid upto : " & getXMLValue("validity") & vbNewLine & "Balance Push Notification count : " & getXMLValue("psavailable") & vbNewLine & "Valid upto : " & getXMLValue("validityperiodps"), "DradeRa service", CType(-1, Infragistics.Win.DefaultableBoolean), False)
                Else
                    ShowAlert("Balance SMS count : " & getXMLValue("smsavailable") & vbNewLine & "Valid upto : " & getXMLValue("validity"), "DradeRa service", CType(-1, Infragistics.Win.DefaultableBoolean), False)
                End If
            Else
                ' A reply without a business name is logged using the error value, or the raw
                ' reply when that value is Nothing.
                WriteErrorLog(If(getXMLValue("error"), xn), False, "clsProcess", "getSMSExpiry", False)
            End If
        Catch exp As Exception
            WriteErrorLog(exp.Message, False, "clsProcess", "getSMSExpiry", True)
        Finally
            xn = Nothing
        End Try
    End Sub

    Sub AlertSMSExpiry()
        ' xn, notification and smsavailable are untyped, so comparisons such as notification = 1
        ' and smsavailable = 0 rely on late-bound conversion of the XML text.
        Dim xn
        Dim notification
        Dim err As String
        Dim validity As Date
        Dim smsavailable
        Dim notificationValid As Boolean = False

        Try
            xn = PingTrueserver(TAserverPath & "/rest/trans/get/userinfo?service_user_id=" & CustId & "&passcode=" & PassCode & "&orderno=" & OrdNo, "GET")
            If xn.ToString().StartsWith("error") Then
                IsserverActive = False
                WriteErrorLog(xn.ToString().ToLower(), False, "clsProcess", "AlertSMSExpiry", False)
                Exit Sub
            ElseIf xn.ToString().Contains("not active") Then
                IsserverActive = False
                cmn_xd.LoadXml(xn)
                Dim msg As String = clsprs.getXMLValue("message")
                WriteErrorLog(msg, False, "clsProcess", "AlertSMSExpiry", False)
                End
            Else
                IsserverActive = True
            End If
            cmn_xd.LoadXml(xn)
            err = getXMLValue("error")
            If err IsNot Nothing Then
                ShowAlert("Server Response:" & err, "DradeRa service", Infragistics.Win.DefaultableBoolean.[True], True)
                WriteErrorLog(err, True, "clsProcess", "AlertSMSExpiry", False)
            End If
            If getXMLValue("businessname") <> "" Then
                smsavailable = getXMLValue("smsavailable")
                notification = getXMLValue("notification")
                ' validity is a Date, so the text is converted on assignment; text that fails to
                ' convert throws into the Catch.
                validity = getXMLValue("validity")
                If notification = 1 Then
                    ' notificationValid stays False unless notification is 1, and it is consulted
                    ' only under that condition.
                    notificationValid = getXMLValue("notificationValid")
                End If
                ' With zero SMS, the external alert is shown (if showAlert.exe exists) and the app
                ' ends, unless push notifications are on and still valid. With a nonzero balance
                ' and expired push, only the external alert is shown.
                If smsavailable = 0 Then
                    If notification = 1 Then
                        If Not notificationValid Then
                            If File.Exists(STR_MYAPP_PATH & "\showAlert.exe") Then
                                ' Shell starts showAlert.exe with the message, a title and two
                                ' trailing arguments, and does not wait for it to finish.
                                Shell("""" & STR_MYAPP_PATH & "\showAlert.exe"" ""Your SMS balance is zero and SMS validity expires on " & Format(validity, "dd/MMM/yyyy") & "And Push Notification validity has expired. Recharge your package from our store And restart the TA service from Alerts ->Start service menu." & """ "" AlreLin TACC ""  1 1")
                            End If
                            End
                        End If
                    Else
                        If File.Exists(STR_MYAPP_PATH & "\showAlert.exe") Then
                            Shell("""" & STR_MYAPP_PATH & "\showAlert.exe"" "" Your SMS balance Is zero And your validity Is expired On " & Format(validity, "dd/MMM/yyyy") & ". Recharge your package from our store And restart the TA service from Alerts ->Start service menu." & """ "" AlreLin TACC ""  1 1")
                        End If
                        End
                    End If
                ElseIf smsavailable <> 0 And notification = 1 Then
                    If Not notificationValid Then
                        If File.Exists(STR_MYAPP_PATH & "\showAlert.exe") Then
                            Shell("""" & STR_MYAPP_PATH & "\showAlert.exe"" ""Push Notification validity has expired. Recharge your package from our store And restart the TA service from Alerts ->Start service menu." & """ "" AlreLin TACC ""  1 1")
                        End If
                    End If
                End If
                ' Both dates are reduced to dd/MMM/yyyy strings, and DateDiff counts whole days
                ' from today to validity. Validity 5 days ahead gives 5, which raises the
                ' expiring-soon alert; 3 days past gives -3, the expired alert; 10 or more days
                ' ahead falls to the last branch.
                If DateDiff("d", Format(Now(), "dd/MMM/yyyy"), Format(validity, "dd/MMM/yyyy")) < 10 And DateDiff("d", Format(Now(), "dd/MMM/yyyy"), Format(validity, "dd/MMM/yyyy")) >= 0 Then
                    ShowAlert("Your validity period expires On " & Format(validity, "dd/MMM/yyyy") & ", kindly Recharge your gateway account To accumulate your balance sms", "DradeRa service", Infragistics.Win.DefaultableBoolean.[Default], True)
                ElseIf DateDiff("d", Format(Now(), "dd/MMM/yyyy"), Format(validity, "dd/MMM/yyyy")) < 0 Then
                    ShowAlert("Your validity period got expired On " & Format(validity, "dd/MMM/yyyy") & ", kindly Recharge your gateway account", "DradeRa service", CType(-1, Infragistics.Win.DefaultableBoolean), True)
                Else
                    ShowAlert("Your balance SMS count Is " & smsavailable & " And your validity Is expired On " & Format(validity, "dd/MMM/yyyy"), "DradeRa service", Infragistics.Win.DefaultableBoolean.[Default], False)
                End If
            End If
        Catch exp As Exception
            WriteErrorLog(exp.Message, False, "clsProcess", "AlertSMSExpiry", True)
        Finally
            xn = Nothing
        End Try
    End Sub
    Sub PurgeNotificationTable()
        Try
            ' Counts rows whose status is not 'P' on the main connection; canDel is an Object, so
            ' the comparison below is late-bound.
            Dim canDel As Object = SQLCONN.GetValueFromTbl("Select Count(apn_status) from alert_product_notify where apn_status<>'P'", True, Nothing, 30)
            ' Rows are deleted only when there are more than 1000 of them. The trac copy is purged
            ' on the strength of the main connection's count.
            If canDel > 1000 Then
                SQLCONN.ExecuteQry("delete from alert_product_notify where apn_status<>'P' ", True, Nothing, 30)
                If IsDETracPresent Then
                    TRAN_SQLCONN.ExecuteQry("delete from alert_product_notify where apn_status<>'P' ", True, Nothing, 30)
                End If
            End If
            ' With 50 or more pending rows the user is asked. Yes marks them 'F' with a "deleted
            ' by user" description rather than deleting them, and No leaves them pending.
            Dim canSent As Object = SQLCONN.GetValueFromTbl("select Count(apn_status) from alert_product_notify where apn_status='P'", True, Nothing, 30)
            If canSent >= 50 Then
                If MsgBox(" You have (" & canSent & ") pending SMSes are there to be sent. Do you want to delete it or sent now." & vbNewLine & " [Press ""Yes"" to delete & ""No"" to sent]", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    SQLCONN.ExecuteQry("update alert_product_notify set apn_status='F',APN_DELIVERY_DESC='deleted by user' where apn_status='P' ", True, Nothing, 30)
                    If IsDETracPresent Then
                        TRAN_SQLCONN.ExecuteQry("update alert_product_notify set apn_status='F',APN_DELIVERY_DESC='deleted by user' where apn_status='P' ", True, Nothing, 30)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "PurgeNotificationTable", True)
        End Try
    End Sub
    Public Sub LoadServerPath()
        ' Alternative source for TAserverPath to the StorePath and ServerPath entries of the XML
        ' config.
        Dim FilePath As String = My.Application.Info.DirectoryPath & "\serverpath.txt"
        Dim strRead As String = ""
        Try
            If System.IO.File.Exists(FilePath) Then
                Dim sr As New System.IO.StreamReader(FilePath)
                While sr.Peek <> -1
                    ' ReadLine strips line breaks, so lines are joined with no separator; lines
                    ' "ab" and "cd" give "abcd".
                    strRead = strRead & sr.ReadLine()
                End While
                sr.Close()
                TAserverPath = strRead
            Else
                ' A missing file is logged and leaves TAserverPath unchanged.
                WriteErrorLog("File not exist", True, "clsProcess", "LoadServerPath", True)
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "LoadServerPath", True)
        End Try
    End Sub
End Class
