' Builds alert e-mails and SMS requests, queues outgoing mail in the database, and provides small
' helpers for cached status tables, XML replies and process control. Send_Mail reads a template
' from TA_EMail_Alerts and replaces each <<IDENTIFIER>> placeholder with a value from the incoming
' XML entries, using dtIdfr to map entry keys to identifiers. It then hands each finished body to
' mailHistory, which writes a history row and a content row linked by the history id.
' sendAllPartyOutstndOverview posts one SMS request per party and reads each reply through the
' shared cmn_xd document, so cmn_xd must be loaded before getXMLValue is called.
Imports System.Xml
Imports System.Diagnostics


Partial Friend Class clsProcess

    ''' <summary>
    ''' Returns True only when every step finishes without an exception; on any error the function
    ''' keeps its default False. Alert types "E" and "A" send one mail per active employee
    ''' subscribed to the alert; any other type sends a single mail to the address given by an
    ''' "emailid" entry.
    ''' </summary>
    Public Function Send_Mail(ByVal alertid As Integer, ByVal ValueXML As String) As Boolean

        Dim contact_name As String = ""
        Dim dtMailAlert = New DataTable
        Dim Getidfr As New DataTable
        Dim Getidfrval As XmlNodeList
        Dim DrRows() As DataRow
        Dim Node As XmlNode
        Dim MsgContent As String, strType As String
        Dim Bodytext As String, entrysearch As String, idtname As String
        ' Untyped, and it keeps its value across loop passes, as replacestrs and tmpidtifr do, so
        ' an entry without a "value" child reuses the previous entry's value.
        Dim idtvalue

        Dim bodyTemp As String

        Dim valueXd As New XmlDocument
        Dim i As Integer
        Dim EmailId As String, loginName As String
        EmailId = ""
        loginName = ""
        MsgContent = ""
        Try
            ' With no resolver, LoadXml does not fetch external DTDs or entities named in the
            ' document.
            valueXd.XmlResolver = Nothing
            valueXd.LoadXml(ValueXML)
            ' When no template row exists, MsgContent stays "" and strType stays Nothing. Nothing
            ' = "E" is False, so the single-recipient branch runs with an empty body.
            dtMailAlert = SQLCONN.GetDataTable("select * from TA_EMail_Alerts where tea_alert_id='" & alertid & "'", Nothing)
            If dtMailAlert.Rows.Count <> 0 Then

                MsgContent = dtMailAlert.Rows(0).Item("TEA_Content")
                strType = dtMailAlert.Rows(0).Item("TEA_Type")
            End If
            Dim replacestrs As String = ""
            Dim tmpidtifr As String = ""
            ' Expects entries shaped as
            ' <A><attributeValue><entry><key>K</key><value>V</value></entry>…, with the key as the
            ' first child and the value as the second.
            Getidfrval = valueXd.SelectNodes("/A/attributeValue/entry")
            If strType = "E" Or strType = "A" Then
                Dim Getemployee_DT As New DataTable
                EmailId = ""
                ' Joins employees to the alert's subscriber list and keeps only active employees.
                Getemployee_DT = SQLCONN.GetDataTable("select * from rsm_employee_master inner join TA_Emp_EMailAlert on rem_emp_id=Tee_emp_id where TEE_Alert_id='" & alertid & "' AND REM_ACTIVE='A'", Nothing)
                For i = 0 To Getemployee_DT.Rows.Count - 1
                    ' Restarting from the template on each pass gives every employee a body that
                    ' has not yet been filled in.
                    bodyTemp = MsgContent
                    EmailId = Getemployee_DT.Rows(i).Item("REM_EMAIL")
                    loginName = Getemployee_DT.Rows(i).Item("REM_EMP_USERID")
                    Dim j As Integer
                    For j = 0 To Getidfrval.Count - 1
                        If Getidfrval.Item(j).ChildNodes.Count <> 0 Then
                            If Getidfrval.Item(j).ChildNodes.Item(0).Name = "key" Then

                                ' Example: with alert 7 and key "amount", the filter becomes
                                ' "AMF_ALERT_ID =7 and AMI_HQ_TAG ='AMOUNT'". The key is
                                ' upper-cased before matching.
                                replacestrs = "AMF_ALERT_ID =" & alertid & " and AMI_HQ_TAG ='" & UCase(Getidfrval.Item(j).ChildNodes.Item(0).InnerText) & "'"
                            End If
                            ' An entry with only one child fails here, and the Catch logs the
                            ' error.
                            If Getidfrval.Item(j).ChildNodes.Item(1).Name = "value" Then
                                idtvalue = Getidfrval.Item(j).ChildNodes.Item(1).InnerText
                            End If
                            ' When no row matches, tmpidtifr keeps the identifier found for an
                            ' earlier entry.
                            DrRows = dtIdfr.Select(replacestrs)
                            If DrRows.GetLength(0) <> 0 Then
                                tmpidtifr = UCase(DrRows(0).Item("AMI_IDENTIFIER"))
                            End If
                            ' InStr returns the match position, and a nonzero position counts as
                            ' True. Replace changes every occurrence. Example: identifier AMOUNT,
                            ' body "Due <<AMOUNT>>" and value "500" give "Due 500".
                            If InStr(bodyTemp, "<<" & tmpidtifr & ">>") Then
                                bodyTemp = Replace(bodyTemp, "<<" & tmpidtifr & ">>", idtvalue)
                            End If
                        End If
                    Next
                    ' Cleared so the next employee's first entry does not start with this
                    ' employee's last identifier.
                    tmpidtifr = ""
                    ' The placeholder is filled with the login user id taken from REM_EMP_USERID.
                    If InStr(bodyTemp, "<<EMPLOYEENAME>>") Then
                        bodyTemp = Replace(bodyTemp, "<<EMPLOYEENAME>>", loginName)
                    End If
                    ' Four line breaks separate the body from the shared Signature.
                    bodyTemp = bodyTemp & vbCrLf & vbCrLf & vbCrLf & vbCrLf & Signature
                    ' Employees with a blank address are skipped, and Send_Mail still returns
                    ' True.
                    If EmailId <> "" Then
                        mailHistory("Email Alert", bodyTemp, EmailId, "TACC Event Alert", 0)
                    End If
                Next
            Else
                bodyTemp = MsgContent
                For i = 0 To Getidfrval.Count - 1
                    If Getidfrval.Item(i).ChildNodes.Count <> 0 Then
                        If Getidfrval.Item(i).ChildNodes.Item(0).Name = "key" Then
                            ' The "emailid" key is matched case-insensitively and only sets the
                            ' recipient. Continue For skips substitution for that entry.
                            If Getidfrval.Item(i).ChildNodes.Item(0).InnerText.ToLower = "emailid" Then
                                EmailId = Getidfrval.Item(i).ChildNodes.Item(1).InnerText.ToString
                                Continue For
                            Else
                                replacestrs = "AMF_ALERT_ID =" & alertid & " and AMI_HQ_TAG ='" & UCase(Getidfrval.Item(i).ChildNodes.Item(0).InnerText.ToString) & "'"
                            End If
                        End If
                        If Getidfrval.Item(i).ChildNodes.Item(1).Name = "value" Then
                            idtvalue = Getidfrval.Item(i).ChildNodes.Item(1).InnerText
                        End If
                        DrRows = dtIdfr.Select(replacestrs)
                        If DrRows.GetLength(0) <> 0 Then
                            tmpidtifr = UCase(DrRows(0).Item("AMI_IDENTIFIER"))
                        End If
                        If InStr(bodyTemp, "<<" & tmpidtifr & ">>") Then
                            bodyTemp = Replace(bodyTemp, "<<" & tmpidtifr & ">>", idtvalue)
                        End If
                    End If
                Next
                tmpidtifr = ""
                bodyTemp = bodyTemp & vbCrLf & vbCrLf & vbCrLf & vbCrLf & Signature
                If EmailId <> "" Then
                    mailHistory("Email Alert", bodyTemp, EmailId, "TACC Event Alert", 0)
                End If
            End If
            Send_Mail = True
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "LoadFromXML", True)
        Finally
            Getidfr = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the history id read after the insert. The result is 0 when e-mail is disabled or
    ''' when an error occurs before the id is read, because the Catch discards all errors. Single
    ''' quotes in the text arguments are doubled so they stay inside the SQL literals.
    ''' </summary>
    Public Function mailHistory(ByVal Alertdesc As String, ByVal MContent As String, ByVal Emailid As String, ByVal source As String, Optional ByVal Isattach As Integer = 0, Optional ByVal reportID As String = "") As Integer
        Dim prcArr() As Process = Nothing
        Dim prc As Process
        Dim errdesc As String
        Dim His_id As Integer, HIsMailId As String
        Try
            ' Integer flag: any nonzero value enables mail.
            If ISEmailEnabled Then
                errdesc = ""
                prcArr = Process.GetProcesses()
                For Each prc In prcArr
                    ' The first process named TAMailService* clears the message and ends the
                    ' search. With an empty process list the message stays empty. A process that
                    ' ends while the list is read has no name left (Mono reads it late).
                    Dim prcName As String = "" : Try : prcName = prc.ProcessName : Catch ex As InvalidOperationException : End Try
                    If Not prcName.StartsWith("TAMailService") Then
                        errdesc = "Mail service is not running"
                    Else
                        errdesc = ""
                        Exit For
                    End If
                Next
                ' errdesc holds "Mail service is not running" only when no process name starts
                ' with TAMailService.
                SQLCONN.ExecuteQry("insert into TA_Mail_Sent_History (TMSH_date,TMSH_Alert_desc,TMSH_content,TMSH_to_emailid,TMSH_source,TMSH_error_desc)  values (getdate(),'" & Replace(Alertdesc, "'", "''") & "','" & Replace(MContent, "'", "''") & "','" & Replace(Emailid, "'", "''") & "','" & Replace(source, "'", "''") & "','" & errdesc & "')", True, Nothing, 30)
                ' The largest TMSH_id is taken as this row's id, with isnull giving 0 on an empty
                ' table. This holds only if no other insert happens between the two statements.
                His_id = SQLCONN.GetValueFromTbl("select isnull(max(TMSH_id),0) from TA_Mail_Sent_History", True, Nothing, 30)
                HIsMailId = His_id

                ' HIsMailId goes in unquoted as a number. Isattach is quoted and sent as text.
                SQLCONN.ExecuteQry("insert into TA_Mail_Content_sts (TMCS_Subject,TMCS_Content,TMCS_ToEmailID,TMCS_HIS_ID,TMCS_is_attach,TMCS_ReportId) values('" & Replace(Alertdesc, "'", "''") & "','" & Replace(MContent, "'", "''") & "','" & Replace(Emailid, "'", "''") & "'," & HIsMailId & ",'" & Isattach & "','" & Replace(reportID, "'", "''") & "')", True, Nothing, 30)

            End If
        Catch ex As Exception
        Finally
            If prcArr IsNot Nothing Then
                prcArr = Nothing
            End If
        End Try
        Return His_id

    End Function
    ''' <summary>
    ''' Returns the named column from the first row that matches CONDITION. With no match or on an
    ''' error it returns Nothing, because the function has no declared type.
    ''' </summary>
    Public Function GETVAT_VALUES(ByVal DT As DataTable, ByVal CONDITION As String, ByVal Colname As String)
        Dim Drrows() As DataRow
        Try
            Drrows = DT.Select(CONDITION)
            If Drrows.GetLength(0) <> 0 Then
                GETVAT_VALUES = Drrows(0).Item(Colname)
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "GETVAT_VALUES", True)
        Finally
            Drrows = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the first element with this tag from the shared cmn_xd. A missing tag makes Item(0)
    ''' Nothing, the Catch swallows the resulting error, and the function returns Nothing.
    ''' </summary>
    Public Function getXMLValue(ByVal nodeName As String)
        Dim xN As XmlNodeList = cmn_xd.GetElementsByTagName(nodeName)
        Try
            getXMLValue = xN.Item(0).InnerText

        Catch ex As Exception
            xN = Nothing
        Finally
            xN = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Seeds TA_Active_Sts with one default row, with both statuses off and a report-mail template,
    ''' only when the table is empty. Repeated calls therefore add nothing.
    ''' </summary>
    Public Sub commonCode()
        Dim query As String
        If SQLCONN.GetValueFromTbl("select count(*) from TA_Active_Sts", True, Nothing, 30) = 0 Then
            query = "insert into TA_Active_Sts (TAS_EMAIL_STS,TAS_SMS_STS,TAS_REP_MAIL_CONTENT) values(0,0,'Dear <<EMPLOYEE>>," & vbCrLf & " Please find the <<REPORT>> report from the attachment')"
            SQLCONN.ExecuteQry(query, True, Nothing, 30)
        End If
    End Sub

    ''' <summary>
    ''' Stops only the first running process whose name contains BaseProductExeName.
    ''' </summary>
    Public Sub KillProcessRPOS()

        Dim prcArr() As Process = Process.GetProcesses()
        Dim prc As Process
        For Each prc In prcArr
            If prc.ProcessName.Contains(BaseProductExeName) Then
                prc.Kill()
                Exit For

            End If

        Next
    End Sub


    ''' <summary>
    ''' A nonzero SerID stores the credentials in globals and in TA_ORDERNO, sets the ALERTINST
    ''' sequence values and turns SMS on. The alert and the process kill run even when SerID is 0.
    ''' </summary>
    Public Sub StoreServiceUserID(ByVal SerID As Integer, ByVal tmpUsername As String, ByVal tmppasscode As String)

        Try
            If SerID <> 0 Then

                CustId = SerID
                PassCode = tmppasscode
                SQLCONN.ExecuteQry("insert into TA_ORDERNO(TAO_ORDERNO,TAO_SG_USER_NAME,TAO_SG_PASSWORD,TAO_SYSTEMNAME,TAO_ACTIVE,TAO_LAST_UPTIME) values('" & CustId & "','" & Replace(tmpUsername, "'", "''") & "','" & Replace(tmppasscode, "'", "''") & "','" & Replace(SG_sytemName, "'", "''") & "',1,GETDATE())", True, Nothing, 30)
                SQLCONN.ExecuteQry("update med_seq_mast set msqm_tran_slno='3' where msqm_tran_type='ALERTINST'", True, Nothing, 30)
                If IsDETracPresent Then
                    ' The second database is updated through its own connection, only when
                    ' IsDETracPresent is set.
                    TRAN_SQLCONN.ExecuteQry("update med_seq_mast set msqm_tran_slno='2' where msqm_tran_type='ALERTINST'", True, Nothing, 30)
                End If

                SQLCONN.ExecuteQry("update TA_ACTIVE_STS set TAS_SMS_STS= 1", True, Nothing, 30)

                ' Keeps the in-memory flag matching the TAS_SMS_STS update above.
                ISSMSEnabled = 1
            End If
            ShowAlert("EvveVo Alert registration completed successfully!. Please restart POS once to get recent changes.", "DradeRa service", Infragistics.Win.DefaultableBoolean.True, False)

            KillProcessRPOS()
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "StoreServiceUserID", True)
        End Try


    End Sub
    ''' <summary>
    ''' Looks up the cached status table by TAS_ID and returns the first column of the first match.
    ''' With no match it returns 0, the Integer default.
    ''' </summary>
    Public Function get_SMSactiveSts(ByVal CONDITION As Integer) As Integer
        Try
            Dim DrRw() As DataRow
            DrRw = DT_GetSMSActiveSts.Select("[TAS_ID] = '" & CONDITION & "'")
            If DrRw.GetLength(0) <> 0 Then
                get_SMSactiveSts = DrRw(0)(0)
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "get_SMSactiveSts", True)
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as get_SMSactiveSts, keyed on TEA_Alert_ID in the cached e-mail table.
    ''' </summary>
    Public Function get_EMAILactiveSts(ByVal CONDITION As Integer) As Integer
        Try
            Dim DrRw() As DataRow
            DrRw = DT_GetEMAILActiveSts.Select("TEA_Alert_ID ='" & CONDITION & "'")
            If DrRw.GetLength(0) <> 0 Then
                get_EMAILactiveSts = DrRw(0)(0)
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "get_EMAILactiveSts", True)
        End Try
    End Function

    ''' <summary>
    ''' The accounts component returns records separated by "^&amp;*()", with fields separated by
    ''' "!@#$%". Field 1 is the name, field 2 the amount and field 3 the phone number. A record with
    ''' fewer than four fields raises an error, and the function returns False.
    ''' </summary>
    Public Function sendAllPartyOutstndOverview(ByVal sh_id As Integer) As Boolean
        Try

            CreateAccObject()
            Dim xml As String = AccountsDLL.GetOverDueOutstandingToAllParty(1)


            Dim tot_arr = Split(xml, "^&*()")
            Dim arr() As String
            Dim i As Integer

            For i = 0 To UBound(tot_arr)
                arr = Split(tot_arr(i), "!@#$%")
                ' Rows whose phone field is empty or "0" are skipped.
                If arr(3).ToString <> "" And arr(3).ToString <> "0" Then
                    ' Only the name is HTML-encoded, so characters such as & or < in it do not
                    ' break the request XML.
                    Dim values As String = "<entry><key>CONTACT_NAME</key><value>" & System.Web.HttpUtility.HtmlEncode(arr(1)) & "</value></entry>"
                    values += "<entry><key>AMOUNT</key><value>" & arr(2) & "</value></entry>"
                    values += "<entry><key>CONTACT_TEL</key><value>" & arr(3) & "</value></entry>"
                    Dim msg As String = "<sms><type>5004</type><attributeValue>" & values & "</attributeValue></sms>"


                    ' The service user id, passcode and order number are taken from the shared
                    ' globals and sent in the query string.
                    Dim message As String = Me.WRequest(TAserverPath & "/rest/trans/send/smsrequest?service_user_id=" & CustId & "&passcode=" & PassCode & "&orderno=" & OrdNo, "POST", msg, "*/*")

                    If message.ToString.StartsWith("error") Then
                        IsserverActive = False
                        WriteErrorLog(message.ToString.ToLower, True, "clsProcess", "sendallpartyoutstandoverview", False)
                        ' Leaving here returns False, because the result has not been set yet.
                        Exit Function
                    Else
                        If message.ToString.Contains("not active") Then
                            IsserverActive = False
                            cmn_xd.LoadXml(message)
                            ' clsprs.getXMLValue reads the same module-level cmn_xd that was just
                            ' loaded. After logging, End terminates the whole application.
                            Dim msgtext As String = clsprs.getXMLValue("message")
                            WriteErrorLog(msgtext, True, "clsProcess", "sendallpartyoutstandoverview", False)
                            End
                        Else
                            IsserverActive = True
                        End If

                        'changes for SMS service
                        cmn_xd.LoadXml(message)
                        ' The status must be exactly "success", which is case-sensitive. Any other
                        ' status is logged, and the loop goes on to the next party.
                        If getXMLValue("status") = "success" Then
                            sendAllPartyOutstndOverview = True
                        Else
                            WriteErrorLog(getXMLValue("message").ToString, True, "clsProcess", "sendAllPartyOutstndOverview", False)
                        End If
                    End If

                End If

            Next
            ' Returns True once the loop finishes, even if some replies were not "success".
            sendAllPartyOutstndOverview = True
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "sendAllPartyOutstndOverview", True)
            sendAllPartyOutstndOverview = False
        End Try
    End Function

    ''' <summary>
    ''' Escapes the five XML special characters so the text can sit inside element content or a
    ''' quoted attribute.
    ''' </summary>
    Public Function XMlEncode(ByVal xmlStr As String) As String
        Try
            ' The ampersand is replaced first. Otherwise "<" would become "&lt;" and then
            ' "&amp;lt;".
            xmlStr = Replace(xmlStr, "&", "&amp;")
            xmlStr = Replace(xmlStr, """", "&quot;")
            xmlStr = Replace(xmlStr, "'", "&apos;")
            xmlStr = Replace(xmlStr, "<", "&lt;")
            xmlStr = Replace(xmlStr, ">", "&gt;")
            XMlEncode = xmlStr
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsProcess", "sendAllPartyOutstndOverview", True)
            XMlEncode = ""
        End Try
    End Function
    ''' <summary>
    ''' True when the day equals the month's length. Example: day 28 of a 28-day month gives True,
    ''' and day 28 of a 29-day month gives False.
    ''' </summary>
    Public Function IsLastDay(ByVal TdyDate As Date) As Boolean
        Return TdyDate.Day = DateTime.DaysInMonth(TdyDate.Year, TdyDate.Month)
    End Function
End Class
