' Runs a dashboard window that lists dashboard queries by group in an explorer bar, builds each
' query's SQL from report metadata tables, and shows the result in a grid and optionally as a
' chart in a web browser control. Clicking an item, or pressing F5, runs GenerateReport, which
' calls GetGraphDetails for display settings and Get_Query for the SQL text, then binds the grid.
' When a chart is wanted, GenerateXML writes the chart data file and HeadPage writes the HTML page
' that loads it, and only then is the browser pointed at that page. Form-level fields carry the
' report id, axis titles and column positions between these steps, so they must run in that order.
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class frmDashboard
    Dim m_FromDate As String
    Dim m_ToDate As String

    Dim GraphCaption As String
    Dim pyAxis As String        'Title of Y-Axis
    Dim pXAxis As String
    Dim pZAxis As String
    ''' <summary>
    ''' One-based column ordinals of the x, y and z axis columns in the result table, set by
    ''' GenerateReport; GenerateXML subtracts one before indexing rows, so each run must reset them
    ''' first.
    ''' </summary>
    Dim FirstPos As Integer = 0
    Dim SecondPos As Integer = 1
    Dim ThirdPos As Integer = 2

    Dim ChartType As Integer = 1    '1 For Vertical Bar 2 For pie 3 for line

    Dim IsGraphNeeded As Boolean = False   'Flag to indicate Whether Graph Is Needed Or Not

    ''' <summary>
    ''' Report id found by the last Get_Query call; grdData1_InitializeLayout reuses it to look up
    ''' column widths and totals, so it must be set before the grid is bound.
    ''' </summary>
    Dim m_RptId As Long = 0
    ''' <summary>
    ''' Last SQL text run by GenerateReport, shown by the Q key.
    ''' </summary>
    Dim m_Query As String
    Dim myScreenHeight As Long
    Dim myScreenWidth As Long
    Dim webaddr As String
    Dim TitleLabelLength As Integer = 0
    Dim SplitVal() As String

    ''' <summary>
    ''' Shared scratch tables; GetValueFromTbl and its variants set rDr to Nothing, so rDr does not
    ''' survive those calls.
    ''' </summary>
    Dim rDrItem, rDr As DataTable
    Dim Cmd, CmdItem As SqlCommand
    Dim dSet As DataSet
    Dim dAdap As SqlDataAdapter

    Dim m_DateFilter As String = ""

    Const SeperatorValue As String = "$#$"

    ' Level Details 
    Private Const OnlyGraph As Integer = 1, OnlyGrid As Integer = 2, OnlyTwoGrid As Integer = 2, BothGraph_Grid As Integer = 3
    Dim m_Sql As String
    Dim m_Rnd As New Random()

    ''' <summary>
    ''' F5 reruns the current report with the current dates, D jumps to the From date and Q shows
    ''' the last query text.
    ''' </summary>
    Private Sub frmDashboard_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F5 Then
            GenerateReport()
        ElseIf e.KeyCode = Keys.D Then
            dtpFrom.Focus()
        ElseIf e.KeyCode = Keys.Q Then
            MsgBox(m_Query)
        End If
    End Sub

    ''' <summary>
    ''' The size captured here drives DesignForm's layout, and the connection is opened before
    ''' AddGroups and LoadDefaultDates, which both query it.
    ''' </summary>
    Private Sub frmDashboard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        myScreenHeight = Me.Height
        myScreenWidth = Me.Width

        objAP = New DummyAppProp()
        initializeConnectionObject("RPOS6")

        Call getAppPath()

        Call DesignForm()
        Call AddGroups()
        LoadDefaultDates()
    End Sub

    ''' <summary>
    ''' Sizes the panels, tab and grid relative to the form size captured at load, working from the
    ''' outer panel inward, because each inner size is taken from its container.
    ''' </summary>
    Private Sub DesignForm()
        With pnlMain
            .Left = 0
            .Top = 0
            .Height = (myScreenHeight - 35)
            .Width = (myScreenWidth - 8.5)
        End With

        With flpHead
            ' A top of -500 for the header panel, and a left of 10000 for the label below, place
            ' them outside the visible area.
            .Top = -500
            .Width = myScreenWidth
            .Height = 30
        End With

        With lblFormHead
            .Left = 10000
            .Top = -100
            .Width = myScreenWidth
            .Height = 30
            .Text = Me.Text
        End With

        With flpExp
            .Width = (myScreenWidth * 0.23)
        End With

        With flpRight
            .Width = (.Width - 25)
            flpCond.Width = .Width
        End With

        With tab
            .Height = (flpRight.Height - flpCond.Height)
            .Width = flpRight.Width
        End With

        With grdData1
            .Top = 0
            .Left = 0
            .Width = tab.Width - 10
            .Height = tab.Height - 30
        End With

        With ExpBar
            .Width = flpExp.Width
            .Height = flpExp.Height
        End With

        Call LabelAppearances()
    End Sub

    Private Sub SetColors()
        With lblFormHead
            .BackColor = Color.LightBlue
            .ForeColor = Color.Black
        End With
    End Sub

    Private Sub AddMenus()
        With ExpBar
            Call AddGroups()
        End With
    End Sub

    ''' <summary>
    ''' Each group is collapsed as it is added, so the menu opens with only the group headers
    ''' showing.
    ''' </summary>
    Private Sub ExpBar_GroupAdded(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinExplorerBar.GroupEventArgs) Handles ExpBar.GroupAdded
        e.Group.Expanded = False
        'maintain menu collapsed
    End Sub

    ''' <summary>
    ''' Only the Exit group added last by AddGroups closes the form; clicks on the other group
    ''' headers do nothing here.
    ''' </summary>
    Private Sub ExpBar_GroupClick(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinExplorerBar.GroupEventArgs) Handles ExpBar.GroupClick
        If e.Group.Key = "mnuExit" Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' The item key is the dashboard query number that AddGroups stored, which GenerateReport
    ''' passes on to GetGraphDetails and Get_Query.
    ''' </summary>
    Private Sub ExpBar_ItemClick(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinExplorerBar.ItemEventArgs) Handles ExpBar.ItemClick
        tbPage1.Text = ExpBar.ActiveItem.Text + " - Dashboard Data"
        tab.SelectedTab = tbPage1
        Me.Cursor = Cursors.WaitCursor

        SplitVal = Split(ExpBar.ActiveItem.Key, SeperatorValue)

        ' Asks the server to render both picker dates in convert style 112, the compact
        ' year-month-day form, and keeps them only when a table comes back.
        Dim dtDT As DataTable = Con.GetDataTable("Select convert(varchar(20),'" & dtpFrom.Value & "',112),convert(varchar(20),'" & dtpTo.Value & "',112)", Nothing)
        If dtDT Is Nothing = False Then
            m_FromDate = dtDT.Rows(0)(0)
            m_ToDate = dtDT.Rows(0)(1)
        End If

        ' The wait cursor is restored after the report runs; GenerateReport catches its own
        ' errors, so this line is still reached.
        Call GenerateReport()
        Me.Cursor = Cursors.Arrow

    End Sub

    Private Sub HeaderAppearances(ByVal Grid As Infragistics.Win.UltraWinGrid.UltraGrid)
        Grid.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.False
        Grid.DisplayLayout.Override.HeaderAppearance.FontData.Bold = Infragistics.Win.DefaultableBoolean.True
        Grid.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
    End Sub

    ''' <summary>
    ''' White borders on cells and rows hide the grid lines, and users cannot filter rows.
    ''' </summary>
    Private Sub Cell_Row_Appearances(ByVal Grid As Infragistics.Win.UltraWinGrid.UltraGrid)
        'General Options
        Grid.DisplayLayout.Override.GroupByRowInitialExpansionState = Infragistics.Win.UltraWinGrid.GroupByRowInitialExpansionState.Expanded

        'Cell Options
        'Row Selection Options
        With Grid.DisplayLayout.Override
            .CellAppearance.BorderAlpha = Infragistics.Win.Alpha.UseAlphaLevel
            .CellAppearance.BorderColor = Color.White
            .CellAppearance.BorderColor2 = Color.White
            .RowAppearance.BorderColor = Color.White
            .RowAppearance.BorderColor2 = Color.White

            'Filter Option 
            .AllowRowFiltering = Infragistics.Win.DefaultableBoolean.False
            .RowFilterAction = Infragistics.Win.UltraWinGrid.RowFilterAction.HideFilteredOutRows
        End With
    End Sub

    ''' <summary>
    ''' Users cannot add their own summaries, but the sums added in grdData1_InitializeLayout still
    ''' display in bold and right-aligned.
    ''' </summary>
    Private Sub SummaryAppearances(ByVal Grid As Infragistics.Win.UltraWinGrid.UltraGrid)
        With Grid.DisplayLayout.Override
            .AllowRowSummaries = Infragistics.Win.UltraWinGrid.AllowRowSummaries.False
            .SummaryValueAppearance.FontData.Bold = Infragistics.Win.DefaultableBoolean.True
            .SummaryValueAppearance.TextHAlign = Infragistics.Win.HAlign.Right
            .SummaryDisplayArea = 8
            .GroupByColumnHeaderAppearance.StyleLibraryName = Infragistics.Win.HeaderStyle.WindowsXPCommand
        End With
    End Sub

    Private Sub LabelAppearances()
        With lblFormHead.Appearance
            lblFormHead.BorderStyleOuter = Infragistics.Win.UIElementBorderStyle.Default
        End With
    End Sub

    ''' <summary>
    ''' Runs when the grid is bound, and uses m_RptId from the preceding Get_Query to match each
    ''' column key, which is the field title used as the column alias, against med_report_field.
    ''' </summary>
    Private Sub grdData1_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles grdData1.InitializeLayout
        Call HeaderAppearances(grdData1)
        Call Cell_Row_Appearances(grdData1)
        Call SummaryAppearances(grdData1)

        Dim col As Infragistics.Win.UltraWinGrid.UltraGridColumn

        With grdData1
            For Each col In .DisplayLayout.Bands(0).Columns
                ' A null width counts as 10 and a negative width becomes 10, while 0 stays 0, and
                ' the result is scaled by ten; e.g. a stored width of 12 gives 120, a null gives
                ' 100, and a 0 gives a zero-width column.
                col.Width = Convert.ToInt32(GetValueFromTbl_Int("select (case when isnull(mrf_width,10)=0 then 0 when isnull(mrf_width,10) < 0 then 10 else isnull(mrf_width,10) end) * 10 mrf_width from med_report_field where mrf_report_id = " & m_RptId & " and mrf_title = '" & Replace(col.Key, "'", "''") & "'"))
                If GetValueFromTbl_Bool("select isnull(mrf_total,0) mrf_total from med_report_field where mrf_report_id = " & m_RptId & " and mrf_title = '" & Replace(col.Key, "'", "''") & "'") = True Then
                    ' Any existing sum under the same key is dropped first, so a second layout
                    ' pass does not add the same summary key twice.
                    If .DisplayLayout.Bands(0).Summaries.Exists(LCase(col.Key) & "_SumIndex") = True Then
                        .DisplayLayout.Bands(0).Summaries.RemoveAt(.DisplayLayout.Bands(0).Summaries.IndexOf(LCase(col.Key) & "_SumIndex"))
                    End If
                    .DisplayLayout.Bands(0).Summaries.Add(LCase(col.Key) & "_SumIndex", Infragistics.Win.UltraWinGrid.SummaryType.Sum, .DisplayLayout.Bands(0).Columns(col.Key), Infragistics.Win.UltraWinGrid.SummaryPosition.UseSummaryPositionColumn)
                    ' The summary reuses the column's own display format inside a composite format
                    ' placeholder.
                    .DisplayLayout.Bands(0).Summaries(LCase(col.Key) & "_SumIndex").DisplayFormat = "{0:" & col.Format & "}"
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Takes the year start and end dates from the most recent (highest tsid) shop row tagged 'Y';
    ''' if no row is found the pickers keep their current values.
    ''' </summary>
    Private Sub LoadDefaultDates()
        Dim dtShop As DataTable = Con.GetDataTable("Select top 1 msm_yr_st_dt,msm_yr_ed_dt from med_shop_mast where msm_tag = 'Y' Order by tsid desc", Nothing)

        If dtShop Is Nothing = False AndAlso dtShop.Rows.Count > 0 Then
            dtpFrom.Value = dtShop.Rows(0)(0)
            dtpTo.Value = dtShop.Rows(0)(1)
        End If
    End Sub

    ''' <summary>
    ''' Reads one dashboard query's settings, with defaults for nulls: card view off, chart shown,
    ''' 25 top rows and chart type 'B'; on failure it shows the error and returns Nothing, which
    ''' makes GenerateReport show an empty grid.
    ''' </summary>
    Private Function GetGraphDetails(ByVal m_DashId As Integer) As DataTable
        Try
            GetGraphDetails = Con.GetDataTable("Select isnull(mdq_script,'') mdq_script,isnull(mdq_card_view,0) mdq_card_view,isnull(mdq_show_chart,1) mdq_show_chart,isnull(mdq_title,'') mdq_title,isnull(mdq_top_rows,25) mdq_top_rows,isnull(mdq_chart_type,'B') mdq_chart_type from med_dash_query where mdq_no = " & Val(m_DashId) & "", Nothing)
        Catch myException As Exception
            GetGraphDetails = Nothing
            MsgBox(myException.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the explorer bar from med_dash_groups, with one group per row holding that group's
    ''' dashboard queries as items.
    ''' </summary>
    Private Sub AddGroups()
        Dim iItemCount As Integer
        Dim mi As Infragistics.Win.UltraWinExplorerBar.UltraExplorerBarItem = Nothing

        iItemCount = 0
        Try

            'menu list
            rDr = Con.GetDataTable("Select mdg_id,mdg_name from med_dash_groups ", Nothing)
            With ExpBar
                .Groups.Clear()
                For Each dRow As DataRow In rDr.Rows
                    .UseLargeGroupHeaderImages = Infragistics.Win.DefaultableBoolean.True
                    ' The group key is the group id, which the next lines use to reach the group
                    ' again by its key.
                    .Groups.Add(dRow("mdg_id"), dRow("mdg_name"))
                    .Groups(dRow("mdg_id").ToString).Settings.AppearancesSmall.Appearance.ImageHAlign = Infragistics.Win.HAlign.Left
                    .Groups(dRow("mdg_id").ToString).Settings.AppearancesSmall.Appearance.ImageVAlign = Infragistics.Win.VAlign.Middle

                    rDrItem = Con.GetDataTable("Select mdq_no,mdq_title from med_dash_query where mdq_group_id = " & Val(dRow("mdg_id")) & "", Nothing)
                    For Each dRowItem As DataRow In rDrItem.Rows
                        ' The item key is mdq_no, the number GenerateReport later treats as the
                        ' dashboard id.
                        mi = .Groups(dRow("mdg_id").ToString).Items.Add(dRowItem("mdq_no"), dRowItem("mdq_title"))

                        mi.Settings.AppearancesSmall.Appearance.Image = Nothing
                        iItemCount += 1
                    Next
                Next

                ' Added after all data groups, so Exit always sits at the bottom;
                ' ExpBar_GroupClick closes the form on this key.
                .Groups.Add("mnuExit", "Exit")
            End With

        Catch myException As Exception
            MsgBox(myException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the dates, loads the active item's settings, builds and runs its SQL, binds the
    ''' grid, and, if a chart is wanted and rows came back, writes the chart files and shows them.
    ''' </summary>
    Private Sub GenerateReport()
        Try
            Dim boolCardView As Boolean = False
            Dim m_Qry As String = ""
            ' A From date later than the To date stops the run before any query is made.
            If dtpFrom.Value > dtpTo.Value Then
                MsgBox("From Date Should be less than/equal to To Date", MsgBoxStyle.Information)
                dtpFrom.Focus()
                Exit Sub
            End If
            ' The active item's key is the dashboard number.
            rDrItem = GetGraphDetails(ExpBar.ActiveItem.Key)

            Dim dtCheck As DataTable = Nothing

            If rDrItem Is Nothing = False Then
                For Each dRowItem As DataRow In rDrItem.Rows
                    boolCardView = dRowItem("mdq_card_view")
                    ' IsGraphNeeded is set before Get_Query because Get_Query reads the axis
                    ' titles only when it is true.
                    IsGraphNeeded = dRowItem("mdq_show_chart")
                    m_Qry = Get_Query(ExpBar.ActiveItem.Key)

                    GraphCaption = dRowItem("mdq_title").ToString
                    If m_Qry = "" Then
                        Exit Sub
                    End If

                    ' Get_Query returns the text without SELECT, so the prefix is added here; e.g.
                    ' 25 gives "Select Top 25 " before the field list, while 0 gives a plain
                    ' Select with no row limit.
                    If CDec(dRowItem("mdq_top_rows")) <> 0 Then
                        m_Qry = "Select Top " & CDec(dRowItem("mdq_top_rows")) & " " & m_Qry
                    Else
                        m_Qry = "Select " & m_Qry
                    End If

                    ' Kept in the field so the Q key can show exactly what ran.
                    m_Query = ""
                    m_Query = m_Qry

                    ' Reset each run so a report without a z column writes no second series.
                    ThirdPos = 0
                    dSet = New DataSet()

                    dtCheck = Con.GetDataTable(m_Qry, Nothing)
                    dSet.Tables.Add(dtCheck)
                    dSet.Tables(0).TableName = "dtTable"

                    If dtCheck Is Nothing = False AndAlso IsGraphNeeded = True Then
                        If dtCheck.Rows.Count > 0 Then
                            ' Ordinals are stored one-based; e.g. an x column at ordinal 0 gives
                            ' FirstPos 1, which GenerateXML turns back into index 0.
                            FirstPos = dtCheck.Columns(pXAxis).Ordinal + 1
                            SecondPos = dtCheck.Columns(pyAxis).Ordinal + 1
                            If pZAxis <> "" Then
                                ThirdPos = dtCheck.Columns(pZAxis).Ordinal + 1
                            End If
                        End If
                        ' 'B' maps to 1 and 'L' to 3; any other code, including blank, maps to 2.
                        If dRowItem("mdq_chart_type") = "B" Then
                            ChartType = 1
                        ElseIf dRowItem("mdq_chart_type") = "L" Then
                            ChartType = 3
                        Else
                            ChartType = 2
                        End If
                    End If
                Next
            End If

            ' Clearing the grid and the browser first means a query with no rows leaves both empty
            ' instead of showing the previous report.
            grdData1.DataSource = Nothing
            web.Navigate("")

            If dtCheck IsNot Nothing AndAlso dtCheck.Rows.Count > 0 Then
                With grdData1
                    .DataSource = dtCheck
                    .DisplayLayout.Bands(0).CardView = boolCardView
                    If boolCardView Then
                        .DisplayLayout.Bands(0).Override.HeaderAppearance.TextHAlign = Infragistics.Win.HAlign.Left
                        .DisplayLayout.Bands(0).Override.HeaderAppearance.TextVAlign = Infragistics.Win.VAlign.Default
                    Else
                        .DisplayLayout.Bands(0).Override.HeaderAppearance.TextHAlign = Infragistics.Win.HAlign.Center
                        .DisplayLayout.Bands(0).Override.HeaderAppearance.TextVAlign = Infragistics.Win.VAlign.Middle
                    End If
                End With

                ' The data file and page must be written before navigating, since the page loads
                ' the data file by relative path.
                If IsGraphNeeded Then
                    Call GenerateXML(dSet)
                    web.Navigate(AppPath & "\Resources\Dashboard\Index.html")
                End If
            End If
        Catch myException As Exception
            MsgBox(myException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the chart data XML to a fixed file under the application path, overwriting it each
    ''' time, then has HeadPage write the page that loads it.
    ''' </summary>
    Private Sub GenerateXML(ByVal dsRep As DataSet)
        Dim fs As FileStream = Nothing
        Dim RandomColor As Long
        Try
            fs = New FileStream("" & AppPath & "\Resources\Dashboard\Data\myGraph.xml", FileMode.Create, FileAccess.Write)
            Dim sw As New StreamWriter(fs)
            ' The caption and axis titles pass through SecurityElement.Escape, because they are
            ' written inside single-quoted attributes.
            sw.WriteLine("<graph Caption = '" + System.Security.SecurityElement.Escape(GraphCaption) + "' PYAxisName='" + System.Security.SecurityElement.Escape(pyAxis) + "'")
            If ThirdPos <> 0 Then
                sw.Write(" SYAxisName='" + System.Security.SecurityElement.Escape(pZAxis) + "' ")
            End If
            ' Line charts show values with four decimals and ten division lines; the other types
            ' hide values and use two decimals.
            If ChartType = 3 Then
                sw.Write(" shownames='1' showvalues='1' showLegend='1' rotateNames='1' formatNumberScale='1' decimalPrecision='4' limitsDecimalPrecision='1' divLineDecimalPrecision='1' formatNumber='1' Numdivlines = '10' numVdivlines = '10' chartTopMargin='15'>")
            Else
                sw.Write(" shownames='1' showvalues='0' showLegend='1' rotateNames='1' formatNumberScale='1' decimalPrecision='2' limitsDecimalPrecision='0' divLineDecimalPrecision='1' formatNumber='1' chartTopMargin='15'>")
            End If
            Dim i As Integer = 0
            ' With an empty caption or no rows, only the root element is written, so the chart has
            ' no data.
            If GraphCaption <> "" Then
                If dsRep.Tables(0).Rows.Count > 0 Then
                    ' Converts the one-based x ordinal to a zero-based index; SecondPos is
                    ' converted later, in each branch.
                    FirstPos -= 1
                    ' Pie charts take one set per row, with its name from the x column, its value
                    ' from the y column and a random colour.
                    If ChartType = 2 Then
                        For i = 0 To (dsRep.Tables(0).Rows.Count - 1)
                            RandomColor = RandomQBColor()
                            sw.WriteLine("<set name = '" + System.Security.SecurityElement.Escape(dsRep.Tables(0).Rows(i).Item(FirstPos).ToString) + "' value='" & dsRep.Tables(0).Rows(i).Item(SecondPos - 1) & "' Color = '" & RandomColor.ToString & "'/>")
                        Next


                    Else
                        ' Bar and line charts list the x values as categories, then one dataset of
                        ' y values on the primary axis.
                        sw.WriteLine("   <categories>")
                        For i = 0 To (dsRep.Tables(0).Rows.Count - 1)
                            sw.WriteLine("      <category name='" + System.Security.SecurityElement.Escape(dsRep.Tables(0).Rows(i).Item(FirstPos).ToString) + "' HoverText = '" + System.Security.SecurityElement.Escape(dsRep.Tables(0).Rows(i).Item(FirstPos).ToString) + "' />")
                        Next
                        sw.WriteLine("   </categories>")

                        SecondPos -= 1

                        sw.WriteLine("    <dataset seriesname='" + System.Security.SecurityElement.Escape(pyAxis) + "' showValues='0' color='3AC677' parentYAxis='P' numberPrefix=''>")

                        For i = 0 To (dsRep.Tables(0).Rows.Count - 1)
                            sw.WriteLine("<set value='" + dsRep.Tables(0).Rows(i).Item(SecondPos).ToString + "' />")
                        Next
                        sw.WriteLine("   </dataset>")

                        ' The z column, when found, becomes a second dataset plotted against the
                        ' secondary axis.
                        If ThirdPos <> 0 Then
                            ThirdPos -= 1

                            sw.WriteLine("   <dataset seriesname='" + System.Security.SecurityElement.Escape(pZAxis) + "' showValues='0' color='CC6600' anchorBorderColor='024769' parentYAxis='S' lineThickness='4'>")

                            For i = 0 To (dsRep.Tables(0).Rows.Count - 1)
                                sw.WriteLine("<set value='" + dsRep.Tables(0).Rows(i).Item(ThirdPos).ToString + "' />")
                            Next
                            sw.WriteLine("   </dataset>")
                        End If
                    End If
                End If
            End If


            sw.WriteLine("</graph>")
            sw.Close()

            ' The page is written only after the data file is closed.
            Call HeadPage(ChartType)
        Catch myException As Exception
            ' The stream is closed, and the error shown, only when the file was opened before the
            ' failure.
            If Not fs Is Nothing Then
                fs.Close()
                fs.Dispose()

                MsgBox(myException.Message)

            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the HTML page that hosts the chart script, picks the chart movie from ChartType and
    ''' points it at Data/myGraph.xml; the parameter hides the form field of the same name.
    ''' </summary>
    Private Sub HeadPage(Optional ByVal ChartType As Integer = 1)
        Dim fs As FileStream = New FileStream("" & AppPath & "\Resources\Dashboard\Index.html", FileMode.Create, FileAccess.Write)
        Dim sw As New StreamWriter(fs)

        sw.WriteLine("<!DOCTYPE HTML PUBLIC " + Chr(34) + "-//W3C//DTD HTML 4.01 Transitional//EN" + Chr(34) + ">")
        sw.WriteLine("<html>")
        sw.WriteLine("<head>")
        sw.WriteLine("<title>Business Summary Dash Board</title>")
        sw.WriteLine("<link rel=" + Chr(34) + "stylesheet" + Chr(34) + " href=" + Chr(34) + "style.css" + Chr(34) + ">")
        sw.WriteLine("<script language=" + Chr(34) + "javascript" + Chr(34) + " src=" + Chr(34) + "Charts/FusionCharts.js" + Chr(34) + "></script>")
        sw.WriteLine("</head>")

        sw.WriteLine("<body topmargin=" + Chr(34) + "0" + Chr(34) + " leftmargin=" + Chr(34) + "0" + Chr(34) + ">")
        sw.WriteLine(vbCrLf & vbCrLf & vbCrLf)
        sw.WriteLine("                 <tr>")
        sw.WriteLine("                     <td align='center' class=" + Chr(34) + "topbar" + Chr(34) + "> <span class=" + Chr(34) + "headerwhite" + Chr(34) + ">" + GraphCaption + "</span></td>")
        sw.WriteLine("                 </tr>")
        sw.WriteLine("                 <tr>")
        sw.WriteLine("                     <td align='center' class=" + Chr(34) + "table" + Chr(34) + ">")
        sw.WriteLine("                         <div id=" + Chr(34) + "chart1Div" + Chr(34) + ">")
        sw.WriteLine("                         This text is replaced by chart.")
        sw.WriteLine("                         </div>")
        sw.WriteLine("                         <script type=" + Chr(34) + "text/javascript" + Chr(34) + ">")
        ' Type 1 uses the combined column and line dual-axis chart, 3 the multi-series line, and
        ' anything else the pie, each 750 by 540.
        If ChartType = 1 Then
            sw.WriteLine("                             var chart2 = new FusionCharts(" + Chr(34) + "Charts/FCF_MSColumn3DLineDY.swf" + Chr(34) + ", " + Chr(34) + "ChId1" + Chr(34) + ", " + Chr(34) + "750" + Chr(34) + ", " + Chr(34) + "540" + Chr(34) + ");")
        ElseIf ChartType = 3 Then
            sw.WriteLine("                             var chart2 = new FusionCharts(" + Chr(34) + "Charts/FCF_MSLine.swf" + Chr(34) + ", " + Chr(34) + "ChId1" + Chr(34) + ", " + Chr(34) + "750" + Chr(34) + ", " + Chr(34) + "540" + Chr(34) + ");")
        Else
            sw.WriteLine("                             var chart2 = new FusionCharts(" + Chr(34) + "Charts/FCF_Pie2D.swf" + Chr(34) + ", " + Chr(34) + "ChId1" + Chr(34) + ", " + Chr(34) + "750" + Chr(34) + ", " + Chr(34) + "540" + Chr(34) + ");")
        End If
        ' The relative path matches the file GenerateXML writes under the Data folder beside the
        ' page.
        sw.WriteLine("                             chart2.setDataURL(" + Chr(34) + "Data/myGraph.xml" + Chr(34) + ");")

        sw.WriteLine("                             chart2.render(" + Chr(34) + "chart1Div" + Chr(34) + ");")
        sw.WriteLine("                         </script>")
        sw.WriteLine("                     </td>")
        sw.WriteLine("                 </tr>")
        sw.WriteLine(vbCrLf & vbCrLf)
        sw.WriteLine("             </tr>")
        sw.WriteLine("         </table>")
        sw.WriteLine(" ")
        sw.WriteLine("         <Br>")
        sw.WriteLine("         <Br>")
        sw.WriteLine("         <Br>")
        sw.WriteLine("         <CENTER>")
        sw.WriteLine("         <font face='Verdana' size='1' color='#000000'>Sample Software Visit <A HREF='http://www.vendor.example/' target=_blank> http://www.vendor.example</A> Phone +00 0000 0000.</font>")
        sw.WriteLine("         </CENTER>")
        sw.WriteLine("     </body>")
        sw.WriteLine(" </html>")

        sw.Close()
    End Sub

    ''' <summary>
    ''' Rnd() * 16 truncated gives 0 to 15, which QBColor turns into one of its sixteen colour
    ''' values.
    ''' </summary>
    Public Function RandomQBColor() As Long
        RandomQBColor = QBColor(Int(Rnd() * 16))
    End Function

    ''' <summary>
    ''' Each channel is 0 to 255, from Rnd() * 256 truncated.
    ''' </summary>
    Public Function RandomRGBColor() As Long
        RandomRGBColor = RGB(Int(Rnd() * 256), Int(Rnd() * 256), Int(Rnd() * 256))
    End Function

    ''' <summary>
    ''' Builds the SQL for a dashboard from the report linked to it: a field list, the stored body,
    ''' then where, date range, group by, having and order by, returning everything after SELECT, or
    ''' an empty string on failure.
    ''' </summary>
    Private Function Get_Query(ByVal m_DashId As Long)
        Dim m_SelPart As String = ""
        Dim m_Groupby As String = ""
        Dim m_orderBy As String = ""
        Dim m_Having As String = ""

        Dim SelQuery As String = ""
        Dim m_Where As String = ""

        Dim m_AscDesc As String = ""
        Dim m_DateFilter As String = ""
        Dim m_Query As Object = ""
        Dim m_Qry As String = ""

        Dim rRow As DataRow

        'Get The Details Of Particular Report
        Try
            ' The first report whose mrb_show_dash matches is used; if none matches, m_RptId stays
            ' 0 and the later lookups find nothing.
            rDr = Con.GetDataTable("Select top 1 mrb_id from med_report_base where mrb_show_dash = " & m_DashId & "", Nothing)
            m_RptId = 0
            For Each rRow In rDr.Rows
                m_RptId = rRow(0)
            Next

            ' Axis titles are read only when a chart is wanted, so GenerateReport's axis lookups
            ' depend on IsGraphNeeded being set before this call.
            If IsGraphNeeded = True Then
                pXAxis = GetValueFromTbl("Select mrf_title from med_report_field where mrf_report_id = " & Val(m_RptId) & " and mrf_dash_axis = 'x'")
                pyAxis = GetValueFromTbl("Select mrf_title from med_report_field where mrf_report_id = " & Val(m_RptId) & " and mrf_dash_axis = 'y'")
                pZAxis = GetValueFromTbl("Select mrf_title from med_report_field where mrf_report_id = " & Val(m_RptId) & " and mrf_dash_axis = 'z'")
            End If

            rDr = Con.GetDataTable("Select mrb_Sql,isnull(mrb_where,'') mrb_where,isnull(mrb_date_filter,'') mrb_date_filter,isnull(mrb_having,'') mrb_having,isnull(mrb_asc_desc,'') mrb_asc_desc from med_report_base where mrb_id = " & m_RptId & "", Nothing)

            For Each rRow In rDr.Rows
                ' The whole stored text is upper-cased before the replacement, so GETDATE is
                ' matched in any case and every occurrence becomes the quoted From date.
                SelQuery = Replace(UCase(rRow("mrb_Sql")), "GETDATE", "'" & dtpFrom.Value & "'", 1, -1)
                m_Where = Replace(UCase(rRow("mrb_where")), "GETDATE", "'" & Format(dtpFrom.Value, "dd/MMM/yyyy") & "'", 1, -1)
                m_Having = rRow("mrb_having")
                m_DateFilter = rRow("mrb_date_filter")
                m_AscDesc = " Desc"
                ' A true flag gives ascending order; otherwise the sort is descending.
                If rRow("mrb_asc_desc") Then
                    m_AscDesc = " Asc"
                End If
            Next
            rDr = Nothing

            'Fields
            m_Qry = " Declare @Flds Varchar(4000)" & vbCrLf
            ' COALESCE joins the non-filter fields in position order, each aliased by its title;
            ' e.g. two fields give "branch [Branch] , amt [Sales] ".
            m_Qry = m_Qry & " SELECT @Flds = COALESCE(@Flds + ', ', '') + mrf_column + ' [' + mrf_title + '] ' FROM med_report_field WHERE mrf_report_id = " & Val(m_RptId) & " and mrf_filter = 0 Order by mrf_position" & vbCrLf
            m_Qry = m_Qry & " Select @Flds" & vbCrLf

            'Fields
            rDr = Con.GetDataTable(m_Qry, Nothing)
            For Each rRow In rDr.Rows
                m_SelPart = rRow(0).ToString
            Next
            rDr = Nothing

            'Groupby Part
            m_Qry = " Declare @Flds Varchar(4000)" & vbCrLf
            ' Group-by columns are joined with commas in the order the server returns them, with
            ' no sorting.
            m_Qry = m_Qry & " SELECT @Flds = COALESCE(@Flds + ', ', '') + mrf_column  FROM med_report_field WHERE mrf_report_id = " & Val(m_RptId) & " and isnull(mrf_groupby,0) <> 0 " & vbCrLf
            m_Qry = m_Qry & " Select @Flds" & vbCrLf

            'Fields
            rDr = Con.GetDataTable(m_Qry, Nothing)
            For Each rRow In rDr.Rows
                m_Groupby = rRow(0).ToString
            Next
            rDr = Nothing

            'OrderBy Part
            m_Qry = " Declare @Flds Varchar(max)" & vbCrLf
            m_Qry = m_Qry & " SELECT @Flds = COALESCE(@Flds + ' " & m_AscDesc & ", ', '') + mrf_column  FROM med_report_field WHERE mrf_report_id = " & Val(m_RptId) & " and isnull(mrf_orderby,0) <> 0 " & vbCrLf
            m_Qry = m_Qry & " Select @Flds" & vbCrLf

            'Fields
            rDr = Con.GetDataTable(m_Qry, Nothing)
            For Each rRow In rDr.Rows
                m_orderBy = rRow(0).ToString
            Next

            'Query 
            m_Query = ""
            m_Qry = ""
            ' The stored body follows the field list directly, so it supplies everything after the
            ' selected columns.
            m_Query = m_SelPart & "  " & SelQuery

            If m_Where <> "" Then
                m_Query = m_Query & " Where " & m_Where
            End If
            ' The date range is added only when a where clause exists, because it is joined with
            ' "and"; between includes both end dates.
            If m_DateFilter <> "" AndAlso m_Where <> "" Then
                m_Query = m_Query & " and " & m_DateFilter & " between '" & Format(dtpFrom.Value, "dd/MMM/yy") & "' and '" & Format(dtpTo.Value, "dd/MMM/yy") & "'"
            End If
            ' Clauses are appended in the order SQL requires: group by, then having, then order
            ' by.
            If m_Groupby <> "" Then
                m_Query = m_Query & " Group By " & m_Groupby
            End If
            If m_Having <> "" Then
                m_Query = m_Query & " Having " & m_Having
            End If
            If m_orderBy <> "" Then
                m_Query = m_Query & " Order By " & m_orderBy & " " & m_AscDesc
            End If

        Catch myException As Exception
            MsgBox(myException.Message)
        End Try
        ' This local m_Query hides the form field of the same name, so the field is set only by
        ' GenerateReport.
        Return m_Query
    End Function

    ''' <summary>
    ''' Returns the first column of the last row, "" when no row comes back, and "" on any error.
    ''' </summary>
    Private Function GetValueFromTbl(ByVal Qry As String) As String
        GetValueFromTbl = ""
        Try
            rDr = Con.GetDataTable(Qry, Nothing)
            For Each rRow As DataRow In rDr.Rows
                GetValueFromTbl = rRow(0)
            Next
            rDr = Nothing
        Catch ex As Exception
            rDr = Nothing
            GetValueFromTbl = ""
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetValueFromTbl, but returns 0 when there are no rows or on error, including
    ''' a value that cannot convert to Decimal.
    ''' </summary>
    Private Function GetValueFromTbl_Int(ByVal Qry As String) As Decimal
        GetValueFromTbl_Int = 0
        Try
            rDr = Con.GetDataTable(Qry, Nothing)
            For Each rRow As DataRow In rDr.Rows
                GetValueFromTbl_Int = rRow(0)
            Next
            rDr = Nothing
        Catch ex As Exception
            rDr = Nothing
            GetValueFromTbl_Int = 0
        End Try
    End Function

    ''' <summary>
    ''' Same lookup, but returns False when there are no rows or on error.
    ''' </summary>
    Private Function GetValueFromTbl_Bool(ByVal Qry As String) As Boolean
        GetValueFromTbl_Bool = False
        Try
            rDr = Con.GetDataTable(Qry, Nothing)
            For Each rRow As DataRow In rDr.Rows
                GetValueFromTbl_Bool = rRow(0)
            Next
            rDr = Nothing
        Catch ex As Exception
            rDr = Nothing
            GetValueFromTbl_Bool = False
        End Try
    End Function

    ''' <summary>
    ''' Enter in the From date moves focus to the To date.
    ''' </summary>
    Private Sub dtpFrom_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dtpFrom.KeyDown
        If e.KeyCode = Keys.Return Then
            dtpTo.Focus()
        End If
    End Sub

End Class
