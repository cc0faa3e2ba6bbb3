' The preview window: the document's pages as bitmaps, shown one at a time with paging buttons.
Imports System.Collections.Generic

''' <summary>
''' A preview window holding the rendered pages. The printing code appends pages through
''' CreateNewPage and SetCurrentPage, then SetFirstPage shows the first one, and the buttons page
''' through by clamped index.
''' </summary>
Public Class FrmViewPrint
    Inherits Form

    ''' <summary>
    ''' Page bitmaps in order; the last entry is the page currently being drawn.
    ''' </summary>
    Friend ReadOnly Pages As New List(Of Bitmap)
    ''' <summary>
    ''' Zero-based index of the page shown.
    ''' </summary>
    Private currentIndex As Integer
    Private WithEvents btnFirst As New Button With {.Text = "|<", .Width = 40}
    Private WithEvents btnPrevious As New Button With {.Text = "<", .Width = 40}
    Private WithEvents btnNext As New Button With {.Name = "btnNext", .Text = ">", .Width = 40}
    Private WithEvents btnLast As New Button With {.Text = ">|", .Width = 40}
    Private WithEvents btnClose As New Button With {.Text = "Close", .Width = 70}
    Private ReadOnly lblPage As New Label With {.Name = "lblPage", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}

    Public Property PicBox As PictureBox

    Public Sub New()
        Text = "Print Preview"
        Size = New Size(700, 900)
        StartPosition = FormStartPosition.CenterScreen
        PicBox = New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.Gray}
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
        bar.Controls.AddRange(New Control() {btnFirst, btnPrevious, lblPage, btnNext, btnLast, btnClose})
        Controls.Add(PicBox)
        Controls.Add(bar)
        CancelButton = btnClose
    End Sub

    Public Sub ClearPageIndex()
        Pages.Clear()
        currentIndex = 0
    End Sub

    ' Starts a fresh page: the next drawing goes onto a new bitmap at the end of the document.
    Public Sub CreateNewPage()
        ' A placeholder reserves the new page's slot, and CreateBitMapImage then makes the bitmap
        ' and puts it there through SetCurrentPage. PageIndex becomes the page's one-based number,
        ' so the third page sets it to 3.
        Pages.Add(Nothing)
        PageIndex = Pages.Count
        CreateBitMapImage()
    End Sub

    ' Puts the bitmap that CreateBitMapImage made into the last page's place.
    Friend Sub SetCurrentPage(page As Bitmap)
        ' When there is no page yet, a bitmap made before any CreateNewPage becomes page one.
        If Pages.Count = 0 Then Pages.Add(Nothing)
        Dim old = Pages(Pages.Count - 1)
        Pages(Pages.Count - 1) = page
        ' The replaced bitmap is disposed, unless it is the same one being set again.
        If old IsNot Nothing AndAlso old IsNot page Then old.Dispose()
    End Sub

    Public Sub SetFirstPage()
        ShowPage(0)
    End Sub

    Private Sub ShowPage(index As Integer)
        ' An empty document leaves the picture and label unchanged.
        If Pages.Count = 0 Then Return
        ' The index is clamped into range: with 3 pages, 5 shows page 3 and -1 shows page 1, so
        ' Next on the last page and Previous on the first stay put.
        currentIndex = Math.Max(0, Math.Min(index, Pages.Count - 1))
        PicBox.Image = Pages(currentIndex)
        lblPage.Text = "Page " & (currentIndex + 1) & " of " & Pages.Count
    End Sub

    Private Sub btnFirst_Click(sender As Object, e As EventArgs) Handles btnFirst.Click
        ShowPage(0)
    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As EventArgs) Handles btnPrevious.Click
        ShowPage(currentIndex - 1)
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        ShowPage(currentIndex + 1)
    End Sub

    Private Sub btnLast_Click(sender As Object, e As EventArgs) Handles btnLast.Click
        ShowPage(Pages.Count - 1)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub
End Class
