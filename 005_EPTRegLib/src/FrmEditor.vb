' The regional language editor: the items' regional names from glb_ItemCode on, read from and saved
' to ItemMaster through glb_RLE_CON. The font filter shows only the items of one regional font.
Imports System.Data.SqlClient

''' <summary>
''' A grid editor for items' regional names and fonts. Load fills the font list and the grid, and
''' the font combo reloads the grid through the shared filter. Edits mark rows dirty through their
''' Tag, and Save writes back only those rows on the shared connection, which closing the window
''' closes.
''' </summary>
Public Class FrmEditor
    Inherits Form

    Private WithEvents grdItems As New DataGridView With {.Name = "grdItems", .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False}
    Private WithEvents cboFont As New ComboBox With {.Name = "cboFont", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Private WithEvents btnSave As New Button With {.Name = "btnSave", .Text = "Save"}
    Private WithEvents btnClose As New Button With {.Name = "btnClose", .Text = "Close"}
    Private ReadOnly lblStatus As New Label With {.Name = "lblStatus", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}

    Public Sub New()
        ' The product code picks the title suffix: 1, 2 and 3 give RPOS6, RPOS7 and DE, and 0
        ' leaves the title ending in the dash.
        Text = "Regional Language Editor - " & {"", "RPOS6", "RPOS7", "DE"}(glb_RLE_ProductCode)
        Size = New Size(700, 500)
        StartPosition = FormStartPosition.CenterScreen
        grdItems.Columns.Add("ItemCode", "Code")
        grdItems.Columns.Add("ItemName", "Item name")
        grdItems.Columns.Add("RegionalName", "Regional name")
        grdItems.Columns.Add("RegionalFontName", "Font")
        grdItems.Columns("ItemCode").ReadOnly = True
        grdItems.Columns("ItemName").ReadOnly = True
        grdItems.Columns("RegionalName").Width = 250
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
        bar.Controls.AddRange(New Control() {New Label With {.Text = "Font:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, cboFont, btnSave, btnClose, lblStatus})
        Controls.Add(grdItems)
        Controls.Add(bar)
        CancelButton = btnClose
    End Sub

    Private Sub FrmEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cboFont.Items.Add("(All fonts)")
        Using cmd As New SqlCommand("SELECT DISTINCT RegionalFontName FROM ItemMaster WHERE RegionalFontName IS NOT NULL ORDER BY RegionalFontName", glb_RLE_CON)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    cboFont.Items.Add(rd.GetString(0))
                End While
            End Using
        End Using
        ' Reselects the saved filter font. When that font is empty or no longer listed, IndexOf
        ' gives -1 and Max turns it into 0, the all-fonts entry.
        cboFont.SelectedIndex = Math.Max(0, cboFont.Items.IndexOf(glb_RLE_FilterMenuFontName))
        LoadItems()
    End Sub

    Private Sub LoadItems()
        grdItems.Rows.Clear()
        ' Only items from glb_ItemCode upward are loaded: with code 2 and items 1, 2 and 3, the
        ' grid gets 2 and 3. The font condition is added only while a filter font is set.
        Dim sql = "SELECT ItemCode, ItemName, RegionalName, RegionalFontName FROM ItemMaster WHERE ItemCode >= @code"
        If glb_RLE_FilterMenuFontName <> "" Then sql &= " AND RegionalFontName = @font"
        Using cmd As New SqlCommand(sql & " ORDER BY ItemCode", glb_RLE_CON)
            cmd.Parameters.AddWithValue("@code", glb_ItemCode)
            cmd.Parameters.AddWithValue("@font", glb_RLE_FilterMenuFontName)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    grdItems.Rows.Add(rd("ItemCode"), rd("ItemName"), rd("RegionalName"), rd("RegionalFontName"))
                End While
            End Using
        End Using
        ' Rows just loaded start clean, so Save sends only rows edited afterwards.
        For Each row As DataGridViewRow In grdItems.Rows
            row.Tag = Nothing
        Next
        lblStatus.Text = grdItems.Rows.Count & " item(s)"
    End Sub

    Private Sub cboFont_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFont.SelectedIndexChanged
        ' Ignores selection changes made before the window's handle exists.
        If Not IsHandleCreated Then Return
        ' Index 0 is the all-fonts entry and -1 means nothing is selected; both clear the filter,
        ' which LoadItems and the next Load read back.
        glb_RLE_FilterMenuFontName = If(cboFont.SelectedIndex <= 0, "", cboFont.Text)
        LoadItems()
    End Sub

    Private Sub grdItems_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles grdItems.CellValueChanged
        ' Header-row events come with index -1; any other changed cell flags its row for Save.
        If e.RowIndex >= 0 Then grdItems.Rows(e.RowIndex).Tag = True
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Commits the cell still being edited, so its change reaches CellValueChanged and flags
        ' the row before the loop reads the flags.
        grdItems.EndEdit()
        Dim saved As Integer
        For Each row As DataGridViewRow In grdItems.Rows
            If row.Tag IsNot Nothing Then
                Using cmd As New SqlCommand("UPDATE ItemMaster SET RegionalName = @name, RegionalFontName = @font WHERE ItemCode = @code", glb_RLE_CON)
                    ' An empty cell is sent as SQL NULL.
                    cmd.Parameters.AddWithValue("@name", If(row.Cells("RegionalName").Value, DBNull.Value))
                    cmd.Parameters.AddWithValue("@font", If(row.Cells("RegionalFontName").Value, DBNull.Value))
                    cmd.Parameters.AddWithValue("@code", row.Cells("ItemCode").Value)
                    cmd.ExecuteNonQuery()
                End Using
                ' Clearing the flag keeps a second Save from rewriting the same row, and the count
                ' covers only rows actually written.
                row.Tag = Nothing
                saved += 1
            End If
        Next
        lblStatus.Text = "Saved " & saved & " item(s)."
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub FrmEditor_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        glb_RLE_CON.Close()
    End Sub
End Class
