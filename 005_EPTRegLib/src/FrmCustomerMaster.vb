' The customer master: the regional name of customer glb_CustomerCode, read from and saved to
' CustomerMaster through glb_RLE_CON.
Imports System.Data.SqlClient

Public Class FrmCustomerMaster
    Inherits Form

    Private ReadOnly lblCustomer As New Label With {.Name = "lblCustomer", .AutoSize = True, .Location = New Point(12, 15)}
    Private ReadOnly txtRegionalName As New TextBox With {.Name = "txtRegionalName", .Location = New Point(120, 45), .Width = 280}
    Private ReadOnly txtFontName As New TextBox With {.Name = "txtFontName", .Location = New Point(120, 75), .Width = 280}
    Private WithEvents btnSave As New Button With {.Name = "btnSave", .Text = "Save", .Location = New Point(244, 110)}
    Private WithEvents btnClose As New Button With {.Name = "btnClose", .Text = "Close", .Location = New Point(325, 110)}
    Private ReadOnly lblStatus As New Label With {.Name = "lblStatus", .AutoSize = True, .Location = New Point(12, 115)}

    Public Sub New()
        Text = "Customer Master - Regional Name"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(415, 145)
        Controls.AddRange(New Control() {lblCustomer, New Label With {.Text = "Regional name", .AutoSize = True, .Location = New Point(12, 48)}, txtRegionalName,
                                         New Label With {.Text = "Font", .AutoSize = True, .Location = New Point(12, 78)}, txtFontName, btnSave, btnClose, lblStatus})
        CancelButton = btnClose
    End Sub

    Private Sub FrmCustomerMaster_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Using cmd As New SqlCommand("SELECT CustomerName, RegionalName, RegionalFontName FROM CustomerMaster WHERE CustomerCode = @code", glb_RLE_CON)
            cmd.Parameters.AddWithValue("@code", glb_CustomerCode)
            Using rd = cmd.ExecuteReader()
                If rd.Read() Then
                    lblCustomer.Text = glb_CustomerCode & " - " & rd("CustomerName").ToString
                    txtRegionalName.Text = rd("RegionalName").ToString
                    txtFontName.Text = rd("RegionalFontName").ToString
                Else
                    lblCustomer.Text = glb_CustomerCode & " - customer not found."
                    btnSave.Enabled = False
                End If
            End Using
        End Using
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Using cmd As New SqlCommand("UPDATE CustomerMaster SET RegionalName = @name, RegionalFontName = @font WHERE CustomerCode = @code", glb_RLE_CON)
            cmd.Parameters.AddWithValue("@name", txtRegionalName.Text)
            cmd.Parameters.AddWithValue("@font", txtFontName.Text)
            cmd.Parameters.AddWithValue("@code", glb_CustomerCode)
            cmd.ExecuteNonQuery()
        End Using
        lblStatus.Text = "Saved."
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub FrmCustomerMaster_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        glb_RLE_CON.Close()
    End Sub
End Class
