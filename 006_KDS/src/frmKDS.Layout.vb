' Lays out the form in code at run time and rebuilds its contents when Refresh is clicked.
' Designform places the header row left to right, each control placed from the right edge of the
' one before it and sized from cmdRefresh's 220-pixel width. It then puts the tab control below
' the button and Panel1 in the space to its left, with legend labels under the panel. It sets up
' three grids with the same four-column layout, then calls LoadStatusUPdateButtonINSummary and
' shows the tabs. cmdRefresh_Click resets the countdown label, clears the dynamically added
' grid(), gridHeader() and gridFooter() controls from Panel1 when Total_KOTNUM holds text, and
' then calls RefreshData.
Partial Public Class frmKDS
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only read here, by cmdRefresh_Click. Any text in it makes the handler remove the indexed
    ''' grid controls from Panel1 before reloading. Nothing and "" compare equal in Visual Basic, so
    ''' an unset field skips the removal.
    ''' </summary>
    Dim Total_KOTNUM As String

    Friend WithEvents lblheader As System.Windows.Forms.Label
    ''' <summary>
    ''' Declared WithEvents so that the Handles clause on cmdRefresh_Click can bind to its Click
    ''' event.
    ''' </summary>
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents tabDescription As System.Windows.Forms.TabControl
    Friend WithEvents DataGridNew As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridProcess As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridReady As System.Windows.Forms.DataGridView
    Friend WithEvents lblsecondCaption As System.Windows.Forms.Label


    'Name :- Designform
    'Description :- Designing the Panel for the form
    Private Sub Designform()

        ' Any exception in the layout is only logged. Controls not reached before the failure keep
        ' their earlier settings, and the tab control is not made visible.
        Try

            Dim NewStatusColumn As New DataGridViewButtonColumn
            Dim ProcessStatusColumn As New DataGridViewButtonColumn
            Dim ReadyStatusColumn As New DataGridViewButtonColumn

            Me.BackColor = Color.FromArgb(229, 229, 229)
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.WindowState = FormWindowState.Maximized


            ' This vertical offset below the header top is shared by the category, seconds value
            ' and second seconds caption labels so that they line up on one baseline.
            Dim Align As Integer = 5

            With lblheader
                .AutoSize = False
                .MaximumSize = New Size(3000, 50)
                .Height = 30
                ' The position is taken from the form's own Left and Top, so the header's offset
                ' inside the form follows where the form sits on screen.
                .Location = New Point(Me.Left + 15, Me.Top + 10)
                .Width = Me.Width - 30
                .BackColor = Color.FromArgb(229, 229, 229)
                .Text = ""
                .Visible = True

            End With

            With cmdRefresh
                .MaximumSize = New Size(3000, 50)
                .Height = lblheader.Height
                .Width = 220
                ' Right-aligns the button inside the header strip. The position is the header's
                ' right edge minus the button width, so it depends on Width being set to 220 on
                ' the line before.
                .Location = New Point(lblheader.Left + lblheader.Width - cmdRefresh.Width, lblheader.Top)
                .Font = New Font("Verdana", 9, FontStyle.Bold)
                .Text = "Refresh"
                Me.Visible = True


            End With


            With lblCategory
                .Location = New Point(lblheader.Left + 10, lblheader.Top + Align)
                .Font = New Font("Verdana", 10, FontStyle.Bold Or FontStyle.Italic)
                .Visible = True
            End With


            With cboCategory
                ' The header row is a chain: each control's Left is the previous control's Left
                ' plus its Width plus a gap. Moving or resizing one control shifts every control
                ' after it. Combo widths are 220 / 2 = 110 pixels.
                .Location = New Point(lblCategory.Left + lblCategory.Width + 10, cmdRefresh.Top + 5)
                .Height = lblCategory.Height
                .Width = cmdRefresh.Width / 2
                .FlatStyle = FlatStyle.Flat
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Font = New Font("Verdana", 9, FontStyle.Bold)
                .Visible = True
            End With

            With cboMainOrderType
                .Location = New Point(cboCategory.Left + cboCategory.Width + 10, cboCategory.Top)
                .Height = cboCategory.Height
                .Width = cmdRefresh.Width / 2
                .FlatStyle = FlatStyle.Standard
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Font = New Font("Verdana", 10, FontStyle.Bold)

                ' The list is filled here with two fixed entries, and SelectedIndex 0 preselects
                ' "Dine In". Running Designform a second time would add the two items again.
                .Items.Add("Dine In")
                .Items.Add("Others")
                .SelectedIndex = 0
                .Visible = True
            End With

            With cboSearch
                .Location = New Point(cboMainOrderType.Left + cboMainOrderType.Width + 5, cboCategory.Top)
                .MaximumSize = New Size(3000, 50)
                .Height = cboCategory.Height
                .Width = cmdRefresh.Width / 2
                .FlatStyle = FlatStyle.Standard
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Font = New Font("Verdana", 10, FontStyle.Bold)

                .Visible = True
            End With

            With cboSearchData
                .Location = New Point(cboSearch.Left + cboSearch.Width, cboCategory.Top)
                .Width = cmdRefresh.Width / 2
                .Height = cboCategory.Height
                .Font = New Font("Verdana", 10, FontStyle.Italic)
                .Text = "Search"
                .AutoCompleteMode = AutoCompleteMode.SuggestAppend
                .AutoCompleteSource = AutoCompleteSource.ListItems
                .Visible = True
            End With

            With btnSearch
                .Location = New Point(cboSearchData.Left + cboSearchData.Width, cboCategory.Top)
                ' A quarter of the refresh button's width, 220 / 4 = 55 pixels, so it is narrower
                ' than the 110-pixel combos beside it.
                .Width = cmdRefresh.Width / 4
                .Height = cboSearchData.Height
                .Font = New Font("Verdana", 10, FontStyle.Bold Or FontStyle.Italic)
                .Visible = True
            End With


            With cboSubOrderType
                .Location = New Point(btnSearch.Left + btnSearch.Width + 10, cboCategory.Top)
                .Height = cboCategory.Height
                .Width = cmdRefresh.Width / 2
                .FlatStyle = FlatStyle.Standard
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Font = New Font("Verdana", 10, FontStyle.Bold)
                .Visible = True
            End With

            With lblsecondCaption
                ' The 150-pixel gap leaves empty space between the order-type filters and the
                ' seconds display group.
                .Location = New Point(cboSubOrderType.Left + cboSubOrderType.Width + 150, cboCategory.Top)
                .Font = New Font("Verdana", 10, FontStyle.Bold)
                .Visible = True
            End With

            With lblSecondsValue
                .Location = New Point(lblsecondCaption.Left + lblsecondCaption.Width + 5, lblheader.Top + Align)
                .Font = New Font("Verdana", 10, FontStyle.Bold)
                .Visible = True
            End With

            With lblsecondsCaption2
                .Location = New Point(lblSecondsValue.Left + lblSecondsValue.Width + 5, lblheader.Top + Align)
                .Font = New Font("Verdana", 10, FontStyle.Bold)
                .Visible = True
            End With


            With tabDescription
                ' The tabs sit directly under the Refresh button and share its 220-pixel width.
                ' Their height is 100 pixels less than the form's height, so a form 900 pixels
                ' tall gives 800-pixel tabs.
                .Height = Me.Height - 100
                .Width = cmdRefresh.Width

                .Location = New Point(cmdRefresh.Left, cmdRefresh.Top + cmdRefresh.Height)
                .SizeMode = TabSizeMode.Fixed

                ' Fixed-size tabs fill the strip evenly. With three tabs the width is (220 - 3) /
                ' 3 = 72.33, which is rounded to 72. With no tab pages the division gives
                ' infinity, the Integer conversion throws, and the Catch below logs it.
                .ItemSize = New Size((tabDescription.Width - 3) / tabDescription.TabCount, 0)
                .Font = New Font("Verdana", 8, FontStyle.Bold)

            End With

            With Panel1
                .Left = lblheader.Left + 3
                .Top = lblheader.Top + lblheader.Height
                ' The panel fills the width from the header's left edge up to 5 pixels short of
                ' the tab column. It is left hidden here.
                .Width = tabDescription.Left - 5
                .Height = Me.Height - 100
                .BackColor = Color.White
                .HorizontalScroll.Enabled = False
                .HorizontalScroll.Visible = False
                .Visible = False
            End With

            With lblBlue
                ' The legend swatches and their captions run in one row 10 pixels below the
                ' panel's bottom edge. Each is placed after the previous label's width, and the
                ' swatches are three-space labels shown only by their back colour.
                .Location = New Point(Panel1.Left + 10, Panel1.Top + Panel1.Height + 10)
                .Height = lblsecondCaption.Height
                .Text = "   "
                .BackColor = Color.Blue
                .Visible = True
            End With
            With lblBlueCaption
                .Location = New Point(lblBlue.Left + lblBlue.Width + 5, Panel1.Top + Panel1.Height + 10)
                .Height = lblsecondCaption.Height
                .Font = New Font("Verdana", 8, FontStyle.Bold)
                .Text = "Modified Item"

                .Visible = True
            End With
            With lblRed
                .Location = New Point(lblBlueCaption.Left + lblBlueCaption.Width + 5, Panel1.Top + Panel1.Height + 10)
                .Height = lblsecondCaption.Height
                .Text = "   "

                .BackColor = Color.FromArgb(239, 49, 49)
                .Visible = True
            End With
            With lblRedCaption
                .Location = New Point(lblRed.Left + lblRed.Width + 5, Panel1.Top + Panel1.Height + 10)
                .Height = lblsecondCaption.Height
                .Font = New Font("Verdana", 8, FontStyle.Bold)
                .Text = "Cancelled Item"
                .Visible = True
            End With
            With lblBrown
                .Location = New Point(lblRedCaption.Left + lblRedCaption.Width + 5, Panel1.Top + Panel1.Height + 10)
                .Height = lblsecondCaption.Height
                .Text = "   "
                .BackColor = Color.Brown
                .Visible = True
            End With
            With lblBrownCaption
                .Location = New Point(lblBrown.Left + lblBrown.Width + 5, Panel1.Top + Panel1.Height + 10)
                .Height = lblsecondCaption.Height
                .Font = New Font("Verdana", 8, FontStyle.Bold)
                .Text = "Newly Added Item"
                .Visible = True
            End With

            With lblPendingOrder
                ' Starts at the middle of the seconds caption, in the same row as the legend
                ' beneath the panel.
                .Location = New Point(lblsecondCaption.Left + lblsecondCaption.Width / 2, Panel1.Top + Panel1.Height + 10)
                .Height = lblsecondCaption.Height
                .Font = New Font("Verdana", 12, FontStyle.Bold)
                .ForeColor = Color.DarkRed
                .Visible = True
            End With

            With lblUnchangedKOT
                .Location = New Point(btnSearch.Left + btnSearch.Width, Panel1.Top + Panel1.Height + 10)
                .Height = lblsecondCaption.Height
                .Font = New Font("Verdana", 12, FontStyle.Bold)
                .ForeColor = Color.DarkOrchid
                .Visible = True
            End With


            ' The three grids get the same layout: read-only description and quantity columns,
            ' then a button column and a narrow ItemCode column. Only the button's null text
            ' differs. The grid is 10 pixels narrower than the tabs: 220 - 10 = 210.
            With DataGridNew
                .Left = 0
                .Top = 0
                .Width = tabDescription.Width - 10
                .Height = tabDescription.Height
                .AllowUserToAddRows = False
                .ColumnCount = 2
                .RowHeadersVisible = False
                .BackgroundColor = Color.White
                .ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(83, 154, 243)
                .ColumnHeadersDefaultCellStyle.BackColor = Color.White
                .ColumnHeadersDefaultCellStyle.Font = New Font("Verdana", 8, FontStyle.Bold)
                .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                .Columns(0).DefaultCellStyle.BackColor = Color.White
                .Columns(1).DefaultCellStyle.BackColor = Color.FromArgb(251, 251, 234)
                .BorderStyle = BorderStyle.None
                .DefaultCellStyle.Font = New Font("verdana", 9, FontStyle.Regular)
                .Columns(0).Name = "Item Description"
                .Columns(1).Name = "Qty"
                ' The widths are fractions of the grid width, rounded to whole pixels. At 210
                ' pixels this gives 126 for the description and 31.5 for the quantity, which
                ' becomes 32.
                .Columns(0).Width = .Width * 0.6
                .Columns(1).Width = .Width * 0.15
                .AllowUserToResizeColumns = False
                .AllowUserToResizeRows = False
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                .Columns(0).ReadOnly = True
                .Columns(1).ReadOnly = True
                .GridColor = Color.FromArgb(240, 243, 254)
                ' The row height is 5% of the grid height, so an 800-pixel grid gets 40-pixel
                ' rows.
                .RowTemplate.Height = .Height * 0.05
                ' The selection colours are copied from the normal cell style, so a selected cell
                ' looks the same as an unselected one.
                .DefaultCellStyle.SelectionBackColor = .DefaultCellStyle.BackColor
                .DefaultCellStyle.SelectionForeColor = .DefaultCellStyle.ForeColor


            End With


            ' This button column's width is replaced once it is in the grid. Because
            ' DefaultCellStyle.NullValue is "Proc", every row whose status cell has no value still
            ' shows a button labelled "Proc".
            With NewStatusColumn
                .FlatStyle = Windows.Forms.FlatStyle.Standard
                .Width = 5
                .Name = "Status"
                .DefaultCellStyle.Font = New Font("verdana", 8, FontStyle.Bold)
                .DefaultCellStyle.ForeColor = Color.Black
                .DefaultCellStyle.NullValue = "Proc"
            End With

            With DataGridNew
                ' The column is added after ColumnCount set two columns, so it always takes index
                ' 2. Its width is 210 * 0.25 = 52.5, which rounds to 52.
                .Columns.Add(NewStatusColumn)
                .Columns(2).Width = .Width * 0.25
                .Columns.Add("ItemCode", "ItemCode")
                ' Multiplying by zero makes Math.Max always return 5. The ItemCode column stays
                ' only 5 pixels wide while still holding its value in each row.
                .Columns(3).Width = Math.Max(.Width * 0, 5)
            End With

            ' Uses the same layout as DataGridNew, but RowCount is set to 1 before the columns are
            ' defined.
            With DataGridProcess
                .Left = 0
                .Top = 0
                .Width = tabDescription.Width - 10
                .Height = tabDescription.Height
                .AllowUserToAddRows = False
                .RowCount = 1
                .ColumnCount = 2
                .RowHeadersVisible = False
                .ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(83, 154, 243)
                .ColumnHeadersDefaultCellStyle.BackColor = Color.White
                .ColumnHeadersDefaultCellStyle.Font = New Font("Verdana", 8, FontStyle.Bold)
                .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft

                .BackgroundColor = Color.White
                .Columns(0).DefaultCellStyle.BackColor = Color.White
                .Columns(1).DefaultCellStyle.BackColor = Color.FromArgb(251, 251, 234)
                .DefaultCellStyle.Font = New Font("verdana", 9, FontStyle.Regular)
                .BorderStyle = BorderStyle.None
                .Columns(0).Name = "Item Description"
                .Columns(1).Name = "Qty"
                .Columns(0).Width = .Width * 0.6
                .Columns(1).Width = .Width * 0.15
                .AllowUserToResizeColumns = False
                .AllowUserToResizeRows = False
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                .Columns(0).ReadOnly = True
                .Columns(1).ReadOnly = True
                .GridColor = Color.FromArgb(240, 243, 254)
                .RowTemplate.Height = .Height * 0.05
                .DefaultCellStyle.SelectionBackColor = .DefaultCellStyle.BackColor
                .DefaultCellStyle.SelectionForeColor = .DefaultCellStyle.ForeColor
            End With

            With ProcessStatusColumn
                .FlatStyle = Windows.Forms.FlatStyle.Standard
                .Width = 5
                .Name = "Status"
                .DefaultCellStyle.Font = New Font("verdana", 8, FontStyle.Bold)
                .DefaultCellStyle.ForeColor = Color.Black
                ' In this grid, empty status cells show "Ready" instead of "Proc".
                .DefaultCellStyle.NullValue = "Ready"
            End With
            With DataGridProcess
                .Columns.Add(ProcessStatusColumn)
                .Columns(2).Width = .Width * 0.25
                .Columns.Add("ItemCode", "ItemCode")
                .Columns(3).Width = Math.Max(.Width * 0, 5)
            End With
            With DataGridReady
                .Left = 0
                .Top = 0
                .Width = tabDescription.Width - 10
                .Height = tabDescription.Height
                .AllowUserToAddRows = False
                .RowCount = 1
                .ColumnCount = 2
                .RowHeadersVisible = False
                .BackgroundColor = Color.White
                .ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(83, 154, 243)
                .ColumnHeadersDefaultCellStyle.BackColor = Color.White
                .ColumnHeadersDefaultCellStyle.Font = New Font("Verdana", 8, FontStyle.Bold)
                .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                .Columns(0).DefaultCellStyle.BackColor = Color.White
                .Columns(1).DefaultCellStyle.BackColor = Color.FromArgb(251, 251, 234)
                .ColumnHeadersDefaultCellStyle.Font = New Font("Verdana", 8, FontStyle.Bold)

                .DefaultCellStyle.Font = New Font("verdana", 9, FontStyle.Regular)

                .BorderStyle = BorderStyle.None
                .Columns(0).Name = "Item Description"
                .Columns(1).Name = "Qty"
                .Columns(0).Width = .Width * 0.6
                .Columns(1).Width = .Width * 0.15
                .AllowUserToResizeColumns = False
                .AllowUserToResizeRows = False
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                .Columns(0).ReadOnly = True
                .Columns(1).ReadOnly = True
                .GridColor = Color.FromArgb(240, 243, 254)
                .RowTemplate.Height = .Height * 0.05
                .DefaultCellStyle.SelectionBackColor = .DefaultCellStyle.BackColor
                .DefaultCellStyle.SelectionForeColor = .DefaultCellStyle.ForeColor

            End With
            With ReadyStatusColumn
                .FlatStyle = Windows.Forms.FlatStyle.Standard
                .Width = 5
                .Name = "Status"
                .DefaultCellStyle.Font = New Font("verdana", 8, FontStyle.Bold)
                .DefaultCellStyle.ForeColor = Color.Black
                ' In this grid, empty status cells show "Deliv".
                .DefaultCellStyle.NullValue = "Deliv"
            End With

            With DataGridReady
                .Columns.Add(ReadyStatusColumn)
                .Columns(2).Width = .Width * 0.25
                .Columns.Add("ItemCode", "ItemCode")

                .Columns(3).Width = Math.Max(.Width * 0, 5)
            End With

            ' Called only after all three grids have their status columns at index 2.
            LoadStatusUPdateButtonINSummary()

            tabDescription.Visible = True


        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "Designform")
        End Try
    End Sub

    'Name:- cmdRefresh_Click
    'Description:-Refresh item request
    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click

        Try
            ' Resets the countdown display to the AutoRefreshTime value.
            lblSecondsValue.Text = CStr(AutoRefreshTime)
            ' Stores the current second of the minute (0 to 59) in the label's Tag, alongside the
            ' reset countdown value.
            lblSecondsValue.Tag = Second(Now)

            If Total_KOTNUM <> "" Then
                ' The button is disabled here, and nothing in this handler re-enables it.
                cmdRefresh.Enabled = False
                ' The loop starts at index 1, so element 0 of the arrays is never removed.
                ' gridHeader and gridFooter are indexed with grid's upper bound, so they need at
                ' least as many elements as grid. Controls.Remove takes them out of the panel
                ' without disposing them.
                For k = 1 To UBound(grid)
                    Panel1.Controls.Remove(grid(k))
                    Panel1.Controls.Remove(gridHeader(k))
                    Panel1.Controls.Remove(gridFooter(k))
                Next
            End If


            ' Runs even when Total_KOTNUM is empty, so a first load still happens when nothing has
            ' to be cleared.
            RefreshData()
        Catch ex As Exception
            ' Failures from the removal loop or from RefreshData are logged under the same "panel"
            ' tag as Designform and are not shown to the user.
            WriteErrorLogKDS(ex.Message, "panel", "cmdRefresh_Click")
        End Try
    End Sub

End Class
