<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDashboard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance48 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance49 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance41 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance51 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance44 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance7 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance4 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance35 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance15 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance5 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance6 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance47 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim ScrollBarLook1 As Infragistics.Win.UltraWinScrollBar.ScrollBarLook = New Infragistics.Win.UltraWinScrollBar.ScrollBarLook
        Dim Appearance38 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance43 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance8 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance9 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.flpRight = New System.Windows.Forms.FlowLayoutPanel
        Me.flpCond = New System.Windows.Forms.FlowLayoutPanel
        Me.dtpTo = New System.Windows.Forms.DateTimePicker
        Me.lblTo = New System.Windows.Forms.Label
        Me.dtpFrom = New System.Windows.Forms.DateTimePicker
        Me.lblFrom = New System.Windows.Forms.Label
        Me.tab = New System.Windows.Forms.TabControl
        Me.tbPage1 = New System.Windows.Forms.TabPage
        Me.grdData1 = New Infragistics.Win.UltraWinGrid.UltraGrid
        Me.tbPage3 = New System.Windows.Forms.TabPage
        Me.web = New System.Windows.Forms.WebBrowser
        Me.flpExp = New System.Windows.Forms.FlowLayoutPanel
        Me.ExpBar = New Infragistics.Win.UltraWinExplorerBar.UltraExplorerBar
        Me.flpHead = New System.Windows.Forms.FlowLayoutPanel
        Me.lblFormHead = New Infragistics.Win.Misc.UltraLabel
        Me.pnlMain.SuspendLayout()
        Me.flpRight.SuspendLayout()
        Me.flpCond.SuspendLayout()
        Me.tab.SuspendLayout()
        Me.tbPage1.SuspendLayout()
        CType(Me.grdData1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbPage3.SuspendLayout()
        Me.flpExp.SuspendLayout()
        CType(Me.ExpBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.flpHead.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.flpRight)
        Me.pnlMain.Controls.Add(Me.flpExp)
        Me.pnlMain.Controls.Add(Me.flpHead)
        Me.pnlMain.Location = New System.Drawing.Point(1, 1)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(807, 599)
        Me.pnlMain.TabIndex = 0
        '
        'flpRight
        '
        Me.flpRight.Controls.Add(Me.flpCond)
        Me.flpRight.Controls.Add(Me.tab)
        Me.flpRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpRight.Location = New System.Drawing.Point(206, 36)
        Me.flpRight.Name = "flpRight"
        Me.flpRight.Size = New System.Drawing.Size(601, 563)
        Me.flpRight.TabIndex = 3
        '
        'flpCond
        '
        Me.flpCond.BackColor = System.Drawing.Color.White
        Me.flpCond.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.flpCond.Controls.Add(Me.dtpTo)
        Me.flpCond.Controls.Add(Me.lblTo)
        Me.flpCond.Controls.Add(Me.dtpFrom)
        Me.flpCond.Controls.Add(Me.lblFrom)
        Me.flpCond.Dock = System.Windows.Forms.DockStyle.Top
        Me.flpCond.Location = New System.Drawing.Point(0, 0)
        Me.flpCond.Margin = New System.Windows.Forms.Padding(0)
        Me.flpCond.Name = "flpCond"
        Me.flpCond.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.flpCond.Size = New System.Drawing.Size(595, 27)
        Me.flpCond.TabIndex = 0
        '
        'dtpTo
        '
        Me.dtpTo.CustomFormat = "dd/MM/yyyy"
        Me.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpTo.Location = New System.Drawing.Point(506, 3)
        Me.dtpTo.Name = "dtpTo"
        Me.dtpTo.Size = New System.Drawing.Size(84, 20)
        Me.dtpTo.TabIndex = 1
        '
        'lblTo
        '
        Me.lblTo.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTo.Location = New System.Drawing.Point(476, 0)
        Me.lblTo.Name = "lblTo"
        Me.lblTo.Size = New System.Drawing.Size(24, 23)
        Me.lblTo.TabIndex = 2
        Me.lblTo.Text = "To"
        Me.lblTo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dtpFrom
        '
        Me.dtpFrom.CustomFormat = "dd/MM/yyyy"
        Me.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpFrom.Location = New System.Drawing.Point(385, 3)
        Me.dtpFrom.Name = "dtpFrom"
        Me.dtpFrom.Size = New System.Drawing.Size(85, 20)
        Me.dtpFrom.TabIndex = 3
        '
        'lblFrom
        '
        Me.lblFrom.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFrom.Location = New System.Drawing.Point(331, 0)
        Me.lblFrom.Name = "lblFrom"
        Me.lblFrom.Size = New System.Drawing.Size(48, 23)
        Me.lblFrom.TabIndex = 4
        Me.lblFrom.Text = "From"
        Me.lblFrom.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tab
        '
        Me.tab.Controls.Add(Me.tbPage1)
        Me.tab.Controls.Add(Me.tbPage3)
        Me.tab.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tab.Location = New System.Drawing.Point(0, 27)
        Me.tab.Margin = New System.Windows.Forms.Padding(0)
        Me.tab.Name = "tab"
        Me.tab.SelectedIndex = 0
        Me.tab.Size = New System.Drawing.Size(517, 475)
        Me.tab.TabIndex = 1
        '
        'tbPage1
        '
        Me.tbPage1.Controls.Add(Me.grdData1)
        Me.tbPage1.Location = New System.Drawing.Point(4, 24)
        Me.tbPage1.Margin = New System.Windows.Forms.Padding(0)
        Me.tbPage1.Name = "tbPage1"
        Me.tbPage1.Size = New System.Drawing.Size(509, 447)
        Me.tbPage1.TabIndex = 0
        Me.tbPage1.Text = "Dashboard Data"
        Me.tbPage1.UseVisualStyleBackColor = True
        '
        'grdData1
        '
        Appearance3.BackColor = System.Drawing.Color.FromArgb(CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer), CType(CType(250, Byte), Integer))
        Appearance3.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(223, Byte), Integer), CType(CType(215, Byte), Integer))
        Appearance3.BackGradientStyle = CType(36, Infragistics.Win.GradientStyle)
        Me.grdData1.DisplayLayout.Appearance = Appearance3
        Me.grdData1.DisplayLayout.InterBandSpacing = 10
        Appearance48.BackColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(201, Byte), Integer))
        Appearance48.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.grdData1.DisplayLayout.Override.ActiveCellAppearance = Appearance48
        Appearance49.BackColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(201, Byte), Integer))
        Appearance49.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Appearance49.BackGradientStyle = Infragistics.Win.GradientStyle.VerticalBump
        Me.grdData1.DisplayLayout.Override.ActiveRowCellAppearance = Appearance49
        Me.grdData1.DisplayLayout.Override.AllowAddNew = Infragistics.Win.UltraWinGrid.AllowAddNew.No
        Me.grdData1.DisplayLayout.Override.AllowDelete = Infragistics.Win.DefaultableBoolean.[False]
        Me.grdData1.DisplayLayout.Override.AllowRowSummaries = Infragistics.Win.UltraWinGrid.AllowRowSummaries.True
        Me.grdData1.DisplayLayout.Override.AllowUpdate = Infragistics.Win.DefaultableBoolean.[False]
        Appearance41.BackColor = System.Drawing.Color.Transparent
        Me.grdData1.DisplayLayout.Override.CardAreaAppearance = Appearance41
        Me.grdData1.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.grdData1.DisplayLayout.Override.ColumnAutoSizeMode = Infragistics.Win.UltraWinGrid.ColumnAutoSizeMode.AllRowsInBand
        Appearance51.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(162, Byte), Integer), CType(CType(79, Byte), Integer))
        Appearance51.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(162, Byte), Integer), CType(CType(79, Byte), Integer))
        Appearance51.BackGradientStyle = Infragistics.Win.GradientStyle.VerticalBump
        Appearance51.ForeColor = System.Drawing.Color.Black
        Appearance51.TextHAlignAsString = "Left"
        Appearance51.ThemedElementAlpha = Infragistics.Win.Alpha.UseAlphaLevel
        Me.grdData1.DisplayLayout.Override.HeaderAppearance = Appearance51
        Me.grdData1.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortSingle
        Me.grdData1.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance44.BorderColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(131, Byte), Integer))
        Me.grdData1.DisplayLayout.Override.RowAppearance = Appearance44
        Appearance2.BackColor = System.Drawing.Color.FromArgb(CType(CType(233, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(199, Byte), Integer))
        Appearance2.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(131, Byte), Integer))
        Appearance2.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Me.grdData1.DisplayLayout.Override.RowSelectorAppearance = Appearance2
        Me.grdData1.DisplayLayout.Override.RowSelectorWidth = 12
        Me.grdData1.DisplayLayout.Override.RowSpacingBefore = 2
        Appearance1.BackColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(131, Byte), Integer))
        Appearance1.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(233, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(199, Byte), Integer))
        Appearance1.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance1.ForeColor = System.Drawing.Color.Black
        Me.grdData1.DisplayLayout.Override.SelectedRowAppearance = Appearance1
        Me.grdData1.DisplayLayout.Override.SelectTypeCell = Infragistics.Win.UltraWinGrid.SelectType.None
        Me.grdData1.DisplayLayout.Override.SelectTypeCol = Infragistics.Win.UltraWinGrid.SelectType.None
        Me.grdData1.DisplayLayout.RowConnectorColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(131, Byte), Integer))
        Me.grdData1.DisplayLayout.RowConnectorStyle = Infragistics.Win.UltraWinGrid.RowConnectorStyle.Solid
        Me.grdData1.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.grdData1.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.grdData1.DisplayLayout.TabNavigation = Infragistics.Win.UltraWinGrid.TabNavigation.NextControl
        Me.grdData1.DisplayLayout.ViewStyle = Infragistics.Win.UltraWinGrid.ViewStyle.SingleBand
        Me.grdData1.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grdData1.Location = New System.Drawing.Point(0, 0)
        Me.grdData1.Name = "grdData1"
        Me.grdData1.Size = New System.Drawing.Size(486, 80)
        Me.grdData1.TabIndex = 0
        '
        'tbPage3
        '
        Me.tbPage3.Controls.Add(Me.web)
        Me.tbPage3.Location = New System.Drawing.Point(4, 24)
        Me.tbPage3.Name = "tbPage3"
        Me.tbPage3.Size = New System.Drawing.Size(509, 447)
        Me.tbPage3.TabIndex = 2
        Me.tbPage3.Text = "View Chart"
        Me.tbPage3.UseVisualStyleBackColor = True
        '
        'web
        '
        Me.web.Dock = System.Windows.Forms.DockStyle.Fill
        Me.web.Location = New System.Drawing.Point(0, 0)
        Me.web.MinimumSize = New System.Drawing.Size(20, 20)
        Me.web.Name = "web"
        Me.web.ScrollBarsEnabled = False
        Me.web.Size = New System.Drawing.Size(509, 447)
        Me.web.TabIndex = 0
        '
        'flpExp
        '
        Me.flpExp.BackColor = System.Drawing.Color.White
        Me.flpExp.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.flpExp.Controls.Add(Me.ExpBar)
        Me.flpExp.Dock = System.Windows.Forms.DockStyle.Left
        Me.flpExp.Location = New System.Drawing.Point(0, 36)
        Me.flpExp.Name = "flpExp"
        Me.flpExp.Size = New System.Drawing.Size(206, 563)
        Me.flpExp.TabIndex = 0
        '
        'ExpBar
        '
        Me.ExpBar.AcceptsFocus = Infragistics.Win.DefaultableBoolean.[True]
        Appearance47.BackColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(223, Byte), Integer), CType(CType(215, Byte), Integer))
        Appearance47.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer), CType(CType(250, Byte), Integer))
        Appearance47.BackColorDisabled = System.Drawing.Color.White
        Appearance47.BackColorDisabled2 = System.Drawing.Color.White
        Appearance47.BackGradientStyle = Infragistics.Win.GradientStyle.ForwardDiagonal
        Me.ExpBar.Appearance = Appearance47
        Me.ExpBar.BorderStyle = CType(10, Infragistics.Win.UIElementBorderStyle)
        Me.ExpBar.ColumnSpacing = 0
        Me.ExpBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.ExpBar.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Appearance38.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(162, Byte), Integer), CType(CType(79, Byte), Integer))
        Appearance38.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(0, Byte), Integer))
        Appearance38.BackGradientStyle = Infragistics.Win.GradientStyle.HorizontalBump
        Me.ExpBar.GroupSettings.AppearancesLarge.ActiveAppearance = Appearance38
        Appearance43.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(162, Byte), Integer), CType(CType(79, Byte), Integer))
        Appearance43.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(0, Byte), Integer))
        Appearance43.BackGradientStyle = CType(12, Infragistics.Win.GradientStyle)
        Me.ExpBar.GroupSettings.AppearancesLarge.ActiveHeaderAppearance = Appearance43
        Appearance35.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(162, Byte), Integer), CType(CType(79, Byte), Integer))
        Appearance35.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(0, Byte), Integer))
        Appearance35.BackGradientStyle = Infragistics.Win.GradientStyle.VerticalBump
        Me.ExpBar.GroupSettings.AppearancesLarge.Appearance = Appearance35
        Appearance15.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(162, Byte), Integer), CType(CType(79, Byte), Integer))
        Appearance15.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(3, Byte), Integer))
        Appearance15.BackColorDisabled = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(169, Byte), Integer), CType(CType(73, Byte), Integer))
        Appearance15.BackColorDisabled2 = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(169, Byte), Integer), CType(CType(73, Byte), Integer))
        Appearance15.BackGradientStyle = Infragistics.Win.GradientStyle.VerticalBump
        Me.ExpBar.GroupSettings.AppearancesLarge.HeaderAppearance = Appearance15
        Appearance5.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(169, Byte), Integer), CType(CType(73, Byte), Integer))
        Appearance5.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(0, Byte), Integer))
        Appearance5.BackGradientStyle = Infragistics.Win.GradientStyle.HorizontalBump
        Me.ExpBar.GroupSettings.AppearancesLarge.HeaderHotTrackAppearance = Appearance5
        Appearance6.BackColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(201, Byte), Integer))
        Appearance6.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(201, Byte), Integer))
        Appearance6.BackGradientStyle = Infragistics.Win.GradientStyle.VerticalBump
        Me.ExpBar.GroupSettings.AppearancesLarge.ItemAreaAppearance = Appearance6
        Appearance4.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(162, Byte), Integer), CType(CType(79, Byte), Integer))
        Appearance4.BackColor2 = System.Drawing.Color.White
        Appearance4.BackGradientStyle = CType(8, Infragistics.Win.GradientStyle)
        Appearance4.BackHatchStyle = Infragistics.Win.BackHatchStyle.DiagonalBrick
        Appearance4.BorderColor = System.Drawing.Color.PaleGreen
        Appearance4.BorderColor2 = System.Drawing.Color.DeepSkyBlue
        Appearance4.BorderColor3DBase = System.Drawing.SystemColors.InactiveCaption
        Me.ExpBar.GroupSettings.AppearancesSmall.Appearance = Appearance4
        Me.ExpBar.GroupSettings.BorderStyleItemArea = Infragistics.Win.UIElementBorderStyle.None
        Me.ExpBar.GroupSettings.HeaderButtonStyle = Infragistics.Win.UIElementButtonStyle.FlatBorderless
        Me.ExpBar.GroupSettings.HotTracking = Infragistics.Win.DefaultableBoolean.[True]
        Me.ExpBar.GroupSettings.ItemAreaInnerMargins.Bottom = 0
        Me.ExpBar.GroupSettings.ItemAreaInnerMargins.Left = 0
        Me.ExpBar.GroupSettings.ItemAreaInnerMargins.Right = 0
        Me.ExpBar.GroupSettings.ItemAreaInnerMargins.Top = 0
        Me.ExpBar.GroupSettings.ItemAreaOuterMargins.Bottom = 0
        Me.ExpBar.GroupSettings.ItemAreaOuterMargins.Left = 0
        Me.ExpBar.GroupSettings.ItemAreaOuterMargins.Right = 0
        Me.ExpBar.GroupSettings.ItemAreaOuterMargins.Top = 0
        Me.ExpBar.GroupSettings.ShowInkButton = Infragistics.Win.ShowInkButton.UseControlDefault
        Me.ExpBar.GroupSpacing = 5
        Appearance7.BackColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(201, Byte), Integer))
        Appearance7.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Appearance7.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Me.ExpBar.ItemSettings.AppearancesSmall.Appearance = Appearance7
        Me.ExpBar.ItemSettings.HotTrackStyle = Infragistics.Win.UltraWinExplorerBar.ItemHotTrackStyle.Underline
        Me.ExpBar.ItemSettings.Indent = 0
        Me.ExpBar.ItemSettings.ShowInkButton = Infragistics.Win.ShowInkButton.UseControlDefault
        Me.ExpBar.ItemSettings.UseDefaultImage = Infragistics.Win.DefaultableBoolean.[False]
        Me.ExpBar.Location = New System.Drawing.Point(0, 0)
        Me.ExpBar.Margin = New System.Windows.Forms.Padding(0)
        Me.ExpBar.Name = "ExpBar"
        ScrollBarLook1.ViewStyle = Infragistics.Win.UltraWinScrollBar.ScrollBarViewStyle.Office2003
        Me.ExpBar.ScrollBarLook = ScrollBarLook1
        Me.ExpBar.Size = New System.Drawing.Size(175, 230)
        Me.ExpBar.TabIndex = 0
        Me.ExpBar.UseLargeGroupHeaderImages = Infragistics.Win.DefaultableBoolean.[True]
        Me.ExpBar.UseOsThemes = Infragistics.Win.DefaultableBoolean.[True]
        Me.ExpBar.ViewStyle = Infragistics.Win.UltraWinExplorerBar.UltraExplorerBarViewStyle.XP
        '
        'flpHead
        '
        Me.flpHead.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.flpHead.Controls.Add(Me.lblFormHead)
        Me.flpHead.Dock = System.Windows.Forms.DockStyle.Top
        Me.flpHead.Location = New System.Drawing.Point(0, 0)
        Me.flpHead.Name = "flpHead"
        Me.flpHead.Size = New System.Drawing.Size(807, 36)
        Me.flpHead.TabIndex = 2
        '
        'lblFormHead
        '
        Appearance8.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(162, Byte), Integer), CType(CType(79, Byte), Integer))
        Appearance8.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(3, Byte), Integer))
        Appearance8.BackColorDisabled = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(118, Byte), Integer), CType(CType(41, Byte), Integer))
        Appearance8.BackColorDisabled2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(118, Byte), Integer), CType(CType(41, Byte), Integer))
        Appearance8.BackGradientStyle = Infragistics.Win.GradientStyle.VerticalBump
        Appearance8.BorderColor = System.Drawing.Color.Black
        Appearance8.BorderColor2 = System.Drawing.Color.Black
        Appearance8.BorderColor3DBase = System.Drawing.Color.Black
        Appearance8.TextHAlignAsString = "Center"
        Appearance8.TextVAlignAsString = "Middle"
        Appearance8.ThemedElementAlpha = Infragistics.Win.Alpha.UseAlphaLevel
        Me.lblFormHead.Appearance = Appearance8
        Me.lblFormHead.BorderStyleInner = CType(15, Infragistics.Win.UIElementBorderStyle)
        Me.lblFormHead.BorderStyleOuter = CType(13, Infragistics.Win.UIElementBorderStyle)
        Me.lblFormHead.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Appearance9.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(118, Byte), Integer), CType(CType(41, Byte), Integer))
        Appearance9.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(3, Byte), Integer))
        Appearance9.BackColorAlpha = Infragistics.Win.Alpha.UseAlphaLevel
        Appearance9.BackColorDisabled = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(118, Byte), Integer), CType(CType(41, Byte), Integer))
        Appearance9.BackColorDisabled2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(118, Byte), Integer), CType(CType(41, Byte), Integer))
        Appearance9.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance9.BackGradientStyle = Infragistics.Win.GradientStyle.RadialPath
        Appearance9.BorderColor = System.Drawing.Color.Black
        Appearance9.BorderColor2 = System.Drawing.Color.Black
        Appearance9.BorderColor3DBase = System.Drawing.Color.Black
        Me.lblFormHead.HotTrackAppearance = Appearance9
        Me.lblFormHead.Location = New System.Drawing.Point(0, 0)
        Me.lblFormHead.Margin = New System.Windows.Forms.Padding(0, 0, 3, 3)
        Me.lblFormHead.Name = "lblFormHead"
        Me.lblFormHead.Size = New System.Drawing.Size(279, 30)
        Me.lblFormHead.TabIndex = 6
        Me.lblFormHead.Text = "Form Head"
        '
        'frmDashboard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(811, 581)
        Me.Controls.Add(Me.pnlMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDashboard"
        Me.Text = "Business Intelligence"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlMain.ResumeLayout(False)
        Me.flpRight.ResumeLayout(False)
        Me.flpCond.ResumeLayout(False)
        Me.tab.ResumeLayout(False)
        Me.tbPage1.ResumeLayout(False)
        CType(Me.grdData1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbPage3.ResumeLayout(False)
        Me.flpExp.ResumeLayout(False)
        CType(Me.ExpBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.flpHead.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents flpExp As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents ExpBar As Infragistics.Win.UltraWinExplorerBar.UltraExplorerBar
    Friend WithEvents flpHead As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents flpRight As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents flpCond As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents tab As System.Windows.Forms.TabControl
    Friend WithEvents tbPage1 As System.Windows.Forms.TabPage
    Friend WithEvents dtpTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblTo As System.Windows.Forms.Label
    Friend WithEvents dtpFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblFrom As System.Windows.Forms.Label
    Friend WithEvents tbPage3 As System.Windows.Forms.TabPage
    Friend WithEvents grdData1 As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents web As System.Windows.Forms.WebBrowser
    Friend WithEvents lblFormHead As Infragistics.Win.Misc.UltraLabel

End Class
