Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim Appearance32 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance33 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance34 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance35 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance36 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance37 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance38 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance9 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance10 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance11 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance12 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance4 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance5 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance6 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance7 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance8 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance13 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance14 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance15 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance16 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance17 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance18 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance19 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance20 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance21 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Me.PANEL = New System.Windows.Forms.Panel
        Me.CmdConsolidate = New Infragistics.Win.Misc.UltraButton
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmbMonth = New System.Windows.Forms.ComboBox
        Me.picWebSite = New System.Windows.Forms.PictureBox
        Me.picVat = New System.Windows.Forms.PictureBox
        Me.pbMain = New System.Windows.Forms.ProgressBar
        Me.cmdVatSettings = New Infragistics.Win.Misc.UltraButton
        Me.PgAnneX = New System.Windows.Forms.ProgressBar
        Me.DtGrid = New Infragistics.Win.UltraWinGrid.UltraGrid
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmdClose = New Infragistics.Win.Misc.UltraButton
        Me.cmdVatsummary = New Infragistics.Win.Misc.UltraButton
        Me.dtpTo = New System.Windows.Forms.DateTimePicker
        Me.dtpFrom = New System.Windows.Forms.DateTimePicker
        Me.cmdExport = New Infragistics.Win.Misc.UltraButton
        Me.grd = New Infragistics.Win.UltraWinGrid.UltraGrid
        Me.UGExcelExporter = New Infragistics.Win.UltraWinGrid.ExcelExport.UltraGridExcelExporter(Me.components)
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.PANEL.SuspendLayout()
        CType(Me.picWebSite, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picVat, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DtGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PANEL
        '
        Me.PANEL.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.PANEL.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(243, Byte), Integer), CType(CType(243, Byte), Integer))
        Me.PANEL.Controls.Add(Me.CmdConsolidate)
        Me.PANEL.Controls.Add(Me.Label1)
        Me.PANEL.Controls.Add(Me.cmbMonth)
        Me.PANEL.Controls.Add(Me.picWebSite)
        Me.PANEL.Controls.Add(Me.picVat)
        Me.PANEL.Controls.Add(Me.pbMain)
        Me.PANEL.Controls.Add(Me.cmdVatSettings)
        Me.PANEL.Controls.Add(Me.PgAnneX)
        Me.PANEL.Controls.Add(Me.DtGrid)
        Me.PANEL.Controls.Add(Me.Label3)
        Me.PANEL.Controls.Add(Me.Label6)
        Me.PANEL.Controls.Add(Me.cmdClose)
        Me.PANEL.Controls.Add(Me.cmdVatsummary)
        Me.PANEL.Controls.Add(Me.dtpTo)
        Me.PANEL.Controls.Add(Me.dtpFrom)
        Me.PANEL.Controls.Add(Me.cmdExport)
        Me.PANEL.Controls.Add(Me.grd)
        Me.PANEL.Location = New System.Drawing.Point(11, 9)
        Me.PANEL.Name = "PANEL"
        Me.PANEL.Size = New System.Drawing.Size(732, 391)
        Me.PANEL.TabIndex = 0
        '
        'CmdConsolidate
        '
        Me.CmdConsolidate.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CmdConsolidate.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdConsolidate.Location = New System.Drawing.Point(349, 357)
        Me.CmdConsolidate.Name = "CmdConsolidate"
        Me.CmdConsolidate.Size = New System.Drawing.Size(210, 31)
        Me.CmdConsolidate.TabIndex = 48
        Me.CmdConsolidate.Text = "&Consolidated VAT report"
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label1.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(4, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 21)
        Me.Label1.TabIndex = 47
        Me.Label1.Text = "Select Month"
        '
        'cmbMonth
        '
        Me.cmbMonth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMonth.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbMonth.FormattingEnabled = True
        Me.cmbMonth.Location = New System.Drawing.Point(106, 5)
        Me.cmbMonth.Name = "cmbMonth"
        Me.cmbMonth.Size = New System.Drawing.Size(179, 24)
        Me.cmbMonth.TabIndex = 0
        '
        'picWebSite
        '
        Me.picWebSite.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picWebSite.Image = Global.VATGenerator.My.Resources.Resources.Web
        Me.picWebSite.Location = New System.Drawing.Point(693, 0)
        Me.picWebSite.Name = "picWebSite"
        Me.picWebSite.Size = New System.Drawing.Size(32, 32)
        Me.picWebSite.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picWebSite.TabIndex = 44
        Me.picWebSite.TabStop = False
        '
        'picVat
        '
        Me.picVat.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picVat.Image = Global.VATGenerator.My.Resources.Resources.VAT1
        Me.picVat.Location = New System.Drawing.Point(655, 0)
        Me.picVat.Name = "picVat"
        Me.picVat.Size = New System.Drawing.Size(32, 32)
        Me.picVat.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picVat.TabIndex = 43
        Me.picVat.TabStop = False
        '
        'pbMain
        '
        Me.pbMain.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.pbMain.Location = New System.Drawing.Point(3, 340)
        Me.pbMain.Name = "pbMain"
        Me.pbMain.Size = New System.Drawing.Size(719, 12)
        Me.pbMain.TabIndex = 42
        Me.pbMain.Visible = False
        '
        'cmdVatSettings
        '
        Me.cmdVatSettings.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdVatSettings.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdVatSettings.Location = New System.Drawing.Point(0, 357)
        Me.cmdVatSettings.Name = "cmdVatSettings"
        Me.cmdVatSettings.Size = New System.Drawing.Size(77, 31)
        Me.cmdVatSettings.TabIndex = 6
        Me.cmdVatSettings.Text = "Setup"
        '
        'PgAnneX
        '
        Me.PgAnneX.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.PgAnneX.Location = New System.Drawing.Point(3, 339)
        Me.PgAnneX.Name = "PgAnneX"
        Me.PgAnneX.Size = New System.Drawing.Size(716, 12)
        Me.PgAnneX.TabIndex = 40
        Me.PgAnneX.Visible = False
        '
        'DtGrid
        '
        Me.DtGrid.Anchor = System.Windows.Forms.AnchorStyles.None
        Appearance32.BackColor = System.Drawing.SystemColors.Window
        Appearance32.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.DtGrid.DisplayLayout.Appearance = Appearance32
        Me.DtGrid.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.DtGrid.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance33.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance33.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance33.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance33.BorderColor = System.Drawing.SystemColors.Window
        Me.DtGrid.DisplayLayout.GroupByBox.Appearance = Appearance33
        Appearance34.ForeColor = System.Drawing.SystemColors.GrayText
        Me.DtGrid.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance34
        Me.DtGrid.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance35.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance35.BackColor2 = System.Drawing.SystemColors.Control
        Appearance35.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance35.ForeColor = System.Drawing.SystemColors.GrayText
        Me.DtGrid.DisplayLayout.GroupByBox.PromptAppearance = Appearance35
        Me.DtGrid.DisplayLayout.MaxColScrollRegions = 1
        Me.DtGrid.DisplayLayout.MaxRowScrollRegions = 1
        Appearance36.BackColor = System.Drawing.SystemColors.Window
        Appearance36.ForeColor = System.Drawing.SystemColors.ControlText
        Me.DtGrid.DisplayLayout.Override.ActiveCellAppearance = Appearance36
        Appearance37.BackColor = System.Drawing.SystemColors.Highlight
        Appearance37.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.DtGrid.DisplayLayout.Override.ActiveRowAppearance = Appearance37
        Me.DtGrid.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.DtGrid.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance38.BackColor = System.Drawing.SystemColors.Window
        Me.DtGrid.DisplayLayout.Override.CardAreaAppearance = Appearance38
        Appearance1.BorderColor = System.Drawing.Color.Silver
        Appearance1.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.DtGrid.DisplayLayout.Override.CellAppearance = Appearance1
        Me.DtGrid.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.DtGrid.DisplayLayout.Override.CellPadding = 0
        Appearance2.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(156, Byte), Integer), CType(CType(10, Byte), Integer))
        Me.DtGrid.DisplayLayout.Override.FixedHeaderAppearance = Appearance2
        Appearance3.BackColor = System.Drawing.SystemColors.Control
        Appearance3.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance3.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance3.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance3.BorderColor = System.Drawing.SystemColors.Window
        Me.DtGrid.DisplayLayout.Override.GroupByRowAppearance = Appearance3
        Appearance9.BackColor = System.Drawing.Color.LightSteelBlue
        Appearance9.BackColor2 = System.Drawing.Color.LightSlateGray
        Appearance9.TextHAlignAsString = "Left"
        Me.DtGrid.DisplayLayout.Override.HeaderAppearance = Appearance9
        Me.DtGrid.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.DtGrid.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.XPThemed
        Appearance10.BackColor = System.Drawing.SystemColors.Window
        Appearance10.BorderColor = System.Drawing.Color.Silver
        Me.DtGrid.DisplayLayout.Override.RowAppearance = Appearance10
        Me.DtGrid.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance11.BackColor = System.Drawing.Color.White
        Me.DtGrid.DisplayLayout.Override.SelectedRowAppearance = Appearance11
        Me.DtGrid.DisplayLayout.Override.SelectTypeCell = Infragistics.Win.UltraWinGrid.SelectType.[Single]
        Me.DtGrid.DisplayLayout.Override.SelectTypeCol = Infragistics.Win.UltraWinGrid.SelectType.None
        Me.DtGrid.DisplayLayout.Override.SelectTypeRow = Infragistics.Win.UltraWinGrid.SelectType.None
        Appearance12.BackColor = System.Drawing.SystemColors.ControlLight
        Me.DtGrid.DisplayLayout.Override.TemplateAddRowAppearance = Appearance12
        Me.DtGrid.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.DtGrid.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.DtGrid.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.DtGrid.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DtGrid.Location = New System.Drawing.Point(2, 36)
        Me.DtGrid.Name = "DtGrid"
        Me.DtGrid.Size = New System.Drawing.Size(723, 301)
        Me.DtGrid.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label3.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label3.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(473, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(19, 21)
        Me.Label3.TabIndex = 39
        Me.Label3.Text = "To"
        '
        'Label6
        '
        Me.Label6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label6.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label6.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(291, 9)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(43, 21)
        Me.Label6.TabIndex = 38
        Me.Label6.Text = "Period"
        '
        'cmdVatsummary
        '
        Me.cmdVatsummary.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdVatsummary.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdVatsummary.Location = New System.Drawing.Point(226, 357)
        Me.cmdVatsummary.Name = "cmdVatsummary"
        Me.cmdVatsummary.Size = New System.Drawing.Size(117, 31)
        Me.cmdVatsummary.TabIndex = 49
        Me.cmdVatsummary.Text = "VAT &Summary"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdClose.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.Location = New System.Drawing.Point(652, 357)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(77, 31)
        Me.cmdClose.TabIndex = 5
        Me.cmdClose.Text = "&Close"
        '
        'dtpTo
        '
        Me.dtpTo.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.dtpTo.CustomFormat = "dd-MM-yyyy"
        Me.dtpTo.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpTo.Location = New System.Drawing.Point(498, 6)
        Me.dtpTo.Name = "dtpTo"
        Me.dtpTo.Size = New System.Drawing.Size(116, 23)
        Me.dtpTo.TabIndex = 2
        '
        'dtpFrom
        '
        Me.dtpFrom.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.dtpFrom.CustomFormat = "dd-MM-yyyy"
        Me.dtpFrom.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpFrom.Location = New System.Drawing.Point(339, 6)
        Me.dtpFrom.Name = "dtpFrom"
        Me.dtpFrom.Size = New System.Drawing.Size(125, 23)
        Me.dtpFrom.TabIndex = 1
        '
        'cmdExport
        '
        Me.cmdExport.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdExport.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdExport.Location = New System.Drawing.Point(565, 357)
        Me.cmdExport.Name = "cmdExport"
        Me.cmdExport.Size = New System.Drawing.Size(77, 31)
        Me.cmdExport.TabIndex = 4
        Me.cmdExport.Text = "&Generate"
        '
        'grd
        '
        Me.grd.Anchor = System.Windows.Forms.AnchorStyles.None
        Appearance4.BackColor = System.Drawing.SystemColors.Window
        Appearance4.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.grd.DisplayLayout.Appearance = Appearance4
        Me.grd.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.grd.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance5.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance5.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance5.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance5.BorderColor = System.Drawing.SystemColors.Window
        Me.grd.DisplayLayout.GroupByBox.Appearance = Appearance5
        Appearance6.ForeColor = System.Drawing.SystemColors.GrayText
        Me.grd.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance6
        Me.grd.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance7.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance7.BackColor2 = System.Drawing.SystemColors.Control
        Appearance7.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance7.ForeColor = System.Drawing.SystemColors.GrayText
        Me.grd.DisplayLayout.GroupByBox.PromptAppearance = Appearance7
        Me.grd.DisplayLayout.MaxColScrollRegions = 1
        Me.grd.DisplayLayout.MaxRowScrollRegions = 1
        Appearance8.BackColor = System.Drawing.SystemColors.Window
        Appearance8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.grd.DisplayLayout.Override.ActiveCellAppearance = Appearance8
        Appearance13.BackColor = System.Drawing.SystemColors.Highlight
        Appearance13.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.DisplayLayout.Override.ActiveRowAppearance = Appearance13
        Me.grd.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.grd.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance14.BackColor = System.Drawing.SystemColors.Window
        Me.grd.DisplayLayout.Override.CardAreaAppearance = Appearance14
        Appearance15.BorderColor = System.Drawing.Color.Silver
        Appearance15.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.grd.DisplayLayout.Override.CellAppearance = Appearance15
        Me.grd.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.grd.DisplayLayout.Override.CellPadding = 0
        Appearance16.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(156, Byte), Integer), CType(CType(10, Byte), Integer))
        Me.grd.DisplayLayout.Override.FixedHeaderAppearance = Appearance16
        Appearance17.BackColor = System.Drawing.SystemColors.Control
        Appearance17.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance17.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance17.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance17.BorderColor = System.Drawing.SystemColors.Window
        Me.grd.DisplayLayout.Override.GroupByRowAppearance = Appearance17
        Appearance18.BackColor = System.Drawing.Color.LightSteelBlue
        Appearance18.BackColor2 = System.Drawing.Color.LightSlateGray
        Appearance18.TextHAlignAsString = "Left"
        Me.grd.DisplayLayout.Override.HeaderAppearance = Appearance18
        Me.grd.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.grd.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.XPThemed
        Appearance19.BackColor = System.Drawing.SystemColors.Window
        Appearance19.BorderColor = System.Drawing.Color.Silver
        Me.grd.DisplayLayout.Override.RowAppearance = Appearance19
        Me.grd.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance20.BackColor = System.Drawing.Color.White
        Me.grd.DisplayLayout.Override.SelectedRowAppearance = Appearance20
        Me.grd.DisplayLayout.Override.SelectTypeCell = Infragistics.Win.UltraWinGrid.SelectType.[Single]
        Me.grd.DisplayLayout.Override.SelectTypeCol = Infragistics.Win.UltraWinGrid.SelectType.None
        Me.grd.DisplayLayout.Override.SelectTypeRow = Infragistics.Win.UltraWinGrid.SelectType.None
        Appearance21.BackColor = System.Drawing.SystemColors.ControlLight
        Me.grd.DisplayLayout.Override.TemplateAddRowAppearance = Appearance21
        Me.grd.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.grd.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.grd.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.grd.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grd.Location = New System.Drawing.Point(160, 176)
        Me.grd.Name = "grd"
        Me.grd.Size = New System.Drawing.Size(220, 122)
        Me.grd.TabIndex = 46
        Me.grd.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(243, Byte), Integer), CType(CType(243, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(744, 412)
        Me.Controls.Add(Me.PANEL)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Vat forms & E-filling"
        Me.PANEL.ResumeLayout(False)
        Me.PANEL.PerformLayout()
        CType(Me.picWebSite, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picVat, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DtGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
