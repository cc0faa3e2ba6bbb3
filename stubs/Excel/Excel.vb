' Stand-in for Microsoft Excel's automation library (Microsoft.Office.Interop.Excel): Excel itself
' is a host program that is not to be had here. CreateObject("Excel.Application") finds the
' Application class below by its ProgId; the workbook is the .xls file, read and written with NPOI.
' Only the members that the suite calls are here.
Imports System.IO
Imports System.Runtime.InteropServices
Imports NPOI.SS.UserModel
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.Util
Imports NPOI.SS

''' <summary>An Excel instance: its open workbooks and the active sheet that Range and Cells address.</summary>
<ComVisible(True), ProgId("Excel.Application")>
Public Class Application
    Private ReadOnly _books As New Workbooks(Me)
    Friend ActiveSheet As Worksheet

    Public Property Visible As Boolean

    Public ReadOnly Property Workbooks As Workbooks
        Get
            Return _books
        End Get
    End Property

    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return If(ActiveSheet Is Nothing, Nothing, ActiveSheet.Parent)
        End Get
    End Property

    ''' <summary>The sheet of the active workbook with this name (or 1-based index).</summary>
    Public ReadOnly Property Sheets(ByVal index As Object) As Worksheet
        Get
            Return ActiveWorkbook.Sheets(index)
        End Get
    End Property

    ''' <summary>A cell of the active sheet by its address, such as "B12" or "$B$12".</summary>
    Public ReadOnly Property Range(ByVal address As Object) As Range
        Get
            Dim ref As New CellReference(CStr(address).Split(":"c)(0).Trim())
            Return New Range(ActiveSheet, ref.Row, ref.Col, RangeKind.Cell)
        End Get
    End Property

    ''' <summary>A cell of the active sheet by 1-based row and column.</summary>
    Public ReadOnly Property Cells(ByVal rowIndex As Object, ByVal columnIndex As Object) As Range
        Get
            Return New Range(ActiveSheet, CInt(rowIndex) - 1, CInt(columnIndex) - 1, RangeKind.Cell)
        End Get
    End Property

    Public ReadOnly Property Rows As Range
        Get
            Return New Range(ActiveSheet, 0, 0, RangeKind.AllRows)
        End Get
    End Property

    Public ReadOnly Property Columns As Range
        Get
            Return New Range(ActiveSheet, 0, 0, RangeKind.AllColumns)
        End Get
    End Property

    ''' <summary>Ends the instance; workbooks not saved are dropped.</summary>
    Public Sub Quit()
        _books.Clear()
        ActiveSheet = Nothing
    End Sub
End Class

Public Class ApplicationClass
    Inherits Application
End Class

Public Class Workbooks
    Private ReadOnly _app As Application
    Private ReadOnly _list As New List(Of Workbook)

    Friend Sub New(ByVal app As Application)
        _app = app
    End Sub

    ''' <summary>Opens the .xls file; its active sheet becomes the instance's active sheet.</summary>
    Public Function Open(ByVal Filename As String) As Workbook
        Dim book As New Workbook(_app, Filename)
        _list.Add(book)
        _app.ActiveSheet = book.Sheets(book.Book.ActiveSheetIndex + 1)
        Return book
    End Function

    Friend Sub Clear()
        _list.Clear()
    End Sub
End Class

