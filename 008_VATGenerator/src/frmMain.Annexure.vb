' Fills one sheet of a spreadsheet template with the rows of a SQL query, using Excel automation
' when the export type is "E" or the UNO service manager when it is "O". A text settings file
' supplies the query (a <QUERY> line), the first data row (a <START> line) and lines that map
' sheet columns to result columns. The workbook is opened and the sheet chosen first, then the
' file is read twice, once for the query and start row and once for the mappings, and only then is
' the query run and each result row written. The result is saved in place, and on an error the
' application or document is closed and the message logged.
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32
Imports System.Xml
Imports Microsoft.Office.Interop

Imports System.Drawing.Printing
Imports Excel = Microsoft.Office.Interop.Excel
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Address of the cell being written, such as "B12", built from a column letter and the current
    ''' row.
    ''' </summary>
    Dim cell As String
    Dim xlWorkBook As Object
    Dim xlSheet As Object

    Public Sub CommonVatAnnexure(ByVal xlsPath As String, ByVal iniPath As String, ByVal ExpType As String, ByVal shname As String)
        Dim xrow As Long, cstrnxt As String, [cstr] As String = ""
        Dim cnt As Object
        Dim rst1 As Object
        Dim MaxRow As Long, MaxRPRow As Long, RowCount As Long
        Dim rst2 As Object
        Dim cname As String()
        Dim strval1 As String()
        Dim dtAnnexure As New DataTable
        Dim InitXlRow As Long, tmpstr As String, strCurval As String
        Dim cellNames(100) As String
        Dim cellValues(100) As String
        Dim cellVal As Object
        Dim tempdate1, tempdate2
        Dim fstrTemp() As String
        Dim strArr() As String
        Dim strArr1() As String
        Dim xlobj As Object = Nothing

        Try
            ' An existing Excel instance is reused, so the workbook is opened only when none has
            ' been created yet.
            If CoMMonVariable.defExportType = "E" And Excel Is Nothing Then
                xlSheet = New Microsoft.Office.Interop.Excel.WorksheetClass
                Excel = CreateObject("Excel.Application")
                xlWorkBook = Excel.Workbooks.Open(xlsPath)
                Excel.Visible = False
            ElseIf CoMMonVariable.defExportType = "O" Then
                xlobj = CreateObject("com.sun.star.ServiceManager")
                Dim xDesktop = xlobj.CreateInstance("com.sun.star.frame.Desktop")
                ' loadComponentFromURL takes a URL, not a file path, so the path is converted
                ' first.
                strCurval = ConvertToUrl(xlsPath)
                oDoc = xDesktop.loadComponentFromURL(strCurval, "_default", 0, dummyArray())
                oDoc.getCurrentController.getFrame.getContainerWindow.setVisible(False)
            End If

            If CoMMonVariable.defExportType = "E" Then
                Excel.Sheets(shname).Activate()
                Excel.Visible = False
            ElseIf CoMMonVariable.defExportType = "O" Then
                rst2 = oDoc.getSheets().getByName(shname)
            End If

            If FileIO.FileSystem.FileExists(apppath & "\FormValues.xml") = True Then
                cmn_xd.Load(apppath & "\FormValues.xml")
                cmn_nodlst = cmn_xd.SelectNodes("FORM200")
            End If

            'Read the ini file for store param. 
            Dim FileReader As New StreamReader(iniPath)
            Do 'File Reader read each line
                strCurval = FileReader.ReadLine
                If Trim(strCurval) <> "" Then
                    If InStr(strCurval, "<QUERY>") <> 0 Then
                        [cstr] = Replace(strCurval, "<QUERY>", "")
                    End If

                    If InStr(strCurval, "<START>") <> 0 Then
                        xrow = CLng(Replace(strCurval, "<START>", ""))
                    End If
                    ' This is set on every non-blank line, so it ends up holding the row from the
                    ' last <START> line read; it marks the first data row for serial numbering.
                    InitXlRow = xrow
                End If
            Loop While strCurval IsNot Nothing
            FileReader.Close()

            ' Without a query there is nothing to write. The workbook or document stays open on
            ' this path.
            If Trim([cstr]) = "" Then Exit Sub

            [cstr] = Replace([cstr], "<<FROMDATE>>", sDateSpliter & Format(CoMMonVariable.dtFrom, dteFormat) & sDateSpliter)
            [cstr] = Replace([cstr], "<<TODATE>>", sDateSpliter & Format(CoMMonVariable.dtTo, dteFormat) & sDateSpliter)
            If PRODUCTCODE = 3 Or PRODUCTCODE = 5 Or PRODUCTCODE = 6 Then
                ' Single quotes in the company code are doubled so that the value stays inside the
                ' SQL string literal.
                [cstr] = Replace([cstr], "<<COMPID>>", " AND COMPID = '" & Replace(CStr(iglbCompCode), "'", "''") & "'")
            Else
                [cstr] = Replace([cstr], "<<COMPID>>", "")
            End If

            Dim FileReader1 As New StreamReader(iniPath)
            cnt = 1
            Do 'File Reader read each line
                strCurval = FileReader1.ReadLine
                If Trim(strCurval) <> "" Then
                    ' For a line "##B##$$INVNO$$", strArr(1) is "B" (the sheet column) and
                    ' strArr1(1) is "INVNO" (the result column). A line that has "##" but no "$$"
                    ' makes strArr1(1) throw, which sends control to the Catch block.
                    strArr = Split(strCurval, "##")
                    strArr1 = Split(strCurval, "$$")
                    If InStr(strCurval, "##") <> 0 Then
                        If strArr(1) <> "" Then cellNames(cnt) = strArr(1)
                        If strArr1(1) <> "" Then cellValues(cnt) = strArr1(1)
                        ' cnt starts at 1 and the arrays go up to index 100, so at most 100
                        ' mapping lines fit; after the loop cnt is one more than the number of
                        ' mappings.
                        cnt = cnt + 1
                    End If
                End If
            Loop While strCurval IsNot Nothing
            FileReader1.Close()
            dtAnnexure = Cnobj.GetDataTable([cstr], SQLCONN)

            If dtAnnexure.Rows.Count <> 0 Then
                pbMain.Visible = False
                PgAnneX.Visible = True
                PgAnneX.Maximum = dtAnnexure.Rows.Count + 10
            End If

            ' Set even when the query returns no rows, so the maximum is always at least 10.
            PgAnneX.Maximum = dtAnnexure.Rows.Count + 10

            For i As Integer = 0 To dtAnnexure.Rows.Count - 1
                My.Application.DoEvents()
                PgAnneX.Value = i
                For j As Object = 1 To cnt - 1
                    cell = cellNames(j) & xrow
                    If cellValues(j) = "INC" Then
                        '------------------ Instance for Serial Number 
                        cellVal = xrow - InitXlRow + 1
                        'Release a value into a cell
                    Else
                        cellVal = dtAnnexure.Rows(i).Item(cellValues(j))
                    End If

                    If CoMMonVariable.defExportType = "E" Then
                        Excel.Range(cell).Value = cellVal
                    ElseIf CoMMonVariable.defExportType = "O" Then
                        If IsNumeric(cellVal) = True Then
                            rst2.getCellRangeByName(cell).SetValue(cellVal)
                        Else
                            ' Non-numeric values go in as text, with a database null written as an
                            ' empty string.
                            rst2.getCellRangeByName(cell).setString(IIf(IsDBNull(cellVal), "", cellVal))
                        End If
                    End If
                Next j
                xrow = xrow + 1
                cell = "A" & xrow
                If CoMMonVariable.defExportType = "E" Then
                    If CoMMonVariable.sState <> "KERALA" And CoMMonVariable.Formaname.ToLower() <> "sales_purchase_invoice.xls" Then
                        ' Inserting a blank row at the next row pushes the template's rows below
                        ' down, so each new result row has a blank row to go into. This is skipped
                        ' for KERALA and for the sales_purchase_invoice.xls form, where the
                        ' template's existing rows are overwritten instead.
                        Excel.Range(cell).EntireRow.Insert()
                    End If
                ElseIf CoMMonVariable.defExportType = "O" Then
                    ' insertByIndex is zero-based, so xrow - 1 is the same sheet row that the
                    ' Excel branch inserts at.
                    rst2.Rows.insertByIndex(xrow - 1, 1)
                End If
            Next i

            If CoMMonVariable.defExportType = "E" Then
                ' On success neither the Excel instance nor the document is closed here; only the
                ' Catch block closes them.
                Excel.ActiveWorkbook.Save()
            ElseIf CoMMonVariable.defExportType = "O" Then
                oDoc.store()
                rst2 = Nothing
            End If

            pbMain.Visible = True
            PgAnneX.Visible = False
        Catch ex As Exception
            If CoMMonVariable.defExportType = "E" Then
                Excel.Quit()
            ElseIf oDoc IsNot Nothing Then
                oDoc.Close(True)
            End If
            WriteErrorLog("Function method", "CommonVAtAnnexure", ex.Message, True)
        End Try
    End Sub
End Class
