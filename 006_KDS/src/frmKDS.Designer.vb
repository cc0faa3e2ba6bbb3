Imports System.Data.SqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmKDS
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every control field stays Nothing until InitializeComponent has run.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base Form is disposed even if disposing the component list
        ' throws.
        Try
            ' When disposing is False the call comes from the finalizer, so the managed components
            ' are not touched.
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
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblheader = New System.Windows.Forms.Label()
        Me.cmdRefresh = New System.Windows.Forms.Button()
        Me.tabDescription = New System.Windows.Forms.TabControl()
        Me.TabPageNew = New System.Windows.Forms.TabPage()
        Me.DataGridNew = New System.Windows.Forms.DataGridView()
        Me.TagPageProcess = New System.Windows.Forms.TabPage()
        Me.DataGridProcess = New System.Windows.Forms.DataGridView()
        Me.TabPageReady = New System.Windows.Forms.TabPage()
        Me.DataGridReady = New System.Windows.Forms.DataGridView()
        Me.TimerRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.Lbl_Time_Status = New System.Windows.Forms.Label()
        Me.lblsecondCaption = New System.Windows.Forms.Label()
        Me.lblSecondsValue = New System.Windows.Forms.Label()
        Me.lblsecondsCaption2 = New System.Windows.Forms.Label()
        Me.lblBlue = New System.Windows.Forms.Label()
        Me.lblBlueCaption = New System.Windows.Forms.Label()
        Me.lblRed = New System.Windows.Forms.Label()
        Me.lblRedCaption = New System.Windows.Forms.Label()
        Me.lblBrown = New System.Windows.Forms.Label()
        Me.lblBrownCaption = New System.Windows.Forms.Label()
        Me.cboCategory = New System.Windows.Forms.ComboBox()
        Me.cboSearch = New System.Windows.Forms.ComboBox()
        Me.lblCategoryCode = New System.Windows.Forms.Label()
        Me.btnSearch = New System.Windows.Forms.Button()
        Me.lblCategory = New System.Windows.Forms.Label()
        Me.cboSearchData = New System.Windows.Forms.ComboBox()
        Me.cboMainOrderType = New System.Windows.Forms.ComboBox()
        Me.cboSubOrderType = New System.Windows.Forms.ComboBox()
        Me.lblOrderTypeCode = New System.Windows.Forms.Label()
        Me.lblPendingOrder = New System.Windows.Forms.Label()
        Me.lblUnchangedKOT = New System.Windows.Forms.Label()
        Me.tabDescription.SuspendLayout()
        Me.TabPageNew.SuspendLayout()
        CType(Me.DataGridNew, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TagPageProcess.SuspendLayout()
        CType(Me.DataGridProcess, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageReady.SuspendLayout()
        CType(Me.DataGridReady, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.AutoScroll = True
        Me.Panel1.Location = New System.Drawing.Point(168, 101)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(497, 260)
        Me.Panel1.TabIndex = 0
        '
        'lblheader
        '
        Me.lblheader.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblheader.Location = New System.Drawing.Point(0, 0)
        Me.lblheader.Name = "lblheader"
        Me.lblheader.Size = New System.Drawing.Size(1048, 24)
        Me.lblheader.TabIndex = 1
        Me.lblheader.Text = "Label"
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Location = New System.Drawing.Point(38, 68)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(54, 24)
        Me.cmdRefresh.TabIndex = 2
        Me.cmdRefresh.Text = "Refresh"
        Me.cmdRefresh.UseVisualStyleBackColor = True
        '
        'tabDescription
        '
        Me.tabDescription.Controls.Add(Me.TabPageNew)
        Me.tabDescription.Controls.Add(Me.TagPageProcess)
        Me.tabDescription.Controls.Add(Me.TabPageReady)
        Me.tabDescription.ItemSize = New System.Drawing.Size(180, 18)
        Me.tabDescription.Location = New System.Drawing.Point(741, 182)
        Me.tabDescription.Name = "tabDescription"
        Me.tabDescription.SelectedIndex = 0
        Me.tabDescription.Size = New System.Drawing.Size(240, 111)
        Me.tabDescription.TabIndex = 4
        Me.tabDescription.Visible = False
        '
        'TabPageNew
        '
        Me.TabPageNew.Controls.Add(Me.DataGridNew)
        Me.TabPageNew.Location = New System.Drawing.Point(4, 22)
        Me.TabPageNew.Name = "TabPageNew"
        Me.TabPageNew.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageNew.Size = New System.Drawing.Size(232, 85)
        Me.TabPageNew.TabIndex = 0
        Me.TabPageNew.Text = "New"
        Me.TabPageNew.UseVisualStyleBackColor = True
        '
        'DataGridNew
        '
        Me.DataGridNew.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridNew.Location = New System.Drawing.Point(31, 17)
        Me.DataGridNew.Name = "DataGridNew"
        Me.DataGridNew.Size = New System.Drawing.Size(82, 45)
        Me.DataGridNew.TabIndex = 0
        '
        'TagPageProcess
        '
        Me.TagPageProcess.Controls.Add(Me.DataGridProcess)
        Me.TagPageProcess.Location = New System.Drawing.Point(4, 22)
        Me.TagPageProcess.Name = "TagPageProcess"
        Me.TagPageProcess.Padding = New System.Windows.Forms.Padding(3)
        Me.TagPageProcess.Size = New System.Drawing.Size(232, 85)
        Me.TagPageProcess.TabIndex = 1
        Me.TagPageProcess.Text = "Process"
        Me.TagPageProcess.UseVisualStyleBackColor = True
        '
        'DataGridProcess
        '
        Me.DataGridProcess.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataGridProcess.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridProcess.Location = New System.Drawing.Point(18, 13)
        Me.DataGridProcess.Name = "DataGridProcess"
        Me.DataGridProcess.Size = New System.Drawing.Size(110, 54)
        Me.DataGridProcess.TabIndex = 0
        '
        'TabPageReady
        '
        Me.TabPageReady.Controls.Add(Me.DataGridReady)
        Me.TabPageReady.Location = New System.Drawing.Point(4, 22)
        Me.TabPageReady.Name = "TabPageReady"
        Me.TabPageReady.Size = New System.Drawing.Size(232, 85)
        Me.TabPageReady.TabIndex = 2
        Me.TabPageReady.Text = "Ready"
        Me.TabPageReady.UseVisualStyleBackColor = True
        '
        'DataGridReady
        '
        Me.DataGridReady.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridReady.Location = New System.Drawing.Point(8, 6)
        Me.DataGridReady.Name = "DataGridReady"
        Me.DataGridReady.Size = New System.Drawing.Size(117, 60)
        Me.DataGridReady.TabIndex = 0
        '
        'Lbl_Time_Status
        '
        Me.Lbl_Time_Status.AutoSize = True
        Me.Lbl_Time_Status.Location = New System.Drawing.Point(750, 349)
        Me.Lbl_Time_Status.Name = "Lbl_Time_Status"
        Me.Lbl_Time_Status.Size = New System.Drawing.Size(0, 13)
        Me.Lbl_Time_Status.TabIndex = 5
        '
        'lblsecondCaption
        '
        Me.lblsecondCaption.AutoSize = True
        Me.lblsecondCaption.Location = New System.Drawing.Point(35, 101)
        Me.lblsecondCaption.Name = "lblsecondCaption"
        Me.lblsecondCaption.Size = New System.Drawing.Size(94, 13)
        Me.lblsecondCaption.TabIndex = 6
        Me.lblsecondCaption.Text = "Auto Refresh After"
        Me.lblsecondCaption.Visible = False
        '
        'lblSecondsValue
        '
        Me.lblSecondsValue.AutoSize = True
        Me.lblSecondsValue.Location = New System.Drawing.Point(34, 132)
        Me.lblSecondsValue.Name = "lblSecondsValue"
        Me.lblSecondsValue.Size = New System.Drawing.Size(13, 13)
        Me.lblSecondsValue.TabIndex = 7
        Me.lblSecondsValue.Text = "0"
        Me.lblSecondsValue.Visible = False
        '
        'lblsecondsCaption2
        '
        Me.lblsecondsCaption2.AutoSize = True
        Me.lblsecondsCaption2.Location = New System.Drawing.Point(34, 164)
        Me.lblsecondsCaption2.Name = "lblsecondsCaption2"
        Me.lblsecondsCaption2.Size = New System.Drawing.Size(32, 13)
        Me.lblsecondsCaption2.TabIndex = 8
        Me.lblsecondsCaption2.Text = "Sec.."
        Me.lblsecondsCaption2.Visible = False
        '
        'lblBlue
        '
        Me.lblBlue.AutoSize = True
        Me.lblBlue.Location = New System.Drawing.Point(42, 440)
        Me.lblBlue.Name = "lblBlue"
        Me.lblBlue.Size = New System.Drawing.Size(0, 13)
        Me.lblBlue.TabIndex = 9
        '
        'lblBlueCaption
        '
        Me.lblBlueCaption.AutoSize = True
        Me.lblBlueCaption.Location = New System.Drawing.Point(123, 440)
        Me.lblBlueCaption.Name = "lblBlueCaption"
        Me.lblBlueCaption.Size = New System.Drawing.Size(0, 13)
        Me.lblBlueCaption.TabIndex = 10
        '
        'lblRed
        '
        Me.lblRed.AutoSize = True
        Me.lblRed.Location = New System.Drawing.Point(198, 440)
        Me.lblRed.Name = "lblRed"
        Me.lblRed.Size = New System.Drawing.Size(0, 13)
        Me.lblRed.TabIndex = 11
        '
        'lblRedCaption
        '
        Me.lblRedCaption.AutoSize = True
        Me.lblRedCaption.Location = New System.Drawing.Point(280, 440)
        Me.lblRedCaption.Name = "lblRedCaption"
        Me.lblRedCaption.Size = New System.Drawing.Size(0, 13)
        Me.lblRedCaption.TabIndex = 12
        '
        'lblBrown
        '
        Me.lblBrown.AutoSize = True
        Me.lblBrown.Location = New System.Drawing.Point(425, 435)
        Me.lblBrown.Name = "lblBrown"
        Me.lblBrown.Size = New System.Drawing.Size(0, 13)
        Me.lblBrown.TabIndex = 13
        '
        'lblBrownCaption
        '
        Me.lblBrownCaption.AutoSize = True
        Me.lblBrownCaption.Location = New System.Drawing.Point(513, 435)
        Me.lblBrownCaption.Name = "lblBrownCaption"
        Me.lblBrownCaption.Size = New System.Drawing.Size(0, 13)
        Me.lblBrownCaption.TabIndex = 14
        '
        'cboCategory
        '
        Me.cboCategory.FormattingEnabled = True
        Me.cboCategory.Location = New System.Drawing.Point(191, 7)
        Me.cboCategory.Name = "cboCategory"
        Me.cboCategory.Size = New System.Drawing.Size(143, 21)
        Me.cboCategory.TabIndex = 15
        '
        'cboSearch
        '
        Me.cboSearch.FormattingEnabled = True
        Me.cboSearch.Location = New System.Drawing.Point(488, 7)
        Me.cboSearch.Name = "cboSearch"
        Me.cboSearch.Size = New System.Drawing.Size(121, 21)
        Me.cboSearch.TabIndex = 17
        '
        'lblCategoryCode
        '
        Me.lblCategoryCode.AutoSize = True
        Me.lblCategoryCode.Location = New System.Drawing.Point(533, 53)
        Me.lblCategoryCode.Name = "lblCategoryCode"
        Me.lblCategoryCode.Size = New System.Drawing.Size(0, 13)
        Me.lblCategoryCode.TabIndex = 18
        Me.lblCategoryCode.Visible = False
        '
        'btnSearch
        '
        Me.btnSearch.Location = New System.Drawing.Point(644, 49)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(20, 19)
        Me.btnSearch.TabIndex = 20
        Me.btnSearch.Text = "Go"
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'lblCategory
        '
        Me.lblCategory.AutoSize = True
        Me.lblCategory.Location = New System.Drawing.Point(405, 52)
        Me.lblCategory.Name = "lblCategory"
        Me.lblCategory.Size = New System.Drawing.Size(49, 13)
        Me.lblCategory.TabIndex = 21
        Me.lblCategory.Text = "Category"
        '
        'cboSearchData
        '
        Me.cboSearchData.FormattingEnabled = True
        Me.cboSearchData.Location = New System.Drawing.Point(488, 53)
        Me.cboSearchData.Name = "cboSearchData"
        Me.cboSearchData.Size = New System.Drawing.Size(103, 21)
        Me.cboSearchData.TabIndex = 23
        '
        'cboMainOrderType
        '
        Me.cboMainOrderType.FormattingEnabled = True
        Me.cboMainOrderType.Location = New System.Drawing.Point(712, 7)
        Me.cboMainOrderType.Name = "cboMainOrderType"
        Me.cboMainOrderType.Size = New System.Drawing.Size(77, 21)
        Me.cboMainOrderType.TabIndex = 24
        '
        'cboSubOrderType
        '
        Me.cboSubOrderType.FormattingEnabled = True
        Me.cboSubOrderType.Location = New System.Drawing.Point(823, 10)
        Me.cboSubOrderType.Name = "cboSubOrderType"
        Me.cboSubOrderType.Size = New System.Drawing.Size(76, 21)
        Me.cboSubOrderType.TabIndex = 25
        '
        'lblOrderTypeCode
        '
        Me.lblOrderTypeCode.AutoSize = True
        Me.lblOrderTypeCode.Location = New System.Drawing.Point(713, 52)
        Me.lblOrderTypeCode.Name = "lblOrderTypeCode"
        Me.lblOrderTypeCode.Size = New System.Drawing.Size(0, 13)
        Me.lblOrderTypeCode.TabIndex = 26
        Me.lblOrderTypeCode.Visible = False
        '
        'lblPendingOrder
        '
        Me.lblPendingOrder.AutoSize = True
        Me.lblPendingOrder.Location = New System.Drawing.Point(738, 53)
        Me.lblPendingOrder.Name = "lblPendingOrder"
        Me.lblPendingOrder.Size = New System.Drawing.Size(80, 13)
        Me.lblPendingOrder.TabIndex = 27
        Me.lblPendingOrder.Text = "Pending Orders"
        '
        'lblUnchangedKOT
        '
        Me.lblUnchangedKOT.AutoSize = True
        Me.lblUnchangedKOT.Location = New System.Drawing.Point(751, 97)
        Me.lblUnchangedKOT.Name = "lblUnchangedKOT"
        Me.lblUnchangedKOT.Size = New System.Drawing.Size(58, 13)
        Me.lblUnchangedKOT.TabIndex = 28
        Me.lblUnchangedKOT.Text = "New Order"
        '
        'frmKDS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(1048, 476)
        Me.Controls.Add(Me.lblUnchangedKOT)
        Me.Controls.Add(Me.lblPendingOrder)
        Me.Controls.Add(Me.lblOrderTypeCode)
        Me.Controls.Add(Me.cboSubOrderType)
        Me.Controls.Add(Me.cboMainOrderType)
        Me.Controls.Add(Me.cboSearchData)
        Me.Controls.Add(Me.lblCategory)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.lblCategoryCode)
        Me.Controls.Add(Me.cboSearch)
        Me.Controls.Add(Me.cboCategory)
        Me.Controls.Add(Me.lblBrownCaption)
        Me.Controls.Add(Me.lblBrown)
        Me.Controls.Add(Me.lblRedCaption)
        Me.Controls.Add(Me.lblRed)
        Me.Controls.Add(Me.lblBlueCaption)
        Me.Controls.Add(Me.lblBlue)
        Me.Controls.Add(Me.lblsecondsCaption2)
        Me.Controls.Add(Me.lblSecondsValue)
        Me.Controls.Add(Me.lblsecondCaption)
        Me.Controls.Add(Me.Lbl_Time_Status)
        Me.Controls.Add(Me.tabDescription)
        Me.Controls.Add(Me.cmdRefresh)
        Me.Controls.Add(Me.lblheader)
        Me.Controls.Add(Me.Panel1)
        Me.MinimizeBox = False
        Me.Name = "frmKDS"
        Me.Text = "KDS"
        Me.tabDescription.ResumeLayout(False)
        Me.TabPageNew.ResumeLayout(False)
        CType(Me.DataGridNew, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TagPageProcess.ResumeLayout(False)
        CType(Me.DataGridProcess, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageReady.ResumeLayout(False)
        CType(Me.DataGridReady, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TabPageNew As System.Windows.Forms.TabPage
    Friend WithEvents TagPageProcess As System.Windows.Forms.TabPage
    Friend WithEvents TabPageReady As System.Windows.Forms.TabPage
    Friend WithEvents Lbl_Time_Status As System.Windows.Forms.Label

End Class
