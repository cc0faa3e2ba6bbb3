' The window that offers the Visual Basic Power Packs download, which printing needs.
Imports System.Diagnostics

''' <summary>
''' A fixed dialog saying printing needs the Power Packs library, with a link to its download page
''' and a Close button that Escape also triggers through CancelButton.
''' </summary>
Public Class FrmDownloadWindow
    Inherits Form

    ''' <summary>
    ''' The same constant is the link's text and the address opened on click, so what the user sees
    ''' always matches what opens.
    ''' </summary>
    Friend Const DownloadUrl As String = "https://www.microsoft.com/en-us/download/details.aspx?id=25169"
    Private WithEvents lnkDownload As New LinkLabel With {.Text = DownloadUrl, .AutoSize = True, .Location = New Point(12, 60)}
    Private WithEvents btnClose As New Button With {.Text = "Close", .Location = New Point(330, 100)}

    Public Sub New()
        Text = "Visual Basic Power Packs"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(420, 140)
        Controls.Add(New Label With {.Text = "Printing needs Microsoft Visual Basic Power Packs, which is not installed." & vbCrLf & "Download and install it, then print again.", .AutoSize = True, .Location = New Point(12, 15)})
        Controls.Add(lnkDownload)
        Controls.Add(btnClose)
        CancelButton = btnClose
    End Sub

    Private Sub lnkDownload_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkDownload.LinkClicked
        Try
            ' Opens the address with the shell's default handler; any failure is shown in a
            ' message box under the window's title instead of being thrown.
            Process.Start(DownloadUrl)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK)
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub
End Class
