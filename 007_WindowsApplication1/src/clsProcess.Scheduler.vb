' Runs due scheduled tasks and sets up the accounts object for the current product.
' SchedulerTrigger reads enabled TA_scheduler rows whose time has passed and that have no log row
' for today. For each task it runs, it writes a pending 'P' log row, dispatches by AS_ACD_ID to
' TenderwiseSummary, ProductWiseSales or CreateTrigger, and marks the row 'C' on success. The log
' table is what stops a task from running twice in a day.
Imports System.IO.Directory
Imports System.IO.StreamReader
Imports System.IO.StreamWriter
Imports System.Xml.XPath
Imports System
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ControlChars
Imports System.Math
Imports System.Timers
Partial Class clsProcess

    Public Sub SchedulerTrigger()
        Dim NowMinutes As Integer
        Dim dr As DataTable = New DataTable
        Dim validTime As Boolean
        Dim tmptime As String
        Dim lngAsl_ID As Long
        Dim Ret As Integer
        Dim strTenderwiseSummaryResult As String
        Try

            tmptime = Format(Now, "HH:mm")
            ' Minutes since midnight, so 09:10 gives 9*60+10 = 550. The query splits as_time at
            ' its colon the same way, so "9:05" gives 545 and is due.
            NowMinutes = CInt(Format(Now, "HH")) * 60 + CInt(Format(Now, "mm"))

            ' Rows logged today are excluded, and the log row is written before the task runs, so
            ' a task that fails or stays pending is not retried that day.
            dr = CommonVariable.SQLCONN.GetDataTable("select * from TA_scheduler where as_enabled <> 0 and cast(left(as_time,charindex(':',as_time)-1) as int) * 60 + cast(right(as_time,len(as_time)-charindex(':',as_time)) as int) <= " & NowMinutes & " and  AS_ID NOT IN(select ASL_AS_ID from ta_scheduler_log WHERE ASL_DATE= '" & Format(Now.Date, "yyyy-MM-dd") & "' AND cast(left(as_time,charindex(':',as_time)-1) as int) * 60 + cast(right(as_time,len(as_time)-charindex(':',as_time)) as int)<=" & NowMinutes & ") ", Nothing)

            For i = 0 To dr.Rows.Count - 1
                If CommonVariable.PRODUCTCODE = products.TAC Then
                    ' Set per row so the task below works against the database for that row's
                    ' AS_CMP_CODE.
                    CommonVariable.fetchDBName = getFetchDBname(dr.Rows(i)("AS_CMP_CODE"))
                End If
                If dr.Rows(i)("AS_ACD_ID") = 62 Then   ' IF GFT BIZTRAC DOWNLOAD
                    CommonVariable.SQLCONN.ExecuteQry("INSERT INTO TA_scheduler_lOG(ASL_AS_ID,ASL_TIME,ASL_DATE,ASL_STATUS,ASL_DETAIL) VALUES(" & dr.Rows(i)("AS_ID") & ",'" & dr.Rows(i)("as_time") & "', '" & Format(Now.Date, "yyyy-MM-dd") & "' ,'P','' )", True, Nothing, 30)

                    ' Gets the identity just generated for the log table, so the later updates hit
                    ' the row inserted above.
                    lngAsl_ID = CommonVariable.SQLCONN.GetValueFromTbl("SELECT IDENT_CURRENT('TA_scheduler_lOG')", True, Nothing, 30)

                    strTenderwiseSummaryResult = TenderwiseSummary()


                    ' UCase makes the marker search case-insensitive. On error, the first 500
                    ' characters, trimmed and with quotes doubled for the SQL literal, go into
                    ' ASL_DETAIL and the status stays 'P', as it also does when neither marker
                    ' appears.
                    If InStr(UCase(strTenderwiseSummaryResult), "ERROR_INFO") <> 0 Then
                        CommonVariable.SQLCONN.ExecuteQry("UPDATE TA_scheduler_lOG SET ASL_DETAIL = '" & Replace(Trim(Mid(strTenderwiseSummaryResult, 1, 500)), "'", "''") & "' WHERE ASL_ID = " & lngAsl_ID, True, Nothing, 30)

                    ElseIf InStr(UCase(strTenderwiseSummaryResult), "<STATUS>C</STATUS>") <> 0 Then
                        CommonVariable.SQLCONN.ExecuteQry("UPDATE TA_scheduler_lOG SET ASL_STATUS = 'C' WHERE ASL_ID = " & lngAsl_ID, True, Nothing, 30)

                    End If
                ElseIf dr.Rows(i)("AS_ACD_ID") = "101" Then ' IF AUTO OUTLET LISTING
                    CommonVariable.SQLCONN.ExecuteQry("INSERT INTO TA_scheduler_lOG(ASL_AS_ID,ASL_TIME,ASL_DATE,ASL_STATUS,ASL_DETAIL) VALUES(" & dr.Rows(i)("AS_ID") & ",'" & dr.Rows(i)("as_time") & "', '" & Format(Now.Date, "yyyy-MM-dd") & "' ,'P','' )", True, Nothing, 30)
                    lngAsl_ID = CommonVariable.SQLCONN.GetValueFromTbl("SELECT IDENT_CURRENT('TA_scheduler_lOG')", True, Nothing, 30)
                    strTenderwiseSummaryResult = ProductWiseSales(dr.Rows(i)("AS_DATE"), dr.Rows(i)("AS_PERFORM") & "")
                    If InStr(UCase(strTenderwiseSummaryResult), "ERROR_INFO") <> 0 Then
                        CommonVariable.SQLCONN.ExecuteQry("UPDATE TA_scheduler_lOG SET ASL_DETAIL = '" & Replace(Trim(Mid(strTenderwiseSummaryResult, 1, 500)), "'", "''") & "' WHERE ASL_ID = " & lngAsl_ID, True, Nothing, 30)

                    ElseIf InStr(UCase(strTenderwiseSummaryResult), "<STATUS>C</STATUS>") <> 0 Then
                        CommonVariable.SQLCONN.ExecuteQry("UPDATE TA_scheduler_lOG SET ASL_STATUS = 'C' WHERE ASL_ID = " & lngAsl_ID, True, Nothing, 30)

                    End If

                Else
                    ' The schedule-type check applies only here; tasks 62 and 101 run on any day
                    ' once due.
                    validTime = False

                    If UCase(dr.Rows(i)("AS_TYPE")) = "DAILY" Then
                        validTime = True
                    ElseIf UCase(dr.Rows(i)("AS_TYPE")) = "DAY" And InStr(dr.Rows(i)("AS_PERFORM"), Now.DayOfWeek) <> 0 Then
                        validTime = True
                    ElseIf UCase(dr.Rows(i)("AS_TYPE")) = "MONTHLY" And dr.Rows(i)("AS_PERFORM") = Now.Day.ToString Then
                        validTime = True
                    ElseIf UCase(dr.Rows(i)("AS_TYPE")) = "EOM" And IsLastDay(Now) = True Then
                        validTime = True
                    End If
                    ' No log row is written when the type does not match, so the row returns on
                    ' every later call that day and is skipped again.
                    If validTime = True Then
                        CommonVariable.SQLCONN.ExecuteQry("INSERT INTO TA_scheduler_lOG(ASL_AS_ID,ASL_TIME,ASL_DATE,ASL_STATUS,ASL_DETAIL) VALUES(" & dr.Rows(i)("AS_ID") & ",'" & dr.Rows(i)("AS_time") & "', '" & Format(Now.Date, "yyyy-MM-dd") & "' ,'P','' )", True, Nothing, 30)
                        Ret = 1
                        lngAsl_ID = CommonVariable.SQLCONN.GetValueFromTbl("SELECT IDENT_CURRENT('TA_scheduler_lOG')", True, Nothing, 30)
                        Dim boolCreateTrigger As Boolean
                        boolCreateTrigger = False

                        ' Concatenating with "" turns nulls into empty strings, and Val turns an
                        ' empty AS_ACD_ID into 0.
                        boolCreateTrigger = CreateTrigger(lngAsl_ID, dr.Rows(i)("AS_ACH_ID") & "", Val(dr.Rows(i)("AS_ACD_ID") & ""))

                        If boolCreateTrigger = True Then
                            CommonVariable.SQLCONN.ExecuteQry("UPDATE TA_scheduler_lOG SET ASL_STATUS = 'C' WHERE ASL_ID = " & lngAsl_ID, True, Nothing, 30)
                        End If

                    End If

                End If
            Next
        Catch ex As Exception
            ' An exception ends the loop; rows not yet reached have no log row and are picked up
            ' on the next call.
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "SchedulerTrigger", False)
        Finally
            dr = Nothing
        End Try
    End Sub
    Public Sub CreateAccObject()
        ' Cleared first, so a product code with no matching case leaves AccountsDLL as Nothing.
        CommonVariable.AccountsDLL = Nothing

        Select Case CommonVariable.PRODUCTCODE
            Case 0 ' Retail
                ' Late-bound creation by ProgID; each branch then passes its own code string to
                ' tracdbconnection.
                CommonVariable.AccountsDLL = CreateObject("RayAccounts.clsGFTAccounts")
                CommonVariable.AccountsDLL.tracdbconnection("RE")
            Case 3 ' FNB (serve) RPOS
                CommonVariable.AccountsDLL = CreateObject("AccountsFNBGFT.clsGFTAccounts")
                CommonVariable.AccountsDLL.tracdbconnection("RPOS")
            Case 5
                CommonVariable.AccountsDLL = CreateObject("AccountsRetailGFT.clsGFTAccounts")
                CommonVariable.AccountsDLL.tracdbconnection("RPOS7")
            Case products.TAC ' Distribution
                CommonVariable.AccountsDLL = CreateObject("AccountsDistGFT.clsGFTAccounts")
                CommonVariable.AccountsDLL.tracdbconnection("DE")
        End Select
    End Sub

End Class
