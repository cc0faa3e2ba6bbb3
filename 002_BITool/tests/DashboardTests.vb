Imports System.IO
Imports System.Xml
Imports Infragistics.Win.UltraWinExplorerBar

' frmDashboard on db/demo.sql: dashboards 1 Top Sellers (bar, top 3, z series), 2 Sales Share (pie),
' 3 Sales by Date (line, ascending) and 4 Items Sold (card view, no chart, date filter without where).
Public Class DashboardTests
    Implements IClassFixture(Of DashboardData), IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test opens a fresh form. Open also
    ''' clears Boxes and Navigated, so the assertions see only what this test caused.
    ''' </summary>
    Private ReadOnly f As frmDashboard = Open()

    Public Sub Dispose() Implements IDisposable.Dispose
        ' One test closes the form through Exit, so Close is skipped once the form is disposed.
        If Not f.IsDisposed Then f.Close()
    End Sub

    <Fact>
    Public Sub StartListsTheGroupsCollapsedWithExitLastAndTheNewestTaggedYear()
        ' The groups and items come from the catalog that DashboardData loads. The expected picker
        ' values are the first and last day of the newest tagged year in that data.
        Dim groups = Bar(f).Groups.Cast(Of UltraExplorerBarGroup).ToList()
        Assert.Equal({"Sales", "Stock", "Exit"}, groups.Select(Function(g) g.Text))
        Assert.Equal("mnuExit", groups(2).Key)
        Assert.Equal({"Top Sellers", "Sales Share", "Sales by Date"}, groups(0).Items.Cast(Of UltraExplorerBarItem).Select(Function(i) i.Text))
        Assert.All(groups, Sub(g) Assert.False(g.Expanded))
        Assert.Equal(#4/1/2024#, CType(Ctl(f, "dtpFrom"), DateTimePicker).Value)
        Assert.Equal(#3/31/2025#, CType(Ctl(f, "dtpTo"), DateTimePicker).Value)
    End Sub

    <Fact>
    Public Sub ItemClickShowsTheReportWithWidthsTotalsAndCardView()
        Click(f, "1")
        Assert.Equal({"Amoxicillin", "Paracetamol", "Cough Syrup"}, Column(f, "Item"))
        Dim band = Grid(f).DisplayLayout.Bands(0)
        ' The expected widths are the report's stored field widths, in column order.
        Assert.Equal({150, 100, 80}, band.Columns.Cast(Of Infragistics.Win.UltraWinGrid.UltraGridColumn).Select(Function(c) c.Width))
        Assert.Equal({"Amount", "Qty"}, band.Summaries.Cast(Of Infragistics.Win.UltraWinGrid.SummarySettings).Select(Function(s) s.SourceColumn.Key))
        ' Column returns strings, and CDec parses them back, so 720 + 325 + 300 = 1345 is checked
        ' whatever the display format.
        Assert.Equal(1345D, Column(f, "Amount").Sum(Function(v) CDec(v)))
        Assert.False(band.CardView)
        Assert.Equal("Top Sellers - Dashboard Data", CType(Ctl(f, "tbPage1"), TabPage).Text)

        ' The same grid switches to card view for dashboard 4. An empty Boxes shows that neither
        ' click raised a message box.
        Click(f, "4")
        Assert.True(Grid(f).DisplayLayout.Bands(0).CardView)
        Assert.Empty(Boxes)
    End Sub

    <Fact>
    Public Sub ChartWritesTheDataFileAndThePageAndShowsThePage()
        Click(f, "1")
        Dim x As New XmlDocument()
        ' Every chart click rewrites myGraph.xml, so the file holds the data of the last dashboard
        ' clicked.
        x.LoadXml(ChartFile(Path.Combine("Data", "myGraph.xml")))
        Assert.Equal("Top Sellers", x.DocumentElement.GetAttribute("Caption"))
        Assert.Equal({"Amoxicillin", "Paracetamol", "Cough Syrup"}, x.SelectNodes("/graph/categories/category").Cast(Of XmlElement).Select(Function(c) c.GetAttribute("name")))
        Assert.Equal({"720.00", "325.00", "300.00"}, x.SelectNodes("/graph/dataset[@seriesname='Amount']/set").Cast(Of XmlElement).Select(Function(c) c.GetAttribute("value")))
        Dim page = ChartFile("Index.html")
        Assert.Contains("Charts/FCF_MSColumn3DLineDY.swf", page)
        Assert.Contains("chart2.setDataURL(""Data/myGraph.xml"")", page)
        ' The browser is first sent an empty address and then the page. The page path is joined
        ' with a backslash, so the expected text builds it the same way and not with Path.Combine.
        Assert.Equal({"", Program & "\Resources\Dashboard\Index.html"}, Navigated)
    End Sub

    <Fact>
    Public Sub KeysMoveFocusShowTheQueryAndExitCloses()
        Click(f, "2")
        ' Pressing D on the form, which works through KeyPreview, moves focus to From, and Return
        ' on From moves it to To. Q shows m_Query in a box, which the watcher records and closes.
        Press(f, Keys.D)
        Assert.True(CType(Ctl(f, "dtpFrom"), Control).Focused)
        Press(CType(Ctl(f, "dtpFrom"), Control), Keys.Return)
        Assert.True(CType(Ctl(f, "dtpTo"), Control).Focused)
        Press(f, Keys.Q)
        Assert.Equal({CStr(Field(f, "m_Query"))}, Boxes)
        Assert.StartsWith("Select ms_item [Item] ", Boxes(0))
        ' Raising GroupClick for the Exit group directly stands in for the user's click on that
        ' group.
        Raise(Bar(f), "GroupClickEvent", New GroupEventArgs(Bar(f).Groups("mnuExit")))
        Assert.True(f.IsDisposed)
    End Sub

    ' A field stored without a width gets 100 pixels; an apostrophe or an ampersand in the title or
    ' an item stays text in the chart data.
    <Fact>
    Public Sub NullWidthAndApostropheOrAmpersandInTheChartTexts()
        ' The three updates go to the server as one batch. Finally restores all three values,
        ' including Qty's stored width, so later tests see the demo data unchanged.
        Assert.True(SupportHelping.Con.ExecuteQry("update med_report_field set mrf_width = null where mrf_report_id = 1 and mrf_title = 'Qty' update med_dash_query set mdq_title = 'Tom''s & Top' where mdq_no = 1 update med_sales set ms_item = 'Baby''s Syrup' where ms_item = 'Cough Syrup'"))
        Try
            Click(f, "1")
            Assert.Equal(100, Grid(f).DisplayLayout.Bands(0).Columns("Qty").Width)
            Dim x As New XmlDocument()
            x.LoadXml(ChartFile(Path.Combine("Data", "myGraph.xml")))
            Assert.Equal("Tom's & Top", x.DocumentElement.GetAttribute("Caption"))
            ' HoverText must keep the apostrophe after XML parsing, which shows the text was
            ' escaped when written and not cut short.
            Assert.Equal({"Amoxicillin", "Paracetamol", "Baby's Syrup"}, x.SelectNodes("/graph/categories/category").Cast(Of XmlElement).Select(Function(c) c.GetAttribute("HoverText")))
            Assert.Empty(Boxes)
        Finally
            SupportHelping.Con.ExecuteQry("update med_report_field set mrf_width = 8 where mrf_report_id = 1 and mrf_title = 'Qty' update med_dash_query set mdq_title = 'Top Sellers' where mdq_no = 1 update med_sales set ms_item = 'Cough Syrup' where ms_item = 'Baby''s Syrup'")
        End Try
    End Sub

    ' Top n (dashboard 1) or no limit (2); a where with the date filter (1, 2) or the filter alone,
    ' which is then left out (4: the June 2025 sale counts); Desc (mrb_asc_desc 0) or Asc (1).
    <Theory>
    <InlineData("1", "Select Top 3 ms_item", True, " Order By sum(ms_amount)  Desc", "Amoxicillin,Paracetamol,Cough Syrup")>
    <InlineData("2", "Select ms_item", True, " Order By sum(ms_amount)  Desc", "Amoxicillin,Paracetamol,Cough Syrup,Vitamin C")>
    <InlineData("4", "Select ms_item", False, " Order By ms_item  Asc", "Amoxicillin,Cough Syrup,Paracetamol,Vitamin C")>
    Public Sub QueryTakesTopWhereDateFilterAndSortFromTheReport(dash As String, start As String, filtered As Boolean, order As String, items As String)
        Click(f, dash)
        Dim q = CStr(Field(f, "m_Query"))
        Assert.StartsWith(start, q)
        ' The date filter is matched as literal text, including its day/month-name/two-digit-year
        ' form, so any change to that format breaks this check.
        Assert.Equal(filtered, q.Contains(" Where MS_QTY > 0 and ms_date between '01/Apr/24' and '31/Mar/25'"))
        Assert.EndsWith(order, q)
        Assert.Equal(items, String.Join(",", Column(f, "Item")))
        ' The fourth row of dashboard 4, sorted ascending by item, carries a quantity that
        ' includes a sale outside the picker range, because that dashboard's query leaves the
        ' filter out.
        If dash = "4" Then Assert.Equal("129", Column(f, "Qty")(3))
    End Sub

    ' After the bar chart with its z series: the line chart has one dataset and no secondary axis,
    ' the pie one set per row; each page names its chart file.
    <Theory>
    <InlineData("3", "FCF_MSLine.swf", 1, 0)>
    <InlineData("2", "FCF_Pie2D.swf", 0, 4)>
    Public Sub ChartTypePicksTheChartAndTheAxes(dash As String, chart As String, datasets As Integer, pieSets As Integer)
        ' Dashboard 1 is drawn first so that the file holds a secondary-axis series. The second
        ' click must replace the file completely, leaving no SYAxisName behind.
        Click(f, "1")
        Assert.Contains("parentYAxis='S'", ChartFile(Path.Combine("Data", "myGraph.xml")))
        Click(f, dash)
        Dim x As New XmlDocument()
        x.LoadXml(ChartFile(Path.Combine("Data", "myGraph.xml")))
        Assert.Equal(datasets, x.SelectNodes("/graph/dataset").Count)
        ' The pie chart puts one set per row directly under graph, while the line chart puts its
        ' data in a single dataset.
        Assert.Equal(pieSets, x.SelectNodes("/graph/set[@name]").Count)
        Assert.Equal("", x.DocumentElement.GetAttribute("SYAxisName"))
        Assert.Contains("Charts/" & chart, ChartFile("Index.html"))
    End Sub

    <Fact>
    Public Sub FromAfterToIsRefused()
        Click(f, "1")
        Dim dtpFrom = CType(Ctl(f, "dtpFrom"), DateTimePicker)
        ' This From value falls after the To picker's value. F5 asks for a refresh, which is
        ' refused with the box, focus goes back to From, and the grid keeps the three rows from
        ' the earlier click.
        dtpFrom.Value = #5/1/2025#
        Press(f, Keys.F5)
        Assert.Equal({"From Date Should be less than/equal to To Date"}, Boxes)
        Assert.True(dtpFrom.Focused)
        Assert.Equal(3, Column(f, "Item").Count)
    End Sub
End Class
