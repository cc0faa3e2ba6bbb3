' Downloads customer and supplier GST registration details from the server, writes each record
' through a stored procedure, then marks the notification row complete or failed. Also runs a
' product-specific reminder, builds a financial-year database name, and emails scheduled reports
' that are due and not yet logged for today. The last two helpers delete a file while ignoring
' errors and check for a running process by name prefix. The GST and scheduler methods rely on
' shared class state such as the server path, credentials, connections and the mail template.
Imports Newtonsoft.Json
Imports Infragistics.Win
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System.Diagnostics


Partial Friend Class clsProcess

    Public Function receivecustomergst(ByVal apn_message As String, ByVal aid As Integer, ByVal apn_tran_year As String, ByVal con As classConnection) As Boolean
        Dim response As String
        Try
            ' PalertId is reset to zero before the request, and its value is then stored as
            ' APN_ALERT_ID by whichever status update runs.
            PalertId = 0
            response = WRequest(TAserverPath & "/rest/trans/download/gst/info?sid=" & CustId & "&passcode=" & PassCode & "&orderno=" & OrdNo, "GET", "", "application/json")

            Dim Count As Integer = 0
            ' An empty response marks the notification 'F'. Any other body is read as a JSON
            ' array, and each element is parsed again as an object.
            If response.ToString() <> "" Then
                Dim ress As Global.System.Collections.ArrayList
                ress = Global.Newtonsoft.Json.JsonConvert.DeserializeObject(Of Global.System.Collections.ArrayList)(response)
                Dim item As Object
                For Each item In ress

                    Dim jObject As JObject = JObject.Parse(item.ToString())
                    Dim code As String = CType(jObject.SelectToken("code"), String)
                    Dim type As String = CType(jObject.SelectToken("type"), String)
                    Dim tin As String = CType(jObject.SelectToken("tin"), String)
                    Dim gstin As String = CType(jObject.SelectToken("gstin"), String)
                    Dim statecode As String = CType(jObject.SelectToken("gststatecode"), String)
                    Dim company As String = CType(jObject.SelectToken("ccode"), String)
                    Dim lstParam As New List(Of GSTCustomerDetails)
                    lstParam.Add(New GSTCustomerDetails With {.Key = "@code", .Value = code, .Type = SqlDbType.Int})
                    lstParam.Add(New GSTCustomerDetails With {.Key = "@type", .Value = type, .Type = SqlDbType.VarChar})
                    ' Appending "" turns a missing gstin (Nothing) into an empty string, so this
                    ' parameter never carries a null.
                    lstParam.Add(New GSTCustomerDetails With {.Key = "@gstno", .Value = gstin & "", .Type = SqlDbType.VarChar})
                    lstParam.Add(New GSTCustomerDetails With {.Key = "@statecode", .Value = statecode, .Type = SqlDbType.Int})

                    ' The company code parameter is added only when the product name is DE,
                    ' compared case-insensitively.
                    If PRODUCT_NAME.ToString.ToUpper = "DE" Then
                        lstParam.Add(New GSTCustomerDetails With {.Key = "@COMPANYCODE", .Value = company, .Type = SqlDbType.Int})
                    End If

                    Dim ouparam As New Dictionary(Of String, String)
                    ' @RESULT is an output parameter. The value "false" means the procedure failed
                    ' for this record, which is logged and skipped, and any other value counts as
                    ' success.
                    ouparam.Add("@RESULT", "")
                    con.ExecuteStoredProcedure("sp_my_gstinupdate", lstParam, ouparam, 30, True)
                    Dim RESULT As Object = ouparam("@RESULT")
                    If RESULT = "false" Then
                        Call ErrorHandler.WriteErrorLog("Stored Procedure not executed properly for " & type & " " & code, False, "clsProcess", "receivecustomergst", False)
                    Else
                        Count = Count + 1
                    End If

                Next

                ' The notification is marked complete once the loop ends, however many records the
                ' procedure rejected.
                con.ExecuteQry("update alert_product_notify set apn_status='C',apn_complete_time=getdate(),APN_ALERT_ID=" & PalertId & ",APN_DELIVERY_DESC='Success' where aid=" & aid & "", True, Nothing, 30)
                ShowAlert("Registered suppliers and customers GSTIN information updated in respective masters.", "DradeRa service", DefaultableBoolean.True, False)
                ' The function returns True only on this path. The empty-response and exception
                ' paths leave it at its default False.
                receivecustomergst = True
            Else
                con.ExecuteQry("update alert_product_notify set apn_status='F',apn_complete_time=getdate(),APN_ALERT_ID=" & PalertId & ",APN_DELIVERY_DESC='" & "Response String is empty" & "' where aid=" & aid & "", True, Nothing, 30)
                ShowAlert("Suppliers and customers GSTIN information process failed. Due to server response is Empty.", "DradeRa service", DefaultableBoolean.True, False)
            End If
        Catch ex As Exception
            ' Exceptions are logged and swallowed here, including a failed request or malformed
            ' JSON, so the notification row is not updated on this path.
            Call ErrorHandler.WriteErrorLog(ex.Message, False, "clsProcess", "receivecustomergst", False)
        Finally
            response = Nothing
        End Try
    End Function

    Public Sub hardcoded_schdules()
        ' AppRem runs only for product code 5, and only when the CUSTAPPREM SMS type has a nonzero
        ' id.
        If PRODUCTCODE = 5 Then
            If get_SMSTYPEID("CUSTAPPREM") <> 0 Then
                Call AppRem()
            End If
        End If
    End Sub

    Public Function getFetchDBname(ByVal cid As Object) As String
        Dim yearfrn As Object
        Dim MonthRC As Object = Format(Now, "MM")
        Dim yearRC As Object = Format(Now, "yyyy")
        ' The financial year starts in April. Months 4 to 12 give current_next and January to
        ' March give previous_current, so February 2025 gives 2024_2025.
        If MonthRC > 3 Then
            yearfrn = yearRC & "_" & yearRC + 1
        Else
            yearfrn = yearRC - 1 & "_" & yearRC
        End If
        ' Every "C" in cid is removed, so cid "C12" in May 2024 gives "Alrelin12_2024_2025".
        getFetchDBname = "Alrelin" & Replace(cid, "C", "") & "_" & yearfrn
    End Function

    Public Sub ScheduledReport()
        Dim dt As New DataTable
        Dim query As String
        Dim EmpMail As String = "", EmpUserId As String = "", htmlbody1 As String = "", NowMinutes As Integer
        Dim ReportDtl As Boolean
        Dim REportId As Integer, SchTime As String
        Try
            SchTime = Format(Now, "HH:mm")
            ' The current time is turned into minutes since midnight, so 14:30 gives 870. Each
            ' TRST_Time is converted the same way in SQL for the comparison.
            NowMinutes = (CInt(Format(Now, "HH")) * 60) + CInt(Format(Now, "mm"))
            ' Selects schedules whose time is at or before now, leaving out those that already
            ' have a log row dated today. A schedule that has been logged is therefore not picked
            ' again on later runs the same day.
            query = "select * from TA_REP_SCHEDULER inner join TA_REP_SCH_TIME on TRS_ID=TRST_SCH_id where cast(left(TRST_Time,charindex(':',TRST_Time)-1) as int) * 60 + cast(right(TRST_Time,len(TRST_Time)-charindex(':',TRST_Time)) as int) <= " & NowMinutes & " and  TRS_ID NOT IN(select TRS_AS_ID from TA_REP_SCHEDULER_LOG WHERE TRS_DATE= '" & Format(Now.Date, "yyyy-MM-dd") & "' AND cast(left(TRST_Time,charindex(':',TRST_Time)-1) as int) * 60 + cast(right(TRST_Time,len(TRST_Time)-charindex(':',TRST_Time)) as int) <=" & NowMinutes & ")"
            dt = SQLCONN.GetDataTable(query, Nothing)
            For i As Integer = 0 To dt.Rows.Count - 1

                ReportDtl = False : htmlbody1 = Emailcontent

                ' DAILY always runs. DAYS runs when TRS_DATE contains today's English weekday
                ' name, such as "Monday". MONTHLY runs when TRS_DATE equals today's day number
                ' without a leading zero, such as "5".
                If UCase(dt.Rows(i)("TRS_TYPE")) = "DAILY" Then
                    ReportDtl = True
                ElseIf UCase(dt.Rows(i)("TRS_TYPE")) = "DAYS" And (InStr(dt.Rows(i)("TRS_DATE"), Now.DayOfWeek.ToString) <> 0) Then
                    ReportDtl = True
                ElseIf UCase(dt.Rows(i)("TRS_TYPE")) = "MONTHLY" And dt.Rows(i)("TRS_DATE") = Now.Day.ToString Then
                    ReportDtl = True
                End If

                EmpMail = SQLCONN.GetValueFromTbl("select REM_EMAIL  from rsm_employee_master where rem_emp_id=" & dt.Rows(i)("TRS_EMPID") & "", True, Nothing, 30)
                EmpUserId = SQLCONN.GetValueFromTbl("select REM_EMP_USERID from rsm_employee_master where rem_emp_id=" & dt.Rows(i)("TRS_EMPID") & "", True, Nothing, 30)

                htmlbody1 = Replace(htmlbody1, "<<EMPLOYEE>>", EmpUserId) : htmlbody1 = Replace(htmlbody1, "<<REPORT>>", UCase(dt.Rows(i)("TRS_ReportName")))

                If ReportDtl = True Then
                    ' The 'P' log row is written before any mail is sent. The schedule is then
                    ' excluded from later runs today even when the employee has no email address,
                    ' while schedules not due today are read again on every run.
                    SQLCONN.ExecuteQry("INSERT INTO TA_REP_scheduler_lOG(TRS_AS_ID,TRS_TIME,TRS_DATE,TRS_STATUS,TRS_DETAIL) VALUES(" & dt.Rows(i)("TRS_ID") & ",'" & SchTime & "', '" & Format(Now.Date, "yyyy-MM-dd") & "' ,'P','' )", True, Nothing, 30)
                    REportId = 1 : Dim ReadyforAllocation As Boolean = False
                    If EmpMail <> "" Then
                        mailHistory(PRODUCT_NAME & " - " & UCase(dt.Rows(i)("TRS_ReportName")), htmlbody1, EmpMail, "TACC Report Scheduler", REportId, dt.Rows(i)("TRS_REPID"))
                    End If
                End If
            Next
        Catch ex As Exception
            Call ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "ScheduledReport", False)
        Finally
            dt = Nothing
        End Try
    End Sub


    Public Sub DELETEFILE(ByVal ATTACH As String)
        ' Any failure of the delete, such as a missing or locked file, is silently ignored.
        On Error Resume Next
        File.Delete(ATTACH)
    End Sub

    Public Function IsProcessRunning(ByVal name As String) As Boolean
        For Each clsProcess As Process In Process.GetProcesses()
            ' This is a case-sensitive prefix match, so a name like "note" also matches a process
            ' named "notepad".
            If clsProcess.ProcessName.StartsWith(name) Then
                Return True
            End If
        Next
        Return False
    End Function
End Class
