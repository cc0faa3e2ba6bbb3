' Exports the VAT forms ticked in the grid. Each chosen Excel template is copied from the state's
' Forms folder into a folder named for the date range. Its INI layout file is then split section
' by section: each section's body goes into a temporary INI that the report, annexure or e-filing
' writer reads, and that file is deleted afterwards. Grid handlers manage the Select checkbox
' column and the export button, and the label handler opens the state's entry from VAT_Config.XML.
' cmdExport_Click copies sState into StrState before calling Templateselection, which builds every
' temporary INI path from StrState.
Imports Microsoft.Office.Interop
Imports System.Xml
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub lblGovt_Click_1(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim xd As New XmlDocument
            ' Entries sit under the first CONFIG/VAT element: each child's second element holds a
            ' state and its third the path or address to open. Only the first child matching
            ' sState is started. If there is no CONFIG/VAT node, Item(0) is Nothing, and the
            ' resulting error is logged by the catch below.
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\VAT_Config.XML") Then
                xd.Load(My.Application.Info.DirectoryPath & "\VAT_Config.XML")
                Dim nList As XmlNodeList = xd.SelectNodes("CONFIG/VAT")
                For Each xNode As XmlNode In nList.Item(0).ChildNodes
                    Dim strPath As String
                    If sState = xNode.ChildNodes.Item(1).InnerText Then
                        strPath = xNode.ChildNodes.Item(2).InnerText
                        Process.Start(strPath)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            WriteErrorLog("frmmain", "lblGovt click", ex.Message, True)
        End Try
    End Sub

    Private Sub DtGrid_ClickCell(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.ClickCellEventArgs) Handles DtGrid.ClickCell
        For Each row As Infragistics.Win.UltraWinGrid.UltraGridRow In DtGrid.Rows
            ' This handler only ever enables export: any ticked row turns the button on, and
            ' nothing here turns it off.
            If row.Cells("Select").Value = True Then
                cmdExport.Enabled = True
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' Sets every row's Select box together. When flgselect is True all boxes are cleared,
    ''' otherwise all are ticked; the flag then flips, so the next header double-click does the
    ''' opposite.
    ''' </summary>
    Private Sub DtGrid_DoubleClickHeader(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.DoubleClickHeaderEventArgs) Handles DtGrid.DoubleClickHeader
        For Each row As Infragistics.Win.UltraWinGrid.UltraGridRow In DtGrid.Rows
            If flgselect = True Then
                row.Cells("Select").Value = False
            Else
                row.Cells("Select").Value = True
            End If
        Next
        If flgselect = True Then
            flgselect = False
        Else
            flgselect = True
        End If
    End Sub

    Private Sub DtGrid_InitializeLayout_1(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles DtGrid.InitializeLayout
        Me.DtGrid.DisplayLayout.GroupByBox.Hidden = True
        ' Columns are addressed by position. Column 0 is the Select checkbox, and columns 1 and 2
        ' cannot be activated, so only the checkbox is editable.
        Me.DtGrid.DisplayLayout.Bands(0).Columns(0).Width = 100
        Me.DtGrid.DisplayLayout.Bands(0).Columns(1).Width = 420
        Me.DtGrid.DisplayLayout.Bands(0).Columns(2).Width = 200

        DtGrid.DisplayLayout.Bands(0).Columns(2).CellActivation = Infragistics.Win.UltraWinGrid.Activation.Disabled
        DtGrid.DisplayLayout.Bands(0).Columns(1).CellActivation = Infragistics.Win.UltraWinGrid.Activation.Disabled
        DtGrid.DisplayLayout.Bands(0).Columns(0).Style = Infragistics.Win.UltraWinGrid.ColumnStyle.CheckBox

        DtGrid.DisplayLayout.Bands(0).Columns("type").SortIndicator = Infragistics.Win.UltraWinGrid.SortIndicator.Descending
        DtGrid.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.[Select]
        DtGrid.DisplayLayout.Override.HeaderAppearance.TextHAlign = Infragistics.Win.HAlign.Center
        DtGrid.DisplayLayout.Override.HeaderAppearance.FontData.Bold = Infragistics.Win.DefaultableBoolean.True
        DtGrid.DisplayLayout.Override.HeaderAppearance.ForeColor = Color.DarkBlue
    End Sub
    Private Sub cmdExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExport.Click
        Dim NewFile As String
        Dim oFunc As New Functions
        Dim Printenable As Boolean
        Dim ImportFileType As String = ""
        ' The dates and state are copied into form fields for the export helpers.
        ' Templateselection uses StrState to locate and delete its temporary INI files, so it must
        ' be set before the row loop.
        dtFrom = dtpFrom.Value
        dtTo = dtpTo.Value
        Dim ToPath As String = ""
        StrState = sState
        ' Buttons stay disabled for the whole run so a second export cannot start while files are
        ' written. Only the success path and the in-use error path turn them back on.
        cmdExport.Enabled = False
        cmdClose.Enabled = False
        cmdVatSettings.Enabled = False
        NewFile = ""
        Try
            ' The bar runs from 0 to 10 but reaches only 2 before the row loop, and it is reset to
            ' 0 once all rows are done.
            pbMain.Value = 0
            pbMain.Minimum = 0
            pbMain.Maximum = 10
            pbMain.Value = 1
            oFunc.DynamicGroupValuesToForm(dtpFrom.Value, dtpTo.Value, "PRINTER", Nothing)
            pbMain.Value = pbMain.Value + 1
            Dim i As Integer = 0
            For i = 0 To DtGrid.Rows.Count - 1
                ' The test upper-cases the name, so a lower-case .xls also matches. Rows without
                ' it are skipped even when ticked.
                If InStr(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLS") Then
                    Formaname = DtGrid.Rows(i).Cells("FormName").Value
                    If DtGrid.Rows(i).Cells("Select").Value = True Then
                        ' The template must exist under apppath\Forms\<state>\. Ticked rows with
                        ' no template are skipped without a message.
                        If System.IO.File.Exists(apppath + "\Forms\" & sState & "\" & DtGrid.Rows(i).Cells("FormName").Value) Then
                            ' This is set only for a ticked .XLS row whose template exists.
                            Printenable = True

                            ' The folder name joins both dates, each formatted ddMMMyyyy, with an
                            ' underscore, so every row in one run lands in the same folder under
                            ' sDefPath. CreateDirectory does nothing when the folder already
                            ' exists.
                            Dim ToDay As String = Format(dtpFrom.Value, "ddMMMyyyy")
                            Dim lastMonth As String = Format(dtpTo.Value, "ddMMMyyyy")
                            Dim DateSel As String = ToDay + "_" + lastMonth
                            ToPath = sDefPath + "\" + DateSel
                            System.IO.Directory.CreateDirectory(ToPath)
                            ' The copy below overwrites any file of the same name. If that file is
                            ' open elsewhere the copy throws, and the catch reports it as the
                            ' in-use message.
                            NewFile = ToPath + "\" + DtGrid.Rows(i).Cells("FormName").Value
                            'file path
                            File.Copy(apppath + "\Forms\" & sState & "\" & DtGrid.Rows(i).Cells("FormName").Value, ToPath + "\" & DtGrid.Rows(i).Cells("FormName").Value, True)
                            ' The INI path is built by upper-casing the form name and swapping
                            ' .XLS for .INI. strFormName, however, strips .XLS with a
                            ' case-sensitive Replace, so a lower-case .xls stays on. From this
                            ' caller ExpType is always an empty string and Isconsolidated is
                            ' False.
                            Templateselection(ToPath + "\" & DtGrid.Rows(i).Cells("FormName").Value, apppath + "\Forms\" & sState & "\" & Replace(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLS", ".INI"), UCase(ImportFileType), ToPath, False, Replace(DtGrid.Rows(i).Cells("FormName").Value, ".XLS", ""))
                        End If
                    End If
                End If
            Next i

            pbMain.Value = 0
            ' ToPath is the last folder built, and since the dates are fixed for the run it holds
            ' every exported template. No message appears when no row was exported.
            If Printenable = True Then
                MsgBox("Successfully Exported to Excel! Please find the Excel from Application Path", MsgBoxStyle.Information)
                Process.Start("explorer.exe", """" & ToPath & """")
            End If
            cmdExport.Enabled = True
            cmdClose.Enabled = True
            CmdConsolidate.Enabled = True
            cmdVatSettings.Enabled = True
        Catch ex As Exception
            ' Only the file-in-use case re-enables the buttons. Any other error is logged, and the
            ' buttons keep their disabled state.
            If InStr(ex.Message, "because it is being used by another process") Then
                MsgBox("Some Excel Document is already opned in the same name of Exporting documant.Kindly close and try again!", MsgBoxStyle.Information)
                cmdExport.Enabled = True
                cmdClose.Enabled = True
                CmdConsolidate.Enabled = True
                cmdVatSettings.Enabled = True
            Else
                WriteErrorLog("frmMain", "cmdExport click", ex.Message, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Walks the INI at iniPath line by line. A section opens with a line like [[NAME~~F]] and
    ''' closes with a line containing [[\NAME. Lines between the two are appended to
    ''' apppath\Forms\StrState\NAME.INI. When the closer arrives, a writer chosen by the format code
    ''' reads that file, and it is then deleted.
    ''' </summary>
    Public Sub Templateselection(ByVal xlsPth As String, ByVal iniPath As String, ByVal ExpType As String, ByVal onlyPath As String, Optional ByVal Isconsolidated As Boolean = False, Optional ByVal strFormName As String = "")
        Dim oStream As StreamWriter
        Dim iStream As StreamReader
        Dim strNextText
        Dim FormNamePos
        Dim Formatold As String
        Dim oTemp

        Dim strtrammedFileName As String = ""
        Dim lookforfile As Boolean
        On Error GoTo ErrHandler
        iStream = New StreamReader(iniPath)
        Do
            strNextText = iStream.ReadLine()
            ' An opener is any line with [[ but without [[\. Closers are excluded so they don't
            ' overwrite the current name and format. Example: [[SALES~~A]] gives the name SALES
            ' and the format A.
            If (Not (InStr(strNextText, "[[") = 0) And (InStr(strNextText, "[[\") = 0)) Then
                FormNamePos = Split(Replace(Replace(strNextText, "]]", ""), "[[", ""), "~~")
                strtrammedFileName = FormNamePos(0)
                Formatold = FormNamePos(1)
            End If
            ' lookforfile marks being inside a section: the opener line sets it, and the matching
            ' closer clears it before dispatch. The write test below also excludes both marker
            ' lines, so neither is copied into the extracted INI.
            If Not lookforfile Then
                If Not (InStr(strNextText, "[[" & strtrammedFileName) = 0) Then
                    lookforfile = True
                End If
            ElseIf lookforfile Then
                If Not (InStr(strNextText, "[[\" & strtrammedFileName) = 0) Then
                    lookforfile = False
                    ' F selects the report writer, A the annexure writer and EF the e-filing
                    ' writer. Isconsolidated picks the consolidated variant, which runs only when
                    ' its folder under C_VAT_FORM exists. Each branch then deletes the extracted
                    ' INI, so the append-mode writer starts a fresh file for a later section of
                    ' the same name.
                    If Formatold = "F" Then
                        If Not Isconsolidated Then
                            CommonVatReport(xlsPth, apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI", ExpType, strtrammedFileName)
                        ElseIf Directory.Exists(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & strFormName) Then
                            ConsolidatedVAT(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & strFormName & "\", xlsPth, apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI", ExpType, strtrammedFileName, Formatold)
                        End If
                        If File.Exists(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI") Then
                            File.Delete(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI")
                        End If
                    ElseIf Formatold = "A" Then
                        If Not Isconsolidated Then
                            CommonVatAnnexure(xlsPth, apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI", ExpType, strtrammedFileName)
                            If File.Exists(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI") Then
                                File.Delete(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI")
                            End If
                        Else
                            If Directory.Exists(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & strFormName) Then
                                ConsolidatedVatAnnexure(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & strFormName & "\", xlsPth, apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI", ExpType, strtrammedFileName, Formatold)
                            End If
                            If File.Exists(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI") Then
                                File.Delete(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI")
                            End If
                        End If
                    ElseIf Formatold = "EF" Then
                        If Not Isconsolidated Then
                            VatAnnexure(onlyPath, apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI", strtrammedFileName)
                            If File.Exists(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI") Then
                                File.Delete(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI")
                            End If
                        Else
                            ' Here the consolidated folder is named from the section name rather
                            ' than strFormName, and output goes to onlyPath\NAME.
                            If Directory.Exists(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & strtrammedFileName) Then
                                consolidatedEFilling(My.Application.Info.DirectoryPath & "\C_VAT_FORM\" & strtrammedFileName & "\", onlyPath & "\" & strtrammedFileName, apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI", strtrammedFileName, ExpType)
                            End If
                            If File.Exists(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI") Then
                                File.Delete(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI")
                            End If
                        End If
                    End If
                End If
            End If
            If lookforfile = True And InStr(strNextText, "[[" & strtrammedFileName) = 0 And InStr(strNextText, "[[\" & strtrammedFileName) = 0 Then
                ' The writer opens in append mode and closes after each line, so lines build up
                ' across iterations without the file being held open between them.
                oStream = New StreamWriter(apppath + "\Forms\" & StrState & "\" & strtrammedFileName & ".INI", True)
                oStream.WriteLine(strNextText)
                oStream.Close()
            End If
        Loop Until strNextText Is Nothing
        ' The loop ends after the ReadLine that returns Nothing. InStr treats that Nothing as an
        ' empty string, so the last pass matches no marker.
        iStream.Close()
        ' defExportType chooses between the shared Excel and oDoc fields. Whichever is set is
        ' saved and released once per template, after all its sections are processed.
        If defExportType = "E" And Not Excel Is Nothing Then
            Excel.ActiveWorkbook.Save()
            Excel.Quit()
            Excel = Nothing
        ElseIf defExportType = "O" And Not oDoc Is Nothing Then
            oDoc.store()
            oDoc.Close(True)
            oTemp = Nothing
            oDoc = Nothing
        End If
        Exit Sub
' On any error the Excel instance is quit, or for any type other than E the document is closed,
' and the error is then logged.
ErrHandler:
        If defExportType = "E" Then
            If Not Excel Is Nothing Then
                Excel.Quit()
            End If
        Else
            If Not oDoc Is Nothing Then
                oDoc.Close(True)
            End If
        End If
        WriteErrorLog("Function method", "Templateselection", Err.Description, True)

    End Sub


End Class
