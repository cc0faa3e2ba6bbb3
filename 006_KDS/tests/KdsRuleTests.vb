''' <summary>The rules the jobs rest on: status names and ids, the roll-up of item statuses to the
''' order, and the auto-refresh countdown.</summary>
Public Class KdsRuleTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit creates a new instance of this class for each test, so f holds at most one form, and
    ''' Dispose releases it before checking Boxes.
    ''' </summary>
    Private f As frmKDS

    Public Sub New()
        Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If f IsNot Nothing Then f.Dispose()
        Assert.Empty(Boxes) ' no error was shown
    End Sub

    <Theory>
    <InlineData("NEW", 1)>
    <InlineData("PROCESS", 2)>
    <InlineData("READY", 3)>
    <InlineData("DELIVERED", 4)>
    <InlineData("CLOSE", 5)>
    Public Sub StatusNamesAndIds(name As String, id As Integer)
        f = New frmKDS()
        ' GetStatusId maps both ways. With False it turns a name into the id as text, and with
        ' True it turns the id text back into the name, so "READY" gives "3" and "3" gives
        ' "READY".
        Assert.Equal(CStr(id), Run(f, "GetStatusId", name, False))
        Assert.Equal(name, Run(f, "GetStatusId", CStr(id), True))
    End Sub

    ' The other line of the order is at otherStatus; the first line is set to picked.
    <Theory>
    <InlineData(1, "NEW", 1)>
    <InlineData(1, "READY", 2)>
    <InlineData(2, "READY", 2)>
    <InlineData(2, "DELIVERED", 2)>
    <InlineData(3, "READY", 3)>
    <InlineData(4, "READY", 3)>
    <InlineData(4, "DELIVERED", 4)>
    Public Sub ItemStatusesRollUpToTheOrder(otherStatus As Integer, picked As String, order As Integer)
        Kot(101, 1, 1, {{10, 1D, "N", 2}, {11, 1D, "N", otherStatus}, {12, 1D, "C", 1}})
        f = Start()
        Pick(Card(f, "grid", 1), 2, 0, picked)
        ' By these cases, a NEW line beside a READY one puts the order at 2. A READY line beside a
        ' DELIVERED one keeps it at 3, and only two DELIVERED lines give 4.
        Assert.Equal(order, Value("select mkh_track_status from med_kot_hdr"))
    End Sub

    ' KDSORDTYPE: 1 dine-in KOTs, 0 the bills of every other order type, above 1 that type's bills.
    <Theory>
    <InlineData(1, "Dine In", "T1     101", 1)>
    <InlineData(0, "Others", "Bill No :  1501", 2)>
    <InlineData(3, "Others", "Bill No :  1502", 1)>
    Public Sub OrderTypeCodeSelectsTheOrders(code As Integer, main As String, first As String, cards As Integer)
        Setting("KDSORDTYPE", code)
        Kot(101, 1, 1, {{10, 1D, "N", DBNull.Value}})
        Bill(501, 2, "anil", {{10, 1D}})
        Bill(502, 3, "bina", {{11, 2D}})
        f = Start()
        Assert.Equal(main, CType(Member(f, "cboMainOrderType"), ComboBox).Text)
        Assert.Equal(first, Card(f, "gridHeader", 1)(0, 0).Value)
        ' Code 0 shows both bills, so there are two cards. Code 3 shows only bill 502, whose type
        ' is 3. Code 1 shows just KOT 101.
        Assert.Equal(cards, CardCount(f))
    End Sub

    <Fact>
    Public Sub BusinessDateIsTheStoreDateWhenSettlementIsRequired()
        Exec("update med_config set mc_value = 1 where mc_screencode = 303 and mc_keyvalue = 5")
        Kot(101, 1, 1, {{10, 1D, "N", DBNull.Value}})
        f = Start()
        ' BusinessDate is read by reflection, as a shared field of KDS.ModConnection.
        Assert.Equal(Today, GetType(frmKDS).Assembly.GetType("KDS.ModConnection").GetField("BusinessDate").GetValue(Nothing))
        Assert.Equal(1, CardCount(f))
    End Sub

    <Fact>
    Public Sub BusinessDateIsTodayOnADayFirstWorkstation()
        Kot(101, 1, 1, {{10, 1D, "N", DBNull.Value}})
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture is switched only around Start and restored in Finally, so later tests on
        ' this thread keep the original culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            f = Start()
            Assert.Equal(Today, GetType(frmKDS).Assembly.GetType("KDS.ModConnection").GetField("BusinessDate").GetValue(Nothing))
            Assert.Equal(1, CardCount(f))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub CountdownFollowsTheClockAndRefreshesAtZero()
        Kot(101, 1, 1, {{10, 1D, "N", DBNull.Value}})
        f = Start()
        Dim secs = CType(Member(f, "lblSecondsValue"), Label)
        secs.Text = "10"
        ' Tag holds a second of the minute three seconds behind now, so at second 20 it is 17, and
        ' one tick takes the label from 10 to 7.
        secs.Tag = (Second(Now) + 57) Mod 60
        Run(f, "TimerRefresh_Tick", Nothing, EventArgs.Empty)
        Assert.Equal("7", secs.Text)
        Kot(102, 2, 2, {{11, 1D, "N", DBNull.Value}})
        ' Tag is now seven seconds behind while the label shows 7, so the tick reaches zero. That
        ' refreshes the cards, picking up KOT 102, and resets the label to 30.
        secs.Tag = (Second(Now) + 53) Mod 60
        Run(f, "TimerRefresh_Tick", Nothing, EventArgs.Empty)
        Assert.Equal("30", secs.Text)
        Assert.Equal(2, CardCount(f))
    End Sub
End Class
