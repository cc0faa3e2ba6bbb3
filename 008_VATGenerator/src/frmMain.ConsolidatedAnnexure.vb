' Copies rows from every file in a folder into one annexure workbook, guided by a tagged text
' file. CreateExcelObj opens each source file in its own hidden Excel instance and fills the
' shared Excelobj and oWBcon arrays. ConsolidatedVatAnnexure then walks those arrays and writes
' into a target opened either in Excel or, when defExportType is "O", in OpenOffice Calc through
' its service manager. The text file is read twice, first for the query, start-row and sheet-name
' tags, then for the column mappings. The Finally block quits every source instance and clears the
' shared arrays.
Imports System.IO
Imports Microsoft.Office.Interop.Excel

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Address of the cell being read or written, rebuilt for each mapped column and after each
    ''' output row.
    ''' </summary>
    Private conAnnexCell As String
    Private conAnnexWorkBook As Object
    Private conAnnexSheet As Object

    ''' <summary>
    ''' Relies on the target sheet named by shname (or by a &lt;SNAME&gt; line) existing in every
    ''' workbook involved, and on iniPath holding a numeric &lt;START&gt; line, since StartRow is
    ''' converted from that text.
    ''' </summary>
    Sub ConsolidatedVatAnnexure(ByVal conSolVatFolder As String, ByVal xlsPath As String, ByVal iniPath As String, ByVal ExpType As String, ByVal shname As String, Optional ByVal sType As String = "")

        Dim iArray(), iArrayf(100), rCol(100) As String
        Dim txtselect As String = ""
        Dim datTab As New DataTable
        Dim StartRow, StartRowf As Long
        Dim T_Split() As String
        Dim sr As StreamReader
        Dim Lineitem As String
        Dim t, X As Integer
        Dim RowC, R As Long
        Dim fld, C As Object
        Dim fValue As Object
        Dim mxDesktop, oSheet, oSM As Object

        Try

            CreateExcelObj(conSolVatFolder, shname, sType)

            ' For "EF" runs the shared Excel reference is dropped, so the branch below always
            ' starts a new instance for xlsPath.
            If sType = "EF" Then
                Excel = Nothing
            End If

            If CommonVariable.defExportType = "E" And Excel Is Nothing Then

                conAnnexSheet = New Microsoft.Office.Interop.Excel.Worksheet
                Excel = CreateObject("Excel.Application")
                conAnnexWorkBook = Excel.Workbooks.Open(xlsPath)
                Excel.Visible = False
            ElseIf CommonVariable.defExportType = "O" And oDoc Is Nothing Then

                '' if defExportType is o then it is for open office calc

                '' create new instance of openoffice calc
                oSM = CreateObject("com.sun.star.ServiceManager")
                mxDesktop = oSM.CreateInstance("com.sun.star.frame.Desktop")

                '' to avoid the openfile dialog for the relplacement of file system URL data
                Dim sFilePath As String = ConvertToUrl(xlsPath)

                '' to saftly open the open office calc sheet and to generate the ojbect reference of the sheet file
                oDoc = mxDesktop.loadComponentFromURL(sFilePath, "_default", 0, dummyArray)

                ''to disable the visibility of file
                oDoc.getCurrentController.getFrame.getContainerWindow.setVisible(False)

            End If

            ' First pass reads only the tags. A later tag of the same kind overwrites an earlier
            ' one.
            sr = New StreamReader(iniPath)

            Do
                Lineitem = sr.ReadLine
                If Trim(Lineitem) <> "" Then
                    If InStr(Lineitem, "<QUERY>") Then
                        txtselect = Replace(Lineitem, "<QUERY>", "")
                    End If

                    If InStr(Lineitem, "<START>") Then
                        StartRow = Replace(Lineitem, "<START>", "")
                    End If

                    If InStr(Lineitem, "<SNAME>") Then
                        shname = Replace(Lineitem, "<SNAME>", "")
                    End If


                    ' StartRowf keeps the first output row while StartRow advances as rows are
                    ' written, so their difference counts the rows copied so far.
                    StartRowf = StartRow
                End If
            Loop Until Lineitem Is Nothing

            If CommonVariable.defExportType = "E" Then

                Excel.Sheets(shname).Activate() '' selects worksheet 
                Excel.Visible = False

            ElseIf CommonVariable.defExportType = "O" Then

                ''set seleected sheet (oSheet) to activs sheet
                oSheet = oDoc.getSheets.getByName(shname)

            End If

            sr.Close()
            ' With no <QUERY> line nothing is copied. Exit Sub still runs the Finally block, so
            ' the source instances are quit too.
            If Trim(txtselect) = "" Then
                Excel.Quit()
                Excel = Nothing
                Exit Sub
            End If

            ' Second pass: each line containing "##" fills output column fld. The text between the
            ' first two "##" gives the column letter, and the text after the first "$$" gives a
            ' per-column flag.
            sr = New StreamReader(iniPath)

            fld = 1

            Do

                Lineitem = sr.ReadLine

                If Trim(Lineitem) <> "" Then
                    T_Split = Split(Lineitem, "##")

                    iArray = Split(Lineitem, "$$")

                    If InStr(Lineitem, "##") Then
                        If T_Split(1) <> "" Then
                            rCol(fld) = T_Split(1)
                        End If
                        If iArray(1) <> "" Then
                            iArrayf(fld) = iArray(1)
                        End If
                        fld = fld + 1
                    End If
                End If
            Loop Until Lineitem Is Nothing

            sr.Close()

            ' t runs from 1 to N because CreateExcelObj sizes the arrays to N+1, leaving index 0
            ' and the last slot unused.
            For t = 1 To UBound(oWBcon) - 1

                ' RowC becomes the last row before the first blank cell in column A, counting from
                ' StartRowf.
                For R = StartRowf To Excelobj(t).Rows.Count - 1

                    If Not Excelobj(t).Range("A" & R).Value() <> Nothing Then Exit For

                    RowC = R

                Next

                ' In "EF" mode the mapping comes from the source header row instead. Columns 1, 2,
                ' 3… become A, B, C… up to the first blank header cell, and fld ends one past the
                ' last one.
                If sType = "EF" Then
                    'resetting to blank 
                    rCol = New String(100) {}
                    fld = 1

                    For X = 1 To Excelobj(t).Columns.Count - 1

                        If Not Excelobj(t).Cells(1, X).value <> "" Then Exit For

                        rCol(X) = ConvertToLetter(X)
                        fld = fld + 1

                    Next
                End If

                For R = StartRowf To RowC
                    My.Application.DoEvents()

                    For C = 1 To fld - 1

                        conAnnexCell = rCol(C) & R

                        ' "INC" writes a running serial instead of a cell value. For example, with
                        ' StartRowf = 5, the third row written has StartRow = 7 and gets 3.
                        ' StartRow is not reset per file, so numbering continues across sources.
                        If iArrayf(C) = "INC" Then

                            fValue = StartRow - StartRowf + 1

                        Else
                            fValue = Excelobj(t).Range(conAnnexCell).Value()

                        End If

                        If CommonVariable.defExportType = "E" Then

                            ' Excel output goes to the same column letter on the current output
                            ' row, StartRow.
                            Excel.Range(rCol(C) & StartRow).Value = fValue '' executes within ms-office excel

                        ElseIf CommonVariable.defExportType = "O" Then

                            '' insert the data in open office cell by its name
                            If IsNumeric(fValue) = True Then
                                ' Numeric values are stored as numbers. Anything else is stored as
                                ' text, with DBNull written as an empty string.
                                oSheet.getCellRangeByName(conAnnexCell).SetValue(fValue)

                            Else
                                oSheet.getCellRangeByName(conAnnexCell).setString(IIf(IsDBNull(fValue) = True, "", fValue))

                            End If

                        End If

                    Next

                    StartRow = StartRow + 1

                    conAnnexCell = "A" & StartRow

                    If CommonVariable.defExportType = "E" Then

                        ' Inserting a row at the new StartRow pushes existing rows below it down,
                        ' so each output row lands on a freshly inserted row.
                        Excel.Range(conAnnexCell).EntireRow.Insert() '' insert the copy of row

                    ElseIf CommonVariable.defExportType = "O" Then

                        ' insertByIndex counts rows from zero, so StartRow - 1 addresses the same
                        ' row as Excel's "A" & StartRow.
                        oSheet.Rows.insertByIndex(StartRow - 1, 1) '' insert the copy of row

                    End If

                Next
            Next

            ' Only an "EF" Excel target is saved and quit here. The Calc document is stored and
            ' closed whenever it is open.
            If sType = "EF" And CommonVariable.defExportType = "E" And Excel IsNot Nothing Then
                Excel.ActiveWorkbook.Save()
                Excel.Quit()
                Excel = Nothing
            ElseIf CommonVariable.defExportType = "O" And oDoc IsNot Nothing Then
                oDoc.store()
                oDoc.Close(True)
                oSheet = Nothing
                oDoc = Nothing
            End If
            pbMain.Visible = True

            PgAnneX.Visible = False


        Catch ex As Exception

            ' Closes the target on failure, then logs the message.
            If CommonVariable.defExportType = "E" Then

                Excel.Quit()
            ElseIf oDoc IsNot Nothing Then
                oDoc.Close(True)

            End If

            ErrorHandler.WriteErrorLog("Function method", "CommonVatAnnexure", ex.Message, True)

        Finally

            If Excelobj IsNot Nothing Then
                ' Quits instances 1 to N, matching the slots CreateExcelObj filled.
                For t = 1 To UBound(Excelobj) - 1
                    Excelobj(t).Quit()
                    Excelobj(t) = Nothing
                    oWBcon(t) = Nothing

                Next
            End If
            Excelobj = Nothing
            oWBcon = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Converts a 1-based column number into letters. 28 gives iAlpha = Int(27/26) = 1 and
    ''' remainder 2, so "AB". 26 gives iAlpha 0 and remainder 26, so "Z". The two-letter form covers
    ''' columns up to 702 ("ZZ").
    ''' </summary>
    Function ConvertToLetter(ByVal iCol As Integer) As String

        Dim iAlpha As Integer

        Dim iRemainder As Integer

        iAlpha = Int((iCol - 1) / 26)

        iRemainder = iCol - (iAlpha * 26)

        If iAlpha > 0 Then

            ConvertToLetter = Chr(iAlpha + 64)

        End If

        If iRemainder > 0 Then

            ConvertToLetter = ConvertToLetter & Chr(iRemainder + 64)

        End If

    End Function

    '# fucntion to create empty array
    Function dummyArray()
        ' Passed as the load-properties argument of loadComponentFromURL, so the document opens
        ' with no extra options.
        dummyArray = New Object() {}
    End Function

    ''' <summary>
    ''' Opens every file in the folder, whatever its extension, each in its own hidden Excel
    ''' instance. In Excel mode it also activates shname unless stype is "EF".
    ''' </summary>
    Sub CreateExcelObj(ByVal consolfolder As String, ByVal shname As String, Optional ByVal stype As String = "")

        Dim dir As New System.IO.DirectoryInfo(consolfolder)
        Dim files As System.IO.FileInfo() = dir.GetFiles              ' Returns the files in the current directory 
        Dim file As System.IO.FileInfo
        Dim N As Integer

        For Each file In files

            N = N + 1

            ' Preserving resize keeps the instances opened earlier. N is the current file, and the
            ' extra N+1 slot is why callers loop only to UBound - 1.
            ReDim Preserve oWBcon(N + 1)

            ReDim Preserve Excelobj(N + 1)
            ReDim Preserve EXSheetcon(N + 1)

            If CommonVariable.defExportType = "E" And Excelobj(N) Is Nothing Then

                Excelobj(N) = CreateObject("Excel.Application")
                oWBcon(N) = Excelobj(N).Workbooks.Open(file.FullName)
                Excelobj(N).Visible = False

            End If

            ' Sheets(shname) throws if a source file lacks that sheet, which ends the loop before
            ' the remaining files are opened.
            If CommonVariable.defExportType = "E" And stype <> "EF" Then

                Excelobj(N).Sheets(shname).Activate()
                Excelobj(N).Visible = False

            End If

        Next

    End Sub

End Class
