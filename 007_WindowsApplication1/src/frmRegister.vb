''' <summary>
''' Registration of this outlet with EvveVo Alert: the order number, the e-mail id and the SAM
''' sign-in. cmdLogin_Click signs in through ServiceLogin, then sets checkmode and mailid and runs
''' CheckVerification, which stores the service user (StoreServiceUserID) once the server has
''' registered the outlet, or leaves RunMode CHECK to poll while it is in progress.
''' </summary>
Public Class frmRegister
    Inherits Form

    Friend WithEvents txtOrderNo As New TextBox With {.Left = 140, .Top = 12, .Width = 200}
    Friend WithEvents txtEmail As New TextBox With {.Left = 140, .Top = 40, .Width = 200}
    Friend WithEvents txtUserName As New TextBox With {.Left = 140, .Top = 68, .Width = 200}
    Friend WithEvents txtPassword As New TextBox With {.Left = 140, .Top = 96, .Width = 200, .UseSystemPasswordChar = True}
    Friend WithEvents rdoNew As New RadioButton With {.Left = 12, .Top = 126, .Width = 150, .Text = "New sign-up", .Checked = True}
    Friend WithEvents rdoExisting As New RadioButton With {.Left = 170, .Top = 126, .Width = 170, .Text = "Existing outlet"}
    Friend WithEvents cmdLogin As New Button With {.Left = 140, .Top = 156, .Width = 95, .Text = "Register"}
    Friend WithEvents cmdCancel As New Button With {.Left = 245, .Top = 156, .Width = 95, .Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = CommonVariable.AppTitle & " - Registration"
        Me.ClientSize = New Size(360, 192)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.CancelButton = cmdCancel
        Dim labels() As String = {"Order number", "E-mail id", "SAM user name", "SAM password"}
        For i As Integer = 0 To labels.Length - 1
            Me.Controls.Add(New Label With {.Left = 12, .Top = 15 + 28 * i, .Width = 125, .Text = labels(i)})
        Next
        Me.Controls.AddRange(New Control() {txtOrderNo, txtEmail, txtUserName, txtPassword, rdoNew, rdoExisting, cmdLogin, cmdCancel})
    End Sub

    Private Sub cmdLogin_Click(sender As Object, e As EventArgs) Handles cmdLogin.Click
        Try
            Dim product As ServiceLogin.ProductNames = [Enum].Parse(GetType(ServiceLogin.ProductNames), CommonVariable.PRODUCT_NAME)
            Dim login As New ServiceLogin(CommonVariable.StorePath, txtUserName.Text, txtPassword.Text, product, txtOrderNo.Text, CommonVariable.OrdNo)
            If Not login.getServiceLogin() Then Exit Sub
            CommonVariable.checkmode = If(rdoExisting.Checked, "EXISTING", "NEW")
            CommonVariable.mailid = txtEmail.Text
            If CommonVariable.clsprs.CheckVerification() Then CommonVariable.RunMode = "CHECK"
            Me.Close()
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "frmRegister", "cmdLogin_Click", False)
        End Try
    End Sub
End Class
