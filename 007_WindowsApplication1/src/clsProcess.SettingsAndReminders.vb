Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography

Partial Friend Class clsProcess
    ''' <summary>
    ''' Rebuilds TA_SETTINGSLIST from a configlist document: each config child becomes one row, and
    ''' configDateTime is then stamped on every row. Fields are not reset between config elements,
    ''' so a config that lacks a tag inserts the value from the config before it.
    ''' </summary>
    Public Sub StoreSettings(ByVal xml As String)
        Dim DT As New DataTable, Node As MSXML2.IXMLDOMElement, chilNode As MSXML2.IXMLDOMElement, Res As MSXML2.IXMLDOMElement
        Dim Xdod As New MSXML2.DOMDocument, iCnt As Integer, Configid_ As String = "", ConfigName_ As String = "", sConfigdesc As String = "", STATUS As String = "", SCOMPANYCODE As String = ""
        Try
            iCnt = 1
            Dim sDt As String
            ' The exception thrown here is caught by this method's own Catch, so a bad document is
            ' logged twice and the table is left untouched.
            If Xdod.loadXML(xml) = False Then
                WriteErrorLog("Not a valid XML: " + Err.Description, False, "clsProcess", "StoreSettings", False)
                Throw New System.Exception("Not a valid XML:" + Err.Description)
            End If

            ' A reply whose first node is ERROR_INFO is shown to the user and nothing is stored,
            ' because this check runs before the truncate.
            If Xdod.firstChild.nodeName = "ERROR_INFO" Then
                MsgBox(" Xml Error " & xml, 1000)
                Exit Sub
            End If

            Node = Xdod.selectSingleNode("configlist")

            ' The table is emptied before any config is read. If an error occurs later, the table
            ' keeps only the rows inserted so far. If configlist is not the root, the table stays
            ' empty, because the loop below fails on a Nothing node.
            CommonVariable.SQLCONN.ExecuteQry("TRUNCATE TABLE TA_SETTINGSLIST", True, Nothing, 30)

            For Each chilNode In Node.childNodes

                ' Only config elements become rows. Other children, such as configDateTime, are
                ' passed over here and handled after the loop.
                If Trim(LCase(chilNode.baseName)) = "config" Then
                    iCnt = 0

                    ' iCnt starts at 0 for each config and goes up once per child, so Item(iCnt)
                    ' is the same node as Res.
                    For Each Res In chilNode.childNodes
                        sDt = chilNode.childNodes.Item(iCnt).baseName

                        If sDt = "id" Then
                            Configid_ = Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        ElseIf sDt = "name" Then
                            ConfigName_ = Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        ElseIf sDt = "desc" Then
                            sConfigdesc = Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        ElseIf sDt = "status" Then
                            STATUS = Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        ElseIf sDt = "companycode" Then
                            SCOMPANYCODE = Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        End If
                        iCnt += 1
                    Next Res
                    ' Each value had its single quotes doubled above, so it can sit inside these
                    ' SQL string literals.
                    CommonVariable.SQLCONN.ExecuteQry("INSERT INTO TA_Settingslist (TAS_Id,TAS_name,TAS_Description,TAS_status,TAS_COMPANYCODE) VALUES('" & Configid_ & "','" & ConfigName_ & "','" & sConfigdesc & "','" & STATUS & "','" & SCOMPANYCODE & "')", True, Nothing, 30)


                End If

            Next chilNode

            ' If configDateTime is missing, Node is Nothing and the next line throws. The inserted
            ' rows stay, but they get no date.
            Node = Xdod.selectSingleNode("configlist/configDateTime")

            If Trim(Node.baseName) = "configDateTime" Then
                ' There is no WHERE clause, so the one timestamp is written to every settings row.
                CommonVariable.SQLCONN.ExecuteQry("UPDATE TA_SETTINGSLIST SET TAS_CONFIG_DATE ='" & Replace(Node.text, "'", "''") & "'", True, Nothing, 30)
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message, False, "clsProcess", "StoreSettings", False)
        Finally
            Xdod = Nothing
            DT = Nothing
            chilNode = Nothing
            Res = Nothing
            Node = Nothing
        End Try
    End Sub
    'Trigger
    Public Sub StoreTriggerSettings(ByVal xml As String)
        ' Replaces all of TA_SCHEDULER with rows built from each trigger element. Every pairing of
        ' a perform value with a triggerTime value becomes one enabled row. For example, perform
        ' "1,3" and triggerTime "9.30,18.00" give four rows, timed 9:30 and 18:00 for both 1 and
        ' 3.
        Dim DT As New DataTable, Node As MSXML2.IXMLDOMElement, chilNode As MSXML2.IXMLDOMElement, Xdod As New MSXML2.DOMDocument
        Dim CurrentSetID As MSXML2.IXMLDOMElement, iCnt As Integer
        Dim HdrID As String = "", ID As String = ""
        Dim ASL_AS_TYPE As String = ""
        Dim ASL_PERFORM As String = "", ASL_DATE As String = "", ASL_TIME As String = ""
        Try
            iCnt = 1
            If Xdod.loadXML(xml) = False Then
                ' Raises the parser's own code and reason, which the Catch below writes to the
                ' error log.
                Err.Raise(Xdod.parseError.errorCode, , Xdod.parseError.reason)
            End If

            If Xdod.firstChild.nodeName = "ERROR_INFO" Then
                MsgBox(" Xml Error " & xml, 1000)
                Exit Sub
            End If
            Node = Xdod.selectSingleNode("triggerDatas")

            CommonVariable.SQLCONN.ExecuteQry("TRUNCATE TABLE TA_SCHEDULER ", True, Nothing, 30)

            For Each chilNode In Node.childNodes
                If Trim(chilNode.baseName).ToLower = "trigger" Then
                    ' Both lists begin with a comma, and the text of each perform or triggerTime
                    ' tag is added as it is. Split therefore always yields an empty first item,
                    ' which the check below skips. Date, hdrid, id and type are not reset, so they
                    ' carry over from the previous trigger when a trigger omits them.
                    ASL_PERFORM = ","
                    ASL_TIME = ","
                    iCnt = 0
                    For Each CurrentSetID In chilNode.childNodes
                        Dim ASL_TAG_NAME As String
                        ASL_TAG_NAME = chilNode.childNodes.Item(iCnt).baseName
                        If ASL_TAG_NAME = "date" Then
                            ASL_DATE = Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        ElseIf ASL_TAG_NAME = "hdrid" Then
                            HdrID = Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        ElseIf ASL_TAG_NAME = "id" Then
                            ID = Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        ElseIf ASL_TAG_NAME = "perform" Then
                            ASL_PERFORM &= Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        ElseIf ASL_TAG_NAME = "type" Then
                            ASL_AS_TYPE = Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        ElseIf ASL_TAG_NAME = "triggerTime" Then
                            ASL_TIME &= Replace(chilNode.childNodes.Item(iCnt).text, "'", "''")
                        End If
                        iCnt += 1
                    Next CurrentSetID
                Dim arrayPerform() As Object, arrayTime() As Object, i As Integer, j As Integer
                ' A trigger with no perform or no triggerTime leaves only empty items after the
                ' split, so it inserts nothing.
                arrayPerform = Split(ASL_PERFORM, ",")
                For i = 0 To arrayPerform.Length - 1
                    arrayTime = Split(ASL_TIME, ",")
                    For j = 0 To arrayTime.Length - 1
                        If arrayPerform(i) <> "" And arrayTime(j) <> "" Then
                            ' Times are stored as H:MM. SchedulerTrigger splits AS_TIME at the
                            ' colon to work out minutes since midnight, so a time written as 9.30
                            ' must become 9:30 before it is stored.
                            arrayTime(j) = Replace(arrayTime(j), ".", ":")
                            ' SchedulerTrigger reads AS_PERFORM differently by type. For a DAY job
                            ' it searches the value for the weekday number. For a MONTHLY job it
                            ' compares the value with the day of the month. AS_CMP_CODE is always
                            ' stored as 1.
                            CommonVariable.SQLCONN.ExecuteQry("INSERT INTO TA_SCHEDULER (AS_ACH_ID,AS_ACD_ID,AS_TYPE,AS_PERFORM,AS_ENABLED,AS_DATE,AS_TIME,AS_CMP_CODE " & _
                                                                           ") VALUES('" & HdrID & "','" & ID & "','" & ASL_AS_TYPE & "','" & arrayPerform(i) & "',1,'" & ASL_DATE & "','" & arrayTime(j) & "',1)", True, Nothing, 30)
                        End If
                    Next j
                Next i
                End If
            Next chilNode
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "StoreTriggerSettings", False)
        Finally
            Xdod = Nothing
            DT = Nothing
            chilNode = Nothing
            CurrentSetID = Nothing
            Node = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Sets the shared alerter's look once. ShowAlert later overrides the auto-close settings and
    ''' the caption area colour on every call, so the 7000 ms delay here only applies to alerts
    ''' shown without ShowAlert.
    ''' </summary>
    Public Sub Initialize_alert()
        CommonVariable.Alerter.Style = Infragistics.Win.Misc.DesktopAlertStyle.Office2007
        CommonVariable.Alerter.ImageSize = New Size(0, 0)
        CommonVariable.Alerter.CaptionAreaImageSize = New Size(0, 0)
        CommonVariable.Alerter.MultipleWindowDisplayStyle = 2
        CommonVariable.Alerter.AutoCloseDelay = 7000
        CommonVariable.Alerter.AnimationSpeed = 3
        CommonVariable.Alerter.AutoClose = Infragistics.Win.DefaultableBoolean.True
        CommonVariable.Alerter.AllowMove = Infragistics.Win.DefaultableBoolean.False
        CommonVariable.Alerter.AnimationScrollDirectionAutoClose = 1
        CommonVariable.Alerter.AnimationScrollDirectionShow = 1
        CommonVariable.Alerter.CaptionAreaAppearance.BackColor = Color.LightGreen
        CommonVariable.Alerter.CaptionAppearance.FontData.SizeInPoints = 11
        CommonVariable.Alerter.TextAppearance.FontData.SizeInPoints = 10
        CommonVariable.Alerter.Opacity = 0.9

    End Sub
    ''' <summary>
    ''' Reuses the one showInfo object for every alert, so each call overwrites the previous caption
    ''' and text.
    ''' </summary>
    Public Sub ShowAlert(ByVal msg As String, Optional ByVal Caption As String = "RayMediTACC service", Optional ByVal Alrt_Auto_close As Infragistics.Win.DefaultableBoolean = Infragistics.Win.DefaultableBoolean.True, Optional ByVal cap_color_red As Boolean = False)
        showInfo.Caption = Caption
        showInfo.Text = msg
        ' Passing DefaultableBoolean.Default sets the delay to 0 ms. Any other value gives 2500
        ' ms.
        If Alrt_Auto_close = Infragistics.Win.DefaultableBoolean.Default Then
            CommonVariable.Alerter.AutoCloseDelay = 0
        Else
            CommonVariable.Alerter.AutoCloseDelay = 2500
        End If
        CommonVariable.Alerter.AutoClose = Alrt_Auto_close
        ' Red alerts get a 15-point caption area, and normal ones go back to light green at 9
        ' points. Both branches set both properties, so no styling leaks into the next call.
        If cap_color_red = True Then
            CommonVariable.Alerter.CaptionAreaAppearance.BackColor = Color.Red
            CommonVariable.Alerter.CaptionAreaAppearance.FontData.SizeInPoints = 15
        Else
            CommonVariable.Alerter.CaptionAreaAppearance.BackColor = Color.LightGreen
            CommonVariable.Alerter.CaptionAreaAppearance.FontData.SizeInPoints = 9
        End If
        ' DoEvents is called on both sides of Show so pending UI messages are processed and the
        ' alert is painted straight away.
        Application.DoEvents()
        CommonVariable.Alerter.Show(showInfo)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Registers the executable under the current user's Run key so it starts at logon. If the key
    ''' cannot be opened, regKey is Nothing and SetValue throws into the Catch.
    ''' </summary>
    Public Sub AddToStartUp()

        Try

            Dim regKey As Microsoft.Win32.RegistryKey


            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
            regKey.SetValue("RayMediTACC", CommonVariable.STR_MYAPP_PATH + "\RayMediTACC.exe")
        Catch ex As Exception
            WriteErrorLog(ex.Message, False, "clsProcess", "AddToStartUp", False)
        End Try
    End Sub
    Public Sub deactivate()
        Dim s As MsgBoxResult
        Try
            s = MsgBox("Do you really want to deactivate EvveVo Alert in this client?", vbInformation + vbOKCancel, CommonVariable.AppTitle)
            If s = vbOK Then
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                ' False means no error is raised if the value is already gone.
                regKey.DeleteValue("RayMediTACC", False)
                ' Clears every row of Ta_orderno as part of deactivating this client.
                CommonVariable.SQLCONN.ExecuteQry("Delete from Ta_orderno", True, Nothing, 30)

                If System.IO.File.Exists(CommonVariable.STR_MYAPP_PATH + "\showAlert.exe") = True Then
                    ' Shell starts showAlert.exe without waiting for it, so the message still
                    ' appears after End stops this process on the next line.
                    Shell("""" & CommonVariable.STR_MYAPP_PATH & "\showAlert.exe"" ""TACC service successfully deactivated in this outlet"" "" RayMedi TACC "" 1 1")
                End If
                End

            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message, False, "clsProcess", "deactivate", False)
        End Try
    End Sub

    ''' <summary>
    ''' Product codes 3 and 5 get both the AMC reminder and the customer reminder. Other codes get
    ''' only the customer reminder, except TAC, which gets neither.
    ''' </summary>
    Public Sub DailyAlertRemainder()

        If CommonVariable.PRODUCTCODE = 3 Or CommonVariable.PRODUCTCODE = 5 Then
            AMC_remaind()
        End If

        If CommonVariable.PRODUCTCODE <> products.TAC Then
            CustomerRemainder()
        End If

    End Sub
    Public Sub AMC_remaind()
        Dim ALERTMSG As String, Result_ As String, URI As String, DT As DataTable, sVar As String, i As Integer, RESPONSE_MSGS As String
        Try
            ' When get_SMSTYPEID returns 0 for AMCREM, the whole AMC reminder is skipped.
            If (get_SMSTYPEID("AMCREM") = 0) Then Exit Sub

            ' Finds assets whose AMC valid-to date falls exactly one month from today. The dates
            ' are compared as DD/MM/YYYY strings, so time of day is ignored.
            DT = CommonVariable.SQLCONN.GetDataTable("select mcm_cust_name,MCM_PHONE2,mih_item_name,mih_item_code,dbo.FormatDateTime(d.SAAD_asset_amc_validto,'YYYY-MM-DD') AS EXP_DATE from srv_asset_dtl a,med_customer_mast b,med_item_hdr c,SRV_Asset_AMC_Dtl d " & _
                                                   "Where a.sad_customer_id = b.mcm_cust_code And a.sad_product_id = c.mih_item_code And a.SAD_asset_id = d.SAAD_asset_id and " & _
                                                   "dbo.formatdatetime(d.SAAD_asset_amc_validto,'DD/MM/YYYY') = dbo.formatdatetime(DateAdd(Month,+ 1, getdate()),'DD/MM/YYYY')", Nothing)

            For i = 0 To DT.Rows.Count - 1
                sVar = ""
                sVar &= "<key>CONTACT_NAME</key><value>" & UCase(DT.Rows(i).Item("mcm_cust_name")) & "</value>"
                sVar &= "<key>CONTACT_TEL</key><value>" & UCase(DT.Rows(i).Item("MCM_PHONE2")) & "</value>"
                sVar &= "<key>ITEM_NAME</key><value>" & UCase(DT.Rows(i).Item("mih_item_name")) & "</value>"
                sVar &= "<key>DATE</key><value>" & DT.Rows(i).Item("EXP_DATE") & "</value>"

                ' Each row becomes one SMS request of type 51. It carries the customer name,
                ' phone, item name and expiry date as key and value pairs.
                ALERTMSG = "<sms><type>51</type>" & _
                   "<attributeValue><entry>" & sVar & "</entry></attributeValue></sms>"

                URI = CommonVariable.TAserverPath & "/rest/trans/send/smsrequest?service_user_id=" & CommonVariable.CustId & "&passcode=" & CommonVariable.PassCode & "&orderno=" & CommonVariable.OrdNo

                Result_ = WRequest(URI, "POST", ALERTMSG, "*/*")
                ' A reply starting with "error" marks the server inactive and stops the loop, so
                ' the remaining customers get no SMS on this call.
                If Result_.ToString().StartsWith("error") Then
                    CommonVariable.IsserverActive = False
                    WriteErrorLog(Result_.ToString().ToLower(), False, "clsProcess", "AMC_Remind", False)
                    Exit Sub
                ElseIf (Result_.ToString.Contains("not active")) Then
                    CommonVariable.IsserverActive = False
                    CommonVariable.cmn_xd.LoadXml(Result_)
                    RESPONSE_MSGS = CommonVariable.clsprs.getXMLValue("message")
                    WriteErrorLog(RESPONSE_MSGS, False, "clsProcess", "AMC_Remind", False)
                    End
                Else
                    CommonVariable.IsserverActive = True
                End If
                ' The reply is loaded into the shared cmn_xd document before getXMLValue reads
                ' status from it. A status other than success is logged, and the loop moves on to
                ' the next row.
                CommonVariable.cmn_xd.LoadXml(Result_)
                If getXMLValue("status") = "success" Then
                Else
                    WriteErrorLog(getXMLValue("message"), True, "clsProcess", "AMC_Remind", False)
                End If

            Next
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "AMC_Remind", False)
        Finally
            DT = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Queues birthday and then wedding-anniversary alerts into alert_product_notify. Each kind is
    ''' gated by its own SMS type id. Log ids 82 and 83 record that a kind already ran today.
    ''' </summary>
    Public Sub CustomerRemainder()
        Dim ALERTMSG As String, DT As DataTable, i As Integer, CMD As String = ""
        Try
            If (get_SMSTYPEID("BDAY") <> 0) Then
                ' Any log row 82 whose month and day match today, with a year other than 1900,
                ' counts as already done, so no more birthday alerts are queued.
                CMD = "select ASL_AS_ID,ASL_DATE from TA_scheduler_lOG where  ASL_AS_ID=82 and month(ASL_DATE) = month(getdate()) and day(ASL_DATE) = day(getdate()) and year(ASL_DATE)<>'1900'"
                DT = CommonVariable.SQLCONN.GetDataTable(CMD, Nothing)
                If DT.Rows.Count = 0 Then

                    ' For product codes other than 3 and 5, CMD still holds the log query that has
                    ' just returned no rows. Running it again therefore yields nothing, and no
                    ' alert is queued.
                    If CommonVariable.PRODUCTCODE = 5 Or CommonVariable.PRODUCTCODE = 3 Then
                        CMD = "select mcm_cust_code as CUST_CODE from med_customer_mast where month(mcm_bdate)= month(getdate()) and day(mcm_bdate)=day(getdate()) and year(mcm_bdate)<>'1900'"
                    ElseIf CommonVariable.PRODUCTCODE = products.TAC Then

                    End If

                    DT = CommonVariable.SQLCONN.GetDataTable(CMD, Nothing)

                    For i = 0 To DT.Rows.Count - 1
                        ' One log row is written per customer greeted. When no customer matches,
                        ' no row 82 is written, so the lookup runs again on every later call
                        ' today.
                        If DT.Rows(i).Item(0) <> 0 Then
                            ALERTMSG = "<ALERTS><OTHERS><BDAY>" & DT.Rows(i).Item(0) & "</BDAY></OTHERS></ALERTS>"
                            CommonVariable.SQLCONN.ExecuteQry("insert into alert_product_notify(apn_message,apn_submit_time,apn_status) values('" & ALERTMSG & "',getdate(),'P')", True, Nothing, 30)
                            CommonVariable.SQLCONN.ExecuteQry("insert into TA_scheduler_lOG(ASL_AS_ID,ASL_DATE,ASL_TIME,ASL_STATUS,ASL_DETAIL) values(82,getdate(),'" & Format(Now, "HH:mm") & "','C','')", True, Nothing, 30)
                        End If
                    Next
                End If
                DT = Nothing
            End If
            ' A zero id for WDAY ends the method here, after any birthday work is already done.
            If (get_SMSTYPEID("WDAY") = 0) Then Exit Sub
            CMD = "select ASL_AS_ID,ASL_DATE from TA_scheduler_lOG where  ASL_AS_ID=83 and month(ASL_DATE) = month(getdate()) and day(ASL_DATE) = day(getdate()) and year(ASL_DATE)<>'1900'"
            DT = CommonVariable.SQLCONN.GetDataTable(CMD, Nothing)
            If DT.Rows.Count = 0 Then

                ' Same pattern as the birthday block, but keyed on mcm_mar_date and logged under
                ' id 83.
                If CommonVariable.PRODUCTCODE = 5 Or CommonVariable.PRODUCTCODE = 3 Then
                    CMD = "select mcm_cust_code from med_customer_mast where month(mcm_mar_date)= month(getdate()) and day(mcm_mar_date)=day(getdate()) and year(mcm_mar_date)<>'1900'"
                ElseIf CommonVariable.PRODUCTCODE = products.TAC Then

                End If
                DT = Nothing
                DT = CommonVariable.SQLCONN.GetDataTable(CMD, Nothing)

                For i = 0 To DT.Rows.Count - 1
                    If DT.Rows(i).Item(0) <> 0 Then
                        ALERTMSG = "<ALERTS><OTHERS><WDAY>" & DT.Rows(i).Item(0) & "</WDAY></OTHERS></ALERTS>"
                        CommonVariable.SQLCONN.ExecuteQry("insert into alert_product_notify(apn_message,apn_submit_time,apn_status) values('" & ALERTMSG & "',getdate(),'P')", True, Nothing, 30)
                        CommonVariable.SQLCONN.ExecuteQry("insert into TA_scheduler_lOG(ASL_AS_ID,ASL_DATE,ASL_TIME,ASL_STATUS,ASL_DETAIL) values(83,getdate(),'" & Format(Now, "HH:mm") & "','C','')", True, Nothing, 30)
                    End If
                Next
            End If
            DT = Nothing

        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "CustomerReminder", False)
        Finally
            DT = Nothing
        End Try
    End Sub
End Class
