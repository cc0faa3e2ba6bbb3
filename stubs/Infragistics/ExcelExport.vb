' Stand-in for Infragistics.Win.UltraWinGrid.ExcelExport and Infragistics.Excel (Infragistics
' WinForms suite): UltraGridExcelExporter writes a grid's columns and rows to an .xls workbook
' (BIFF8, through NPOI's HSSF), after BeginExport has let the caller name the worksheet.
Imports System.ComponentModel
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace Excel

    ''' <summary>A workbook being exported: its worksheets, in order.</summary>
    Public Class Workbook
        Public Sub New()
            Worksheets = New WorksheetCollection(Me)
        End Sub

        Public ReadOnly Property Worksheets As WorksheetCollection
    End Class

    Public Class Worksheet
        Friend Sub New(ByVal workbook As Workbook, ByVal name As String)
            Me.Workbook = workbook
            Me.Name = name
        End Sub

        Public ReadOnly Property Workbook As Workbook
        Public Property Name As String
    End Class

    Public Class WorksheetCollection
        Inherits ReadOnlyCollectionBase
        Private ReadOnly _workbook As Workbook

        Friend Sub New(ByVal workbook As Workbook)
            _workbook = workbook
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Worksheet
            Get
                Return CType(InnerList(index), Worksheet)
            End Get
        End Property

        Public Function Add(ByVal name As String) As Worksheet
            Dim ws As New Worksheet(_workbook, name)
            InnerList.Add(ws)
            Return ws
        End Function
    End Class

End Namespace

Namespace Win.UltraWinGrid.ExcelExport

    Public Class BeginExportEventArgs
        Inherits EventArgs
        Public Sub New(ByVal layout As UltraGridLayout, ByVal worksheet As Excel.Worksheet)
            Me.Layout = layout
            CurrentWorksheet = worksheet
        End Sub

        Public ReadOnly Property Layout As UltraGridLayout
        Public ReadOnly Property CurrentWorksheet As Excel.Worksheet
    End Class

    ''' <summary>Exports an UltraGrid to an Excel 97-2003 (.xls) file.</summary>
    Public Class UltraGridExcelExporter
        Inherits Component

        Public Event BeginExport(ByVal sender As Object, ByVal e As BeginExportEventArgs)

        Public Sub New()
        End Sub

        Public Sub New(ByVal container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        ''' <summary>Writes grid's visible columns (header row, then one row per grid row in display
        ''' order) to fileName, replacing it; numbers, dates and booleans keep their type.</summary>
        Public Function Export(ByVal grid As UltraGrid, ByVal fileName As String) As Excel.Workbook
            Dim book As New Excel.Workbook
            Dim ws As Excel.Worksheet = book.Worksheets.Add("Sheet1")
            ' Only BeginExport is raised in this stub, while the Infragistics exporter also raises
            ' later events such as EndExport.
            RaiseEvent BeginExport(Me, New BeginExportEventArgs(grid.DisplayLayout, ws))

            Dim wb As New HSSFWorkbook
            Dim sheet As ISheet = wb.CreateSheet(NPOI.SS.Util.WorkbookUtil.CreateSafeSheetName(If(String.IsNullOrEmpty(ws.Name), "Sheet1", ws.Name)))
            Dim bold As IFont = wb.CreateFont()
            bold.IsBold = True
            Dim headStyle As ICellStyle = wb.CreateCellStyle()
            headStyle.SetFont(bold)
            Dim dateStyle As ICellStyle = wb.CreateCellStyle()
            dateStyle.DataFormat = wb.CreateDataFormat().GetFormat("dd/mm/yyyy")

            Dim cols As New List(Of UltraGridColumn)
            If grid.DisplayLayout.Bands.Count > 0 Then
                ' Only the first band's columns and the top-level rows are written here, while the
                ' Infragistics exporter also writes the rows of child bands.
                For Each c As UltraGridColumn In grid.DisplayLayout.Bands(0).Columns
                    If c.Width > 0 Then cols.Add(c)
                Next
            End If
            Dim head As IRow = sheet.CreateRow(0)
            For i As Integer = 0 To cols.Count - 1
                Dim cell As ICell = head.CreateCell(i)
                cell.SetCellValue(cols(i).Key)
                cell.CellStyle = headStyle
            Next
            Dim r As Integer = 1
            For Each gr As UltraGridRow In grid.Rows
                Dim row As IRow = sheet.CreateRow(r)
                For i As Integer = 0 To cols.Count - 1
                    Dim v As Object = gr.Cells(cols(i).Key).Value
                    If v Is Nothing OrElse IsDBNull(v) Then Continue For
                    Dim cell As ICell = row.CreateCell(i)
                    If TypeOf v Is Boolean Then
                        cell.SetCellValue(CBool(v))
                    ElseIf TypeOf v Is Date Then
                        cell.SetCellValue(CDate(v))
                        cell.CellStyle = dateStyle
                    ElseIf TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse
                           TypeOf v Is Single OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal Then
                        cell.SetCellValue(Convert.ToDouble(v))
                    Else
                        cell.SetCellValue(Convert.ToString(v))
                    End If
                Next
                r += 1
            Next
            For i As Integer = 0 To cols.Count - 1
                sheet.SetColumnWidth(i, Math.Min(255, Math.Max(8, cols(i).Width \ 7)) * 256)
            Next
            Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                wb.Write(fs)
            End Using
            ' The returned workbook holds only the named, empty worksheet, because the cells go
            ' only to the file; the Infragistics exporter's returned workbook carries the exported
            ' cells.
            Return book
        End Function
    End Class

End Namespace
