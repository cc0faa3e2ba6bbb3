' Drives the order-type and search filters of the kitchen display form and the counts shown beside
' its grids. The shared state is lblOrderTypeCode.Text: 1 means dine-in, 0 means every other order
' type, and a value above 1 means one specific non-dine-in type. Choosing a main or sub order type
' writes that code into the label and into med_seq_mast. It then clears the search, recomputes
' item-wise mode and grid column widths, reloads the filter lists and refreshes. Lists joined with
' SeperatorColumn carry both the search field names and the column-width fractions.
Partial Public Class frmKDS
    Inherits System.Windows.Forms.Form

#Region "Variable Declaration Part"

    ''' <summary>
    ''' Both the search field lists passed to LoadSearchFilterField and the ColumnWidth fractions
    ''' are split on this marker, so it must not appear inside any item.
    ''' </summary>
    Private Const SeperatorColumn As String = "!#%&" 'Used to separate column data as return by calling function Except mot_kot_display_id

#End Region

    ''' <summary>
    ''' Gathers the reference numbers visible under the current order type for BusinessDate. These
    ''' are KOT numbers for dine-in and bill numbers otherwise. They are joined into a comma list,
    ''' and cboSearchData is filled with the distinct values of whichever field cboSearch names.
    ''' </summary>
    Private Sub LoadSearchData()
        Try
            Dim dtSearch As DataTable
            Dim SearchField As String = ""
            Dim RowGrid As DataRow
            ' The label text is compared with the number through implicit conversion. In item-wise
            ' mode, rows are filtered on item-level status and cancelled, zero-quantity and
            ' modifier lines are skipped; otherwise only header status below 4 is kept. Cancelled
            ' KOTs stay out unless KOTCancel is set, and CatFilter is appended as it stands.
            If lblOrderTypeCode.Text = 1 Then
                SQL = "select distinct mkh_kot_no Ref_No from med_kot_dtl  inner join med_kot_hdr on mkd_date=mkh_date and mkd_stew_id=mkh_stew_id and mkd_kot_no=mkh_kot_no inner join med_table_mast on Mtm_Table_id = mkh_table_no inner join med_item_hdr on mih_item_code = mkd_item_code where  mkh_date = '" & Format(BusinessDate, "yyyyMMdd") & "' and isnull(mtm_reserve,'') <> 'Y' and mkh_bill_no=0 	and " & CStr(IIf(ItemwiseKDS, "isnull(mkd_track_status, 1) <> 4 and isnull(mkh_Track_status, 0) <> 5 and mkd_status <> 'C' and mkd_qty <> 0  and mkd_modifier = 0 ", "isnull(mkh_Track_status, 0) < 4")) & CStr(IIf(Not KOTCancel, "and isnull(mkh_status,'') <> 'C'", "")) & CatFilter
            Else
                ' Code 0 takes every type except 1, and a code above 1 adds a filter for that
                ' single type. With ShowBillCancel, bills with mts_closed = 2 are listed too.
                SQL = "select mts_bill_no Ref_No from med_bill_hdr inner join med_track_status on mbh_bill_no = mts_bill_no inner join med_order_type on mbh_order_type = mot_order_id and mot_order_id <> 1 where mbh_bill_date = '" & Format(BusinessDate, "yyyyMMdd") & "'" & CStr(IIf(lblOrderTypeCode.Text > 1, "and mbh_order_type = " & lblOrderTypeCode.Text, "")) & CStr(IIf(ShowBillCancel, "and (mts_closed = 0 or mts_closed = 2) ", "and mts_closed = 0"))

            End If

            dtSearch = Con.GetDataTable(SQL, Nothing)

            ' Example: Ref_No rows 12 and 15 build "12,15,", and the trailing comma is cut at the
            ' next step to give "12,15" for the IN clauses.
            For Each RowGrid In dtSearch.Rows
                SearchField = SearchField & RowGrid.Field(Of Integer)("Ref_No") & ","
            Next

            ' The combo is cleared before the emptiness check, so with no matching references it
            ' stays empty.
            cboSearchData.Items.Clear()
            If SearchField <> "" Then
                SearchField = Strings.Left(SearchField, Len(SearchField) - 1)
                ' Table No and Steward read KOT headers and User Name and Bill No read bill
                ' headers. These match the field lists set in LoadSubOrderTypeFilterData. "Reset"
                ' or any other text adds nothing.
                If cboSearch.Text = "Table No" Then
                    Dim dt As DataTable = Con.GetDataTable("select distinct Mtm_Table_Name TableName from med_kot_hdr inner join med_table_mast on mtm_table_id = mkh_table_no where mkh_kot_no in(" & SearchField & ") and mkh_date = '" & Format(BusinessDate, "yyyyMMdd") & "'", Nothing)
                    Dim rw As DataRow
                    For Each rw In dt.Rows
                        cboSearchData.Items.Add(rw.Field(Of String)("TableName"))
                    Next
                ElseIf cboSearch.Text = "Steward" Then
                    Dim dt As DataTable = Con.GetDataTable("select distinct rem_emp_userid Steward from med_kot_hdr inner join rsm_employee_master on mkh_stew_id = rem_emp_id where mkh_kot_no in(" & SearchField & ") and mkh_date = '" & Format(BusinessDate, "yyyyMMdd") & "'", Nothing)
                    Dim rw As DataRow
                    For Each rw In dt.Rows
                        cboSearchData.Items.Add(rw.Field(Of String)("Steward"))
                    Next
                ElseIf cboSearch.Text = "User Name" Then
                    Dim dt As DataTable = Con.GetDataTable("select distinct mbh_log_id UserName from med_bill_hdr where mbh_bill_no in (" & SearchField & ")", Nothing)
                    Dim rw As DataRow
                    For Each rw In dt.Rows
                        cboSearchData.Items.Add(rw.Field(Of String)("UserName"))
                    Next
                ElseIf cboSearch.Text = "Bill No" Then
                    ' The values listed are mbh_pbill_no, not the mbh_bill_no values used as keys
                    ' in SearchField.
                    Dim dt As DataTable = Con.GetDataTable("select  mbh_pbill_no BillNo from med_bill_hdr where mbh_bill_no in (" & SearchField & ")", Nothing)
                    Dim rw As DataRow
                    For Each rw In dt.Rows
                        cboSearchData.Items.Add(rw.Field(Of Integer)("BillNo"))
                    Next
                End If
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "LoadSearchData")
        End Try
    End Sub

    ''' <summary>
    ''' Any casing of "DINE IN" maps to 1 and everything else maps to 0. The code is saved under
    ''' KDSORDTYPE through ConTemp on a client and through Con otherwise. DecideItemWiseKDS must run
    ''' before LoadStatusUPdateButtonINSummary because it sets the ColumnWidth used there.
    ''' </summary>
    Private Sub cboMainOrderType_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboMainOrderType.SelectionChangeCommitted
        Try
            lblOrderTypeCode.Text = IIf(UCase(cboMainOrderType.Text) = "DINE IN", 1, 0)
            If Isclient Then
                ConTemp.ExecuteQry("update med_seq_mast set msqm_tran_slno = " & lblOrderTypeCode.Text & " where msqm_tran_type = 'KDSORDTYPE'", True, Nothing, 30)
            Else
                Con.ExecuteQry("update med_seq_mast set msqm_tran_slno = " & lblOrderTypeCode.Text & " where msqm_tran_type = 'KDSORDTYPE'", True, Nothing, 30)
            End If
            ' Clearing SearchCondition stops a search made under the previous order type from
            ' limiting the refreshed grids.
            SearchCondition = ""
            cboSearchData.Text = ""
            DecideItemWiseKDS()
            LoadStatusUPdateButtonINSummary()
            LoadSubOrderTypeFilterData()
            cmdRefresh_Click(cmdRefresh, e)
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "cboMainOrderType_SelectionChangeCommitted")
        End Try

    End Sub

    ''' <summary>
    ''' Brings the combos and search fields in line with the current code. For dine-in, the sub type
    ''' combo is hidden and the colour hints are shown. Otherwise, active tracked non-dine-in types
    ''' are listed with "ALL" appended.
    ''' </summary>
    Private Sub LoadSubOrderTypeFilterData()
        Try
            Dim RowOrderType As DataRow
            Dim dtOrderType As DataTable

            If lblOrderTypeCode.Text = 1 Then
                ' Setting SelectedItem in code does not raise SelectionChangeCommitted, so this
                ' does not re-enter the handler above.
                cboMainOrderType.SelectedItem = "Dine In"
                cboSubOrderType.Visible = False
                LoadSearchFilterField("Steward!#%&Table No!#%&Reset")
                HintsControl(True)
            Else
                cboMainOrderType.SelectedItem = "Others"
                LoadSearchFilterField("User Name!#%&Bill No!#%&Reset")
                HintsControl(False)
                dtOrderType = Con.GetDataTable("select mot_order_name OrderName from med_order_type where mot_order_id <> 1 and mot_status = 'A' and mot_track_status = 1", Nothing)
                cboSubOrderType.Items.Clear()
                For Each RowOrderType In dtOrderType.Rows
                    cboSubOrderType.Items.Add(RowOrderType.Field(Of String)("OrderName"))
                Next
                cboSubOrderType.Items.Add("ALL")
                ' "ALL" was just added, so this count check always passes. Code 0 selects "ALL",
                ' and any other code selects the name stored for that id.
                If cboSubOrderType.Items.Count > 0 Then
                    If lblOrderTypeCode.Text = 0 Then
                        cboSubOrderType.SelectedItem = "ALL"
                    Else
                        cboSubOrderType.SelectedItem = Con.GetValueFromTbl("select mot_order_name from med_order_type where mot_order_id = " & lblOrderTypeCode.Text & "", True, Nothing, 30)
                    End If
                End If
                cboSubOrderType.Visible = True
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "LoadSubOrderTypeFilterData")
        End Try
    End Sub

    ''' <summary>
    ''' Finds the order id for the chosen name, doubling single quotes so the name fits in the SQL
    ''' literal. Val turns the result into a number before it is stored and saved.
    ''' </summary>
    Private Sub cboSubOrderType_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSubOrderType.SelectionChangeCommitted
        Try
            lblOrderTypeCode.Text = Val(Con.GetValueFromTbl("select mot_order_id from med_order_type where mot_order_name = '" & Replace(CStr(cboSubOrderType.SelectedItem), "'", "''") & "'", True, Nothing, 30))
            If Isclient Then
                ConTemp.ExecuteQry("update med_seq_mast set msqm_tran_slno = " & lblOrderTypeCode.Text & " where msqm_tran_type = 'KDSORDTYPE'", True, Nothing, 30)
            Else
                Con.ExecuteQry("update med_seq_mast set msqm_tran_slno = " & lblOrderTypeCode.Text & " where msqm_tran_type = 'KDSORDTYPE'", True, Nothing, 30)
            End If
            SearchCondition = ""
            cboSearchData.Text = ""
            cmdRefresh_Click(cmdRefresh, e)
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "cboSubOrderType_SelectionChangeCommitted")
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the colour legend and the pending-token label together. The caller passes True only
    ''' for dine-in.
    ''' </summary>
    Private Sub HintsControl(ByVal Ctl As Boolean)
        Try
            lblRed.Visible = Ctl
            lblRedCaption.Visible = Ctl
            lblBlue.Visible = Ctl
            lblBlueCaption.Visible = Ctl
            lblBrown.Visible = Ctl
            lblBrownCaption.Visible = Ctl
            lblPendingOrder.Visible = Ctl
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "HintsControl")
        End Try
    End Sub

    ''' <summary>
    ''' An empty input leaves no fields. Otherwise each separated item becomes an entry and the
    ''' first one, such as Steward or User Name, is selected.
    ''' </summary>
    Private Sub LoadSearchFilterField(ByVal FieldData As String)
        Try
            If FieldData = "" Then
                cboSearch.Items.Clear()
                Exit Sub
            End If
            Dim ColSearchField() As String = Split(FieldData, SeperatorColumn) ''Used to separate column data as return by calling function 
            Dim FieldIndex As Integer
            With cboSearch
                .Items.Clear()
                For FieldIndex = 0 To UBound(ColSearchField)
                    .Items.Add(ColSearchField(FieldIndex))
                Next
                .SelectedIndex = 0
            End With
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "LoadSearchFilterField")
        End Try
    End Sub

    ''' <summary>
    ''' Applies the current ColumnWidth fractions to the three status grids, so it must follow any
    ''' change to ColumnWidth.
    ''' </summary>
    Private Sub LoadStatusUPdateButtonINSummary()
        Try
            StatusButtonAlignment(DataGridNew, ColumnWidth)
            StatusButtonAlignment(DataGridProcess, ColumnWidth)
            StatusButtonAlignment(DataGridReady, ColumnWidth)
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "LoadStatusUPdateButtonINSummary")
        End Try
    End Sub

    ''' <summary>
    ''' Item-wise mode is on only when ItemWiseKDSDineIn is set and the code is 1. Outside it, the
    ''' category filter is forced to "ALL" with code 0 and locked, and the third column's fraction
    ''' is 0.
    ''' </summary>
    Private Sub DecideItemWiseKDS()
        Try
            If ItemWiseKDSDineIn And lblOrderTypeCode.Text = 1 Then
                ItemwiseKDS = True
            Else
                ItemwiseKDS = False
            End If
            If Not ItemwiseKDS Then
                cboCategory.SelectedItem = "ALL"
                lblCategoryCode.Text = 0
                cboCategory.Enabled = False
                ColumnWidth = "0.7!#%&0.3!#%&0"
            Else
                cboCategory.Enabled = True
                ColumnWidth = "0.6!#%&0.15!#%&0.25"
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", " DecideItemWiseKDS")
        End Try
    End Sub

    ''' <summary>
    ''' Each column width is the grid width times its fraction, with a minimum of 5. Example: an
    ''' 800-wide grid with "0.7!#%&amp;0.3!#%&amp;0" gets 560, 240 and 5. Val parses with a dot
    ''' decimal. If there are more fractions than columns, an exception is logged after the earlier
    ''' columns have already been resized.
    ''' </summary>
    Private Sub StatusButtonAlignment(ByRef grid As DataGridView, ByVal data As String)
        Try
            Dim Columndata() As String
            Columndata = Split(data, SeperatorColumn)
            For ColIndex As Integer = 0 To UBound(Columndata)
                With grid
                    .Columns(ColIndex).Width = Math.Max(.Width * Val(Columndata(ColIndex)), 5)
                End With
            Next
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "StatusButtonAlignment")
        End Try
    End Sub

    ''' <summary>
    ''' Only for dine-in: counts open bills (mts_closed = 0) of other order types on BusinessDate,
    ''' ignoring SearchCondition. For other codes the label keeps its previous text.
    ''' </summary>
    Private Sub ShowPendingOrders()
        Try
            If lblOrderTypeCode.Text = 1 Then
                SQL = "select count(mts_bill_no) RefNo from med_bill_hdr inner join med_track_status on mbh_bill_no = mts_bill_no inner join med_order_type on mbh_order_type = mot_order_id and mot_order_id <> 1 where mts_closed = 0  and mbh_bill_date = '" & Format(BusinessDate, "yyyyMMdd") & "'"
                lblPendingOrder.Text = ("Pending Token in other order types :  ") & Con.GetValueFromTbl(SQL, True, Nothing, 30)
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "ShowPendingOrders")
        End Try
    End Sub

    ''' <summary>
    ''' Dine-in counts KOTs whose track statuses sum to zero. It uses item status in item-wise mode
    ''' and header status per detail row otherwise. Example: lines with statuses 0,0,0 count, while
    ''' 0,1,0 sum to 1 and do not.
    ''' </summary>
    Private Sub ShowNewOrders()
        Try
            If lblOrderTypeCode.Text = 1 Then
                'Shows Unchanged KOT
                SQL = "select count(*) from( select sum(isnull(" & CStr(IIf(ItemwiseKDS, "mkd_track_status", "mkh_track_status")) & ",0)) TrackStatus ,mkd_kot_no from med_kot_dtl  inner join med_kot_hdr on mkd_date=mkh_date and mkd_stew_id=mkh_stew_id and mkd_kot_no=mkh_kot_no inner join med_table_mast on Mtm_Table_id = mkh_table_no inner join med_item_hdr on mih_item_code = mkd_item_code where  mkh_date = '" & Format(BusinessDate, "yyyyMMdd") & "' and isnull(mtm_reserve,'') <> 'Y' and mkh_bill_no=0 	and " & CStr(IIf(ItemwiseKDS, "isnull(mkh_Track_status, 0) <> 5 and mkd_status <> 'C' and mkd_qty <> 0 and mkd_modifier = 0  ", "isnull(mkh_Track_status, 0) < 4")) & CStr(IIf(Not KOTCancel, "and isnull(mkh_status,'') <> 'C'", "")) & CatFilter & "group by mkd_kot_no having sum(isnull(" & CStr(IIf(ItemwiseKDS, "mkd_track_status", "mkh_track_status")) & ",0)) = 0) UnchangedKOT"
                ' The label goes to the right of btnSearch for dine-in. For other types it takes
                ' lblBlue's left edge, because the legend is hidden there.
                lblUnchangedKOT.Location = New Point(btnSearch.Left + btnSearch.Width, Panel1.Top + Panel1.Height + 10)
                lblUnchangedKOT.Text = ("Unchanged KOT :  ") & Con.GetValueFromTbl(SQL, True, Nothing, 30)
            Else
                'Shows Unchanged Bill 
                SQL = "select count(*) from (select sum(case when mts_status = 1 then 0 else 1 end) UnchangedOrder from med_bill_hdr inner join med_track_status on mbh_bill_no = mts_bill_no inner join med_order_type on mbh_order_type = mot_order_id and mot_order_id <> 1 where mbh_bill_date = '" & Format(BusinessDate, "yyyyMMdd") & "'" & SearchCondition & CStr(IIf(lblOrderTypeCode.Text > 1, "and mbh_order_type = " & lblOrderTypeCode.Text, "")) & CStr(IIf(ShowBillCancel, "and (mts_closed = 0 or mts_closed = 2)", "and mts_closed = 0")) & "group by mbh_bill_no having sum(case when mts_status = 1 then 0 else 1 end)= 0) UnchangedOrder"
                lblUnchangedKOT.Location = New Point(lblBlue.Left, Panel1.Top + Panel1.Height + 10)
                lblUnchangedKOT.Text = ("Unchanged Order :  ") & Con.GetValueFromTbl(SQL, True, Nothing, 30)
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "ShowNewOrders")
        End Try
    End Sub

End Class
