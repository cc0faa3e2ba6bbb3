''' <summary>The event scheduler (SchedulerTrigger), the report scheduler, the reminders and the purge.</summary>
<Collection("alert client")>
Public Class SchedulerTests

    Private Shared Sub Fresh()
        ' Builds on QueueTests.Outlet (outlet, bill 101, customer Ravi, employee boss), then
        ' clears the scheduler and report tables.
        QueueTests.Outlet()
        AlertEnv.Reset("TA_SCHEDULER", "TA_SCHEDULER_LOG", "ALERT_QRY_EXEC", "TA_REP_SCHEDULER", "TA_REP_SCH_TIME", "TA_REP_SCHEDULER_LOG")
    End Sub

    Private Shared Function Job(ByVal acd As Integer, ByVal type As String, ByVal perform As String, ByVal time As String) As Integer
        ' Every job is enabled, under header 3 and company 1, with a start date a week back. The
        ' job id is read back as the highest AS_ID.
        AlertEnv.Exec("insert into TA_SCHEDULER (AS_ACH_ID, AS_ACD_ID, AS_TYPE, AS_PERFORM, AS_ENABLED, AS_DATE, AS_TIME, AS_CMP_CODE) values (3, " & acd & ", '" & type & "', '" & perform & "', 1, '" & Format(Now.AddDays(-7), "yyyy-MM-dd") & "', '" & time & "', 1)")
        Return CInt(AlertEnv.Value("select max(AS_ID) from TA_SCHEDULER"))
    End Function

    Private Shared Function Sms(ByVal type As Integer) As String()
        ' Posted lines are URL, tab, body. This keeps the bodies of SMS requests whose type
        ' matches.
        Return AlertEnv.Posted().Where(Function(l) l.Contains("/send/smsrequest?") AndAlso l.Contains("<sms><type>" & type & "</type>")).Select(Function(l) l.Split(ControlChars.Tab)(1)).ToArray()
    End Function

    <Fact>
    Public Sub ADueQueryJobIsLoggedOnceAndSendsItsValue()
        Fresh()
        Dim id As Integer = Job(40, "DAILY", "0", "0:00")
        ' The row counts bills with status 'A'. Outlet's single bill 101 gives the value 1.
        AlertEnv.Exec("insert into ALERT_QRY_EXEC values (40, 3, 'count(*)', 'BILLS', 'med_bill_hdr', 'mbh_bill_status=''A''', NULL)")
        CommonVariable.clsprs.SchedulerTrigger()
        ' The second run sends nothing. The log row written by the first run must stop a repeat.
        CommonVariable.clsprs.SchedulerTrigger()
        Assert.Equal({"<sms><type>40</type><attributeValue><entry><key>BILLS</key><value>1</value></entry></attributeValue></sms>"}, Sms(40))
        Assert.Equal("C", AlertEnv.Value("select ASL_STATUS from TA_SCHEDULER_LOG where ASL_AS_ID=" & id))
        Assert.Equal(1, CInt(AlertEnv.Value("select count(*) from TA_SCHEDULER_LOG")))
    End Sub

    <Fact>
    Public Sub AQueryJobSendsANegativeValueWithItsSign()
        Fresh()
        Job(48, "DAILY", "0", "0:00")
        ' A constant expression with no table or condition. The sent value must keep its minus
        ' sign.
        AlertEnv.Exec("insert into ALERT_QRY_EXEC values (48, 3, '-250.5', 'BALANCE', '', '', NULL)")
        CommonVariable.clsprs.SchedulerTrigger()
        Assert.Equal({"<sms><type>48</type><attributeValue><entry><key>BALANCE</key><value>-250.5</value></entry></attributeValue></sms>"}, Sms(48))
    End Sub

    <Fact>
    Public Sub DueJobsAreChosenByScheduleTypeAndTime()
        Fresh()
        ' other is the next weekday. For example, today 6 gives 0.
        Dim today As Integer = Now.DayOfWeek, other As Integer = (today + 1) Mod 7
        Dim cases As New Dictionary(Of Integer, Boolean) From {
            {Job(41, "DAILY", "0", "0:00"), True},
            {Job(42, "DAY", today.ToString(), "0:00"), True},
            {Job(43, "DAY", other.ToString(), "0:00"), False},
            {Job(44, "MONTHLY", Now.Day.ToString(), "0:00"), True},
            {Job(45, "MONTHLY", ((Now.Day Mod 28) + 1).ToString(), "0:00"), False},
            {Job(46, "EOM", "0", "0:00"), Now.Day = Date.DaysInMonth(Now.Year, Now.Month)}}
        ' A daily job five minutes ahead is not yet due. It is left out when those five minutes
        ' would cross midnight.
        If Now.AddMinutes(5).Date = Now.Date Then cases.Add(Job(47, "DAILY", "0", Format(Now.AddMinutes(5), "H:mm")), False)
        For acd As Integer = 41 To 47
            AlertEnv.Exec("insert into ALERT_QRY_EXEC values (" & acd & ", 3, '5', 'N', '', '', NULL)")
        Next
        CommonVariable.clsprs.SchedulerTrigger()
        For Each c In cases
            ' Each due job has exactly one log row, and each job not due has none.
            Assert.True(c.Value = (CInt(AlertEnv.Value("select count(*) from TA_SCHEDULER_LOG where ASL_AS_ID=" & c.Key)) = 1), "job " & c.Key)
        Next
    End Sub

    <Fact>
    Public Sub AccountsJobsComputeFromTheAccountsComponent()
        Fresh()
        Dim trac = CommonVariable.TRAN_SQLCONN
        trac.ExecuteQry("delete from ACC_VOUCHER", True, Nothing, 30) : trac.ExecuteQry("delete from ACC_LEDGER", True, Nothing, 30)
        trac.ExecuteQry("insert into ACC_LEDGER values (1, 'Ravi & Sons', '9845000001', 13), (2, 'Kumar', '', 13)", True, Nothing, 30)
        ' Job 30 expects 250.5 from the receipt of -250.5. Job 5004 expects only Ravi & Sons at
        ' 749.5, its sale of 1000 less that receipt.
        trac.ExecuteQry("insert into ACC_VOUCHER values (getdate(), 'R', 1, -250.5, NULL), (getdate(), 'P', 2, 100, NULL), (dateadd(day,-30,getdate()), 'S', 1, 1000, dateadd(day,-10,getdate())), (dateadd(day,-30,getdate()), 'S', 2, 500, dateadd(day,-10,getdate()))", True, Nothing, 30)
        Job(30, "DAILY", "0", "0:00")
        Job(5004, "DAILY", "0", "0:00")
        CommonVariable.clsprs.SchedulerTrigger()
        Assert.Equal({"<sms><type>30</type><attributeValue><entry><key>AMOUNT</key><value>250.5</value></entry></attributeValue></sms>"}, Sms(30))
        ' The ampersand in the ledger name is escaped as &amp; in the SMS body.
        Assert.Equal({"<sms><type>5004</type><attributeValue><entry><key>CONTACT_NAME</key><value>Ravi &amp; Sons</value></entry><entry><key>AMOUNT</key><value>749.5</value></entry><entry><key>CONTACT_TEL</key><value>9845000001</value></entry></attributeValue></sms>"}, Sms(5004))
        Assert.Equal(2, CInt(AlertEnv.Value("select count(*) from TA_SCHEDULER_LOG where ASL_STATUS='C'")))
    End Sub

    <Fact>
    Public Sub TenderAndProductJobsSendTheirSummaries()
        Fresh()
        AlertEnv.Reset("Med_Tender", "MED_TENDER_HDR", "Med_Tender_Dtl")
        AlertEnv.Exec("insert into Med_Tender values (1, 'Cash', 1, 0), (2, 'Card', 2, 0)")
        AlertEnv.Exec("insert into MED_TENDER_HDR values (1), (2)")
        ' Bill 101's tenders are Cash 100 and Card 50, giving the total of 150.00 in the expected
        ' summary.
        AlertEnv.Exec("insert into Med_Tender_Dtl values (100, 1, 101, 'SA'), (50, 2, 101, 'SA')")
        ' Yesterday's bill 102 of I1 gives the product job's line "I1~20.00~2.00" from its values
        ' 10 and 2.
        AlertEnv.Exec("insert into med_bill_hdr values (102, 1, dateadd(day,-1,getdate()), 'A')")
        AlertEnv.Exec("insert into med_bill_dtl values (102, 'I1', 10, 2, 1)")
        Dim tender As Integer = Job(62, "DAILY", "0", "0:00")
        ' A product job carries the item code in its perform field.
        Dim product As Integer = Job(101, "DAILY", "I1", "0:00")
        Dim code As String = CommonVariable.PRODUCTCODE
        CommonVariable.PRODUCTCODE = "5"
        Try
            CommonVariable.clsprs.SchedulerTrigger()
        Finally
            CommonVariable.PRODUCTCODE = code
        End Try
        ' The summary starts with the total, then lists Card before Cash, each with two decimals
        ' and a " :: " separator.
        Assert.Equal({"<sms><type>62</type><attributeValue><entry><key>VALUES</key><value>total : 150.00 :: Card : 50.00 :: Cash : 100.00 :: </value></entry></attributeValue></sms>"}, Sms(62))
        Assert.Equal({"<sms><type>101</type><attributeValue><entry><key>VALUE</key><value> I1~20.00~2.00 </value></entry></attributeValue></sms>"}, Sms(101))
        Assert.Equal(1, CInt(AlertEnv.Value("select count(*) from TA_SCHEDULER_LOG where ASL_AS_ID=" & tender)))
        Assert.Equal(1, CInt(AlertEnv.Value("select count(*) from TA_SCHEDULER_LOG where ASL_AS_ID=" & product)))
    End Sub

    <Fact>
    Public Sub ADueReportQueuesItsMail()
        Fresh()
        AlertEnv.Exec("insert into TA_REP_SCHEDULER values (1, 'DAILY', '', 1, 'sales', '7')")
        AlertEnv.Exec("insert into TA_REP_SCH_TIME values (1, '0:00')")
        ' Run twice, but only one log row is written for report 1.
        CommonVariable.clsprs.ScheduledReport()
        CommonVariable.clsprs.ScheduledReport()
        Assert.Equal(1, CInt(AlertEnv.Value("select count(*) from TA_REP_SCHEDULER_LOG where TRS_AS_ID=1")))
        Dim mail As DataRow = AlertEnv.Rows("select TMCS_SUBJECT, TMCS_CONTENT, TMCS_TOEMAILID, TMCS_REPORTID from TA_Mail_Content_sts").Rows(0)
        ' The subject is the product name, " - ", and the upper-cased report name. The content
        ' fills `<<EMPLOYEE>>` and `<<REPORT>>` from the TA_Active_Sts template.
        Assert.Equal({"RPOS6 - SALES", "Dear boss, the SALES report", "boss@example.com", "7"}, mail.ItemArray.Select(Function(v) v.ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub DailyRemindersQueueBirthdaysAndSendAmcReminders()
        Fresh()
        AlertEnv.Reset("srv_asset_dtl", "SRV_Asset_AMC_Dtl")
        AlertEnv.Exec("insert into TA_SETTINGSLIST (TAS_ID, TAS_NAME, TAS_STATUS) values (82, 'BDAY', 'A'), (51, 'AMCREM', 'A')")
        ' Ravi's birth date falls on today, 30 years back, so the birthday check matches on day
        ' and month.
        AlertEnv.Exec("update med_customer_mast set MCM_BDATE=dateadd(year,-30,getdate())")
        AlertEnv.Exec("insert into srv_asset_dtl values (1, 'I1', 5)")
        AlertEnv.Exec("insert into SRV_Asset_AMC_Dtl values (5, dateadd(month,1,getdate()))")
        CommonVariable.clsprs.DailyAlertRemainder()
        CommonVariable.clsprs.DailyAlertRemainder()
        ' Across two runs only one birthday row is queued, but the AMC reminder is sent on each
        ' run, which gives two SMS.
        Assert.Equal(1, CInt(AlertEnv.Value("select count(*) from alert_product_notify where apn_status='P' and apn_message='<ALERTS><OTHERS><BDAY>1</BDAY></OTHERS></ALERTS>'")))
        Assert.Equal(2, Sms(51).Length)
        ' Names are upper-cased (RAVI, CROCIN), and the AMC date is sent as yyyy-MM-dd.
        Assert.StartsWith("<sms><type>51</type><attributeValue><entry><key>CONTACT_NAME</key><value>RAVI</value><key>CONTACT_TEL</key><value>9845000001</value><key>ITEM_NAME</key><value>CROCIN</value><key>DATE</key><value>" & Format(Now.AddMonths(1), "yyyy-MM-dd") & "</value></entry>", Sms(51)(0))
    End Sub

    <Fact>
    Public Sub AnAppointmentAnHourAheadSendsAReminder()
        Fresh()
        AlertEnv.Reset("tbl_app_ticket_hdr", "tbl_app_ticket_dtl")
        AlertEnv.Exec("insert into TA_SETTINGSLIST (TAS_ID, TAS_NAME, TAS_STATUS) values (77, 'CUSTAPPREM', 'A')")
        AlertEnv.Exec("insert into tbl_app_ticket_hdr values (900, 1, 'Ravi', '9845000001')")
        ' In the last ten seconds of a minute, the test waits 11 seconds so the minute cannot roll
        ' over between setting the appointment and the check that compares HH:mm.
        If Now.Second > 50 Then Threading.Thread.Sleep(11000)
        Dim at As Date = Now.AddHours(1)
        AlertEnv.Exec("insert into tbl_app_ticket_dtl values (1, 900, '" & Format(at, "yyyy-MM-dd HH:mm:ss") & "', '30', 250, 'I1')")
        Dim code As String = CommonVariable.PRODUCTCODE
        CommonVariable.PRODUCTCODE = "5"
        Try
            ' hardcoded_schdules needs PRODUCTCODE "5" for this reminder. The Finally block
            ' restores it.
            CommonVariable.clsprs.hardcoded_schdules()
        Finally
            CommonVariable.PRODUCTCODE = code
        End Try
        ' The amount 250 is sent as 250.00, and the start time and date come from the appointment
        ' time.
        Assert.Equal({"<sms><type>77</type><attributeValue><entry><key>CONTACT_NAME</key><value>Ravi</value><key>CONTACT_TEL</key><value>9845000001</value><key>STARTTIME</key><value>" & Format(at, "HH:mm") & "</value><key>DURATION</key><value>30</value><key>AMOUNT</key><value>250.00</value><key>DATE</key><value>" & Format(at, "yyyy-MM-dd") & "</value></entry></attributeValue></sms>"}, Sms(77))
        ' The reminder's log row uses the fixed id 78, and no TA_SCHEDULER row exists for it.
        Assert.Equal("C", AlertEnv.Value("select ASL_STATUS from TA_SCHEDULER_LOG where ASL_AS_ID=78"))
    End Sub

    <Theory>
    <InlineData(1000, 1000)>
    <InlineData(1001, 0)>
    Public Sub ThePurgeDeletesDoneRowsOnlyOverAThousand(ByVal done As Integer, ByVal left As Integer)
        AlertEnv.Reset("alert_product_notify")
        AlertEnv.Exec("insert into alert_product_notify (apn_status) values " & String.Join(",", Enumerable.Repeat("('C')", 1000)))
        If done > 1000 Then AlertEnv.Exec("insert into alert_product_notify (apn_status) values ('F')")
        AlertEnv.Exec("insert into alert_product_notify (apn_status) values ('P')")
        CommonVariable.clsprs.PurgeNotificationTable()
        ' With 1000 done rows, all are kept. With 1001 non-pending rows (1000 'C' plus one 'F'),
        ' all are deleted, while the pending row survives in both cases.
        Assert.Equal(left, CInt(AlertEnv.Value("select count(*) from alert_product_notify where apn_status<>'P'")))
        Assert.Equal(1, CInt(AlertEnv.Value("select count(*) from alert_product_notify where apn_status='P'")))
    End Sub
End Class
