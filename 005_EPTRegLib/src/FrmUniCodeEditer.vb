' The unicode editor: the regional-language (unicode) texts of print profile regLangProfileId
' (BuyerMaster.ProfileId), read from and saved to ProfileRegionalText. It connects with the RLE
' settings to the database cnRegLangString (the RLE database when that is empty) as glb_RLE_CON, and
' refuses as the other editors do.
Imports System.Data.SqlClient

''' <summary>
''' A grid editor for one print profile's regional texts. Load checks the editor settings, opens
''' glb_RLE_CON, titles the window with the profile's buyer and fills the grid. Edits flag rows
''' through Tag, and Save writes those rows back by profile and sequence number.
''' </summary>
Public Class FrmUniCodeEditer
    Inherits Form

    Private WithEvents grdTexts As New DataGridView With {.Name = "grdTexts", .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False}
    Private WithEvents btnSave As New Button With {.Name = "btnSave", .Text = "Save"}
    Private WithEvents btnClose As New Button With {.Name = "btnClose", .Text = "Close"}
    Private ReadOnly lblStatus As New Label With {.Name = "lblStatus", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}

    Public Sub New()
        Text = "Unicode Editor"
        Size = New Size(700, 450)
        StartPosition = FormStartPosition.CenterScreen
        grdTexts.Columns.Add("SeqNo", "No")
        grdTexts.Columns.Add("OriginalText", "Text")
        grdTexts.Columns.Add("RegionalText", "Regional text")
        grdTexts.Columns("SeqNo").ReadOnly = True
        grdTexts.Columns("OriginalText").ReadOnly = True
        grdTexts.Columns("OriginalText").Width = 250
        grdTexts.Columns("RegionalText").Width = 300
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
        bar.Controls.AddRange(New Control() {btnSave, btnClose, lblStatus})
        Controls.Add(grdTexts)
        Controls.Add(bar)
        CancelButton = btnClose
    End Sub

    ''' <summary>
    ''' Shows the error and returns True, so each check in Load can both test a setting and report
    ''' it inside one condition.
    ''' </summary>
    Private Function Refused(message As String) As Boolean
        MessageBox.Show(message, "Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        Return True
    End Function

    Private Sub FrmUniCodeEditer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim database = If(cnRegLangString <> "", cnRegLangString, glb_RLE_EditorServerDatabase)
        ' OrElse stops at the first failing check, so only one message appears: with both server
        ' name and password empty, the user sees only "Server name empty."
        If (glb_RLE_EditorServerName = "" AndAlso Refused("Server name empty.")) OrElse
           (glb_RLE_EditorServerPassword = "" AndAlso Refused("Server password empty.")) OrElse
           (database = "" AndAlso Refused("Server database empty.")) OrElse
           (glb_RLE_ProductCode = 0 AndAlso Refused("Product not defined.")) Then
            Close()
            Return
        End If
        ' The name is compared in lower case, so it is refused whatever its letter case.
        If glb_RLE_EditorServerName.ToLower.Contains("mygft") Then
            MsgBox("SQL Localdb not support")
            Close()
            Return
        End If
        Try
            ' Logs in as sa with the editor password, to the chosen database.
            Dim conStr As New SqlConnectionStringBuilder With {.DataSource = glb_RLE_EditorServerName, .InitialCatalog = database, .UserID = "sa", .Password = glb_RLE_EditorServerPassword}
            glb_RLE_CON = New SqlConnection(conStr.ConnectionString)
            glb_RLE_CON.Open()
            Using cmd As New SqlCommand("SELECT BuyerName FROM BuyerMaster WHERE ProfileId = @id", glb_RLE_CON)
                cmd.Parameters.AddWithValue("@id", regLangProfileId)
                ' ExecuteScalar gives Nothing when no buyer has this profile, which leaves only
                ' the id after the dash.
                Text = "Unicode Editor - " & regLangProfileId & " " & CStr(If(cmd.ExecuteScalar(), ""))
            End Using
            ' Only this profile's rows are loaded, in sequence order, so grid positions follow
            ' SeqNo.
            Using cmd As New SqlCommand("SELECT SeqNo, OriginalText, RegionalText FROM ProfileRegionalText WHERE ProfileId = @id ORDER BY SeqNo", glb_RLE_CON)
                cmd.Parameters.AddWithValue("@id", regLangProfileId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        grdTexts.Rows.Add(rd("SeqNo"), rd("OriginalText"), rd("RegionalText"))
                    End While
                End Using
            End Using
            ' Loaded rows start unflagged, so only later edits are saved.
            For Each row As DataGridViewRow In grdTexts.Rows
                row.Tag = Nothing
            Next
            lblStatus.Text = grdTexts.Rows.Count & " text(s)"
        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK)
            Close()
        End Try
    End Sub

    Private Sub grdTexts_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles grdTexts.CellValueChanged
        ' Any edited data cell flags its row; -1 is the header row.
        If e.RowIndex >= 0 Then grdTexts.Rows(e.RowIndex).Tag = True
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Commits a pending cell edit first, so its row is flagged before the loop.
        grdTexts.EndEdit()
        Dim saved As Integer
        For Each row As DataGridViewRow In grdTexts.Rows
            If row.Tag IsNot Nothing Then
                ' Each row is keyed by both the profile and its SeqNo, since the same SeqNo
                ' appears under different profiles.
                Using cmd As New SqlCommand("UPDATE ProfileRegionalText SET RegionalText = @text WHERE ProfileId = @id AND SeqNo = @seq", glb_RLE_CON)
                    cmd.Parameters.AddWithValue("@text", If(row.Cells("RegionalText").Value, DBNull.Value))
                    cmd.Parameters.AddWithValue("@id", regLangProfileId)
                    cmd.Parameters.AddWithValue("@seq", row.Cells("SeqNo").Value)
                    cmd.ExecuteNonQuery()
                End Using
                ' Resetting the flag means repeated Saves send each edit only once.
                row.Tag = Nothing
                saved += 1
            End If
        Next
        lblStatus.Text = "Saved " & saved & " text(s)."
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub FrmUniCodeEditer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The connection can still be Nothing when Load refused the settings before creating it.
        If glb_RLE_CON IsNot Nothing Then glb_RLE_CON.Close()
    End Sub
End Class
