' Fills VAT report spreadsheets from a line-based mapping file, where each line names a target
' cell and where its value comes from, then saves the workbook. CommonVatReport writes into an
' Excel workbook or a com.sun.star office document, depending on the shared defExportType ("E" or
' "O"). It takes values from FormValues.xml under FORM200, either directly or by putting them into
' an expression that ProcessCommand evaluates, with getXMLValue doing the lookup. ConsolidatedVAT
' instead reads the same cell from the workbooks held in the shared Excelobj and oWBcon arrays,
' through GetConSolidateValue. Errors are logged through WriteErrorLog rather than rethrown.
Imports System.Xml

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Workbook opened from xlsPath by ConsolidatedVAT; it is set to Nothing once the Excel save
    ''' has run.
    ''' </summary>
    Private conVatWorkBook As Object
    Private conVatSheet As Object

    ''' <summary>
    ''' Each mapping line is split on "##", "$$" and "@@" to get the target cell, the expression and
    ''' the consolidation type. The target cell is written only when defExportType is "E".
    ''' </summary>
    Sub ConsolidatedVAT(ByVal conSolVatFolder As String, ByVal xlsPath As String, ByVal iniPath As String, ByVal ExpType As String, ByVal shname As String, Optional ByVal stype As String = "")
        Dim myArray() As Object
        Dim cellAddr1, cellAddr2, cellAddr3 As String
        Dim cellArray() As Object
        Dim conArray() As Object
        cellAddr1 = ""
        cellAddr2 = ""
        cellAddr3 = ""

        Try
            ' CreateExcelObj runs first so that Excelobj and oWBcon hold the source workbooks
            ' before GetConSolidateValue reads them.
            CreateExcelObj(conSolVatFolder, shname, stype)
            Dim streamreader As System.IO.StreamReader
            Dim st As String
            conVatSheet = New Microsoft.Office.Interop.Excel.Worksheet
            ' Any Excel instance the form already holds is quit, so the target workbook opens in a
            ' new instance.
            If Excel IsNot Nothing Then Excel.Quit()
            Excel = CreateObject("Excel.Application")
            conVatWorkBook = Excel.Workbooks.Open(xlsPath)
            Excel.Visible = False
            If defExportType = "E" Then
                Excel.Sheets(shname).Activate()
                Excel.Visible = False
            End If
            streamreader = New System.IO.StreamReader(iniPath)
            Do
                ' ReadLine gives Nothing at end of file, and Trim turns that into "", so the last
                ' pass writes nothing before the loop ends.
                st = streamreader.ReadLine()

                If Trim(st) <> "" Then
                    ' For "x##C10##$$<<TOTAL>>$$@@VC@@", index 1 of the three splits gives "C10",
                    ' "<<TOTAL>>" and "VC". A line missing any of the markers raises an error,
                    ' which is caught and logged below.
                    myArray = Split(st, "##")
                    cellArray = Split(st, "$$")
                    conArray = Split(st, "@@")
                    ' An empty field leaves the value from the previous line in place, so a later
                    ' line can reuse an earlier cell, expression or type.
                    If myArray(1) <> "" Then
                        cellAddr1 = myArray(1)
                    End If
                    If cellArray(1) <> "" Then
                        cellAddr2 = cellArray(1)
                    End If
                    If conArray(1) <> "" Then
                        cellAddr3 = conArray(1)
                    End If
                    If InStr(cellAddr2, ">>") <> 0 And InStr(cellAddr2, "<<") <> 0 Then
                        If defExportType = "E" Then
                            Excel.Range(cellAddr1).Value = GetConSolidateValue(cellAddr1, cellAddr3, shname)
                        End If
                    Else
                        If defExportType = "E" Then
                            Excel.Range(cellAddr1).Value = GetConSolidateValue(cellAddr1, cellAddr3, shname)
                        End If
                    End If
                End If
            Loop While st IsNot Nothing
            streamreader.Close()
            If defExportType = "E" Then
                Excel.ActiveWorkbook.Save()
                Me.conVatWorkBook = Nothing
            End If
        Catch ex As Exception
            If defExportType = "E" Then
                Excel.Quit()
            Else
                oDoc.Close(True)
            End If
            WriteErrorLog("Function method", "ConsolidatedVAT", ex.Message, True)
        Finally
            ' This block runs after success and after a logged failure alike. It quits the source
            ' instances Excelobj(1) to Excelobj(UBound - 1) and clears both shared arrays.
            Dim iCount As Integer
            If Excelobj IsNot Nothing Then
            For iCount = 1 To UBound(Excelobj) - 1
                Excelobj(iCount).Quit()
            Next
            End If
            Excelobj = Nothing
            oWBcon = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads the cell at the given address on sheet shname from the source workbooks. Excelobj is
    ''' indexed over the bounds of oWBcon, so the two arrays must line up.
    ''' </summary>
    Function GetConSolidateValue(ByVal range As String, ByVal contype As String, ByVal shname As String) As Object
        Dim varIndex As Integer
        Try
            If contype = "VC" Then
                ' With sources holding 10, 20.5 and an empty cell, the result is 10 + 20.5 + 0 =
                ' 30.5.
                For varIndex = 1 To UBound(oWBcon) - 1
                    If defExportType = "E" Then
                        Excelobj(varIndex).Sheets(shname).Activate()
                        Excelobj(varIndex).Visible = False
                    End If
                    ' The sum starts from the empty return value. Each cell is taken as a number
                    ' (an empty one as 0); a cell that is not a number raises an error, which is logged.
                    GetConSolidateValue += CDbl(Excelobj(varIndex).Range(range).Value)
                Next varIndex
                Exit Function
            Else
                ' For any type other than "VC", the loop returns on its first pass, so the result
                ' is the cell from Excelobj(1) alone.
                For varIndex = 1 To UBound(oWBcon) - 1
                    If defExportType = "E" Then
                        Excelobj(varIndex).Sheets(shname).Activate()
                        Excelobj(varIndex).Visible = False
                    End If
                    Return Excelobj(varIndex).Range(range).Value
                Next varIndex
            End If

        Catch ex As Exception
            ' After a logged error, the result is whatever was summed up to that point, or
            ' Nothing.
            WriteErrorLog("Function method", "GetConSolidateValue", ex.Message, True)
        End Try
    End Function

    ''' <summary>
    ''' Excel or the com.sun.star document is opened only when none is held yet, so a document left
    ''' open by an earlier call is written again. The opening steps run outside the Try, so their
    ''' errors reach the caller.
    ''' </summary>
    Sub CommonVatReport(ByVal xlsPath As String, ByVal iniPath As String, ByVal ExpType As String, ByVal shname As String)
        Dim myArray() As Object
        Dim cellAddr1, cellAddr2 As String
        Dim cellArray() As Object
        Dim cellVal1, cellVal2, cellchkarry As Object
        Dim TstrValue As String
        Dim oBook As Microsoft.Office.Interop.Excel.Workbook
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim oSheet As Object
        Dim cellStr1 As Object
        cellAddr1 = ""
        cellAddr2 = ""
        oSheet = Nothing
        oWorkSheet = Nothing
        Dim oManager, oDesktop, oSheets, objSheet  'as stardesktop
        If defExportType = "E" And Excel Is Nothing Then
            oWorkSheet = New Microsoft.Office.Interop.Excel.Worksheet
            Excel = CreateObject("Excel.Application")
            oBook = Excel.Workbooks.Open(xlsPath)
            Excel.Visible = False
        ElseIf defExportType = "O" And oDoc Is Nothing Then

            oManager = CreateObject("com.sun.star.ServiceManager")
            oDesktop = oManager.CreateInstance("com.sun.star.frame.Desktop")
            Dim FileName As String
            ' loadComponentFromURL takes a file URL, so the path is converted first. The window is
            ' then hidden so the document is filled without being shown.
            FileName = ConvertToUrl(xlsPath)

            oDoc = oDesktop.loadComponentFromURL(FileName, "_default", 0, dummyArray())
            oDoc.getCurrentController.getFrame.getContainerWindow.setVisible(False)

        End If
        If defExportType = "E" Then
            Excel.Sheets(shname).Activate()
            Excel.Visible = False
        ElseIf defExportType = "O" Then
            oSheets = oDoc.getSheets
            objSheet = oSheets.getByName(shname)
            oSheet = objSheet
        End If
        Try
            ' The values come from the FORM200 root of FormValues.xml. If the file is missing, the
            ' node list from an earlier load stays in use.
            If (FileIO.FileSystem.FileExists(apppath & "\FormValues.xml") = True) Then
                cmn_xd.Load(apppath & "\FormValues.xml")
                cmn_nodlst = cmn_xd.SelectNodes("FORM200")
            End If
            Dim streamreader As System.IO.StreamReader
            Dim st As String
            streamreader = New System.IO.StreamReader(iniPath)
            Do
                st = streamreader.ReadLine()
                If Trim(st) <> "" Then
                    myArray = Split(st, "##")
                    cellArray = Split(st, "$$")
                    If myArray(1) <> "" Then
                        cellAddr1 = myArray(1)
                    End If
                    If cellArray(1) <> "" Then
                        cellAddr2 = cellArray(1)
                    End If
                    ' A "$$" field with a <<NAME>> placeholder is treated as an expression.
                    ' Without one, the field is itself the node name whose text is written.
                    If InStr(cellAddr2, ">>") <> 0 And InStr(cellAddr2, "<<") <> 0 Then
                        Do
                            TstrValue = ""
                            cellchkarry = Trim(cellAddr2)
                            cellVal1 = InStr(1, cellchkarry, "<<")
                            If cellVal1 <> 0 Then
                                ' For "<<A>>+<<B>>" with A=100 and B=25, Mid takes "<<A", the
                                ' markers are stripped, and every "<<A>>" becomes "100". The next
                                ' pass gives "100+25", and the loop ends when no "<<" is left.
                                ' Each "<<" must be closed by a later ">>".
                                cellVal2 = InStr(cellVal1, cellchkarry, ">>")
                                TstrValue = Mid(cellchkarry, cellVal1, cellVal2 - cellVal1)
                                TstrValue = Replace(TstrValue, "<<", "")
                                TstrValue = Replace(TstrValue, ">>", "")
                                ' Val turns non-numeric node text into 0, so the expression always
                                ' receives numbers.
                                cellAddr2 = Replace(cellAddr2, "<<" & TstrValue & ">>", Val(getXMLValue(TstrValue)))
                            End If
                        Loop Until cellVal1 = 0

                        Dim RegValue As Double
                        RegValue = ProcessCommand(cellAddr2)

                        ' ProcessCommand evaluates the expression, and its Double result is
                        ' written as text.
                        cellStr1 = RegValue.ToString
                        If defExportType = "E" Then
                            Excel.Range(cellAddr1).Value = cellStr1
                        ElseIf defExportType = "O" Then
                            oSheet.getCellRangeByName(cellAddr1).SetValue(cellStr1)
                        End If
                    Else
                        If defExportType = "E" Then
                            Excel.Range(cellAddr1).Value = getXMLValue(cellAddr2)
                        ElseIf defExportType = "O" Then
                            oSheet.getCellRangeByName(cellAddr1).setString(getXMLValue(cellAddr2))
                        End If
                    End If
                End If
            Loop While st IsNot Nothing
            streamreader.Close()
            If defExportType = "E" Then
                Excel.ActiveWorkbook.Save()
                oBook = Nothing
            ElseIf defExportType = "O" Then
                oDoc.store()
                oSheet = Nothing
            End If
        Catch ex As Exception
            ' Any type other than "E" closes oDoc, which assumes the com.sun.star document was
            ' opened.
            If defExportType = "E" Then
                Excel.Quit()
            Else
                oDoc.Close(True)
            End If
            WriteErrorLog("Function method", "CommonVatReport", ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a child of the first FORM200 node and returns its text, or Nothing when no child
    ''' matches or an error is logged.
    ''' </summary>
    Function getXMLValue(ByVal nodeName As String)
        Dim xn As Object
        Try
            For Each xn In cmn_nodlst.Item(0).ChildNodes
                ' Only the node's name is upper-cased, so nodeName must be given in upper case to
                ' match.
                If UCase(xn.Name) = nodeName Then
                    getXMLValue = xn.InnerText
                    Exit For
                End If
            Next
        Catch ex As Exception
            WriteErrorLog("Function method", "getXMLValue", ex.Message, True)
        End Try
    End Function

End Class
