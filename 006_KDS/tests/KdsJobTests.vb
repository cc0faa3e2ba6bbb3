Imports System.IO

''' <summary>The start refusing without a licence, then one test per job of the kitchen display,
''' each started behind CheckLicense(525) on data put into the SQL Server stand-in.</summary>
Public Class KdsJobTests
    Implements IDisposable
    ''' <summary>
    ''' Each test that opens a form assigns it here so Dispose can close it;
    ''' StartRefusesWithoutLicence never opens one, so it stays Nothing there.
    ''' </summary>
    Protected f As frmKDS

    ''' <summary>
    ''' xUnit creates a new instance for every test, so calling Reset here gives each test freshly
    ''' emptied tables plus the seeded tables, employees, items, order types and settings.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    ''' <summary>
    ''' Tests that expect a message box clear Boxes themselves, so any text still here came from an
    ''' unexpected box and fails the test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If f IsNot Nothing Then f.Dispose()
        Assert.Empty(Boxes) ' no error was shown
    End Sub

    <Fact>
    Public Sub StartRefusesWithoutLicence()
        ' The watcher must run before the check, because the modal box CheckLicense shows would
        ' otherwise block the test thread; the timer closes it and records its text.
        WatchBoxes()
        Connect()
        ' CheckLicense is shared, so it is invoked with no target, and 525 is passed as a Long.
        ' Reset has emptied med_addon_lic_mast, and the check returns False here.
        Dim check = GetType(frmKDS).Assembly.GetType("KDS.ModConnection").GetMethod("CheckLicense")
        Assert.False(CBool(check.Invoke(Nothing, {525L})))
        Assert.Equal({"Buy Addon License to avail this feature."}, Boxes)
        Boxes.Clear()
    End Sub

    <Fact>
    Public Sub OrderCardsShowEachOpenKot()
        ' KOT 101 sits on table T1 with steward 1 and carries a note. KOT 102 sits on T2 and is
        ' flagged as modified. Each line is (item code, qty, status, track status).
        Kot(101, 1, 1, {{10, 2D, "N", DBNull.Value}, {11, 1D, "C", DBNull.Value}}, note:="no onion")
        Kot(102, 2, 2, {{12, 1D, "M", 2}, {10, 1D, "N", DBNull.Value}}, modified:=1)
        f = Start()
        ' Card numbering starts at 1, because CardCount counts grid array entries up to Length -
        ' 1.
        Assert.Equal(2, CardCount(f))
        Dim head = Card(f, "gridHeader", 1)
        Assert.Equal("T1     101", head(0, 0).Value)
        Assert.Matches("^\d+:\d+:\d+$", CStr(head(1, 0).Value))
        Assert.Equal("Steward / Waiter    :", head(0, 1).Value)
        ' Joins the names of steward 1 and waiter 3, the waiter number that Kot always writes,
        ' both taken from the employees seeded by Reset.
        Assert.Equal("anil/ravi", head(1, 1).Value)
        Dim foot = Card(f, "gridFooter", 1)
        Assert.Equal("Kitchen Note:no onion", foot(0, 0).Value)
        ' Kot never sets tsid, so the footer is compared with whatever value the database holds.
        Assert.Equal(Value("select tsid from med_kot_hdr where mkh_kot_no = 101"), foot(2, 0).Value)
        Dim items = Card(f, "grid", 1)
        Assert.Equal(2, items.Rows.Count)
        ' The grid indexer is (column, row), so row 0 holds item 10's quantity 2 in column 0 and
        ' its name in column 1.
        Assert.Equal("2", items(0, 0).Value)
        Assert.StartsWith("Dosa", CStr(items(1, 0).Value))
        ' Row 1 is item 11, whose status is "C".
        Assert.Equal(Color.FromArgb(239, 49, 49), items.Rows(1).DefaultCellStyle.ForeColor)
        Dim second = Card(f, "grid", 2)
        ' On card 2, the first line has status "M" with track status 2, and the second has status
        ' "N" in the modified KOT.
        Assert.Equal("PROCESS", second(2, 0).Value)
        Assert.Equal(Color.Blue, second.Rows(0).DefaultCellStyle.ForeColor)
        Assert.Equal(Color.FromArgb(145, 23, 15), second.Rows(1).DefaultCellStyle.ForeColor)
    End Sub

    <Fact>
    Public Sub ItemStatusWritesLineAndOrder()
        Exec("update Med_Table_Mast set Mtm_Table_Name = 'T 1' where Mtm_Table_id = 1") ' a table name with a space
        Kot(101, 1, 1, {{10, 1D, "N", DBNull.Value}, {11, 1D, "N", DBNull.Value}})
        f = Start()
        Pick(Card(f, "grid", 1), 2, 0, "PROCESS")
        Assert.Equal(2, Value("select mkd_track_status from med_kot_dtl where mkd_item_code = 10"))
        Assert.Equal(2, Value("select mkh_track_status from med_kot_hdr"))
        Pick(Card(f, "grid", 1), 2, 0, "DELIVERED")
        Pick(Card(f, "grid", 1), 2, 1, "DELIVERED")
        ' The header reaches 4 only after both lines are DELIVERED, and the finished card then
        ' leaves the panel.
        Assert.Equal(4, Value("select mkh_track_status from med_kot_hdr"))
        Assert.Equal(0, CardCount(f))
    End Sub

    <Fact>
    Public Sub OrderStatusAndCloseFromFooter()
        ' With item-wise mode off, the status is picked per order from footer column 1.
        Setting("ITEWISEKDS", 0)
        Kot(101, 1, 1, {{10, 1D, "N", DBNull.Value}})
        f = Start()
        Pick(Card(f, "gridFooter", 1), 1, 0, "READY")
        Assert.Equal(3, Value("select mkh_track_status from med_kot_hdr"))
        Pick(Card(f, "gridFooter", 1), 1, 0, "DELIVERED")
        Assert.Equal(4, Value("select mkh_track_status from med_kot_hdr"))
        Assert.Equal(0, CardCount(f))
        f.Dispose()
        ' Setting KDSORDTYPE to 0 makes the next Start show bills of other order types instead of
        ' KOTs.
        Setting("KDSORDTYPE", 0)
        Bill(501, 2, "anil", {{10, 1D}})
        f = Start()
        ' The header shows the pbill number that Bill writes as no + 1000, so 501 becomes 1501.
        Assert.Equal("Bill No :  1501", Card(f, "gridHeader", 1)(0, 0).Value)
        Assert.Equal("Take Away", Card(f, "gridHeader", 1)(2, 1).Value)
        Pick(Card(f, "gridFooter", 1), 3, 0, "CLOSE")
        ' CLOSE in footer column 3 leaves mts_status 5 and mts_closed 1.
        Assert.Equal("5/1", Value("select convert(varchar(2), mts_status) + '/' + convert(varchar(2), mts_closed) from med_track_status"))
        Assert.Equal(0, CardCount(f))
    End Sub

    <Fact>
    Public Sub SummaryTabsMoveItemsThroughStatuses()
        Kot(101, 1, 1, {{10, 2D, "N", DBNull.Value}, {11, 1D, "N", DBNull.Value}})
        Kot(102, 2, 2, {{10, 1D, "N", DBNull.Value}})
        f = Start()
        Dim summary = Function(name As String) CType(Member(f, name), DataGridView)
        ' Finds the row whose column 3 holds item code 10. Val before CInt accepts text in the
        ' cell.
        Dim rowOf = Function(g As DataGridView) g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(Val(r.Cells(3).Value)) = 10).Index
        ' Item 10's quantities are summed across both KOTs: 2 + 1 = 3.
        Assert.Equal("3", summary("DataGridNew")(1, rowOf(summary("DataGridNew"))).Value)
        Click(summary("DataGridNew"), 2, rowOf(summary("DataGridNew")))
        Assert.Equal(2, Value("select count(*) from med_kot_dtl where mkd_track_status = 2"))
        Assert.Equal(2, Value("select count(*) from med_kot_hdr where mkh_track_status = 2"))
        Click(summary("DataGridProcess"), 2, rowOf(summary("DataGridProcess")))
        ' KOT 102 holds only item 10 and moves to 3. KOT 101 still has item 11 at process and
        ' stays at 2.
        Assert.Equal("2,3", Hdr())
        Click(summary("DataGridReady"), 2, rowOf(summary("DataGridReady")))
        ' KOT 102 reaches 4 and drops off the panel, which leaves only KOT 101's card.
        Assert.Equal("2,4", Hdr())
        Assert.Equal(1, CardCount(f))
        Assert.Equal("T1     101", Card(f, "gridHeader", 1)(0, 0).Value)
    End Sub

    <Fact>
    Public Sub CategoryFilterIsSavedThroughTheClientConnection()
        Kot(101, 1, 1, {{10, 1D, "N", DBNull.Value}})
        Kot(102, 2, 2, {{11, 1D, "N", DBNull.Value}})
        ' client:=True sets ModConnection.Isclient before ConnectionStr runs.
        f = Start(client:=True)
        Assert.Equal(2, CardCount(f))
        Commit(CType(Member(f, "cboCategory"), ComboBox), "Drinks")
        ' Choosing Drinks saves its category id, 2, and leaves only KOT 102, whose item is Tea.
        Assert.Equal(2, CInt(Value("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSCAT'")))
        Assert.Equal(1, CardCount(f))
        Assert.Equal("T2     102", Card(f, "gridHeader", 1)(0, 0).Value)
    End Sub

    <Fact>
    Public Sub OrderTypeFiltersPickKotsOrBills()
        Kot(101, 1, 1, {{10, 1D, "N", DBNull.Value}})
        Bill(501, 2, "anil", {{10, 1D}})
        Bill(502, 3, "bina", {{11, 2D}})
        f = Start()
        Commit(CType(Member(f, "cboMainOrderType"), ComboBox), "Others")
        Assert.Equal(0, CInt(Value("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSORDTYPE'")))
        ' "Others" saves KDSORDTYPE 0 and shows both bills. The sub-type list holds order types 2
        ' and 3 plus ALL.
        Assert.Equal(2, CardCount(f))
        Dim subType = CType(Member(f, "cboSubOrderType"), ComboBox)
        Assert.Equal({"Take Away", "Delivery", "ALL"}, subType.Items.Cast(Of String)())
        Commit(subType, "Delivery")
        ' Delivery saves its order type, 3, which leaves only bill 502.
        Assert.Equal(3, CInt(Value("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSORDTYPE'")))
        Assert.Equal(1, CardCount(f))
        Assert.Equal("Bill No :  1502", Card(f, "gridHeader", 1)(0, 0).Value)
        Commit(CType(Member(f, "cboMainOrderType"), ComboBox), "Dine In")
        Assert.Equal(1, CInt(Value("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSORDTYPE'")))
        Assert.Equal("T1     101", Card(f, "gridHeader", 1)(0, 0).Value)
    End Sub

    <Fact>
    Public Sub SearchByTableStewardBillAndUser()
        Kot(101, 1, 1, {{10, 1D, "N", DBNull.Value}})
        Kot(102, 2, 2, {{11, 1D, "N", DBNull.Value}})
        Bill(501, 2, "anil", {{10, 1D}})
        Bill(502, 3, "bina", {{11, 2D}})
        f = Start()
        Dim search = CType(Member(f, "cboSearchData"), ComboBox)
        Commit(CType(Member(f, "cboSearch"), ComboBox), "Table No")
        ' Item order is not fixed, so the lists are compared after sorting.
        Assert.Equal({"T1", "T2"}, search.Items.Cast(Of String)().OrderBy(Function(s) s))
        search.Text = "T2"
        CType(Member(f, "btnSearch"), Button).PerformClick()
        Assert.Equal("T2     102", Card(f, "gridHeader", 1)(0, 0).Value)
        Assert.Equal(1, CardCount(f))
        Commit(CType(Member(f, "cboSearch"), ComboBox), "Steward")
        ' "ani" matches steward anil, so this search finds KOT 101.
        search.Text = "ani"
        CType(Member(f, "btnSearch"), Button).PerformClick()
        Assert.Equal("T1     101", Card(f, "gridHeader", 1)(0, 0).Value)
        Commit(CType(Member(f, "cboSearch"), ComboBox), "Reset")
        CType(Member(f, "btnSearch"), Button).PerformClick()
        Assert.Equal(2, CardCount(f))
        Commit(CType(Member(f, "cboMainOrderType"), ComboBox), "Others")
        Commit(CType(Member(f, "cboSearch"), ComboBox), "Bill No")
        ' In bill mode the list holds pbill numbers as integers.
        Assert.Equal({1501, 1502}, search.Items.Cast(Of Integer)().OrderBy(Function(n) n))
        search.Text = "1502"
        CType(Member(f, "btnSearch"), Button).PerformClick()
        Assert.Equal("Bill No :  1502", Card(f, "gridHeader", 1)(0, 0).Value)
        Commit(CType(Member(f, "cboSearch"), ComboBox), "User Name")
        ' User Name matches the MBH_LOG_ID that Bill writes, so anil finds bill 501.
        search.Text = "anil"
        CType(Member(f, "btnSearch"), Button).PerformClick()
        Assert.Equal("Bill No :  1501", Card(f, "gridHeader", 1)(0, 0).Value)
        Assert.Equal(1, CardCount(f))
    End Sub

    <Fact>
    Public Sub CountersShowPendingTokensAndUnchangedKots()
        Kot(101, 1, 1, {{10, 1D, "N", DBNull.Value}})
        ' KOT 102 already has a line at track status 2, so only KOT 101 counts as unchanged. Bill
        ' 501 is the one pending token.
        Kot(102, 2, 2, {{11, 1D, "N", 2}})
        Bill(501, 2, "anil", {{10, 1D}})
        f = Start()
        Assert.Equal("Pending Token in other order types :  1", CType(Member(f, "lblPendingOrder"), Label).Text)
        Assert.Equal("Unchanged KOT :  1", CType(Member(f, "lblUnchangedKOT"), Label).Text)
    End Sub

    <Fact>
    Public Sub ErrorsAreLoggedAndShown()
        f = Start()
        Dim log = Path.Combine(Application.StartupPath, "logs", "KDS_log.txt")
        ' The old log is deleted so the Contains checks see only this call's text.
        If File.Exists(log) Then File.Delete(log)
        ' Arguments are the message, the form name and the procedure name. The message is logged
        ' and also shown in a box.
        Run(f, "WriteErrorLogKDS", "kitchen printer offline", "frmKDS", "Test")
        Assert.Contains("kitchen printer offline", File.ReadAllText(log))
        Assert.Contains("Procedure/Function : Test", File.ReadAllText(log))
        Assert.Equal({"kitchen printer offline"}, Boxes)
        Boxes.Clear()
    End Sub

    ''' <summary>
    ''' Returns the lowest and highest KOT header track status as "min,max", for example "2,4".
    ''' </summary>
    Private Function Hdr() As String
        Return CStr(Value("select convert(varchar(2), min(mkh_track_status)) + ',' + convert(varchar(2), max(mkh_track_status)) from med_kot_hdr"))
    End Function
End Class
