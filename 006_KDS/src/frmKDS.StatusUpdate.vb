' Handles status changes on the kitchen display: it wires up the status dropdowns in the order
' grids and footer grids, maps status names to ids 1 to 5 and back, writes chosen statuses to the
' database and refills the New, Process and Ready summary grids. The EditingControlShowing
' handlers attach the combo events and copy the grid's Tag onto the combo, so later handlers can
' find the source grid. StatusColorChange shows a chosen status on screen and UpdateData stores
' it. The two CellClick handlers move every matching order line of one item code forward one step,
' then call LoadData to redraw. Order type code 1 uses the KOT header and detail tables; other
' order types use the bill and track-status tables.
Imports System.IO.Ports
Imports System.Math
Imports System.Text.RegularExpressions
Imports System.ComponentModel

Partial Public Class frmKDS
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the query text built by LoadItemDescription just before it runs; it is shared across
    ''' the partial class.
    ''' </summary>
    Dim SQL As String
    ''' <summary>
    ''' Passed unchanged to StatusButtonAlignment whenever a summary grid's rows fit without
    ''' overflowing.
    ''' </summary>
    Dim ColumnWidth As String

    'Dropdown visibility logic
    Private Sub grid_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        Try
            ' A DataGridView reuses one editing control across edits. Each handler is removed
            ' before it is added again, so it stays attached once and does not fire several times
            ' for one selection.
            Dim Selectedgrid As DataGridView, ColumnIndex As Integer
            Selectedgrid = CType(sender, DataGridView)

            ColumnIndex = Selectedgrid.CurrentCell.ColumnIndex
            ' Only column 2 of an order grid holds the status dropdown. Other columns are ignored,
            ' so their editing controls are never treated as combos.
            If ColumnIndex = 2 Then 'Checking for current column index 2, This condition will suppress the i index error

                Dim combo As ComboBox = CType(e.Control, ComboBox)
                If combo IsNot Nothing Then
                    'Remove an existing event-handler. Good Coding!
                    RemoveHandler combo.SelectionChangeCommitted, AddressOf ComboBox_SelectionChangeCommitted
                    AddHandler combo.SelectionChangeCommitted, AddressOf ComboBox_SelectionChangeCommitted
                    RemoveHandler combo.Enter, AddressOf ComboBox_OnEnter
                    AddHandler combo.Enter, AddressOf ComboBox_OnEnter 'Adding Enter event handler, when ever dropdown gets get into focus
                    ' Copies the owning grid's Tag onto the combo, so the combo's handlers can
                    ' tell which grid they belong to.
                    combo.Tag = Selectedgrid.Tag
                End If
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "grid_EditingControlShowing")
        End Try
    End Sub
    ''' <summary>
    ''' Same wiring as grid_EditingControlShowing, but for the footer grids. There, columns 1 and 3
    ''' both carry dropdowns, and they get the footer-specific handlers.
    ''' </summary>
    Private Sub gridfooter_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        Try
            Dim Selectedgrid As DataGridView, ColumnIndex As Integer
            Selectedgrid = CType(sender, DataGridView)

            ColumnIndex = Selectedgrid.CurrentCell.ColumnIndex
            ' Column 1 takes ordinary statuses and column 3 takes the Close status, matching where
            ' StatusColorChange writes them back.
            If ColumnIndex = 1 Or ColumnIndex = 3 Then 'Checking for current column index 1 or 3, This condition will suppress the i index error

                Dim combo As ComboBox = CType(e.Control, ComboBox)
                If combo IsNot Nothing Then
                    'Remove an existing event-handler. Good Coding!
                    RemoveHandler combo.SelectionChangeCommitted, AddressOf ComboBoxFooter_SelectionChangeCommitted
                    AddHandler combo.SelectionChangeCommitted, AddressOf ComboBoxFooter_SelectionChangeCommitted
                    RemoveHandler combo.Enter, AddressOf ComboBoxFooter_OnEnter
                    AddHandler combo.Enter, AddressOf ComboBoxFooter_OnEnter 'Adding Enter event handler, when ever dropdown gets get into focus
                    ' The footer grid's Tag goes onto the combo in the same way, so the footer
                    ' handlers can find their grid.
                    combo.Tag = Selectedgrid.Tag
                End If
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "gridfooter_EditingControlShowing")
        End Try
    End Sub

    'Logic to change the Detail grid status & color change based on the selection in Dropdown
    Private Sub StatusColorChange(ByVal SelectedItem As Integer, ByVal Currentgrid As Integer, ByVal CurrentRow As Integer, Optional ByVal FromFooterGrid As Boolean = False)
        ' In an order grid, the status cell's colour and text follow the selection. In a footer
        ' grid, only the text changes, and it goes to column 3 for Close (5) or column 1 for any
        ' other status.
        Try
            'Identifing from which grid
            If Not FromFooterGrid Then
                Dim Gridview As DataGridView = grid(Currentgrid)
                'Changing the TrackStatus color based on the selected NewStatus
                If SelectedItem = 3 Then
                    Gridview.Rows(CurrentRow).Cells(2).Style.ForeColor = Color.FromArgb(0, 175, 0) 'Dark Green
                ElseIf SelectedItem = 2 Then
                    Gridview.Rows(CurrentRow).Cells(2).Style.ForeColor = Color.DarkOrange
                ElseIf SelectedItem = 4 Then
                    Gridview.Rows(CurrentRow).Cells(2).Style.ForeColor = Color.DarkViolet
                ElseIf SelectedItem = 1 Then
                    Gridview.Rows(CurrentRow).Cells(2).Style.ForeColor = Color.Black
                End If

                ' Moving the current cell to the top-left cell and deselecting it takes focus off
                ' the status cell being edited, so the new value can be written into it.
                Gridview.CurrentCell = grid(Currentgrid)(0, 0)
                Gridview.CurrentCell.Selected = False 'Unselect the Cell

                'Updating the Dropdown Text
                DirectCast(grid(Currentgrid).Item("Status", CurrentRow), DataGridViewComboBoxCell).Value = GetStatusId(SelectedItem, True) '1/2/3/4
                Gridview = Nothing 'Destroying the object instance
            ElseIf FromFooterGrid Then
                Dim Gridview As DataGridView = gridFooter(Currentgrid)
                Gridview.CurrentCell = gridFooter(Currentgrid)(0, 0) 'Setting the current cell
                Gridview.CurrentCell.Selected = False  'Unselect the Cell
                'Changing the TrackStatus color based on the selected NewStatus
                If SelectedItem = 5 Then 'Close Status
                    DirectCast(gridFooter(Currentgrid)(3, CurrentRow), DataGridViewComboBoxCell).Value = GetStatusId(SelectedItem, True) '1/2/3/4
                Else
                    DirectCast(gridFooter(Currentgrid)(1, CurrentRow), DataGridViewComboBoxCell).Value = GetStatusId(SelectedItem, True) '1/2/3/4
                End If
                Gridview = Nothing 'Destroying the object instance
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "StatusColorChange")
        End Try
    End Sub

    'Loading the Dropdown Values based on the Dropdown Values(Only TEXT)
    Private Function GetStatusId(ByVal SelectedData As String, Optional ByVal GetStatusName As Boolean = False) As String
        ' Works in two directions. With GetStatusName False it turns a name into an id, for
        ' example "READY" becomes 3. With True it turns an id into a name, for example 3 becomes
        ' "READY". The comparisons are case-sensitive, and an unmatched value falls through to
        ' Nothing.
        Try
            'From Combo Text To Status Id
            If GetStatusName = False Then
                If SelectedData = "NEW" Then
                    ' The function returns String, so these ids come back as the text "1" to "5"
                    ' and callers convert them as needed.
                    Return 1
                ElseIf SelectedData = "PROCESS" Then
                    Return 2
                ElseIf SelectedData = "READY" Then
                    Return 3
                ElseIf SelectedData = "DELIVERED" Then
                    Return 4
                ElseIf SelectedData = "CLOSE" Then
                    Return 5
                End If
            Else 'From Status id to Combo Text
                If SelectedData = 1 Then
                    Return "NEW"
                ElseIf SelectedData = 2 Then
                    Return "PROCESS"
                ElseIf SelectedData = 3 Then
                    Return "READY"
                ElseIf SelectedData = 4 Then
                    Return "DELIVERED"
                ElseIf SelectedData = 5 Then 'Close Status
                    Return "CLOSE"
                End If
            End If

            Return Nothing
        Catch ex As Exception
            ' After an exception is logged, the function ends without a Return, so the caller gets
            ' Nothing.
            WriteErrorLogKDS(ex.Message, "panel", "GetStatusId")
        End Try
    End Function

    'Update the Status in Cloud DB
    Private Sub UpdateData(ByVal TSID As Integer, ByVal StatusId As Integer, Optional ByVal CDSUpdate As Boolean = False, Optional ByVal FromFooter As Boolean = False) 'CDS -Clear & Delivered Status
        ' The target table depends on where the change came from. Order-grid changes go to the KOT
        ' header when CDSUpdate is set, and to the KOT detail otherwise. Footer changes go to the
        ' KOT header for order type 1, and to the track-status table for other order types.
        Try
            If FromFooter = False Then
                If CDSUpdate = True Then
                    ModConnection.Con.ExecuteQry("update med_kot_hdr set mkh_track_status = " & StatusId & " where tsid = " & TSID & "", True, Nothing, 30)
                Else
                    ModConnection.Con.ExecuteQry("update med_kot_Dtl set mkd_Track_status = " & StatusId & " where tsid = " & TSID & "", True, Nothing, 30)
                End If
            Else
                ' The label's text is compared with the number 1 through implicit conversion.
                If lblOrderTypeCode.Text = 1 Then
                    ModConnection.Con.ExecuteQry("update med_kot_hdr set mkh_track_status = " & StatusId & " where tsid = " & TSID & "", True, Nothing, 30)
                Else
                    ' Delivered (4) and Close (5) also set the closed flag. For example, StatusId
                    ' 5 with TSID 12 runs "update med_track_status set mts_status = 5,mts_closed =
                    ' 1 where tsid = 12".
                    ModConnection.Con.ExecuteQry("update med_track_status set mts_status = " & StatusId & IIf(StatusId = 4 Or StatusId = 5, ",mts_closed = 1", "") & " where tsid = " & TSID & "", True, Nothing, 30)
                End If
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "UpdateData")
        End Try
    End Sub

    'Loading the Item Description based on the Item Desc Status raised or not
    Private Sub LoadItemDescription()
        ' Groups open, non-cancelled, non-modifier quantities by item and status, then splits the
        ' rows among the New, Process and Ready grids. A missing status counts as 1.
        Try
            'Fetching Data
            If lblOrderTypeCode.Text = 1 Then
                ' In item-wise mode each detail line's own status is used, and only Delivered (4)
                ' lines are excluded. Otherwise the header status is used, so every line of a KOT
                ' shares its order's status, and statuses 4 and above are excluded. Only unbilled
                ' KOTs of the business date that appear in Total_KOTNUM are read.
                SQL = "select sum(mkd_qty) qty, mih_item_name Item_Name," & IIf(ItemwiseKDS = True, "isnull(mkd_track_status, 1) ", "isnull(mkh_Track_status, 1) ") & " Detail_Track_Status,mkd_item_code ItemCode from med_kot_dtl  inner join med_kot_hdr on mkd_date=mkh_date and mkd_stew_id=mkh_stew_id and mkd_kot_no=mkh_kot_no inner join med_item_hdr on mkd_item_code = MIH_ITEM_CODE where  mkh_date = '" & Format(BusinessDate, "yyyyMMdd") & "'and mkh_bill_no=0 " & CatFilter & "  and " & IIf(ItemwiseKDS = True, "isnull(mkd_track_status, 1) <> 4", "isnull(mkh_Track_status, 1) < 4") & " and isnull(mkh_status,'') <> 'C' and mkd_status<> 'C' and mkd_qty <> 0 and mkd_modifier = 0 and mkh_kot_no in (" & Total_KOTNUM & ") group by " & IIf(ItemwiseKDS = True, "isnull(mkd_track_status, 1) ", "isnull(mkh_Track_status, 1) ") & ",mih_item_name,mkd_item_code"
            Else 'FOR TAKE AWAY
                ' Take-away quantities come from bill lines whose track-status row is still open
                ' (mts_closed = 0), so Delivered and Close orders drop out once UpdateData closes
                ' them.
                SQL = "select sum(mbd_item_qty) qty,mih_item_name Item_Name,mts_status Detail_Track_Status,mbd_item_code ItemCode from med_bill_dtl inner join med_track_status on mbd_bill_no = mts_bill_no and mts_closed = 0 inner join med_item_hdr on mbd_item_code = mih_item_code where mbd_bill_no in (" & Total_KOTNUM & ") and mbd_item_qty <> 0 and mbd_modifier = 0 group by mts_status,mih_item_name,mbd_item_code"
            End If

            Dim dtDB As DataTable = ModConnection.Con.GetDataTable(SQL, Nothing)

            Dim Status1Dat, Status2Dat, Status3Dat As DataRow()
            Status1Dat = dtDB.Select("Detail_Track_Status = 1") 'New Status Dataset
            DataGridNew.Rows.Clear()
            ' An empty status set still gets one blank row, so the grid never has zero rows.
            DataGridNew.RowCount = IIf(Status1Dat.Count = 0, 1, Status1Dat.Count) 'To set the no of Rows

            'Status 1
            Dim dr As DataRow
            ' TotalHeight sums one template row height per filled row, and is used to judge
            ' whether the rows overflow the grid.
            Dim i, TotalHeight As Integer
            TotalHeight = 0 : i = 0
            For Each dr In Status1Dat
                With DataGridNew
                    .Rows(i).Cells(0).Value = dr.Field(Of String)("Item_Name") 'Item Name
                    .Rows(i).Cells(1).Value = dr.Field(Of Decimal)("qty").ToString("0") 'Item Qty
                    .Rows(i).Cells(3).Value = dr.Field(Of Integer)("ItemCode") 'Item Code
                End With
                TotalHeight = TotalHeight + DataGridNew.RowTemplate.Height
                i = i + 1
            Next

            ' The check counts the header height twice. For example, 10 rows of 30 plus 2×40 gives
            ' 380, which is at least a grid height of 350, so the item-name column is narrowed
            ' instead of being realigned.
            If TotalHeight + (DataGridNew.ColumnHeadersHeight * 2) >= DataGridNew.Height Then
                If ItemwiseKDS = True Then
                    ' The width is 60% of the grid minus 8% in item-wise mode, for example 500 ×
                    ' 0.6 − 40 = 260, and 70% minus 8% otherwise (310). Outside item-wise mode the
                    ' code column is also hidden.
                    DataGridNew.Columns(0).Width = DataGridNew.Width * 0.6 - (DataGridNew.Width * 0.08)
                Else
                    DataGridNew.Columns(0).Width = DataGridNew.Width * 0.7 - (DataGridNew.Width * 0.08)
                    DataGridNew.Columns(3).Visible = False 'Hiding Code Column
                End If
            Else
                StatusButtonAlignment(DataGridNew, ColumnWidth)
            End If


            'Status 2
            TotalHeight = 0
            ' Same fill, overflow and width rules as the New grid, applied to status 2 rows.
            Status2Dat = dtDB.Select("Detail_Track_Status = 2") : i = 0
            DataGridProcess.Rows.Clear()
            DataGridProcess.RowCount = IIf(Status2Dat.Count = 0, 1, Status2Dat.Count) 'To set the no od Rows
            Dim dr1 As DataRow
            For Each dr1 In Status2Dat
                With DataGridProcess
                    .Rows(i).Cells(0).Value = dr1.Field(Of String)("Item_Name") 'Item Name
                    .Rows(i).Cells(1).Value = dr1.Field(Of Decimal)("qty").ToString("0") 'Item Qty
                    .Rows(i).Cells(3).Value = dr1.Field(Of Integer)("ItemCode") 'Item Code
                End With
                TotalHeight = TotalHeight + DataGridProcess.RowTemplate.Height
                i = i + 1
            Next

            ' With a grid height of 350, rows of 30 and headers of 40, overflow begins at 9 rows,
            ' because 270 + 80 = 350.
            If TotalHeight + (DataGridProcess.ColumnHeadersHeight * 2) >= DataGridProcess.Height Then
                If ItemwiseKDS = True Then
                    DataGridProcess.Columns(0).Width = DataGridProcess.Width * 0.6 - (DataGridProcess.Width * 0.08)
                Else
                    DataGridProcess.Columns(0).Width = DataGridProcess.Width * 0.7 - (DataGridProcess.Width * 0.08)
                    DataGridProcess.Columns(3).Visible = False 'Hiding Code Colum
                End If
            Else
                StatusButtonAlignment(DataGridProcess, ColumnWidth)
            End If


            'Status 3 
            TotalHeight = 0
            ' Same fill, overflow and width rules again, applied to status 3 (Ready) rows.
            Status3Dat = dtDB.Select("Detail_Track_Status = 3") : i = 0
            DataGridReady.Rows.Clear()
            DataGridReady.RowCount = IIf(Status3Dat.Count = 0, 1, Status3Dat.Count)
            Dim dr2 As DataRow
            For Each dr2 In Status3Dat
                With DataGridReady
                    .Rows(i).Cells(0).Value = dr2.Field(Of String)("Item_Name") 'Item Name
                    .Rows(i).Cells(1).Value = dr2.Field(Of Decimal)("qty").ToString("0") 'Item Qty
                    .Rows(i).Cells(3).Value = dr2.Field(Of Integer)("ItemCode") 'Item Code
                End With
                TotalHeight = TotalHeight + DataGridReady.RowTemplate.Height
                i = i + 1
            Next

            If TotalHeight + (DataGridReady.ColumnHeadersHeight * 2) >= DataGridReady.Height Then
                If ItemwiseKDS = True Then
                    DataGridReady.Columns(0).Width = DataGridReady.Width * 0.6 - (DataGridReady.Width * 0.08)
                Else
                    DataGridReady.Columns(0).Width = DataGridReady.Width * 0.7 - (DataGridReady.Width * 0.08)
                    DataGridReady.Columns(3).Visible = False 'Hiding Code Column
                End If
            Else
                StatusButtonAlignment(DataGridReady, ColumnWidth)
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "LoadItemDescription")
        End Try
    End Sub

    'Click event in Datagrid New Action button
    Private Sub DataGridNew_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridNew.CellClick
        Try
            ' Only clicks on the action column (2) of a real row respond. Header clicks have
            ' RowIndex −1.
            If e.ColumnIndex = 2 And e.RowIndex >= 0 Then
                ' Column 3 holds the item code filled by LoadItemDescription. A row whose code is
                ' zero is not acted on.
                If DataGridNew.Rows.Item(e.RowIndex).Cells(3).Value <> 0 Then
                    ' The header update must run first, because it finds KOTs through detail lines
                    ' still at status 1. If the details were moved to 2 first, the join would
                    ' match nothing and the headers would stay New.
                    ModConnection.Con.ExecuteQry("update med_kot_hdr set mkh_track_status = 2 from med_kot_dtl inner join med_kot_hdr on mkd_date=mkh_date and mkd_stew_id=mkh_stew_id and mkd_kot_no=mkh_kot_no" & " where mkd_date = '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_item_code = " & DataGridNew.Rows.Item(e.RowIndex).Cells(3).Value & " and isnull(mkd_track_status,1) = 1 and mkh_bill_no = 0 and mkd_kot_no in (" & Total_KOTNUM & ") ", True, Nothing, 30)
                    ModConnection.Con.ExecuteQry("update med_kot_dtl set mkd_track_status = 2 from med_kot_dtl" & " where mkd_date = '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_item_code = " & DataGridNew.Rows.Item(e.RowIndex).Cells(3).Value & " and isnull(mkd_track_status,1) = 1 and mkd_kot_no in (" & Total_KOTNUM & ") ", True, Nothing, 30)
                    ' Reloads the screen, so the item moves from the New grid to the Process grid.
                    LoadData()
                End If
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "DataGridNew_CellClick")
        End Try
    End Sub

    'Click event in DataGrid Process Action Button
    Private Sub DataGridProcess_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridProcess.CellClick
        Try
            ' Moves every status 2 line of the clicked item to Ready. A KOT header is raised to
            ' Ready only once its remaining active lines are all finished.
            If e.ColumnIndex = 2 And e.RowIndex >= 0 Then
                If DataGridProcess.Rows.Item(e.RowIndex).Cells(3).Value <> 0 Then
                    ' The affected KOT numbers are read before the detail update, while their
                    ' lines are still at status 2. After the update this query would find nothing.
                    Dim KOTNOTable As DataTable = ModConnection.Con.GetDataTable("select mkh_kot_no KOTNO from med_kot_dtl inner join med_kot_hdr on mkd_date=mkh_date and mkd_stew_id=mkh_stew_id and mkd_kot_no=mkh_kot_no" & " where mkd_date = '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_item_code = " & DataGridProcess.Rows.Item(e.RowIndex).Cells(3).Value & " and isnull(mkd_track_status,1) = 2 and mkh_bill_no = 0 and mkh_kot_no in (" & Total_KOTNUM & ") ", Nothing)
                    ModConnection.Con.ExecuteQry("update med_kot_dtl set mkd_track_status = 3 from med_kot_dtl " & " where mkd_date = '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_item_code = " & DataGridProcess.Rows.Item(e.RowIndex).Cells(3).Value & " and isnull(mkd_track_status,1) = 2 and mkd_kot_no in (" & Total_KOTNUM & ") ", True, Nothing, 30)

                    For Each dr As DataRow In KOTNOTable.Rows
                        ' Counts active lines of the KOT that are not yet Ready. Zero means the
                        ' whole order is ready, so its header becomes 3.
                        If Val(ModConnection.Con.GetValueFromTbl("select count(*) from med_kot_dtl where mkd_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_kot_no = " & dr.Field(Of Integer)("KOTNO") & " and isnull(mkd_track_status,1) <> 3 and mkd_status <> 'C' and mkd_qty <> 0 and mkd_modifier = 0", True, Nothing, 30)) = 0 Then
                            ModConnection.Con.ExecuteQry("update med_kot_hdr set mkh_track_status = 3 where mkh_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkh_kot_no = " & dr.Field(Of Integer)("KOTNO") & " ", True, Nothing, 30)
                        Else
                            ' Otherwise the KOT is also treated as ready when every remaining
                            ' active line is Ready or Delivered. For example, a KOT with one Ready
                            ' line and one Delivered line counts 0 here and gets header status 3.
                            If Val(ModConnection.Con.GetValueFromTbl("select count(*) from med_kot_dtl where mkd_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_kot_no = " & dr.Field(Of Integer)("KOTNO") & " and isnull(mkd_track_status,1) not in (3,4) and mkd_status <> 'C' and mkd_qty <> 0 and mkd_modifier = 0", True, Nothing, 30)) = 0 Then
                                ModConnection.Con.ExecuteQry("update med_kot_hdr set mkh_track_status = 3 where mkh_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkh_kot_no = " & dr.Field(Of Integer)("KOTNO") & " ", True, Nothing, 30)
                            End If
                        End If
                    Next

                    ' Redraws the display, so the item leaves the Process grid and the headers
                    ' show their new status.
                    LoadData()
                End If
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "DataGridProcess_CellClick")
        End Try
    End Sub

End Class
