' Runs the startup and registration flow for the service, then provides helpers that download
' event and scheduler settings, start external programs, and poll the remote server. DefaultLoad
' reads the shop master to build the order number and identity. It then either finishes an
' auto-provisioning registration with the server or shows the registration form, and stops when
' another machine holds the active row. Finally it loads alert and notification state.
' CheckVerification and CheckNewupadte each ping a server endpoint, parse the XML reply through
' CommonVariable.cmn_xd, and call downloadsetting when registration succeeds or the configuration
' has changed.
Imports System.IO

Partial Friend Class clsProcess
    Public Sub DefaultLoad()

        Dim dt As DataTable = New DataTable
        Dim dtshop As DataTable = New DataTable
        ' These two lookups run before the Try block, so a database failure here is not logged by
        ' this method's handler and passes to the caller.
        CommonVariable.DT_GetSMSActiveSts = CommonVariable.SQLCONN.GetDataTable("select TAS_ID  ,TAS_NAME  from Ta_settingslist where TAS_STATUS ='A'", Nothing)

        CommonVariable.DT_GetEMAILActiveSts = CommonVariable.SQLCONN.GetDataTable("select * from TA_EMail_Alerts where TEA_Active_sts='Y' ", Nothing)
        Try


            dtshop = CommonVariable.SQLCONN.GetDataTable("SELECT MSM_PROD_CODE,MSM_RAD_LIC_NO,REPLACE(MSM_RAD_LIC_NO,'-','') AS ORDERNO,MSM_SHOP_NAME FROM MED_SHOP_MAST", Nothing)
            ' Only the first shop row is used. OrdNo and shopname must be set here because the
            ' auto-provisioning URL and later downloads build their query strings from them.
            If dtshop.Rows.Count <> 0 Then
                CommonVariable.OrdNo = dtshop.Rows(0).Item("orderNo")
                CommonVariable.shopname = fndecript(dtshop.Rows(0).Item("msm_shop_name"), "<decryption-key>")

                ' The identity is the order number with dashes removed and trimmed, followed by
                ' the decrypted product code. Its MD5 hex digest is kept in eidentity. A RunMode
                ' already set by the caller is left alone; an empty one becomes ACTIVE.
                CommonVariable.identity = Trim(Replace(dtshop.Rows(0).Item("ORDERNO"), "-", "")) & Trim(fndecript(dtshop.Rows(0).Item("msm_prod_code"), "<decryption-key>"))
                CommonVariable.eidentity = CommonVariable.Md5Obj.DigestStrToHexStr(CommonVariable.identity)
                If CommonVariable.RunMode = "" Then
                    CommonVariable.RunMode = "ACTIVE"

                End If
            Else
                ErrorHandler.WriteErrorLog("Shop master record empty", True, "clsProcess", "DefaultLoad", True)
            End If


            ' Auto-provisioning applies only when TA_ORDERNO has a row flagged TAO_IS_AUTO='Y'.
            ' The shop name and mail id are URL-encoded because they may contain spaces or
            ' symbols.
            If CommonVariable.SQLCONN.GetValueFromTbl("SELECT COUNT(TAO_IS_AUTO) FROM TA_ORDERNO WHERE TAO_IS_AUTO='Y' ", True, Nothing, 30) <> 0 Then
                CommonVariable.mailid = CommonVariable.SQLCONN.GetValueFromTbl("SELECT TAO_EMAIL_ID FROM TA_ORDERNO WHERE TAO_IS_AUTO='Y' ", True, Nothing, 30)
                Dim res As String = CommonVariable.clsprs.PingTrueserver(CommonVariable.TAserverPath & "/rest/registration/outlet/status?orderno=" & CommonVariable.OrdNo & "&autoprovisioning=true&shopname=" & System.Web.HttpUtility.UrlEncode(CommonVariable.shopname) & "&userid=" & System.Web.HttpUtility.UrlEncode(CommonVariable.mailid) & "&outlettypename=" & CommonVariable.PRODUCT_NAME, "GET")
                Dim stErr As String
                Dim stError As String
                ' A reply starting with "error" leaves the rest of DefaultLoad undone, including
                ' the single-instance check. A "not active" reply is parsed for its message and
                ' then ends the whole application.
                If res.ToString().StartsWith("error") Then
                    CommonVariable.IsserverActive = False
                    ErrorHandler.WriteErrorLog(res.ToString().ToLower(), True, "frmRegister", "cmdLogin_Click", False)
                    Exit Sub

                ElseIf res.ToString().Contains("not active") Then
                    CommonVariable.IsserverActive = False
                    CommonVariable.cmn_xd.LoadXml(res)
                    Dim msg As String = CommonVariable.clsprs.getXMLValue("message")
                    ErrorHandler.WriteErrorLog(msg, True, "frmRegister", "cmdLogin_Click", False)
                    End
                Else
                    CommonVariable.IsserverActive = True
                End If

                ' The reply is XML. A status of success consumes the auto rows and stores the
                ' returned service user and passcode before downloading settings. RunMode becomes
                ' ACTIVENEW, which skips the other-machine check below. A status of initiated
                ' switches to CHECK mode with checkmode EXISTING, so CheckVerification later polls
                ' the status endpoint instead of sign-up.
                CommonVariable.cmn_xd.LoadXml(res)
                If (CommonVariable.clsprs.getXMLValue("status") = "error") Then
                    CommonVariable.IsserverActive = False
                    stErr = CommonVariable.clsprs.getXMLValue("message")
                    ErrorHandler.WriteErrorLog(stErr, True, "frmRegister", "cmdLogin_Click", False)
                    End
                ElseIf (CommonVariable.clsprs.getXMLValue("status") = "success") Then

                    CommonVariable.SQLCONN.ExecuteQry("DELETE FROM TA_ORDERNO WHERE TAO_IS_AUTO='Y'", True, Nothing, 30)
                    Dim userid As Int32 = CommonVariable.clsprs.getXMLValue("serviceUserId")
                    Dim passcode As String = CommonVariable.clsprs.getXMLValue("passcode")

                    CommonVariable.clsprs.StoreServiceUserID(userid, CommonVariable.mailid, passcode)
                    CommonVariable.clsprs.downloadsetting(CommonVariable.CustId, True, "B", False, Me)

                    CommonVariable.RunMode = "ACTIVENEW"
                    ShowAlert("Registration process completed.", "RayMediTACC service", Infragistics.Win.DefaultableBoolean.Default, False)
                    AddToStartUp()
                ElseIf (CommonVariable.clsprs.getXMLValue("status") = "initiated") Then
                    stError = CommonVariable.clsprs.getXMLValue("message")
                    CommonVariable.RunMode = "CHECK"
                    CommonVariable.checkmode = "EXISTING"
                    MsgBox(stError, MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                    AddToStartUp()
                End If
            Else
                ' Without auto-provisioning, the registration dialog opens modally only when
                ' TA_ORDERNO is completely empty.
                If CommonVariable.SQLCONN.GetValueFromTbl("SELECT COUNT(TAO_ORDERNO) FROM TA_ORDERNO  ", True, Nothing, 30) = 0 Then

                    Dim frm As New frmRegister
                    frm.TopMost = True
                    frm.Focus()
                    frm.ShowDialog()
                    frm.Dispose()
                    frm = Nothing
                End If
            End If

            If CommonVariable.RunMode = "ACTIVE" Or CommonVariable.RunMode = "ACTIVENEW" Then
                Dim systemName As Object

                ' Another machine counts as running when its row is active and its TAO_LAST_UPTIME
                ' is less than one minute old. Single quotes in this machine's name are doubled so
                ' the SQL literal stays intact.
                systemName = CommonVariable.SQLCONN.GetValueFromTbl("select TAO_SYSTEMNAME from ta_orderno WHERE TAO_ACTIVE=1  AND DATEDIFF(minute,TAO_LAST_UPTIME,GETDATE())<1 AND TAO_SYSTEMNAME <> '" & Replace(CommonVariable.SG_sytemName, "'", "''") & "'", True, Nothing, 30)
                ' Only plain ACTIVE mode stops on a live row from another machine; a fresh
                ' ACTIVENEW registration takes over. Double quotes are stripped from the name so
                ' the quoted arguments passed to showAlert.exe keep their boundaries.
                If CommonVariable.RunMode = "ACTIVE" And systemName IsNot Nothing Then
                    If File.Exists(CommonVariable.STR_MYAPP_PATH & "\showAlert.exe") Then
                        Shell("""" & CommonVariable.STR_MYAPP_PATH & "\showAlert.exe"" ""  TACC is already running in " & systemName.ToString().Replace("""", "") & " machine! ""  "" RayMedi TACC ""  1 1", AppWinStyle.MinimizedFocus)
                    Else
                        MsgBox("TACC is already running in " & systemName.ToString() & " machine! ", MsgBoxStyle.OkOnly)
                        ErrorHandler.WriteErrorLog("TACC is already running in " & systemName.ToString() & " machine! ", False, "clsProcess", "DefaultLoad", False)
                    End If

                    End
                Else
                    ' This branch clears the active flag on every order row before loading this
                    ' machine's row. Active_Status_Update(1) then marks this machine as the active
                    ' one. When no row matches this system name, the registration dialog is shown
                    ' instead.
                    CommonVariable.SQLCONN.ExecuteQry("UPDATE ta_orderno SET TAO_ACTIVE =0", True, Nothing, 30)
                    dt = CommonVariable.SQLCONN.GetDataTable("select TAO_ORDERNO,TAO_SG_USER_NAME,TAO_SG_PASSWORD from TA_ORDERNO with(nolock) where TAO_SYSTEMNAME='" & Replace(CommonVariable.SG_sytemName, "'", "''") & "'", Nothing)
                    If dt.Rows.Count >= 1 Then
                        CommonVariable.CustId = dt.Rows(0).Item("TAO_ORDERNO")
                        CommonVariable.SG_username = dt.Rows(0).Item("TAO_SG_USER_NAME")
                        CommonVariable.PassCode = dt.Rows(0).Item("TAO_SG_PASSWORD")
                        Active_Status_Update(1)
                    Else
                        Dim frm As New frmRegister
                        frm.TopMost = True
                        frm.Focus()         ' set the focus back to TACC
                        frm.ShowDialog()
                        frm.Dispose()
                        frm = Nothing
                    End If

                    ' The identifier and HQ tag columns are upper-cased in SQL and grouped so each
                    ' alert and field pair appears once. They are ordered by alert id for whoever
                    ' reads dtIdfr.
                    dtIdfr = CommonVariable.SQLCONN.GetDataTable("select AMF_ALERT_ID,AMI_FIELD_ID,upper(AMI_IDENTIFIER) AMI_IDENTIFIER" & _
                                                                ",upper(AMI_HQ_TAG) AS AMI_HQ_TAG" & _
                                                                " from ALERT_MESSAGE_IDENTIFIER inner join ALERT_MESSAGE_FIELDNAME on AMI_ALERT_ID =AMF_ALERT_ID" & _
                                                                " where AMF_PRODUCT_ID=" & CommonVariable.PRODUCTCODE & _
                                                                " group by AMI_FIELD_ID,AMI_IDENTIFIER ,AMI_HQ_TAG,AMF_ALERT_ID" & _
                                                                " order by AMF_ALERT_ID ", Nothing)

                    Dim TADT_ACTIVE_STS As New DataTable
                    TADT_ACTIVE_STS = CommonVariable.SQLCONN.GetDataTable("select   isnull(TAS_SMS_STS,0) as TAS_SMS_STS , " & _
                                                                " isnull(TAS_EMAIL_STS,0) as TAS_EMAIL_STS , " & _
                                                                "isnull(TAS_EMAIL_Sign,'') as TAS_EMAIL_Sign, " & _
                                                                "isnull(TAS_REP_MAIL_CONTENT,'') as TAS_REP_MAIL_CONTENT  " & _
                                                                " from TA_Active_Sts", Nothing)




                    ' Every pass reads row 0, so only the first TA_Active_Sts row matters. An
                    ' empty table leaves the four flags as they were before this call.
                    For I As Int32 = 0 To TADT_ACTIVE_STS.Rows.Count - 1
                        CommonVariable.ISEmailEnabled = TADT_ACTIVE_STS.Rows(0).Item("TAS_EMAIL_STS")
                        CommonVariable.Signature = TADT_ACTIVE_STS.Rows(0).Item("TAS_EMAIL_Sign")
                        CommonVariable.Emailcontent = TADT_ACTIVE_STS.Rows(0).Item("TAS_REP_MAIL_CONTENT")
                        CommonVariable.ISSMSEnabled = TADT_ACTIVE_STS.Rows(0).Item("TAS_SMS_STS")
                    Next

                    ' The default row (email and SMS off, template with <<EMPLOYEE>> and
                    ' <<REPORT>> placeholders) is inserted only after the read above. So on a
                    ' first run the flags are not taken from it until the next load.
                    If CommonVariable.SQLCONN.GetValueFromTbl("select count(*) from TA_Active_Sts ", True, Nothing, 30) = 0 Then
                        CommonVariable.SQLCONN.ExecuteQry("insert into TA_Active_Sts (TAS_EMAIL_STS,TAS_SMS_STS,TAS_REP_MAIL_CONTENT) values(0,0,'Dear <<EMPLOYEE>>," & vbCrLf & " Please find the <<REPORT>> report from the attachment')", True, Nothing, 30)
                    End If

                    ' The mail service executable starts only when email is enabled and the file
                    ' exists next to the application. A missing file is skipped without a message.
                    If CommonVariable.ISEmailEnabled = 1 Then
                        If File.Exists(CommonVariable.STR_MYAPP_PATH & "\TAMailService.exe") Then
                            Shell("""" & CommonVariable.STR_MYAPP_PATH & "\TAMailService.exe""", AppWinStyle.MinimizedFocus)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "DefaultLoad", True)
        Finally
            dtshop = Nothing
            dt = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Both endpoints are always fetched, but Dtype decides which reply is stored. "B" stores both,
    ''' "C" stores only the event configuration and "S" stores only the scheduler triggers. The
    ''' passcode and order number come from CommonVariable, so StoreServiceUserID or DefaultLoad
    ''' must have set them first.
    ''' </summary>
    Public Function downloadsetting(ByVal cust_id As Int32, ByVal issilent As Boolean, Optional ByVal Dtype As String = "B", Optional ByVal NewUpdate As Boolean = False, Optional ByVal sender As Object = Nothing) As Boolean
        Try
            Dim str As String = PingTrueserver(CommonVariable.TAserverPath & "/rest/trans/download/config?service_user_id=" & cust_id & "&passcode=" & CommonVariable.PassCode & "&orderno=" & CommonVariable.OrdNo, "GET")
            Dim strTrigger As String = PingTrueserver(CommonVariable.TAserverPath & "/rest/trans/download/trigger?service_user_id=" & cust_id & "&passcode=" & CommonVariable.PassCode & "&orderno=" & CommonVariable.OrdNo, "GET")
            Dim dr As MsgBoxResult
            If Dtype = "B" Or Dtype = "C" Then
                ' Each download is rejected on "ERROR_INFO" anywhere or an "ERROR OCCURRED"
                ' prefix.
                If InStr(UCase(str), "ERROR_INFO") = 0 AndAlso Not str.ToUpper.StartsWith("ERROR OCCURRED") Then
                    Me.StoreSettings(str)

                    ShowAlert("Event configurations downloaded successfully", "RayMediTACC service", Infragistics.Win.DefaultableBoolean.Default, False)
                Else
                    ShowAlert("Download setting failed. please try again! " & str, "RayMediTACC service", -1, False)
                End If
            End If

            If Dtype = "B" Or Dtype = "S" Then
                If InStr(UCase(strTrigger), "ERROR_INFO") = 0 AndAlso Not strTrigger.ToUpper.StartsWith("ERROR OCCURRED") Then
                    Me.StoreTriggerSettings(strTrigger)

                    ShowAlert("Scheduler configurations downloaded successfully.", "RayMediTACC service", Infragistics.Win.DefaultableBoolean.Default, False)
                Else
                    ShowAlert("Download setting failed. please try again! " & strTrigger, "RayMediTACC service", -1, False)
                End If
            End If
            ' The cached settings and active-alert tables are reloaded after storing, even when a
            ' download was rejected, so later readers see the current database rows.
            CommonVariable.DT_GetValues = CommonVariable.SQLCONN.GetDataTable("select * from Ta_settingslist ", Nothing)
            CommonVariable.DT_GetSMSActiveSts = CommonVariable.SQLCONN.GetDataTable("select TAS_ID  ,TAS_NAME  from Ta_settingslist where TAS_STATUS ='A'", Nothing)

            CommonVariable.DT_GetEMAILActiveSts = CommonVariable.SQLCONN.GetDataTable("select * from TA_EMail_Alerts where TEA_Active_sts='Y' ", Nothing)
            ' The master-upload prompt appears only for silent calls that are not change-driven
            ' updates. DefaultLoad and CheckVerification pass NewUpdate False, while
            ' CheckNewupadte passes True and so never prompts.
            If issilent = True And NewUpdate = False Then
                dr = MsgBox("Do you want to upload masters to EvveVo Alert now? " & vbCr & vbLf & "[It may take some time If you have huge customer data]", MsgBoxStyle.OkCancel, CommonVariable.AppTitle)
                If dr = MsgBoxResult.Ok Then
                    ShowAlert("Uploading Masters to EvveVo Alert" & vbCr & vbLf & "Please wait....", "RayMediTACC service", Infragistics.Win.DefaultableBoolean.Default, False)

                    ' DoEvents lets the alert paint before the full master upload blocks the UI
                    ' thread.
                    Application.DoEvents()
                    UploadMasters("FULL")
                End If

            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "downloadsetting", True)
        End Try
    End Function
    ''' <summary>
    ''' The path is split at the first ".exe" or ".bat", matched without regard to case, and the
    ''' executable part is wrapped in quotes so spaces in folders survive. For "C:\a\b.exe -x",
    ''' InStr gives 7, strPath is "C:\a\b." and strArgs is " -x", so Shell receives "C:\a\b.exe"
    ''' quoted followed by -x. The default focus 2 is AppWinStyle.MinimizedFocus. The result is
    ''' Shell's process id, or 0 if an exception was logged.
    ''' </summary>
    Public Function Shell_Call(ByVal FullPath As String, Optional ByVal what_focus As Int32 = 2) As Double
        Try
            If InStr(1, FullPath, ".exe", CompareMethod.Text) > 0 Then
                Dim strPath, strArgs
                strPath = Mid(FullPath, 1, InStr(1, FullPath, ".exe", CompareMethod.Text))
                strArgs = Mid(FullPath, InStr(1, FullPath, ".exe", CompareMethod.Text) + 4)
                FullPath = """" & strPath & "exe""" & strArgs
            ElseIf InStr(1, FullPath, ".bat", CompareMethod.Text) > 0 Then
                Dim strPath, strArgs
                strPath = Mid(FullPath, 1, InStr(1, FullPath, ".bat", CompareMethod.Text))
                strArgs = Mid(FullPath, InStr(1, FullPath, ".bat", CompareMethod.Text) + 4)
                FullPath = """" & strPath & "bat""" & strArgs
            End If

            Shell_Call = Shell(FullPath, what_focus)

        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "downloadsetting function", True)
        End Try
    End Function
    Public Function CheckVerification() As Boolean

        Try

            ' The server is contacted only when no order row has shown activity within the last
            ' minute. Otherwise the function returns False straight away.
            If CommonVariable.SQLCONN.GetValueFromTbl("select COUNT(*) from ta_orderno WHERE TAO_ACTIVE=1 AND DATEDIFF(minute,TAO_LAST_UPTIME,GETDATE())<1", True, Nothing, 30) = 0 Then
                ' The all-zero order number is refused: the message is logged and the application
                ' ends.
                If CommonVariable.OrdNo = "0000000000000000000" Then
                    ErrorHandler.WriteErrorLog("Please purchase RayMedi POS first", True, "", "Registration warning", False)
                    End
                End If
                Dim response As String = ""
                Dim stUrl As String = ""

                ' NEW mode asks the sign-up endpoint; EXISTING mode asks the status endpoint with
                ' the mail id. For any other checkmode stUrl stays empty and PingTrueserver
                ' receives an empty address.
                If CommonVariable.checkmode = "NEW" Then
                    stUrl = CommonVariable.TAserverPath & "/rest/registration/newsignup?orderno=" & CommonVariable.OrdNo & "&shopname=" & System.Web.HttpUtility.UrlEncode(CommonVariable.shopname) & "&outlettypename=" & CommonVariable.PRODUCT_NAME

                ElseIf CommonVariable.checkmode = "EXISTING" Then

                    stUrl = CommonVariable.TAserverPath & "/rest/registration/outlet/status?orderno=" & CommonVariable.OrdNo & "&shopname=" & System.Web.HttpUtility.UrlEncode(CommonVariable.shopname) & "&userid=" & System.Web.HttpUtility.UrlEncode(CommonVariable.mailid) & "&outlettypename=" & CommonVariable.PRODUCT_NAME

                End If


                response = PingTrueserver(stUrl, "GET")
                If response.ToString().StartsWith("error") Then
                    CommonVariable.IsserverActive = False
                    ErrorHandler.WriteErrorLog(response.ToString().ToLower(), False, "clsProcess", "CheckVerification", False)
                    Exit Function
                ElseIf response.ToString().Contains("not active") Then
                    CommonVariable.IsserverActive = False
                    CommonVariable.cmn_xd.LoadXml(response)
                    Dim msg As String = CommonVariable.clsprs.getXMLValue("message")
                    ErrorHandler.WriteErrorLog(msg, False, "clsProcess", "CheckVerification", False)
                    End
                Else
                    CommonVariable.IsserverActive = True
                End If

                CommonVariable.cmn_xd.LoadXml(response)
                ' On success the service user id, username and passcode are stored before
                ' downloadsetting runs, because the download URLs read them. True is returned only
                ' for "inprogress", meaning the caller should keep polling. Every other status,
                ' and any exception, yields False.
                If (getXMLValue("status") = "success") Then
                    Dim userid As Int64 = getXMLValue("serviceUserId")
                    Dim uname As String = getXMLValue("username")
                    Dim passcode As String = getXMLValue("passcode")

                    StoreServiceUserID(userid, uname, passcode)
                    downloadsetting(CommonVariable.CustId, True, "B", False, Nothing)

                    CommonVariable.RunMode = "ACTIVENEW"
                    ShowAlert("Registration process completed.", "RayMediTACC service", Infragistics.Win.DefaultableBoolean.Default, False)
                    AddToStartUp()


                ElseIf (getXMLValue("status") = "inprogress") Then
                    Return True
                Else
                    ErrorHandler.WriteErrorLog(getXMLValue("message").ToString(), True, "clsProcess", "CheckVerification", True)
                End If
                Return False
            Else
                Return False
            End If

        Catch ex As Exception

            ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "CheckVerification", True)

        Finally

        End Try

    End Function
    Public Function CheckNewupadte() As Boolean
        Try
            Dim response As String = ""

            ' The configchange endpoint is queried with the stored service user and passcode. Its
            ' error and "not active" replies are handled the same way as in CheckVerification.
            response = PingTrueserver(CommonVariable.TAserverPath & "/rest/trans/check/configchange?service_user_id=" & CommonVariable.CustId & "&passcode=" & CommonVariable.PassCode & "&orderno=" & CommonVariable.OrdNo, "GET")
            If response.ToString().StartsWith("error") Then
                CommonVariable.IsserverActive = False
                ErrorHandler.WriteErrorLog(response.ToString().ToLower(), False, "clsProcess", "CheckNewupadte", False)
                Exit Function
            ElseIf response.ToString().Contains("not active") Then
                CommonVariable.IsserverActive = False
                CommonVariable.cmn_xd.LoadXml(response)
                Dim msg As String = CommonVariable.clsprs.getXMLValue("message")
                ErrorHandler.WriteErrorLog(msg, False, "clsProcess", "CheckNewupadte", False)
                End
            Else
                CommonVariable.IsserverActive = True
            End If

            CommonVariable.cmn_xd.LoadXml(response)
            ' The status is compared in lower case, so "YES" or "Yes" also triggers a full
            ' download of both configuration types without the upload prompt.
            If getXMLValue("status").ToString().ToLower() = "yes" Then
                downloadsetting(CommonVariable.CustId, True, "B", True, Nothing)
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "CheckNewupadte", True)
        Finally
        End Try
    End Function

End Class
