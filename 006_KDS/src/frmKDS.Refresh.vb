' Backs a kitchen display form: it loads the display settings, rebuilds the day's list of open
' orders from the database, and counts down to the next automatic refresh. InitConfig must run
' before RefreshData, which builds its queries from the category column, order type and settlement
' flag that InitConfig loads. RefreshData also joins the matching KOT or bill numbers into
' Total_KOTNUM. DataGridReady_CellClick then limits its status updates to those numbers. The
' category and search handlers change lblCategoryCode or SearchCondition and call
' cmdRefresh_Click, and every handler reports failures through WriteErrorLogKDS.
Imports System.Text
Imports System.IO
Imports System.Reflection

Partial Public Class frmKDS
    Inherits System.Windows.Forms.Form

#Region " Variable Declarations "

    ''' <summary>
    ''' SQL fragment, starting with "and", that btnSearch_Click builds and RefreshData appends
    ''' unchanged to its order query; empty means no search filter.
    ''' </summary>
    Private SearchCondition As String
    ''' <summary>
    ''' Holds the item-header column name of the form MIH_CATEGORY_n once InitConfig runs, so it is
    ''' pasted into SQL as a column, not as a value.
    ''' </summary>
    Private KDSCategory As String
    ''' <summary>
    ''' Name of the chosen category; LoadCategoryFilterData reselects it in cboCategory after
    ''' refilling the list.
    ''' </summary>
    Private SubCategory As String
    ''' <summary>
    ''' When set, RefreshData takes the business date from GetSqlDate instead of the server's
    ''' calendar date.
    ''' </summary>
    Private SettlementMust As Boolean
    Private ItemWiseKDSDineIn As Boolean
    Private ShowBillCancel As Boolean

#End Region

#Region " Custom Methods "

