' Builds and runs a kitchen display screen form: on load it prepares the application and database
' connection, ends the program if the license check fails, reads configuration and starts a
' half-second refresh timer, then lays out the display and loads data. DesignGrid fills Panel1
' with numbered order cards, each a stack of three DataGridViews (header, item list, footer) kept
' at the same index in the grid, gridHeader and gridFooter arrays. Card column widths depend on
' the ItemwiseKDS flag, so that flag must be set before cards are built; in the load sequence
' DecideItemWiseKDS runs before Designform.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.ComponentModel
Imports System.Drawing.Printing

Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Imports System.Drawing.Color
Imports Microsoft.Win32


Partial Public Class frmKDS
    Inherits System.Windows.Forms.Form

    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TimerRefresh As System.Windows.Forms.Timer
    Friend WithEvents lblSecondsValue As System.Windows.Forms.Label
    Friend WithEvents lblsecondsCaption2 As System.Windows.Forms.Label
    Friend WithEvents lblBlue As System.Windows.Forms.Label
    Friend WithEvents lblBlueCaption As System.Windows.Forms.Label
    Friend WithEvents lblRed As System.Windows.Forms.Label
    Friend WithEvents lblRedCaption As System.Windows.Forms.Label
    Friend WithEvents lblBrown As System.Windows.Forms.Label
    Friend WithEvents lblBrownCaption As System.Windows.Forms.Label
    Friend WithEvents cboCategory As System.Windows.Forms.ComboBox
    Friend WithEvents cboSearch As System.Windows.Forms.ComboBox
    Friend WithEvents lblCategoryCode As System.Windows.Forms.Label
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents lblCategory As System.Windows.Forms.Label
    Friend WithEvents cboSearchData As System.Windows.Forms.ComboBox
    Friend WithEvents cboMainOrderType As System.Windows.Forms.ComboBox
    Friend WithEvents cboSubOrderType As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Its text is compared with 1 in DesignGrid to pick the caption in each card header's second
    ''' row, so it must hold a numeric value before cards are built.
    ''' </summary>
    Friend WithEvents lblOrderTypeCode As System.Windows.Forms.Label
    Friend WithEvents lblPendingOrder As System.Windows.Forms.Label
    Friend WithEvents lblUnchangedKOT As System.Windows.Forms.Label


#Region "beinings"


    ''' <summary>
    ''' Parallel arrays indexed by card number. DesignGrid resizes all three to count + 1 and fills
    ''' only indices 1 to count, so index 0 stays Nothing and any loop over them must start at 1.
    ''' </summary>
    Dim grid() As DataGridView
    Dim gridHeader() As DataGridView
    Dim gridFooter() As DataGridView
    ''' <summary>
    ''' True gives each item row a visible Status dropdown and a full-width footer comment cell;
    ''' False collapses the Status column to 5 pixels and splits the footer 70/30. DesignGrid reads
    ''' it only while building, so changing it later does not reflow existing cards.
    ''' </summary>
    Dim ItemwiseKDS As Boolean
    ''' <summary>
    ''' Copied into lblSecondsValue during load, after InitConfig and DecideItemWiseKDS have run.
    ''' </summary>
    Dim AutoRefreshTime As Integer
#End Region

