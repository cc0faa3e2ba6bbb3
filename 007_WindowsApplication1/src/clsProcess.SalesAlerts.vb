' Builds SMS alerts from today's sales and appointment data and posts them to a remote SMS
' service. Each sender composes a text value, wraps it in an `<sms>` XML body, and posts it
' through `WRequest` to a URL built from `TAserverPath`, `CustId`, `PassCode` and `OrdNo`. The
' reply is loaded into the shared `cmn_xd` and read with `getXMLValue`, while the shared flag
' `IsserverActive` records whether the server answered. `AppRem` also writes to a scheduler log
' table so each minute's reminders run once, and `getMailDetails` copies mail account settings
' into shared `Tmp*` fields.
Imports System.Web.HttpUtility
Imports System.Security.Cryptography
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinEditors
Partial Class clsProcess
   ''' <summary>
   ''' Returns the service reply, or "" when there is nothing to send; `PRODUCTCODE` selects between
   ''' a per-tender crosstab and a credit/cash/discount split.
   ''' </summary>
   Public Function TenderwiseSummary()
        Dim SqlQry, Statval, TblHead As String
        Dim smscontent, ServProcress, url As String

        SqlQry = ""
        Statval = ""
        url = ""
        Dim DtAlert As DataTable
        Dim DtTeNDER As New DataTable
        Try
            If PRODUCTCODE = 5 Then

                ' The last argument names `Tendrwise_alert`, the table the next query reads, so
                ' this call must run first; the inner quotes are doubled because the SQL is itself
                ' a string argument.
                SQLCONN.ExecuteQry("EXECUTE crosstab_view " & "'select mbh_bill_date as Date,sum(mtd_total) as Total FROM Med_Tender_Dtl INNER JOIN Med_Tender ON TID_PK=MTD_TENDERTYPE inner join MED_TENDER_HDR ON MTH_TENDERTYPE=TENDERTYPE Inner join med_bill_hdr on mtd_billno=mbh_bill_no where HIDE_TENDER <>1 and mtd_tran_type=''SA'' group by mbh_bill_date'," & "'SUM(MTD_total)'," & "'description'," & "'Med_Tender'," & "'Tendrwise_alert'", True, Nothing, 30)

                ' Style 112 gives yyyymmdd, so comparing the varchar(8) forms keeps only rows
                ' dated today whatever their time.
                SqlQry = "select * from Tendrwise_alert where convert(varchar(8),date,112)=convert(varchar(8),getdate(),112)"
                DtAlert = SQLCONN.GetDataTable(SqlQry, Nothing)
                For i As Integer = 0 To DtAlert.Rows.Count - 1
                    ' Column 0 is skipped; every later column becomes a pair, e.g. a column Cash
                    ' holding 1200 adds "Cash : 1200 :: ".
                    For J As Integer = 1 To DtAlert.Rows(i).Table.Columns.Count - 1
                        TblHead = DtAlert.Rows(i).Table.Columns(J).ColumnName
                        ' DBNull cells are sent as "0".
                        smscontent = IIf((IsDBNull(DtAlert.Rows(i)(TblHead))), "0", DtAlert.Rows(i)(TblHead))
                        Statval = Statval + TblHead + " : " + smscontent + " :: "
                    Next
                Next
            ElseIf PRODUCTCODE = products.TAC Then
                ' `Replace` swaps the literal `strcndb` for `fetchDBName`. Each union branch
                ' yields one row: bill_type 0 (or null) as Credit, 1 as Cash, 2 as Discount. A
                ' union takes its column names from the first select, so every row is read as
                ' `SalesType`.
                SqlQry = Replace("Select sum(O.Amt) SalesValue,'Credit' as  SalesType from strcndb..Outstand as O where O.Itype='S' and isnull(o.bill_type,0)=0 and convert(varchar(8),o.idate,112)=convert(varchar(8),getdate(),112) " & _
                       " union  all select sum(O.Amt) as SalesValue,'Cash' as CreditSales from strcndb..Outstand as O where O.Itype='S' and isnull(o.bill_type,0)=1 and convert(varchar(8),o.idate,112)=convert(varchar(8),getdate(),112)" & _
                       " union all select sum(O.Amt) as SalesValue, 'Discount' as  DiscountSales from strcndb..Outstand as O where O.Itype='S' and isnull(o.bill_type,0)=2 and convert(varchar(8),o.idate,112)=convert(varchar(8),getdate(),112)", "strcndb", fetchDBName)
                DtTeNDER = SQLCONN.GetDataTable(SqlQry, Nothing)
                For i As Integer = 0 To DtTeNDER.Rows.Count - 1
                    Statval = Statval & DtTeNDER.Rows(i)("SalesType") & ":" & DtTeNDER.Rows(i)("SalesValue") & " :: "
                Next
                DtTeNDER = Nothing
            End If
            TenderwiseSummary = ""
            ' No data means no request is posted.
            If Statval = "" Then
                Exit Function
            End If
            Dim Vstring As String = ""
            Vstring = Vstring & "<key>VALUES</key><value>" & Statval & "</value>"

            ' Message type 62 carries the whole summary under the single key VALUES.
            Dim xmldata As String = "<sms><type>62</type><attributeValue><entry>" & Vstring & "</entry></attributeValue></sms>"
            url = TAserverPath & "/rest/trans/send/smsrequest?service_user_id=" & CustId & "&passcode=" & PassCode & "&orderno=" & OrdNo
            ServProcress = WRequest(url, "POST", xmldata, "*/*")
            TenderwiseSummary = ServProcress
            ' A reply starting with "error" clears `IsserverActive`, is logged in lower case and
            ' is still returned to the caller.
            If ServProcress.ToString().StartsWith("error") Then
                IsserverActive = False
                ErrorHandler.WriteErrorLog(ServProcress.ToString().ToLower(), True, "clsProcess", "TenderWiseSummary", False)
                Exit Function
            Else
                ' On "not active" the service message is logged, and `End` then terminates the
                ' whole application.
                If ServProcress.ToString().Contains("not active") Then
                    IsserverActive = False
                    cmn_xd.LoadXml(ServProcress)
                    Dim msg As String = clsprs.getXMLValue("message")

                    ErrorHandler.WriteErrorLog(msg, True, "clsProcess", "TenderWiseSummary", False)
                    End
                Else
                    IsserverActive = True
                End If
            End If
            ' "success" and "failed" need no further action; any other status logs the reply's
            ' message.
            cmn_xd.LoadXml(ServProcress)
            If getXMLValue("status") = "success" Then

            ElseIf getXMLValue("status") = "failed" Then

            Else
                ErrorHandler.WriteErrorLog(getXMLValue("message"), True, "clsProcess", "TenderWiseSummary", False)
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "TenderWiseSummary", False)
            Exit Function
        Finally
            DtAlert = Nothing
            DtTeNDER = Nothing
        End Try

    End Function

    ''' <summary>
    ''' `item` is a colon-separated list of item codes. Sales per code are totalled from `st_date`
    ''' through today. The result is the service reply, and it stays unset when no rows are found.
    ''' </summary>
    Function ProductWiseSales(ByVal st_date As DateTime, ByVal item As String)

        Dim ServProcress, datetoFetch, url, XmlDetValue, prodno As String
        Dim SqlQry As String = ""
        Dim DtPRODUCT As DataTable
        prodno = ""
        datetoFetch = Now.Date().ToString("yyyy-MM-dd")
        Try
            If PRODUCTCODE = 5 Then
                SqlQry = " select mih_item_code as code, "
                ' Dividing by `mbd_item_unit` converts to whole units, e.g. rate 5, qty 20, unit
                ' 10 gives value 10.00 and qty 2.00.
                SqlQry = SqlQry + " convert(decimal(10,2),isnull(sum(mbd_item_rate*mbd_item_qty/mbd_item_unit),0)) as prodvalue,"
                SqlQry = SqlQry + " convert(decimal(10, 2), IsNull(Sum(mbd_item_qty / mbd_item_unit), 0)) As prodqty"
                SqlQry = SqlQry + " From med_item_hdr, med_bill_dtl, med_bill_hdr "
                SqlQry = SqlQry + " Where mih_item_code = mbd_item_code And mbd_bill_no = mbh_bill_no "
                SqlQry = SqlQry + " and mbh_bill_status <> 'C' and mbh_bill_date "
                ' BETWEEN is inclusive at both ends, and both dates are sent as yyyy-MM-dd.
                SqlQry = SqlQry + " between '" & st_date.ToString("yyyy-MM-dd") & "' and  '" & datetoFetch & "'"
                SqlQry = SqlQry + " and mih_item_code in( " & QuoteItemList(item) & ") group by  mih_item_code"
            End If
            DtPRODUCT = SQLCONN.GetDataTable(SqlQry, Nothing)
            For i As Integer = 0 To DtPRODUCT.Rows.Count - 1
                ' Each row adds " code~value~qty :: ", so the string begins with a space.
                prodno = prodno & " " & DtPRODUCT.Rows(i)("code") & "~" & DtPRODUCT.Rows(i)("prodvalue") & "~" & DtPRODUCT.Rows(i)("prodqty") & " :: "
            Next



            If Trim(prodno) = "" Then
                Exit Function
            End If
            ' Removes the last three characters, e.g. " A1~10.00~2.00 :: " becomes " A1~10.00~2.00
            ' " with a trailing space left.
            prodno = Mid(prodno, 1, Len(prodno) - 3)
            XmlDetValue = ""

            XmlDetValue = XmlDetValue & "<key>VALUE</key><value>" & prodno & "</value>"

            ' Type 101 uses the key VALUE, not VALUES.
            Dim xmldata As String = "<sms><type>101</type><attributeValue><entry>" & XmlDetValue & "</entry></attributeValue></sms>"
            url = TAserverPath & "/rest/trans/send/smsrequest?service_user_id=" & CustId & "&passcode=" & PassCode & "&orderno=" & OrdNo
            ServProcress = WRequest(url, "POST", xmldata, "*/*")
            ProductWiseSales = ServProcress
            ' If the reply is not XML, `LoadXml` throws and the Catch block logs the message.
            cmn_xd.LoadXml(ServProcress)
            If getXMLValue("status") = "success" Then

            ElseIf getXMLValue("status") = "failed" Then

            Else
                ErrorHandler.WriteErrorLog(getXMLValue("message"), True, "clsProcess", "ProductWiseSales", False)
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "ProductWiseSales", False)
            Exit Function
        Finally
            DtPRODUCT = Nothing
        End Try


    End Function

    ''' <summary>
    ''' For products other than TAC, sends a reminder for each appointment that starts exactly one
    ''' hour or 30 minutes from the current minute.
    ''' </summary>
    Sub AppRem()
        Dim pid As Integer = 0
        Dim pDate As DateTime
        Dim ticket As String = ""
        Dim appDate As DateTime
        Dim item As String = ""
        Dim ServProcress, datetoFetch, Sqlstring, url, XmlDetValue, prodno As String
        Dim CustName As String = ""
        Dim CustNumber As String = ""
        Dim fabno As Long
        Dim Amt As Object, ptime As String
        Dim Duration As String = ""
        Dim appno As Long
        Dim personname As String = ""
        Dim appid As Long
        Dim DtApp As DataTable
        Dim DtFab As DataTable
        prodno = ""
        XmlDetValue = ""
        Sqlstring = ""

        If PRODUCTCODE = products.TAC Then

        Else
            Try

                'Send ApReminder SMS for approachign Appointments
                datetoFetch = Format(Now, "HH:mm")
                ' A zero id for the `CUSTAPPREM` setting ends the run without sending anything.
                If get_SMSTYPEID("CUSTAPPREM") = 0 Then
                    Exit Sub
                End If
                ' A log row keyed by today's date, the HH:mm minute and `ASL_AS_ID` 78 means
                ' repeated calls within one minute do only one pass. The new row starts as 'P',
                ' and its id is taken as max(`ASL_ID`) straight after the insert.
                If SQLCONN.GetValueFromTbl("select Count(*) from ta_scheduler_log WHERE ASL_DATE= '" & Format(Now.Date, "yyyy-MM-dd") & "' AND ASL_TIME='" & datetoFetch & "' and ASL_AS_ID='78'", True, Nothing, 30) = 0 Then
                    SQLCONN.ExecuteQry("INSERT INTO TA_scheduler_lOG(ASL_AS_ID,ASL_TIME,ASL_DATE,ASL_STATUS,ASL_DETAIL) VALUES(78,'" & datetoFetch & "', '" & Format(Now.Date, "yyyy-MM-dd") & "' ,'P','' )", True, Nothing, 30)
                    appid = SQLCONN.GetValueFromTbl("select max(ASL_ID) from TA_scheduler_lOG", True, Nothing, 30)

                    ' Style 113 truncated to varchar(17) gives "dd mon yyyy hh:mi", so times match
                    ' to the minute. For a 10:30 start, the 09:30 run hits the hour rule and the
                    ' 10:00 run hits the 30-minute rule. `SMSEmailTime` holds whichever reminder
                    ' time matched.
                    Sqlstring = "select a.tath_ticket_pk,a.tath_customer_code,a.tath_customer_name,a.tath_customer_phone,b.tatd_id," _
                    & "b.tatd_app_begintime,b.tatd_app_duration,b.tatd_amount," _
                    & "case when (convert(varchar(17),DATEADD(hour, -1, b.tatd_app_begintime),113)=convert(varchar(17),getdate(),113)) then" _
                    & " convert(varchar(17),DATEADD(hour, -1, b.tatd_app_begintime),113)" _
                    & " else case when (convert(varchar(17),DATEADD(minute, -30, b.tatd_app_begintime),113)" _
                    & "=convert(varchar(17),getdate(),113)) then convert(varchar(17),DATEADD(minute, -30, b.tatd_app_begintime),113) else" _
                    & " null end end as SMSEmailTime,c.mih_item_name from tbl_app_ticket_hdr as a inner join tbl_app_ticket_dtl b on" _
                    & " b.tatd_ticketfk=a.tath_ticket_pk inner join med_item_hdr c on c.mih_item_code=b.tatd_item_code  " _
                    & " where (convert(varchar(17),DATEADD(hour, -1, b.tatd_app_begintime),113)=convert(varchar(17),getdate(),113)) or " _
                    & "(convert(varchar(17),DATEADD(minute, -30, b.tatd_app_begintime),113)=convert(varchar(17),getdate(),113))"

                    DtApp = SQLCONN.GetDataTable(Sqlstring, Nothing)
                    For i As Integer = 0 To DtApp.Rows.Count - 1

                        ' personname holds the ticket key; CONTACT_NAME is filled from CustName
                        ' below. Val gives 0 for an empty or non-numeric value.
                        personname = Val(DtApp.Rows(i)("tath_ticket_pk") & "")

                        ' `Val` yields 0 for an empty or non-numeric id.
                        appno = Val(DtApp.Rows(i)("tatd_id") & "")
                        ' `Format` returns an HH:mm string that is converted back into a DateTime,
                        ' and only its HH:mm is used later.
                        pDate = Format(DtApp.Rows(i)("tatd_app_begintime"), "HH:mm")
                        CustName = Trim(DtApp.Rows(i)("tath_customer_name") & "")
                        Duration = Trim(DtApp.Rows(i)("tatd_app_duration") & "")
                        ' This date is likewise parsed from dd-MMM-yyyy and resent as yyyy-MM-dd.
                        appDate = Format(DtApp.Rows(i)("tatd_app_begintime"), "dd-MMM-yyyy")
                        CustNumber = Trim(DtApp.Rows(i)("tath_customer_phone") & "")
                        ptime = Trim(DtApp.Rows(i)("SMSEmailTime") & "")
                        Amt = DtApp.Rows(i)("tatd_amount")
                        fabno = 0
                        DtFab = Nothing


                        If fabno = 0 Then
                            XmlDetValue = ""
                            XmlDetValue = XmlDetValue & "<key>CONTACT_NAME</key><value>" & CustName & "</value>"
                            XmlDetValue = XmlDetValue & "<key>CONTACT_TEL</key><value>" & CustNumber & "</value>"
                            XmlDetValue = XmlDetValue & "<key>STARTTIME</key><value>" & pDate.ToString("HH:mm") & "</value>"
                            XmlDetValue = XmlDetValue & "<key>DURATION</key><value>" & Duration & "</value>"
                            XmlDetValue = XmlDetValue & "<key>AMOUNT</key><value>" & Amt & "</value>"
                            XmlDetValue = XmlDetValue & "<key>DATE</key><value>" & appDate.ToString("yyyy-MM-dd") & "</value>"

                            ' The type id is looked up again for every appointment.
                            Dim xmldata As String = "<sms><type>" & get_SMSTYPEID("CUSTAPPREM") & "</type><attributeValue><entry>" & XmlDetValue & "</entry></attributeValue></sms>"
                            url = TAserverPath & "/rest/trans/send/smsrequest?service_user_id=" & CustId & "&passcode=" & PassCode & "&orderno=" & OrdNo
                            ServProcress = WRequest(url, "POST", xmldata, "*/*")

                            ' An "error" reply leaves the sub at once: later rows go unsent and
                            ' the log row keeps its current status.
                            If ServProcress.ToString().StartsWith("error") Then
                                IsserverActive = False
                                ErrorHandler.WriteErrorLog(ServProcress.ToString().ToLower(), True, "clsProcess", "AppRem", False)
                                Exit Sub
                            Else
                                ' Here a "not active" reply is logged with the last argument True
                                ' and the loop continues.
                                If ServProcress.ToString().Contains("not active") Then
                                    IsserverActive = False
                                    cmn_xd.LoadXml(ServProcress)
                                    Dim msg As String = clsprs.getXMLValue("message")

                                    ErrorHandler.WriteErrorLog(msg, True, "clsProcess", "AppRem", True)
                                Else
                                    IsserverActive = True
                                End If
                            End If
                            cmn_xd.LoadXml(ServProcress)
                            If getXMLValue("status") = "success" Then
                                ' Every row in this pass shares `appid`, so any one successful
                                ' send marks the minute's log row 'C'.
                                SQLCONN.ExecuteQry("UPDATE TA_scheduler_lOG SET ASL_STATUS = 'C' WHERE ASL_ID = " & appid, True, Nothing, 30)

                            ElseIf getXMLValue("status") = "failed" Then
                                ' Quotes in the failure message are doubled before it is stored in
                                ' `ASL_DETAIL`.
                                SQLCONN.ExecuteQry("UPDATE TA_scheduler_lOG SET ASL_DETAIL = '" & Replace(getXMLValue("message") & "", "'", "''") & "' WHERE ASL_ID = " & appid, True, Nothing, 30)
                            Else
                                ErrorHandler.WriteErrorLog(getXMLValue("message"), True, "clsProcess", "ProductWiseSales", False)
                            End If
                        End If

                    Next
                End If


            Catch ex As Exception
                ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "AppRem", False)
                Exit Sub
            Finally
                DtApp = Nothing


            End Try
        End If
    End Sub
    ''' <summary>
    ''' Turns a colon-separated code list into a SQL IN list. For example, "A1:'B2': C'3" becomes
    ''' "'A1','B2','C''3'": values are trimmed, one pair of surrounding quotes is stripped, and
    ''' inner quotes are doubled. An empty input gives "''".
    ''' </summary>
    Private Function QuoteItemList(ByVal item As String) As String
        Dim codes() As String = Split(item & "", ":")
        For k As Integer = 0 To codes.Length - 1
            Dim v As String = Trim(codes(k))
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2)
            End If
            codes(k) = "'" & Replace(v, "'", "''") & "'"
        Next
        Return String.Join(",", codes)
    End Function
    ''' <summary>
    ''' Returns the `TAS_ID` of the active setting with this name; `AppRem` treats 0 as not
    ''' configured.
    ''' </summary>
    Private Function get_SMSTYPEID(ByVal Stype As String) As Integer
        get_SMSTYPEID = SQLCONN.GetValueFromTbl("select TAS_ID from TA_SETTINGSLIST where TAS_NAME='" & Replace(Stype, "'", "''") & "' and TAS_STATUS='A'", True, Nothing, 30)
    End Function
    ''' <summary>
    ''' Loads the active mail account joined to its domain settings into the shared `Tmp*` fields,
    ''' decrypting the password with `fndecript`. When no row is active the loop does not run and
    ''' the fields keep their previous values.
    ''' </summary>
    Sub getMailDetails()
        Dim DtMail As New DataTable
        DtMail = SQLCONN.GetDataTable("select TA_ACCNAME,TA_USERNAME,TA_PASSWD,TA_MAILADDR,TMDS_SMTPSER,TMDS_POP3SER,TMDS_PORT,TMDS_SMTPPort, TMDS_POP3_SSL,TMDS_SMTP_SSL,TMDS_POP3Port from TA_MAIL_SETTINGS inner join TA_MAIL_Domain_SETTINGS  on TA_domain_id = TMDS_id where TA_isactive=1", Nothing)
        Dim rowval As Integer
        For rowval = 0 To DtMail.Rows.Count - 1
            TmpACCNAME = DtMail.Rows(0)("TA_ACCNAME")
            TmpSMTPSER = DtMail.Rows(0)("TMDS_SMTPSER")
            TmpPOP3SER = DtMail.Rows(0)("TMDS_POP3SER")
            TmpDOMAIN = DtMail.Rows(0)("TA_MAILADDR")
            TmpUserName = DtMail.Rows(0)("TA_USERNAME")
            TmpPASSWD = fndecript(DtMail.Rows(0)("TA_PASSWD"), "<DECRYPTION_KEY>")
            TmpMAILADDR = DtMail.Rows(0)("TA_MAILADDR")
            TmpSMTPSSL = DtMail.Rows(0)("TMDS_SMTP_SSL")
            tmpPOP3PORT = DtMail.Rows(0)("TMDS_POP3Port")
            tmpPOP3SSL = DtMail.Rows(0)("TMDS_POP3_SSL")
            tmpSMTPPORT = DtMail.Rows(0)("TMDS_SMTPPort")
        Next
    End Sub
End Class