#Region " GridClick Events "

    ''' <summary>
    ''' Clicking column 2 of a row whose item code in cell 3 is nonzero moves every line of that
    ''' item from track status 3 to 4. This covers all KOTs in Total_KOTNUM for the business date.
    ''' The KOT numbers are read before the update, because afterwards the status-3 filter would
    ''' match nothing.
    ''' </summary>
    Private Sub DataGridReady_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridReady.CellClick
        Dim dtStatus As DataTable
        Dim drStatus As DataRow
        Try
            If e.ColumnIndex = 2 And e.RowIndex >= 0 Then
                If DataGridReady.Rows(e.RowIndex).Cells(3).Value <> 0 Then
                    dtStatus = Con.GetDataTable("select mkh_kot_no KOTNO from med_kot_dtl inner join med_kot_hdr on mkd_date=mkh_date and mkd_stew_id=mkh_stew_id and mkd_kot_no=mkh_kot_no where mkd_date = '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_item_code = " & DataGridReady.Rows(e.RowIndex).Cells(3).Value & " and isnull(mkd_track_status,1) = 3 and mkh_bill_no = 0 and mkh_kot_no in (" & Total_KOTNUM & ")", Nothing)
                    Con.ExecuteQry("update med_kot_dtl set mkd_track_status = 4 from med_kot_dtl where mkd_date = '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_item_code = " & DataGridReady.Rows(e.RowIndex).Cells(3).Value & " and isnull(mkd_track_status,1) = 3 and mkd_kot_no in (" & Total_KOTNUM & ") ", True, Nothing, 30)
                    For Each drStatus In dtStatus.Rows()
                        ' A KOT header is set to status 4 only when none of its counted lines
                        ' remain below 4; cancelled, zero-quantity and modifier lines are left out
                        ' of the count.
                        If Val(Con.GetValueFromTbl("select count(*) from med_kot_dtl where mkd_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_kot_no = " & drStatus.Field(Of Integer)("KOTNO") & " and isnull(mkd_track_status,1) <> 4 and mkd_status <> 'C' and mkd_qty <> 0 and mkd_modifier = 0", True, Nothing, 30)) = 0 Then
                            Con.ExecuteQry("update med_kot_hdr set mkh_track_status = 4 where mkh_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkh_kot_no = " & drStatus.Field(Of Integer)("KOTNO") & " ", True, Nothing, 30)
                        End If
                    Next
                    LoadData()
                    RefreshAllWindows()
                End If
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "DataGridReady_CellClick")
        End Try
    End Sub

    ''' <summary>
    ''' Scans grid(1) up to the last index; index 0 is never checked. If any one grid has all its
    ''' rows marked DELIVERED in cell 2, a full refresh runs and the scan stops.
    ''' </summary>
    Private Sub RefreshAllWindows()
        Dim IsDelivered As Boolean
        Try
            ' IsDelivered is reset only inside the row loop. An empty grid therefore keeps the
            ' False from the start or from the previous grid, and never triggers a refresh.
            For i As Integer = 1 To UBound(grid)
                For icnt As Integer = 0 To grid(i).Rows.Count - 1
                    If grid(i).Rows(icnt).Cells(2).Value <> "DELIVERED" Then
                        IsDelivered = False
                        Exit For
                    End If
                    IsDelivered = True
                Next
                If IsDelivered = True Then cmdRefresh_Click(grid, Nothing) : Exit Sub
            Next
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "RefreshAllWindows")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' lblSecondsValue.Text holds the seconds left before the next refresh, and each tick subtracts
    ''' the wall-clock seconds that have passed since the last tick.
    ''' </summary>
    Private Sub TimerRefresh_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerRefresh.Tick
        Try
            Dim CurSecond As Integer
            ' This is the clock's second (0-59). The label's Tag holds the second
            ' seen on the last tick.
            CurSecond = Second(Now)

            Dim PrevSecond As Integer = CInt(lblSecondsValue.Tag)
            If PrevSecond = CurSecond Then Exit Sub

            If PrevSecond < CurSecond Then
                lblSecondsValue.Text = CStr(Val(lblSecondsValue.Text) - (CurSecond - PrevSecond))
                lblSecondsValue.Tag = CurSecond
            ElseIf PrevSecond > CurSecond Then
                ' The minute wrapped around: going from 58 to 2 counts as 2 + 60 - 58 = 4 elapsed
                ' seconds.
                lblSecondsValue.Text = CStr(Val(lblSecondsValue.Text) - (CurSecond + 60 - PrevSecond))
                lblSecondsValue.Tag = CurSecond
            End If

            ' A tick can subtract several seconds at once, so the countdown may skip past zero;
            ' the test is <= 0 for that reason.
            If Val(lblSecondsValue.Text) <= 0 Then cmdRefresh_Click(grid, e)
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "TimerRefresh")
        End Try
    End Sub

    ''' <summary>
    ''' Appends a stamped entry to logs\&lt;assembly name&gt;_log.txt under the startup folder and
    ''' then shows the message to the user. If writing the log fails, the user sees the logging
    ''' error followed by the original message.
    ''' </summary>
    Public Sub WriteErrorLogKDS(ByVal Msg As String, Optional ByVal Formname As String = "", Optional ByVal methodname As String = "")
        Try
            Dim ApplicationName As String = Assembly.GetExecutingAssembly().GetName().Name
            Dim strFullPath = Application.StartupPath & "\logs\" & ApplicationName & "_log.txt"
            Dim fInfo = New FileInfo(strFullPath)
            ' DirectoryInfo.Create makes the logs folder when it is missing and does nothing when
            ' it already exists.
            fInfo.Directory.Create()
            fInfo = Nothing

            Using swLog = New StreamWriter(File.Open(strFullPath, FileMode.Append, FileAccess.Write))
                Dim sbError = New StringBuilder()
                sbError.AppendLine("Date : " & My.Computer.Clock.LocalTime.ToString())
                sbError.AppendLine("Form/Module :" & Formname & vbCrLf & "Procedure/Function : " + methodname)
                sbError.AppendLine(Msg)
                sbError.AppendLine("*********************************************************")
                sbError.AppendLine()

                swLog.WriteLine(sbError.ToString())
                MsgBox(Msg)
                ' Leaving from inside the Using block still disposes the writer, so the entry is
                ' flushed and the file closed.
                Exit Sub
            End Using
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + Msg)
        Finally
        End Try
    End Sub

#End Region

#Region " Private Methods "

#Region " Init/Prepare Functions/Procedures "

    ''' <summary>
    ''' Each setting is read from med_seq_mast by its msqm_tran_type key, and any nonzero value
    ''' turns a flag on. A single failed read skips every setting after it.
    ''' </summary>
    Private Sub InitConfig()
        Try
            ItemWiseKDSDineIn = IIf(Val(Con.GetValueFromTbl("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'ITEWISEKDS'", True, Nothing, 30)) = 0, False, True)
            MobileUser = IIf(Val(Con.GetValueFromTbl("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'MOBILEUSER'", True, Nothing, 30)) = 0, False, True)
            KOTCancel = IIf(Val(Con.GetValueFromTbl("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSCAN'", True, Nothing, 30)) = 0, False, True)
            AutoRefreshTime = CInt(Val(Con.GetValueFromTbl("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSTIMER'", True, Nothing, 30)))
            KDSCategory = CStr(Val(Con.GetValueFromTbl("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSMAICAT'", True, Nothing, 30)))
            ' A stored value of 3 gives MIH_CATEGORY_3. A value of 0, or one that Val cannot read,
            ' gives MIH_CATEGORY_1.
            KDSCategory = "MIH_CATEGORY_" & IIf(KDSCategory = 0, 1, KDSCategory)
            SettlementMust = IIf(Val(Con.GetValueFromTbl("select isnull(mc_value,0) from med_config where mc_screencode = 303 and mc_keyvalue = 5", True, Nothing, 30)) = 0, False, True)
            ' On a client, the category and order type are kept through ConTemp instead of Con.
            ' This is the same connection cboCategory_SelectionChangeCommitted writes KDSCAT to,
            ' so a chosen category is read back from there.
            If isClient Then
                SubCategory = ConTemp.GetValueFromTbl("select mcd_cat_name FROM med_category_dtl where mcd_cat_code = (select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSCAT') ", True, Nothing, 30)
                lblOrderTypeCode.Text = CStr(Val(ConTemp.GetValueFromTbl("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSORDTYPE'", True, Nothing, 30)))
            Else
                SubCategory = Con.GetValueFromTbl("select mcd_cat_name FROM med_category_dtl where mcd_cat_code = (select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSCAT') ", True, Nothing, 30)
                lblOrderTypeCode.Text = CStr(Val(Con.GetValueFromTbl("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'KDSORDTYPE'", True, Nothing, 30)))
            End If
            ShowBillCancel = IIf(Val(Con.GetValueFromTbl("select msqm_tran_slno from med_seq_mast where msqm_tran_type = 'LODCANBIL'", True, Nothing, 30)) = 0, False, True)
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "InitConfig")
        End Try


    End Sub

    ''' <summary>
    ''' Shows or hides the header, grid and footer for indexes 1 to the last one, and also Panel1.
    ''' </summary>
    Private Sub ShowControl(ByVal VisibleControl As Boolean)
        Try
            For i As Integer = 1 To UBound(grid)
                gridHeader(i).Visible = VisibleControl
                grid(i).Visible = VisibleControl
                gridFooter(i).Visible = VisibleControl
            Next
            Panel1.Visible = VisibleControl
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "ShowControl")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds the display in order: business date, pending orders, category filter, new orders,
    ''' and then the list of open reference numbers that LoadData and the Ready grid's click handler
    ''' rely on.
    ''' </summary>
    Private Sub RefreshData()
        Dim dtOrderStatus As DataTable
        Dim drOrderStatus As DataRow
        Dim iCount As Int32
        Try
            Panel1.Visible = False
            Total_KOTNUM = ""
            cboSearch.Text = ""
            If SettlementMust Then
                BusinessDate = GetSqlDate()
            Else
                ' Style 101 returns the server date as mm/dd/yyyy, with no time part; it is read in that order
                ' whatever the workstation's date locale.
                BusinessDate = Date.ParseExact(Con.GetValueFromTbl("Select convert(varchar(10),getdate(),101)", True, Nothing, 30), "MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
            End If
            ShowPendingOrders()
            If ItemwiseKDS Then LoadCategoryFilterData()
            ' Code 0 (ALL, or a name with no code) allows any category under the KDSCategory
            ' group. Otherwise the query matches one code; for example, MIH_CATEGORY_2 and code 7
            ' give "and MIH_CATEGORY_2 = 7".
            If lblCategoryCode.Text = 0 Then
                CatFilter = "and " & KDSCategory & " in (select mcd_cat_code from med_category_Dtl where mcd_cat_aname = '" & KDSCategory & "')"
            Else
                CatFilter = "and " & KDSCategory & " = " & Val(lblCategoryCode.Text) & ""
            End If
            ShowNewOrders()

            'Get new orders
            If lblOrderTypeCode.Text = 1 Then
                ' With order type 1, the query returns distinct unbilled KOT numbers on unreserved
                ' tables. In item-wise mode a KOT stays listed while any counted line is below
                ' status 4. Otherwise the header status must be below 4.
                SQL = "select distinct mkh_kot_no Ref_No " &
                      "from med_kot_dtl  inner join med_kot_hdr on mkd_date=mkh_date and mkd_stew_id=mkh_stew_id and mkd_kot_no=mkh_kot_no " &
                      "inner join med_table_mast on Mtm_Table_id = mkh_table_no " &
                      "inner join med_item_hdr on mih_item_code = mkd_item_code " &
                      "where  mkh_date = '" & Format(BusinessDate, "yyyyMMdd") & "' and isnull(mtm_reserve,'') <> 'Y' and mkh_bill_no=0 " & vbTab &
                      "and " & IIf(ItemwiseKDS, "isnull(mkd_track_status, 1) <> 4 and isnull(mkh_Track_status, 0) <> 5 and mkd_status <> 'C' and mkd_qty <> 0 and mkd_modifier = 0 ", "isnull(mkh_Track_status, 0) < 4") & IIf(KOTCancel = False, "and isnull(mkh_status,'') <> 'C'", "") & CatFilter & SearchCondition
            Else
                ' Other order types list bill numbers from med_track_status instead. A code above
                ' 1 narrows the list to that type, and 0 keeps every type except 1. The category
                ' filter is not applied here.
                SQL = "select mts_bill_no Ref_No from med_bill_hdr inner join med_track_status on mbh_bill_no = mts_bill_no inner join med_order_type on mbh_order_type = mot_order_id and mot_order_id <> 1 where mbh_bill_date = '" & Format(BusinessDate, "yyyyMMdd") & "'" & SearchCondition & IIf(lblOrderTypeCode.Text > 1, "and mbh_order_type = " & lblOrderTypeCode.Text, "") & IIf(ShowBillCancel, "and (mts_closed = 0 or mts_closed = 2)", "and mts_closed = 0")
            End If
            dtOrderStatus = Con.GetDataTable(SQL, Nothing)
            iCount = dtOrderStatus.Rows.Count
            For Each drOrderStatus In dtOrderStatus.Rows()
                'Prepare KOT and Bill numbers
                Total_KOTNUM &= drOrderStatus.Field(Of Integer)("Ref_No") & ","
            Next

            If Total_KOTNUM <> "" Then
                ' Drops the trailing comma: rows 101 and 105 give "101,105", ready for the SQL "in
                ' (...)" lists.
                Total_KOTNUM = Strings.Left(Total_KOTNUM, Len(Total_KOTNUM) - 1)
                LoadSearchData()
                DesignGrid(iCount)
                LoadData()
            Else
                ' With no open orders, the three grids are emptied rather than redesigned.
                cmdRefresh.Enabled = True
                DataGridNew.Rows.Clear()
                DataGridProcess.Rows.Clear()
                DataGridReady.Rows.Clear()
            End If

        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "RefreshData")

        End Try
    End Sub

    ''' <summary>
    ''' Resolves the chosen name to its code, escaping quotes, and stores it under KDSCAT. A result
    ''' of 0 makes RefreshData show all categories. Any active search is cleared before the refresh.
    ''' </summary>
    Private Sub cboCategory_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboCategory.SelectionChangeCommitted

        Try
            lblCategoryCode.Text = CStr(Val(Con.GetValueFromTbl("select mcd_cat_code from MED_CATEGORY_DTL where mcd_cat_name = '" & Replace(CStr(cboCategory.SelectedItem), "'", "''") & "'", True, Nothing, 30)))
            If isClient Then
                ConTemp.ExecuteQry("update med_seq_mast set msqm_tran_slno = " & lblCategoryCode.Text & " where msqm_tran_type = 'KDSCAT'", True, Nothing, 30)
            Else
                Con.ExecuteQry("update med_seq_mast set msqm_tran_slno = " & lblCategoryCode.Text & " where msqm_tran_type = 'KDSCAT'", True, Nothing, 30)
            End If
            SubCategory = cboCategory.Text
            cboSearchData.Text = "Search"
            SearchCondition = ""
            cmdRefresh_Click(cmdRefresh, e)
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "cboCategory_SelectionChangeCommitted")
        End Try

    End Sub

    ''' <summary>
    ''' A new search field only reloads the suggestion list; the current SearchCondition stays in
    ''' force until Search is pressed.
    ''' </summary>
    Private Sub cboSearch_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSearch.SelectionChangeCommitted
        Try
            LoadSearchData()
            cboSearchData.Text = "Search"
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "cboSearch_SelectionChangeCommitted")
        End Try
    End Sub

    ''' <summary>
    ''' An empty box or the Reset choice clears the filter. Text fields are matched anywhere with
    ''' LIKE '%...%' and quotes doubled, while Bill No goes through Val, so non-numeric input
    ''' searches for bill 0. An unlisted choice keeps the previous condition.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Try
            If cboSearchData.Text = "" Or cboSearch.SelectedItem = "Reset" Then
                SearchCondition = ""
                cmdRefresh_Click(cmdRefresh, e)
                Exit Sub
            End If

            If cboSearch.SelectedItem = "Steward" Then
                SearchCondition = "and mkh_stew_id in (select rem_emp_id from rsm_employee_master where rem_emp_userid like '%" & Replace(cboSearchData.Text, "'", "''") & "%') "
            ElseIf cboSearch.SelectedItem = "Table No" Then
                SearchCondition = " and mtm_table_name like '%" & Replace(cboSearchData.Text, "'", "''") & "%'"
            ElseIf cboSearch.SelectedItem = "User Name" Then
                SearchCondition = " and mbh_log_id like '%" & Replace(cboSearchData.Text, "'", "''") & "%'"
            ElseIf cboSearch.SelectedItem = "Bill No" Then
                SearchCondition = " and mbh_pbill_no = " & Val(cboSearchData.Text) & ""
            End If
            cmdRefresh_Click(cmdRefresh, e)
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "btnSearch_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Lists the categories whose mcd_cat_aname equals the KDSCategory column name, and always ends
    ''' the list with ALL.
    ''' </summary>
    Private Sub LoadCategoryFilterData()
        Dim dtCategory As DataTable
        Dim drCategory As DataRow
        Try
            dtCategory = Con.GetDataTable("select mcd_cat_name Subcategory from med_category_Dtl where mcd_cat_aname = '" & KDSCategory & "'", Nothing)
            cboCategory.Items.Clear()
            For Each drCategory In dtCategory.Rows()
                With cboCategory
                    .Items.Add(drCategory.Field(Of String)("Subcategory"))
                End With
            Next
            cboCategory.Items.Add("ALL")
            ' The count is at least 1 here because ALL was just added.
            If cboCategory.Items.Count > 0 Then
                cboCategory.SelectedItem = SubCategory
                ' Selecting a name that is not in the list leaves SelectedItem as Nothing, which
                ' VB treats as equal to "", so the choice falls back to ALL.
                If cboCategory.SelectedItem = "" Then cboCategory.SelectedItem = "ALL"
                lblCategoryCode.Text = CStr(Val(Con.GetValueFromTbl("select mcd_cat_code from MED_CATEGORY_DTL where mcd_cat_name = '" & Replace(CStr(cboCategory.SelectedItem), "'", "''") & "'", True, Nothing, 30)))
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "LoadCategoryFilterData")
        End Try
    End Sub

#End Region

End Class