Public Class Workbook
    Friend ReadOnly Book As HSSFWorkbook
    Friend ReadOnly App As Application
    Private ReadOnly _path As String

    Friend Sub New(ByVal app As Application, ByVal path As String)
        Me.App = app
        _path = path
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Book = New HSSFWorkbook(fs)
        End Using
    End Sub

    Public ReadOnly Property Sheets(ByVal index As Object) As Worksheet
        Get
            Dim s As ISheet = If(TypeOf index Is String, Book.GetSheet(CStr(index)), Book.GetSheetAt(CInt(index) - 1))
            If s Is Nothing Then Throw New COMException("Subscript out of range", &H8002000B)
            Return New Worksheet(Me, s)
        End Get
    End Property

    ''' <summary>Recalculates the formulas and writes the workbook back to its file.</summary>
    Public Sub Save()
        Try
            HSSFFormulaEvaluator.EvaluateAllFormulaCells(Book)
        Catch ex As Exception
            ' A formula NPOI cannot work out keeps its old cached value; Excel recalculates on open.
        End Try
        Book.ForceFormulaRecalculation = True
        Using fs As New FileStream(_path, FileMode.Create, FileAccess.Write)
            Book.Write(fs)
        End Using
    End Sub
End Class

Public Class Worksheet
    Friend ReadOnly Parent As Workbook
    Friend ReadOnly Sheet As ISheet

    Public Sub New()
    End Sub

    Friend Sub New(ByVal parent As Workbook, ByVal sheet As ISheet)
        Me.Parent = parent
        Me.Sheet = sheet
    End Sub

    Public Sub Activate()
        Parent.Book.SetActiveSheet(Parent.Book.GetSheetIndex(Sheet))
        Parent.App.ActiveSheet = Me
    End Sub
End Class

Public Class WorksheetClass
    Inherits Worksheet
End Class

Friend Enum RangeKind
    Cell
    EntireRow
    AllRows
    AllColumns
End Enum

Public Class Range
    Private ReadOnly _ws As Worksheet
    Private ReadOnly _row As Integer
    Private ReadOnly _col As Integer
    Private ReadOnly _kind As RangeKind

    Friend Sub New(ByVal ws As Worksheet, ByVal row As Integer, ByVal col As Integer, ByVal kind As RangeKind)
        _ws = ws
        _row = row
        _col = col
        _kind = kind
    End Sub

    ''' <summary>Rows or columns of a whole sheet (65536 and 256 in an .xls), else 1.</summary>
    Public ReadOnly Property Count As Integer
        Get
            Select Case _kind
                Case RangeKind.AllRows : Return SpreadsheetVersion.EXCEL97.MaxRows
                Case RangeKind.AllColumns : Return SpreadsheetVersion.EXCEL97.MaxColumns
                Case Else : Return 1
            End Select
        End Get
    End Property

    Public ReadOnly Property EntireRow As Range
        Get
            Return New Range(_ws, _row, 0, RangeKind.EntireRow)
        End Get
    End Property

    ''' <summary>Inserts a blank row here; the rows from here down move one down.</summary>
    Public Sub Insert()
        Dim sh As ISheet = _ws.Sheet
        If _row <= sh.LastRowNum Then sh.ShiftRows(_row, sh.LastRowNum, 1, True, False)
    End Sub

    ''' <summary>
    ''' The cell's value: Double, String, Boolean or Date, Nothing when empty (a formula gives its
    ''' result). Set as in Excel: text that reads as a number is stored as a number.
    ''' </summary>
    Public Property Value As Object
        Get
            Dim r As IRow = _ws.Sheet.GetRow(_row)
            Dim c As ICell = If(r Is Nothing, Nothing, r.GetCell(_col))
            If c Is Nothing Then Return Nothing
            Dim t As CellType = If(c.CellType = CellType.Formula, c.CachedFormulaResultType, c.CellType)
            Select Case t
                Case CellType.Numeric
                    If DateUtil.IsCellDateFormatted(c) Then Return c.DateCellValue
                    Return c.NumericCellValue
                Case CellType.String : Return If(c.StringCellValue = "", Nothing, c.StringCellValue)
                Case CellType.Boolean : Return c.BooleanCellValue
                Case Else : Return Nothing
            End Select
        End Get
        Set(ByVal v As Object)
            Dim r As IRow = If(_ws.Sheet.GetRow(_row), _ws.Sheet.CreateRow(_row))
            Dim c As ICell = If(r.GetCell(_col), r.CreateCell(_col))
            Dim d As Double
            If v Is Nothing OrElse IsDBNull(v) Then
                c.SetBlank()
            ElseIf TypeOf v Is Boolean Then
                c.SetCellValue(CBool(v))
            ElseIf TypeOf v Is Date Then
                c.SetCellValue(CDate(v))
            ElseIf TypeOf v Is String Then
                If Double.TryParse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, d) Then
                    c.SetCellValue(d)
                Else
                    c.SetCellValue(CStr(v))
                End If
            ElseIf IsNumeric(v) Then
                c.SetCellValue(Convert.ToDouble(v))
            Else
                c.SetCellValue(v.ToString())
            End If
        End Set
    End Property
End Class