#Region "design form"


    ''' <summary>
    ''' Creates count cards in a three-across grid inside Panel1, styles them and wires the shared
    ''' event handlers, then hides the controls through ShowControl(False).
    ''' </summary>
    Private Sub DesignGrid(ByVal count As Integer)
        Try

            ' With count 0 the arrays hold only the unused index 0, the loop body never runs and
            ' no cards are created.
            ReDim grid(count)
            ReDim gridHeader(count)
            ReDim gridFooter(count)

            For n = 1 To UBound(grid)
                grid(n) = New DataGridView
                gridHeader(n) = New DataGridView
                gridFooter(n) = New DataGridView

                Panel1.Controls.Add(grid(n))
                Panel1.Controls.Add(gridHeader(n))
                Panel1.Controls.Add(gridFooter(n))
                ' Each card is a third of the panel width less 12 pixels. Example: a 912-pixel
                ' panel gives 912 / 3 - 12 = 292 pixels for header, item list and footer alike.
                gridHeader(n).Width = Panel1.Width / 3 - 12
                grid(n).Width = gridHeader(n).Width
                gridFooter(n).Width = gridHeader(n).Width

                ' Half of the panel height less 10 is shared 15/74/11 percent between header, list
                ' and footer, so two rows of cards fit. Example: height 610 gives 300, split into
                ' 45, 222 and 33 pixels.
                gridHeader(n).Height = (Panel1.Height - 10) / 2 * 0.15
                grid(n).Height = (Panel1.Height - 10) / 2 * 0.74
                gridFooter(n).Height = (Panel1.Height - 10) / 2 * 0.11
                ' Cards 1 to 3 form the top row: card 1 sits at the origin, and cards 2 and 3 sit
                ' 7 pixels to the right of the previous card, which is already placed.
                If n = 1 Or n = 2 Or n = 3 Then
                    If n = 1 Then
                        gridHeader(n).Location = New Point(0, 0)
                        grid(n).Location = New Point(0, gridHeader(n).Top + gridHeader(n).Height)
                        gridFooter(n).Location = New Point(0, grid(n).Top + grid(n).Height)
                    End If
                    If n = 2 Or n = 3 Then
                        gridHeader(n).Left = grid(n - 1).Left + grid(n - 1).Width + 7
                        grid(n).Left = gridHeader(n).Left
                        gridFooter(n).Left = gridHeader(n).Left
                        gridHeader(n).Top = 0
                        grid(n).Top = grid(n - 1).Top
                        gridFooter(n).Top = gridFooter(n - 1).Top
                    End If
                Else
                    ' Each later card goes under the card three places earlier, 7 pixels below its
                    ' footer. Example: with the heights above, card 4's header top is 267 + 33 + 7
                    ' = 307.
                    gridHeader(n).Left = gridHeader(n - 3).Left
                    grid(n).Left = grid(n - 3).Left
                    gridFooter(n).Left = gridFooter(n - 3).Left
                    gridHeader(n).Top = gridFooter(n - 3).Height + gridFooter(n - 3).Top + 7
                    grid(n).Top = gridHeader(n).Height + gridHeader(n).Top
                    gridFooter(n).Top = grid(n).Height + grid(n).Top

                End If

                ' Starting row height of 15% of the list height; AutoSizeRowsMode, set further
                ' down, may change it to fit wrapped item text.
                grid(n).RowTemplate.Height = grid(n).Height * 0.15
                ' The two text columns become index 0 (Qty) and 1 (Items); the status dropdown
                ' added next is index 2 and the TSID text column is index 3. Later code refers to
                ' them by these indexes.
                grid(n).ColumnCount = 2
                Dim cmb As New DataGridViewComboBoxColumn
                With cmb
                    .FlatStyle = FlatStyle.Flat
                    .DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
                    .MaxDropDownItems = 4
                    .Width = 11
                    .Items.Add("NEW")
                    .Items.Add("PROCESS")
                    .Items.Add("READY")
                    .Items.Add("DELIVERED")
                    .DefaultCellStyle.Font = New Drawing.Font("verdana", 9, FontStyle.Bold)
                    .DefaultCellStyle.ForeColor = Drawing.Color.Black
                    ' Rows with no stored status still display NEW.
                    .DefaultCellStyle.NullValue = "NEW"
                End With
                Dim cmbfooter As New DataGridViewComboBoxColumn
                With cmbfooter
                    .FlatStyle = FlatStyle.Standard
                    .DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
                    .MaxDropDownItems = 4
                    .Width = 10
                    .Items.Add("NEW")
                    .Items.Add("PROCESS")
                    .Items.Add("READY")
                    .Items.Add("DELIVERED")
                    .DefaultCellStyle.Font = New Drawing.Font("verdana", 10, FontStyle.Regular)
                    .DefaultCellStyle.ForeColor = Drawing.Color.Black
                    .DefaultCellStyle.NullValue = "NEW"
                    .DefaultCellStyle.Padding = New System.Windows.Forms.Padding(0, 7, 8, 7)
                End With
                Dim cmbclose As New DataGridViewComboBoxColumn
                With cmbclose
                    .FlatStyle = FlatStyle.Standard
                    .DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
                    .MaxDropDownItems = 1
                    .Width = 10
                    .Items.Add("CLOSE")
                    .DefaultCellStyle.Font = New Drawing.Font("verdana", 10, FontStyle.Regular)
                    .DefaultCellStyle.ForeColor = Drawing.Color.Black
                    .DefaultCellStyle.NullValue = "CLOSE"
                    .DefaultCellStyle.Padding = New System.Windows.Forms.Padding(0, 7, 8, 7)
                End With
                ' Every card attaches the same four handlers, so a handler has to work out from
                ' the sender which card raised the event.
                AddHandler grid(n).EditingControlShowing, AddressOf grid_EditingControlShowing
                AddHandler grid(n).CellClick, AddressOf grid_CellClick
                AddHandler gridFooter(n).CellClick, AddressOf gridfooter_CellClick
                AddHandler gridFooter(n).EditingControlShowing, AddressOf gridfooter_EditingControlShowing
                grid(n).Columns.Add(cmb)
                grid(n).Columns.Add("TSID", "TSID")
                gridHeader(n).AllowUserToAddRows = False
                gridFooter(n).AllowUserToAddRows = False
                ' The header is a fixed 3 by 2 cell block with user row adding turned off, so it
                ' never gains a blank new row.
                gridHeader(n).ColumnCount = 3
                gridHeader(n).RowCount = 2
                gridFooter(n).RowTemplate.Height = gridFooter(n).Height
                ' The footer ends up with four columns in one row: text column 0, the status
                ' dropdown at 1, TSID text at 2 and the CLOSE dropdown at 3.
                gridFooter(n).ColumnCount = 1
                gridFooter(n).RowCount = 1
                gridFooter(n).Columns.Add(cmbfooter)
                gridFooter(n).Columns.Add("TSID", "TSID")
                gridFooter(n).Columns.Add(cmbclose)

                gridHeader(n).RowHeadersVisible = False
                gridHeader(n).ColumnHeadersVisible = False
                gridFooter(n).RowHeadersVisible = False
                gridFooter(n).ColumnHeadersVisible = False
                grid(n).RowHeadersVisible = False
                gridHeader(n).CellBorderStyle = DataGridViewCellBorderStyle.None 'since KDS design is uniq we are not keeping border between the header cell 
                gridFooter(n).CellBorderStyle = DataGridViewCellBorderStyle.None
                gridHeader(n).ScrollBars = ScrollBars.None
                gridFooter(n).ScrollBars = ScrollBars.None

                grid(n).Columns(0).Name = "Qty"
                grid(n).Columns(1).Name = "Items"
                grid(n).Columns(2).Name = "Status"


                grid(n).ColumnHeadersDefaultCellStyle.Font = New Font("arial", 12, FontStyle.Bold)

                grid(n).ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                grid(n).Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                grid(n).Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                grid(n).Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopCenter
                grid(n).ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(241, 245, 246)

                gridHeader(n).DefaultCellStyle.BackColor = Drawing.Color.FromArgb(83, 154, 243)
                gridFooter(n).DefaultCellStyle.BackColor = Drawing.Color.FromArgb(248, 248, 219)


                grid(n).BackgroundColor = Drawing.Color.White


                gridHeader(n).Columns(0).Width = gridHeader(n).Width * 0.38
                gridHeader(n).Columns(1).Width = gridHeader(n).Width * 0.33
                gridHeader(n).Columns(2).Width = gridHeader(n).Width * 0.29
                ' Both header rows take half the header height, for example 22.5 each for a
                ' 45-pixel header.
                gridHeader(n).Rows(0).Height = gridHeader(n).Height * 0.5
                gridHeader(n).Rows(1).Height = gridHeader(n).Height * 0.5

                ' Qty always takes 10% of the list width; the other columns depend on ItemwiseKDS.
                grid(n).Columns(0).Width = grid(n).Width * 0.1 'Qty header width
                If ItemwiseKDS = True Then 'for itemwise kitchen display screen
                    grid(n).Columns(1).Width = grid(n).Width * 0.6 'item header width
                    grid(n).Columns(2).Width = grid(n).Width * 0.3 'Status header width
                    gridFooter(n).Columns(0).Width = grid(n).Width * 1   'stewrd comment and table number 
                    ' Math.Max(width * 0, 5) always yields 5, leaving a 5-pixel column rather than
                    ' removing it, so the column indexes stay the same in both modes.
                    gridFooter(n).Columns(1).Width = Math.Max(grid(n).Width * 0, 5)   'table number footer when table number is blank
                Else ' for ordered wise kitchen display screen
                    grid(n).Columns(1).Width = grid(n).Width * 0.9 'item header width
                    grid(n).Columns(2).Width = Math.Max(grid(n).Width * 0, 5) 'Status header width
                    gridFooter(n).Columns(0).Width = grid(n).Width * 0.7   'stewrd comment and table number 
                    gridFooter(n).Columns(1).Width = grid(n).Width * 0.3   'table number footer when table number is blank
                End If
                ' TSID is always 5 pixels wide, so its value stays in the row for code to read
                ' while staying almost out of sight.
                grid(n).Columns(3).Width = Math.Max(0, 5)  'tsid
                gridFooter(n).Columns(2).Width = Math.Max(grid(n).Width * 0, 5) 'Cmbobox
                gridFooter(n).Columns(3).Width = Math.Max(grid(n).Width * 0, 5)  'pie chart data 
                grid(n).ScrollBars = ScrollBars.Vertical

                grid(n).GridColor = System.Drawing.Color.FromArgb(240, 243, 254)
                grid(n).Columns(2).Selected = True 'to transfer the focus to the header as the grid will entermode when the mouse down 
                grid(n).RowHeadersVisible = False
                grid(n).BringToFront()
                grid(n).EditMode = DataGridViewEditMode.EditOnEnter ' to activate the combobox of grid,remvoe this line to stop the comb0box 
                ' The card number is stored in Tag on both the list and the footer, linking a
                ' control back to its index in the arrays.
                grid(n).Tag = n
                gridHeader(n).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
                grid(n).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
                gridFooter(n).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D

                With grid(n)
                    .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                    .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                    .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                    .DefaultCellStyle.SelectionBackColor = Drawing.Color.White
                    .DefaultCellStyle.SelectionForeColor = Drawing.Color.Black
                    ' Header resizing is disabled on the line before, so this 20% taller height
                    ' holds. Example: 23 becomes 27.6, stored as 28.
                    .ColumnHeadersHeight = .ColumnHeadersHeight * 1.2
                    .DefaultCellStyle.Font = New Drawing.Font("verdana", 9, FontStyle.Regular)
                    .Columns(0).ReadOnly = True
                    .Columns(1).ReadOnly = True
                    .AllowUserToDeleteRows = False
                    .AllowUserToAddRows = False
                    .AllowUserToOrderColumns = False
                    .AllowUserToResizeColumns = False
                    .AllowUserToResizeRows = False

                End With
                With gridHeader(n)
                    .Rows(0).DefaultCellStyle.SelectionForeColor = Drawing.Color.Black
                    .Rows(0).DefaultCellStyle.SelectionBackColor = Drawing.Color.FromArgb(83, 154, 243)
                    .Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                    .Rows(0).DefaultCellStyle.Font = New Drawing.Font("verdana", 10, FontStyle.Bold)


                    .Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Rows(1).DefaultCellStyle.Font = New Drawing.Font("verdana", 7, FontStyle.Bold)
                    ' When the order type code reads 1, the caption is the steward label; any
                    ' other number gives the user name caption.
                    .Rows(1).Cells(0).Value = IIf(lblOrderTypeCode.Text = 1, "Steward / Waiter    :", "User Name")

                    .Rows(1).DefaultCellStyle.ForeColor = Drawing.Color.White
                    .Columns(0).ReadOnly = True
                    .Columns(1).ReadOnly = True
                    .Columns(2).ReadOnly = True
                    .AllowUserToResizeRows = False
                    .AllowUserToResizeColumns = False
                    .AllowUserToDeleteRows = False
                    .ScrollBars = ScrollBars.None ' it disable the none available ScrollBars

                End With

                With gridFooter(n)
                    .DefaultCellStyle.SelectionBackColor = Drawing.Color.FromArgb(248, 248, 219)
                    .DefaultCellStyle.SelectionForeColor = Drawing.Color.Black
                    ' Cells 1 and 3 are the status and CLOSE dropdowns, drawn in bold.
                    .Rows(0).Cells(1).Style.Font = New Drawing.Font("verdana", 9, FontStyle.Bold)
                    .Rows(0).Cells(3).Style.Font = New Drawing.Font("verdana", 9, FontStyle.Bold)
                    .Columns(0).ReadOnly = True
                    .EditMode = DataGridViewEditMode.EditOnEnter
                    .AllowUserToResizeColumns = False
                    .AllowUserToResizeRows = False
                    .ScrollBars = ScrollBars.None
                    .Tag = n
                End With

            Next
            ' Runs once, after every card exists, so all cards start hidden together.
            ShowControl(False)
        Catch ex As Exception
            ' Any failure is logged and swallowed, so cards built before the failure stay on the
            ' panel and later slots in the arrays stay Nothing.
            WriteErrorLogKDS(ex.Message, "panel", "DesignGrid")
        End Try
    End Sub
    ''' <summary>
    ''' Startup order matters: application and connection setup, client detection, connection
    ''' string, license, configuration, the ItemwiseKDS decision, timer, form layout, sub order type
    ''' filter data and finally the first data refresh.
    ''' </summary>
    Private Sub frmKDS_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Try

            InitApplicationPrep("RPOS6")
            initializeConnectionObject("RPOS6")

            ' The stored Product value is decrypted, trimmed and upper-cased before comparing, so
            ' case and surrounding spaces do not matter. Any other value leaves Isclient
            ' unchanged.
            If UCase(Trim(fndecript(getLocalData("Product", "LOCAL"), "<DECRYPTION_KEY>"))) = "CLIENT" Then
                Isclient = True
            End If

            ConnectionStr()
            ' End stops the whole program at once, so nothing after this runs, and the Catch below
            ' does not log it.
            If CheckLicense(525) = False Then
                End
            End If

            InitConfig()
            DecideItemWiseKDS()
            TimerRefresh.Enabled = True
            ' The timer ticks every half second; lblSecondsValue's text and Tag are set right
            ' after it starts.
            TimerRefresh.Interval = 500
            TimerRefresh.Start()
            lblSecondsValue.Text = AutoRefreshTime
            ' Tag holds the current clock second, 0 to 59, next to the value shown in the label.
            lblSecondsValue.Tag = Second(Now)
            ' Designform runs only after DecideItemWiseKDS has set the mode, and before any data
            ' is loaded.
            Designform()

            LoadSubOrderTypeFilterData()
            RefreshData()

        Catch ex As Exception
            WriteErrorLogKDS(ex.Message, "panel", "Panel_Load")
        End Try
    End Sub

#End Region
End Class
