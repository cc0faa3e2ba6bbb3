''' <summary>The alert queue (notify): bill alerts built by clsCommonparser through the SAX reader and
''' sent as SMS requests (and queued mail), the GST messages, and the row status rules C/F/B.</summary>
<Collection("alert client")>
Public Class QueueTests
    ''' <summary>
    ''' The part after `~~` fills PARM2 in the alert query, which keeps bills whose status differs
    ''' from it. Bill 101 is stored as 'A', so 'C' keeps it, while the theory's '101~~A' gives an
    ''' empty record set.
    ''' </summary>
    Private Const BillAlert As String = "<ALERTS><SALESALERTS><BILLSAVE>101~~C</BILLSAVE></SALESALERTS></ALERTS>"

    ''' <summary>The start's DefaultLoad over a registered outlet with SMS and mail on and the BILLSAVE
    ''' alert (10) configured; a bill 101 of customer Ravi whose only item is out of stock.</summary>
    Friend Shared Sub Outlet(Optional ByVal smsOn As Integer = 1, Optional ByVal billStatus As String = "A")
        ' SchedulerTests.Fresh reuses this whole setup, so a table added here is also reset for
        ' every scheduler test.
        AlertEnv.Reset("TA_ORDERNO", "MED_SHOP_MAST", "TA_Active_Sts", "TA_SETTINGSLIST", "alert_product_notify", "alert_config_dtl", "alert_message_config",
                       "ALERT_MESSAGE_IDENTIFIER", "ALERT_MESSAGE_FIELDNAME", "med_bill_hdr", "med_bill_dtl", "med_customer_mast", "MED_ITEM_HDR",
                       "TA_EMail_Alerts", "TA_Emp_EMailAlert", "rsm_employee_master", "TA_Mail_Sent_History", "TA_Mail_Content_sts")
        AlertEnv.Exec("insert into MED_SHOP_MAST (MSM_RAD_LIC_NO, MSM_SHOP_NAME, MSM_PROD_CODE, MSM_SHOP_DEC_NAME, MSM_SHOP_ADDR1, MSM_SHOP_ADDR2, MSM_SHOP_ADDR3, MSM_VAT_TIN, MSM_COMP_ID) values ('12-34-56', '', '', 'Ravi Medicals', 'MG Road', 'Bangalore', 'KA', 'TIN9', '1')")
        ' TAO_SYSTEMNAME is this machine's host name. RegistrationTests expects StoreServiceUserID
        ' to write that same value.
        AlertEnv.Exec("insert into TA_ORDERNO (TAO_ORDERNO, TAO_SG_USER_NAME, TAO_SG_PASSWORD, TAO_SYSTEMNAME, TAO_ACTIVE, TAO_LAST_UPTIME) values (7, 'me', 'pw', '" & Net.Dns.GetHostName() & "', 0, getdate())")
        ' smsOn drives TAS_SMS_STS; with 0 the theory expects the row to end as 'B'. The signature
        ' 'Team' and the `<<EMPLOYEE>>`/`<<REPORT>>` template are used by the mail and report
        ' tests.
        AlertEnv.Exec("insert into TA_Active_Sts (TAS_SMS_STS, TAS_EMAIL_STS, TAS_EMAIL_SIGN, TAS_REP_MAIL_CONTENT) values (" & smsOn & ", 1, 'Team', 'Dear <<EMPLOYEE>>, the <<REPORT>> report')")
        ' billStatus is BILLSAVE's status, and 'I' gives "F:Disabled option". ZEROSTOCK and
        ' LOYALTY are active so that a processed bill queues those follow-up alerts.
        AlertEnv.Exec("insert into TA_SETTINGSLIST (TAS_ID, TAS_NAME, TAS_STATUS) values (10, 'BILLSAVE', '" & billStatus & "'), (20, 'ZEROSTOCK', 'A'), (21, 'LOYALTY', 'A')")
        AlertEnv.Exec("insert into alert_config_dtl values (10, 'BILLSAVE')")
        ' The query text keeps its STRCONDB prefixes and PARM1/PARM2 markers for the code under
        ' test to fill. The doubled quotes leave PARM2 inside a SQL string literal.
        AlertEnv.Exec("insert into alert_message_config values ('', 'select mcm_cust_name as CUSTNAME, mcm_phone2 as PHONE from STRCONDBmed_bill_hdr inner join STRCONDBmed_customer_mast on mbh_bill_cust_code=mcm_cust_code where mbh_bill_no=PARM1 and mbh_bill_status<>''PARM2''', 10, 3)")
        AlertEnv.Exec("insert into ALERT_MESSAGE_FIELDNAME values (1, 'CUSTNAME', 3, 10), (2, 'PHONE', 3, 10)")
        ' Field 1 (CUSTNAME) and field 2 (PHONE) map to the keys CONTACT_NAME and CONTACT_TEL,
        ' which are the keys expected in the SMS body.
        AlertEnv.Exec("insert into ALERT_MESSAGE_IDENTIFIER values ('c', 'CUSTOMER', 1, 'CONTACT_NAME', 10), ('p', 'PHONE', 2, 'CONTACT_TEL', 10)")
        AlertEnv.Exec("insert into med_customer_mast (MCM_CUST_CODE, MCM_CUST_NAME, MCM_PHONE2, MCM_LOYALTY_ALLOWED) values (1, 'Ravi', '9845000001', 1)")
        AlertEnv.Exec("insert into med_bill_hdr values (101, 1, getdate(), 'A')")
        AlertEnv.Exec("insert into med_bill_dtl values (101, 'I1', 10, 2, 1)")
        ' A stock of 0 against limits of 5 and 100 makes I1 the zero-stock item behind the queued
        ' ZEROSTOCK alert.
        AlertEnv.Exec("insert into MED_ITEM_HDR (MIH_ITEM_CODE, MIH_ITEM_NAME, MIH_ITEM_TOT_STOCK, MIH_ITEM_MIN_QTY, MIH_ITEM_MAX_QTY) values ('I1', 'Crocin', 0, 5, 100)")
        ' The mail template for alert 10 reaches employee 1 through TA_Emp_EMailAlert.
        ' `<<CUSTOMER>>` and `<<EMPLOYEENAME>>` become "Ravi" and "boss" in the stored content.
        AlertEnv.Exec("insert into TA_EMail_Alerts (TEA_ALERT_ID, TEA_ACTIVE_STS, TEA_CONTENT, TEA_TYPE) values (10, 'Y', 'Bill for <<CUSTOMER>> to <<EMPLOYEENAME>>', 'E')")
        AlertEnv.Exec("insert into rsm_employee_master values (1, 'boss@example.com', 'boss', 'A')")
        AlertEnv.Exec("insert into TA_Emp_EMailAlert values (1, 10)")
        CommonVariable.RunMode = ""
        ' DT_GetValues is reloaded from TA_SETTINGSLIST here so it holds the statuses just
        ' inserted before DefaultLoad runs.
        CommonVariable.DT_GetValues = CommonVariable.SQLCONN.GetDataTable("select * from Ta_settingslist ", Nothing)
        CommonVariable.clsprs.DefaultLoad()
    End Sub

    ''' <summary>
    ''' Adds a pending 'P' row and returns its id as the highest aid. The message goes into the SQL
    ''' literal as given, so a caller doubles any apostrophe itself.
    ''' </summary>
    Private Shared Function Queue(ByVal msg As String) As Integer
        AlertEnv.Exec("insert into alert_product_notify (apn_message, apn_submit_time, apn_status) values ('" & msg & "', getdate(), 'P')")
        Return CInt(AlertEnv.Value("select max(aid) from alert_product_notify"))
    End Function

    <Fact>
    Public Sub APendingBillAlertBecomesAnSmsRequestQueuedMailAndStockAndLoyaltyAlerts()
        Outlet()
        Dim aid As Integer = Queue(BillAlert)
        CommonVariable.clsprs.notify(CommonVariable.SQLCONN)

        Dim row As DataRow = AlertEnv.Rows("select apn_status, APN_ALERT_ID, APN_DELIVERY_DESC from alert_product_notify where aid=" & aid).Rows(0)
        ' The processed row becomes complete ('C'), takes alert id 10 from the BILLSAVE tag, and
        ' records "Success".
        Assert.Equal({"C", "10", "Success"}, row.ItemArray.Select(Function(v) v.ToString()).ToArray())
        Assert.Contains(AlertEnv.Posted(), Function(l) l.Contains("/rest/trans/send/smsrequest?service_user_id=7&passcode=pw&orderno=123456" & vbTab &
            "<sms><type>10</type><attributeValue><entry><key>CONTACT_NAME</key><value>Ravi</value></entry><entry><key>CONTACT_TEL</key><value>9845000001</value></entry></attributeValue></sms>"))
        ' The stored mail has its placeholders filled, then four line breaks, then the signature
        ' from TA_Active_Sts. One send is also recorded in TA_Mail_Sent_History.
        Assert.Equal("Bill for Ravi to boss" & vbCrLf & vbCrLf & vbCrLf & vbCrLf & "Team", AlertEnv.Value("select TMCS_CONTENT from TA_Mail_Content_sts where TMCS_TOEMAILID='boss@example.com'"))
        Assert.Equal(1, CInt(AlertEnv.Value("select count(*) from TA_Mail_Sent_History")))
        Dim queued = AlertEnv.Rows("select apn_message from alert_product_notify where apn_status='P' order by aid").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray()
        ' Ordered by aid, the zero-stock alert was queued before the loyalty alert. Both stay
        ' pending for a later notify pass.
        Assert.Equal({"<ALERTS><STOCK><ZEROSTOCK>I1</ZEROSTOCK></STOCK></ALERTS>", "<ALERTS><SALESALERTS><LOYALTY>1</LOYALTY></SALESALERTS></ALERTS>"}, queued)
    End Sub

    <Theory>
    <InlineData(0, "A", BillAlert, "B")>
    <InlineData(1, "I", BillAlert, "F:Disabled option")>
    <InlineData(1, "A", "<ALERTS><SALESALERTS><BILLSAVE>101~~A</BILLSAVE></SALESALERTS></ALERTS>", "F:Query returned empty record set")>
    <InlineData(1, "A", "<BILLSAVE>101</BILLSAVE>", "F:Query returned empty record set")>
    Public Sub TheRowIsMarkedByTheSmsSettingAndTheMessage(ByVal smsOn As Integer, ByVal billStatus As String, ByVal msg As String, ByVal expected As String)
        Outlet(smsOn, billStatus)
        Dim aid As Integer = Queue(msg)
        CommonVariable.clsprs.notify(CommonVariable.SQLCONN)
        Dim row As DataRow = AlertEnv.Rows("select apn_status, APN_DELIVERY_DESC from alert_product_notify where aid=" & aid).Rows(0)
        ' The expected value is either the status alone or "status:description", and the second
        ' form is built only when the expected text has a colon. No case may post an SMS request.
        Assert.Equal(expected, row(0).ToString() & If(expected.Contains(":"), ":" & row(1).ToString(), ""))
        Assert.DoesNotContain(AlertEnv.Posted(), Function(l) l.Contains("/send/smsrequest"))
    End Sub

    <Fact>
    Public Sub AFieldWithAnApostropheReachesTheAlertQueryAsItsValue()
        Outlet()
        ' The query now compares the customer name with PARM2 inside quotes, so the apostrophe in
        ' the name must reach SQL correctly escaped for the row to be found.
        AlertEnv.Exec("update alert_message_config set AMC_MSG_QRY='select mcm_cust_name as CUSTNAME, mcm_phone2 as PHONE from STRCONDBmed_customer_mast where mcm_cust_code=PARM1 and mcm_cust_name=''PARM2'''")
        AlertEnv.Exec("update med_customer_mast set MCM_CUST_NAME='D''Souza'")
        ' The doubled apostrophe is SQL escaping, so the queued message holds "1~~D'Souza". Status
        ' 'C' proves the query matched, and the posted XML carries the apostrophe as &#39;.
        Dim aid As Integer = Queue("<ALERTS><SALESALERTS><BILLSAVE>1~~D''Souza</BILLSAVE></SALESALERTS></ALERTS>")
        CommonVariable.clsprs.notify(CommonVariable.SQLCONN)
        Assert.Equal("C", AlertEnv.Value("select apn_status from alert_product_notify where aid=" & aid))
        Assert.Contains(AlertEnv.Posted(), Function(l) l.Contains("<key>CONTACT_NAME</key><value>D&#39;Souza</value>"))
    End Sub

    ''' <summary>A bill of three items: I1 out of stock, I2 without limits, I3 above its maximum.</summary>
    <Fact>
    Public Sub StockAlertsComeOnlyFromTheLimitsThatAreSet()
        Outlet()
        AlertEnv.Exec("insert into TA_SETTINGSLIST (TAS_ID, TAS_NAME, TAS_STATUS) values (22, 'MINSTOCK', 'A'), (23, 'MAXSTOCK', 'A')")
        ' I2 has no limits, and I3 at 150 is above its maximum of 100. Only I1 and I3 may yield
        ' alerts.
        AlertEnv.Exec("insert into med_bill_dtl values (101, 'I2', 10, 1, 1), (101, 'I3', 10, 1, 1)")
        AlertEnv.Exec("insert into MED_ITEM_HDR (MIH_ITEM_CODE, MIH_ITEM_NAME, MIH_ITEM_TOT_STOCK, MIH_ITEM_MIN_QTY, MIH_ITEM_MAX_QTY) values ('I2', 'Dolo', 40, null, null), ('I3', 'Vicks', 150, 5, 100)")
        CommonVariable.DT_GetValues = CommonVariable.SQLCONN.GetDataTable("select * from Ta_settingslist ", Nothing)
        ' Calls StockAlert directly on bill 101 without notify, so only the stock messages it
        ' queues are checked.
        Call New clsCommonparser().StockAlert("101")
        ' Pending() sorts by message text, so MAXSTOCK comes before ZEROSTOCK whatever the insert
        ' order.
        Assert.Equal({"<ALERTS><STOCK><MAXSTOCK>I3</MAXSTOCK></STOCK></ALERTS>", "<ALERTS><STOCK><ZEROSTOCK>I1</ZEROSTOCK></STOCK></ALERTS>"}, Pending())
    End Sub

    ''' <summary>Product 1 (DE), a bill of P1 (out of stock) and P2 (in stock): each product's own stock counts.</summary>
    <Fact>
    Public Sub ProductOneStockAlertsWeighEachProductByItsOwnStock()
        Outlet()
        For Each t In {"Product (pcode varchar(20), Qty numeric(18,3), Fqty numeric(18,3))", "Promas (pcode varchar(20), mqty numeric(18,3), MaxQty numeric(18,3))", "sales (pcode varchar(20), itype char(1), Seqno numeric(18,0))"}
            ' The first word of each definition is the table name. The table is created only when
            ' missing, then cleared, so reruns start empty.
            AlertEnv.Exec("if object_id('" & t.Split(" "c)(0) & "') is null create table " & t)
            AlertEnv.Exec("delete from " & t.Split(" "c)(0))
        Next
        AlertEnv.Exec("insert into Product values ('P1', 0, 0), ('P2', 50, 0)")
        AlertEnv.Exec("insert into Promas values ('P1', 5, 100), ('P2', 5, 100)")
        ' Both sales rows share Seqno 7, the value later passed to StockAlert.
        AlertEnv.Exec("insert into sales values ('P1', 'S', 7), ('P2', 'S', 7)")
        Dim code As String = CommonVariable.PRODUCTCODE
        ' PRODUCTCODE "1" selects the product-one stock path. The Finally block restores the
        ' previous code so other tests keep theirs.
        CommonVariable.PRODUCTCODE = "1" : CommonVariable.fetchDBName = "Medishopdb"
        Try
            Call New clsCommonparser().StockAlert("7")
        Finally
            CommonVariable.PRODUCTCODE = code
        End Try
        ' Only P1 (quantity 0) is alerted. P2's 50 lies within its 5 to 100 limits.
        Assert.Equal({"<ALERTS><STOCK><ZEROSTOCK>P1</ZEROSTOCK></STOCK></ALERTS>"}, Pending())
    End Sub

    Private Shared Function Pending() As String()
        Return AlertEnv.Rows("select apn_message from alert_product_notify where apn_status='P' order by apn_message").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub GstMessagesPostTheCompanyAndStoreTheCustomersGstin()
        Outlet()
        Dim sendAid As Integer = Queue("<GST><SENDMYGST/><COMPANYCODE>1</COMPANYCODE><GSTNO>29ABCDE1234F1Z5</GSTNO><STATECODE>29</STATECODE></GST>")
        ' The served GST list holds customer code 1, which exists, and code 99, which has no
        ' customer row. The test checks only that code 1 receives its GSTIN.
        AlertEnv.Give("gst.json", "[{""code"":1,""type"":""C"",""tin"":"""",""gstin"":""29AAAAA0000A1Z5"",""gststatecode"":""29"",""ccode"":""1""},{""code"":99,""type"":""C"",""gstin"":""X"",""gststatecode"":""1"",""ccode"":""1""}]")
        Dim recvAid As Integer = Queue("<GST><RECEIVECUSTOMERGST/></GST>")
        CommonVariable.PalertId = 55
        CommonVariable.clsprs.notify(CommonVariable.SQLCONN)

        ' The posted GST info takes ccode from MSM_COMP_ID, the name from MSM_SHOP_DEC_NAME and
        ' the tin from MSM_VAT_TIN. The three address lines are joined with single spaces.
        Assert.Contains(AlertEnv.Posted(), Function(l) l.Contains("/send/gst/smsrequest?sid=7") AndAlso
            l.Contains("<gstinfo><ccode>1</ccode><companyName>Ravi Medicals</companyName><companyAddress>MG Road Bangalore KA</companyAddress><tin>TIN9</tin><gstin>29ABCDE1234F1Z5</gstin><gststatecode>29</gststatecode></gstinfo>"))
        Assert.Equal("29AAAAA0000A1Z5", AlertEnv.Value("select MCM_GSTIN from med_customer_mast where MCM_CUST_CODE=1"))
        ' Both GST rows finish as 'C' with APN_ALERT_ID 0, even though PalertId was set to 55 just
        ' before notify.
        Assert.Equal(2, CInt(AlertEnv.Value("select count(*) from alert_product_notify where apn_status='C' and APN_ALERT_ID=0 and aid in (" & sendAid & "," & recvAid & ")")))
    End Sub

    <Fact>
    Public Sub TheTracQueuesGstMessageStoresTheGstinsInTheMainMasters()
        Outlet()
        ' This test runs notify on TRAN_SQLCONN. The queue row lives in that catalog, while the
        ' GSTINs must land in the masters read through AlertEnv.
        Dim trac = CommonVariable.TRAN_SQLCONN
        AlertEnv.Exec("delete from med_supplier_mast")
        AlertEnv.Exec("insert into med_supplier_mast (MSUP_CODE, MSUP_NAME) values (5, 'Pharma Dist')")
        AlertEnv.Give("gst.json", "[{""code"":1,""type"":""C"",""gstin"":""29AAAAA0000A1Z5"",""gststatecode"":""29"",""ccode"":""1""},{""code"":5,""type"":""S"",""gstin"":""29BBBBB1111B1Z5"",""gststatecode"":""29"",""ccode"":""1""}]")
        trac.ExecuteQry("delete from alert_product_notify", True, Nothing, 30)
        trac.ExecuteQry("insert into alert_product_notify (apn_message, apn_submit_time, apn_status) values ('<GST><RECEIVECUSTOMERGST/></GST>', getdate(), 'P')", True, Nothing, 30)
        CommonVariable.clsprs.notify(trac)
        Assert.Equal("C", trac.GetValueFromTbl("select apn_status from alert_product_notify", True, Nothing, 30))
        Assert.Equal("29AAAAA0000A1Z5", AlertEnv.Value("select MCM_GSTIN from med_customer_mast where MCM_CUST_CODE=1"))
        ' In the served list, type "C" goes to the customer master and type "S" to the supplier
        ' master, each matched by its code.
        Assert.Equal("29BBBBB1111B1Z5", AlertEnv.Value("select MSUP_GSTIN from med_supplier_mast where MSUP_CODE=5"))
    End Sub
End Class
