''' <summary>Shows the VAT summary page that createVatsummary writes beside the program (VatSummary.html).</summary>
Public Class frmVatSummary

    Private Sub frmVatSummary_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        wbSummary.Navigate(New Uri(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "VatSummary.html")))
    End Sub
End Class
