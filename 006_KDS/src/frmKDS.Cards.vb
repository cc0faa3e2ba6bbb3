' Builds and drives the kitchen display cards. LoadData queries order headers and their item lines
' for the KOT or bill numbers in Total_KOTNUM, and fills one header grid, one item grid and one
' footer grid per order, at index 1 upward in the gridHeader, grid and gridFooter arrays. Each
' item row keeps its line TSID in cell 3, and each footer keeps the header TSID in cell 2. The
' status combo handlers read these back to write changes through UpdateData. After an item change,
' the order-level status is worked out again by counting the order's lines in med_kot_dtl, and the
' cards are refreshed only on some outcomes. MobileUser, KOTCancel and CatFilter shape what
' LoadData shows and how the KOT number is read back from the header text.
Partial Public Class frmKDS
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When set, the header shows the order number and the KOT number joined by "/", and the
    ''' running-order label is added. The KOT number is parsed back with "/" as the separator.
    ''' </summary>
    Dim MobileUser As Boolean
    ''' <summary>
    ''' When set, LoadData reads each KOT header's own status, so a cancelled ("C") KOT is struck
    ''' through. Otherwise BillStatus stays empty in KOT mode.
    ''' </summary>
    Dim KOTCancel As Boolean


    ''' <summary>
    ''' Appended straight after the date condition of the KOT detail query. It must be empty or a
    ''' SQL condition fragment that begins with a conjunction.
    ''' </summary>
    Dim CatFilter As String

    ''' <summary>
    ''' Runs two queries, headers then item lines, and fills one card per header row in header
    ''' timestamp order. Detail rows are matched to a header in memory by Ref_no.
    ''' </summary>
    Private Sub LoadData()
        Try
            Dim Count As Integer
            Dim j As Integer
            Dim isFirstTime As Boolean
            Dim DT As DataTable
            Dim DTDET As DataTable
            Dim BillStatus As String = ""
            Dim SQL As String
            Dim ItemsHeight As Integer

            ' Code 1 reads KOT tables. Any other code reads bills, leaving out order type 1.
            If lblOrderTypeCode.Text = 1 Then
                ' KOTAGE is hours:minutes:seconds since the header timestamp, with no zero
                ' padding. For example, 1 h 5 m 9 s ago gives "1:5:9". Only unbilled KOTs
                ' (mkh_bill_no = 0) of the business date are returned.
                SQL = "select distinct mkh_kot_no Ref_No,Mtm_Table_Name Table_Name,mkh_kitchen_note Kitchen_Note,isnull(mkh_Track_status,1) Track_Status_Code,convert(varchar(2),datediff(hh,med_kot_hdr.ts,GETDATE()))+':'+convert(varchar(2),(((datediff(s,med_kot_hdr.ts,GETDATE())%(86400))%3600)/60))+':'+convert(varchar(2),(((datediff(s,med_kot_hdr.ts,GETDATE())%(86400))%3600)%60))  KOTAGE ,med_kot_hdr.ts Bill_Time,Stew.REM_EMP_USERID Steward,isnull(wait.REM_EMP_USERID,'') Waiter_Name,med_kot_hdr.tsid hdrTSID,mkh_orderRef_no OrderNO,case when mkg_kot_count = 1 then 'NEW ORDER' else 'RUNNING ORDER' end RunningOrder,isnull(mkh_status,'') Status " & _
                   " from med_kot_hdr inner join med_kot_dtl  on mkd_date = mkh_date and mkd_stew_id=mkh_stew_id and mkd_kot_no=mkh_kot_no inner join med_Kot_Group on mkg_OrderRef_No =mkh_orderRef_no and mkh_date =mkg_date inner join Med_Table_Mast  on mkh_table_no =Mtm_Table_id" & _
                   " inner join RSM_EMPLOYEE_MASTER Stew on Stew.REM_EMP_ID = mkh_stew_id left outer join RSM_EMPLOYEE_MASTER wait on wait.REM_EMP_ID = mkh_waiter_no and mkd_kot_no=mkh_kot_no where  mkh_date = '" & Format(BusinessDate, "yyyyMMdd") & "'" & _
                   " and mkh_bill_no=0  and mkh_kot_no in (" & Total_KOTNUM & ") order by med_kot_hdr.ts"
            Else 'Bill data
                SQL = "select mbh_bill_no Ref_No,mbh_pbill_no UserRefNo,mbh_token_no TokenNo,mbh_bill_status Status,convert(varchar(2),datediff(hh,med_bill_hdr.ts,GETDATE()))+':'+convert(varchar(2),(((datediff(s,med_bill_hdr.ts,GETDATE())%(86400))%3600)/60))+':'+convert(varchar(2),(((datediff(s,med_bill_hdr.ts,GETDATE())%(86400))%3600)%60)) KOTAGE,med_bill_hdr.ts Bill_Time,MBH_LOG_ID Steward,'' Waiter_Name,mot_order_Name OrderType,MBH_BILL_NARRATION Kitchen_Note,mts_status Track_Status_Code,med_track_status.tsid hdrTSID from med_bill_hdr inner join med_order_type" & _
                " on mbh_order_type = mot_order_id and mot_order_id <> 1 inner join med_track_status on mbh_bill_no = mts_bill_no where mbh_bill_no in ( " & Total_KOTNUM & ") order by med_bill_hdr.ts"
            End If


            DT = Con.GetDataTable(SQL, Nothing)

            If lblOrderTypeCode.Text = 1 Then

                ' Unlike the header query, this one is not limited to Total_KOTNUM. It returns
                ' every line of the business date that passes CatFilter, and the per-order Select
                ' below picks out the lines for each card. Ordering by serve order and tsid keeps
                ' each modifier line after its item.
                SQL = "select mkd_qty qty,mkd_modifier Modifier,mkd_modifier_desc ModifierDesc,isnull(mkh_Kot_modified,'') Modified,mkd_status ItemStatus,mkd_kot_no Ref_No, mih_item_name Item_Name,mkd_item_remarks Remarks,med_kot_Dtl.tsid TSID,isnull(mkd_track_status,1) Detail_Track_Status,case when mkd_order_serve = 1 then 'First Serve' else case when  mkd_order_serve = 2 then 'Second Serve' else '' end end OrderOfServe,mkd_order_serve from med_kot_dtl " & _
                " inner join med_kot_hdr on mkd_date=mkh_date and mkd_stew_id=mkh_stew_id and mkd_kot_no=mkh_kot_no inner join med_item_hdr on mkd_item_code = MIH_ITEM_CODE where  mkh_date = '" & Format(BusinessDate, "yyyyMMdd") & "' " & CatFilter & _
                " order by mkd_order_serve,med_kot_dtl.tsid"
            Else
                SQL = "select mbd_bill_no Ref_no,mbd_item_qty qty,mbd_modifier Modifier,Mbd_Modifier_Desc ModifierDesc,mih_item_name Item_Name,mbd_item_remarks Remarks,tsid TSID,'' OrderOfServe,0 Detail_Track_Status " & _
                " from med_bill_dtl inner join (select mih_item_code,mih_item_name from med_item_hdr)Item on mbd_item_code = Item.mih_item_code where mbd_bill_no in (" & Total_KOTNUM & ") order by med_bill_dtl.ts "

            End If

            DTDET = Con.GetDataTable(SQL, Nothing)
            ' Card arrays are used from index 1, so the first header row fills gridHeader(1),
            ' grid(1) and gridFooter(1).
            Count = 1
            For Each row As DataRow In DT.Rows
                Dim DetailRows As DataRow() = DTDET.Select("Ref_no = " & row.Field(Of Integer)("Ref_No") & "") ' Detail kot 
                With gridHeader(Count)
                    If lblOrderTypeCode.Text = 1 Then
                        If MobileUser = True Then
                            ' ComboBox_SelectionChangeCommitted reads the KOT number back out of
                            ' this text. It takes the part after "/" for mobile users and the part
                            ' after the last space otherwise. Changing this format breaks the
                            ' status update.
                            .Rows(0).Cells(0).Value = row.Field(Of String)("Table_Name") & "  " & CStr(row.Field(Of Integer)("OrderNO")) & "/" & CStr(row.Field(Of Integer)("Ref_No"))
                        Else
                            ' The part after the last space is the KOT number that
                            ' ComboBox_SelectionChangeCommitted reads back with InStrRev.
                            .Rows(0).Cells(0).Value = row.Field(Of String)("Table_Name") & "     " & CStr(row.Field(Of Integer)("Ref_No"))
                        End If
                        If MobileUser = True Then
                            .Rows(1).Cells(2).Value = row.Field(Of String)("RunningOrder")
                        End If

                        If KOTCancel = True Then
                            BillStatus = row.Field(Of String)("Status")
                        End If

                    Else
                        ' For example, user bill 1023 with token 7 gives "Bill No :  1023/7". A
                        ' token of 0 or less shows only the bill number.
                        .Rows(0).Cells(0).Value = "Bill No :  " & row.Field(Of Integer)("UserRefNo") & IIf(row.Field(Of Integer)("TokenNo") > 0, "/" & CStr(row.Field(Of Integer)("TokenNo")), "")
                        .Rows(1).Cells(2).Value = row.Field(Of String)("OrderType")
                        BillStatus = row.Field(Of String)("Status")
                    End If


                    .Rows(0).Cells(1).Value = row.Field(Of String)("KOTAGE")
                    ' Shown on a 12-hour clock, so 14:05 appears as "02:05 PM".
                    .Rows(0).Cells(2).Value = row.Field(Of DateTime)("Bill_Time").ToString("hh:mm tt")
                    ' The waiter is appended only when present, giving text such as "STW1/WTR2".
                    .Rows(1).Cells(1).Value = row.Field(Of String)("Steward") & IIf(row.Field(Of String)("Waiter_Name") <> "", "/" & row.Field(Of String)("Waiter_Name"), "")

                    .AllowUserToDeleteRows = False
                    .AllowUserToOrderColumns = False
                    .AllowUserToResizeColumns = False
                    .AllowUserToResizeRows = False

                End With
                ' Only item lines (Modifier = 0) get their own grid row. Modifier lines are folded
                ' into the text of the item row before them.
                Dim ItemRows() As DataRow = DTDET.Select("Ref_no = " & row.Field(Of Integer)("Ref_No") & "and Modifier = 0")

                grid(Count).RowCount = ItemRows.Count

                With gridFooter(Count)
                    ' An empty note is shown as "<Not Available>".
                    .Rows(0).Cells(0).Value = "Kitchen Note:" & IIf(row.Field(Of String)("Kitchen_Note") <> "", row.Field(Of String)("Kitchen_Note"), "<Not Available>")

                    .Rows(0).Cells(1).Value = row.Field(Of Integer)("Track_Status_Code")

                    ' The header TSID stored here is the key that both status handlers pass to
                    ' UpdateData for the order-level status.
                    .Rows(0).Cells(2).Value = row.Field(Of Integer)("hdrTSID")
                    .Rows(0).DefaultCellStyle.Font = New Font("verdana", 10, FontStyle.Regular)
                    ' A cancelled order hides the two middle footer columns, squeezed to 5 px, and
                    ' splits the width 70/30 between the note and the last column.
                    If BillStatus = "C" Then
                        .Columns(0).Width = gridFooter(Count).Width * 0.7
                        .Columns(1).Width = Math.Max(gridFooter(Count).Width * 0, 5)
                        .Columns(1).Visible = False
                        .Columns(2).Visible = False
                        .Columns(2).Width = Math.Max(gridFooter(Count).Width * 0, 5)
                        .Columns(3).Width = gridFooter(Count).Width * 0.3
                    End If
                    Call StatusColorChange(row.Field(Of Integer)("Track_Status_Code"), Count, 0, True)
                End With

                ' j is the next free row in grid(Count). A modifier writes to row j - 1, the most
                ' recent item row, so it depends on the detail ordering putting each modifier
                ' after its item.
                For Each details As DataRow In DetailRows
                    With grid(Count)
                        If details.Field(Of Integer)("Modifier") = 1 Then
                            ' The first modifier after an item is added as "     -desc", and later
                            ' ones as ",desc". Each description is cut to 20 characters.
                            If isFirstTime Then
                                .Rows(j - 1).Cells(1).Value = .Rows(j - 1).Cells(1).Value & "     -" & Strings.Left(details.Field(Of String)("ModifierDesc"), 20)

                                isFirstTime = False
                            Else
                                .Rows(j - 1).Cells(1).Value = .Rows(j - 1).Cells(1).Value & "," & Strings.Left(details.Field(Of String)("ModifierDesc"), 20)

                            End If
                        Else
                            ' Marks that the next modifier line will be the first one for this
                            ' item.
                            isFirstTime = True
                            If lblOrderTypeCode.Text = 1 Then
                                ' Cancelled lines, zero quantity lines and lines of a cancelled
                                ' KOT are shown struck through in red, and their status cell
                                ' (column 2) is made read-only.
                                If details.Field(Of String)("ItemStatus") = "C" Or details.Field(Of Decimal)("qty").ToString(0) = 0 Or BillStatus = "C" Then
                                    .Rows(j).Cells(0).Style.Font = New Font("Arial", 10, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Strikeout)
                                    .Rows(j).Cells(1).Style.Font = New Font("Arial", 10, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Strikeout)
                                    .Rows(j).DefaultCellStyle.ForeColor = Color.FromArgb(239, 49, 49)
                                    .Rows(j).Cells(2).ReadOnly = True
                                ElseIf details.Field(Of String)("ItemStatus") = "M" Then
                                    .Rows(j).DefaultCellStyle.Font = New Font("Verdana", 9, FontStyle.Bold)
                                    .Rows(j).DefaultCellStyle.ForeColor = Color.Blue
                                ElseIf details.Field(Of String)("ItemStatus") = "N" And details.Field(Of Byte)("Modified") = "1" Then
                                    .Rows(j).DefaultCellStyle.Font = New Font("Verdana", 9, FontStyle.Bold)
                                    .Rows(j).DefaultCellStyle.ForeColor = Color.FromArgb(145, 23, 15)
                                End If
                            Else
                                If details.Field(Of Decimal)("qty").ToString(0) = 0 Or BillStatus = "C" Then
                                    .Rows(j).Cells(0).Style.Font = New Font("Arial", 10, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Strikeout)
                                    .Rows(j).Cells(1).Style.Font = New Font("Arial", 10, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Strikeout)
                                    .Rows(j).DefaultCellStyle.ForeColor = Color.FromArgb(239, 49, 49)
                                    .Rows(j).Cells(2).ReadOnly = True
                                End If
                            End If
                            .Rows(j).Cells(0).Value = details.Field(Of Decimal)("qty").ToString(0)
                            ' The name is cut to 45 characters. With remarks "Less spicy" and
                            ' first serve, the cell reads "name / Rem:Less spicy/First Serve" on
                            ' separate lines. With no remarks it reads "name / Priority:First
                            ' Serve". A trailing line break always ends the text.
                            .Rows(j).Cells(1).Value = Strings.Left(details.Field(Of String)("Item_Name"), 45) & IIf(details.Field(Of String)("Remarks") <> "", "" & vbNewLine & "Rem:" & details.Field(Of String)("Remarks"), "") & IIf(details.Field(Of String)("Remarks") <> "", IIf(details.Field(Of String)("OrderOfServe") <> "", "/" & details.Field(Of String)("OrderOfServe"), ""), IIf(details.Field(Of String)("OrderOfServe") <> "", vbNewLine & "Priority:" & details.Field(Of String)("OrderOfServe"), "")) & vbNewLine
                            ' The line TSID kept here is what ComboBox_SelectionChangeCommitted
                            ' passes to UpdateData for this row.
                            .Rows(j).Cells(3).Value = details.Field(Of Integer)("TSID")

                            Call StatusColorChange(details.Field(Of Integer)("Detail_Track_Status"), Count, j, False)
                            ' The total row height decides the column widths in item-wise mode
                            ' below.
                            ItemsHeight = ItemsHeight + grid(Count).Rows(j).Height
                            j = j + 1

                        End If
                    End With

                Next
                If ItemwiseKDS = True Then
                    ' When all rows fit, only the status column is set to 30%. Otherwise the name
                    ' column takes 58% and the status column takes 0.32 - 0.04 = 28%. For a 500 px
                    ' grid that is 290 px and 140 px.
                    If ItemsHeight + grid(Count).ColumnHeadersHeight <= grid(Count).Height Then
                        grid(Count).Columns(2).Width = grid(Count).Width * 0.3
                    Else
                        grid(Count).Columns(1).Width = grid(Count).Width * 0.58
                        grid(Count).Columns(2).Width = (grid(Count).Width * 0.32) - (grid(Count).Width * 0.04)
                    End If
                End If
                ' ItemsHeight and j count per order and must be reset before the next order.
                ' isFirstTime is not reset here.
                ItemsHeight = 0
                Count = Count + 1
                j = 0
            Next
            ' Runs once after all cards are filled, then enables refresh and shows the controls.
            LoadItemDescription()

            cmdRefresh.Enabled = True
            ShowControl(True)

        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "LoadData")
        End Try
    End Sub

    ''' <summary>
    ''' Sets the selection colours equal to the row's own colours, so a click leaves no highlight
    ''' over the status colours. Header clicks (index -1) are ignored.
    ''' </summary>
    Private Sub grid_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        Try
            Dim dtlView As DataGridView = DirectCast(sender, DataGridView)
            If e.ColumnIndex >= 0 And e.RowIndex >= 0 Then
                dtlView.Rows(e.RowIndex).DefaultCellStyle.SelectionBackColor = dtlView.Rows(e.RowIndex).DefaultCellStyle.BackColor
                dtlView.Rows(e.RowIndex).DefaultCellStyle.SelectionForeColor = dtlView.Rows(e.RowIndex).DefaultCellStyle.ForeColor

            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "grid_CellClick")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the selection of the clicked footer cell, so the footer keeps its status colour.
    ''' </summary>
    Private Sub gridfooter_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        Try
            Dim dtlView As DataGridView = DirectCast(sender, DataGridView)
            If e.ColumnIndex >= 0 And e.RowIndex >= 0 Then
                dtlView.CurrentCell.Selected = False
            End If
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "gridfooter_CellClick")
        End Try
    End Sub

    ''' <summary>
    ''' Handles a status change on one item line. It writes the line status first, then, in the KOT
    ''' branch, works out and writes the order-level status from the stored counts of the order's
    ''' lines.
    ''' </summary>
    Private Sub ComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim cmbStatus As ComboBox = sender
            Dim ProcFlag As Boolean = False
            Dim ReadyFlag As Boolean = False
            Dim NewOrderFlag As Boolean = False
            Dim Delivered As Boolean = False
            Dim BillClose As Boolean = False
            ' The combo's Tag holds the card index, and the grid's current cell gives the item row
            ' being changed.
            Dim GridVal As Integer = cmbStatus.Tag
            Dim ItemRowNo As Integer = grid(GridVal).CurrentCell.RowIndex

            Call StatusColorChange(GetStatusId(cmbStatus.SelectedItem, False), GridVal, ItemRowNo, False)

            'Update function
            Call UpdateData(grid(GridVal).Rows(ItemRowNo).Cells(3).Value, GetStatusId(cmbStatus.SelectedItem, False), False, False)
            LoadItemDescription()
            'For Bill  Update
            Dim KOTNO As String = gridHeader(GridVal).Rows(0).Cells(0).Value
            If MobileUser = True Then
                ' Reads back the text written by LoadData: the part after "/" for mobile users, or
                ' the number after the last space otherwise.
                KOTNO = Mid(KOTNO, InStr(1, KOTNO, "/") + 1, Len(KOTNO))
            Else
                KOTNO = Val(Trim(Mid(KOTNO, InStrRev(KOTNO, " ") + 1, Len(KOTNO))))
            End If
            ' When the line shows "PROCESS", the order is set straight to status 2 and the refresh
            ' is always run.
            If grid(GridVal).Rows(ItemRowNo).Cells(2).Value = "PROCESS" Then
                Call UpdateData(gridFooter(GridVal).Rows(0).Cells(2).Value, 2, True, False)
                BillClose = True
            Else

                'Checking Status Process
                If Val(Con.GetValueFromTbl("select count(*) from med_kot_dtl where mkd_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_kot_no = " & KOTNO & " and isnull(mkd_track_status,1) <> 1 and mkd_status <> 'C' and mkd_qty <> 0 and mkd_modifier = 0", True, Nothing, 30)) = 0 Then
                    ProcFlag = True
                    Delivered = False
                    ReadyFlag = False
                Else
                    ' Any line still at status 1, next to lines in other statuses, puts the order
                    ' at status 2.
                    If Val(Con.GetValueFromTbl("select count(*) from med_kot_dtl where mkd_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_kot_no = " & KOTNO & " and isnull(mkd_track_status,1) = 1 and mkd_status <> 'C' and mkd_qty <> 0 and mkd_modifier = 0", True, Nothing, 30)) > 0 Then
                        NewOrderFlag = True
                        ProcFlag = False
                    End If
                End If
                'Checking Status Delivered
                If ProcFlag = False And NewOrderFlag = False Then
                    ' With no line at 1, all lines at 3 give order status 3, and all lines at 4
                    ' give order status 4. For example, lines {3,3} give 3 and {4,4} give 4.
                    If Val(Con.GetValueFromTbl("select count(*) from med_kot_dtl where mkd_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_kot_no = " & KOTNO & " and isnull(mkd_track_status,1) <> 3 and mkd_status <> 'C' and mkd_qty <> 0 and mkd_modifier = 0", True, Nothing, 30)) = 0 Then
                        Delivered = True
                        ReadyFlag = False
                    Else
                        Delivered = False
                    End If
                    'Checking Status Ready
                    If Delivered = False Then
                        If Val(Con.GetValueFromTbl("select count(*) from med_kot_dtl where mkd_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_kot_no = " & KOTNO & " and isnull(mkd_track_status,1) <> 4 and mkd_status <> 'C' and mkd_qty <> 0 and mkd_modifier = 0", True, Nothing, 30)) = 0 Then
                            ReadyFlag = True
                        Else
                            ReadyFlag = False
                        End If
                    End If
                End If
                If ProcFlag = True Then Call UpdateData(gridFooter(GridVal).Rows(0).Cells(2).Value, 1, True, False)

                If Delivered = True Then Call UpdateData(gridFooter(GridVal).Rows(0).Cells(2).Value, 3, True, False)
                If ReadyFlag = True Then Call UpdateData(gridFooter(GridVal).Rows(0).Cells(2).Value, 4, True, False)
                ' If no earlier rule applied, the statuses are mixed. For example, lines {3,4}
                ' give 3 and {2,4} give 2.
                If NewOrderFlag = True And ProcFlag = False Then
                    Call UpdateData(gridFooter(GridVal).Rows(0).Cells(2).Value, 2, True, False)
                ElseIf ProcFlag = False And Delivered = False And ReadyFlag = False And BillClose = False Then
                    ' Mixed statuses: the order stays in process (2) while a line is short of ready, else it is ready (3).
                    Call UpdateData(gridFooter(GridVal).Rows(0).Cells(2).Value, IIf(Val(Con.GetValueFromTbl("select count(*) from med_kot_dtl where mkd_date= '" & Format(BusinessDate, "yyyyMMdd") & "' and mkd_kot_no = " & KOTNO & " and isnull(mkd_track_status,1) not in (3,4) and mkd_status <> 'C' and mkd_qty <> 0 and mkd_modifier = 0", True, Nothing, 30)) = 0, 3, 2), True, False)

                End If
                ' Unless every line reached status 4, the handler returns without a refresh unless
                ' every row's status cell shows "DELIVERED".
                If ReadyFlag = False Then
                    For i As Integer = 0 To grid(GridVal).Rows.Count - 1
                        If grid(GridVal).Rows(i).Cells(2).Value <> "DELIVERED" Then Exit Sub
                    Next
                End If
            End If
            cmdRefresh_Click(grid, e)

        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "ComboBox_SelectionChangeCommitted")
        End Try
    End Sub

    ''' <summary>
    ''' Handles a change on an order's footer combo. It colours the footer and writes the new status
    ''' against the header TSID kept in footer cell 2.
    ''' </summary>
    Private Sub ComboBoxFooter_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim cmbStatus As ComboBox = sender
            Dim GridVal As Integer = cmbStatus.Tag

            'footer Status color
            Call StatusColorChange(GetStatusId(cmbStatus.SelectedItem, False), GridVal, 0, True)

            'Update Function
            Call UpdateData(gridFooter(GridVal).Rows(0).Cells(2).Value, GetStatusId(cmbStatus.SelectedItem, False), False, True)
            LoadItemDescription()
            'view Refresh
            If gridFooter(GridVal).Rows(0).Cells(1).Value = "DELIVERED" Or gridFooter(GridVal).Rows(0).Cells(3).Value = "CLOSE" Then
                cmdRefresh_Click(grid, e)
            End If

        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "ComboBoxFooter_SelectionChangeCommitted")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the list as soon as the combo gets focus, so one touch both focuses it and shows the
    ''' choices.
    ''' </summary>
    Private Sub ComboBox_OnEnter(sender As Object, e As EventArgs)
        Try
            CType(sender, ComboBox).DroppedDown = True
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "ComboBox_OnEnter")
        End Try
    End Sub
    ''' <summary>
    ''' Does the same for the footer combos, opening the list as soon as the combo gets focus.
    ''' </summary>
    Private Sub ComboBoxFooter_OnEnter(sender As Object, e As EventArgs)
        Try
            CType(sender, ComboBox).DroppedDown = True
        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "frmKDS", "ComboBoxFooter_OnEnter")
        End Try
    End Sub
End Class
