<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVatSummary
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.wbSummary = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'wbSummary
        '
        Me.wbSummary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wbSummary.Location = New System.Drawing.Point(0, 0)
        Me.wbSummary.Name = "wbSummary"
        Me.wbSummary.Size = New System.Drawing.Size(784, 561)
        Me.wbSummary.TabIndex = 0
        '
        'frmVatSummary
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.wbSummary)
        Me.Name = "frmVatSummary"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "VAT Summary"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents wbSummary As System.Windows.Forms.WebBrowser
End Class
