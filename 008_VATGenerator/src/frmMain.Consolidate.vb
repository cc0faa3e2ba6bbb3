' Handles the consolidation and export side of the main form. It writes HTML header fragments to a
' shared writer, fills the date pickers from a month choice and toggles grid row selection. It
' also exports Excel templates for the selected forms. CmdConsolidate_Click copies each selected
' .XLS template of the current state into a folder named after the date range, then hands the copy
' and its matching .INI to Templateselection. consolidatedEFilling reads a sheet name from an INI
' and imports each file of a folder into its own table. It then unions those tables, binds the
' result to grd and exports it, and the BeginExport handler names the sheet from that same StName.
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop
Imports Infragistics.Win.UltraWinGrid
Imports System.Xml
Imports Infragistics.Win

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'method to creat new line
    Public Sub NewLine()
        ' Writes a CRLF to the shared objWriter, which must already be open.
        objWriter.Write(vbCrLf)
    End Sub

    ''' <summary>
    ''' Maps the codes L, R and C to HTML align words, and any other value passes through unchanged;
    ''' for example Header("Sales", "C") writes &lt;H3 ALIGN =CENTER&gt;Sales&lt;/H3&gt; and a CRLF.
    ''' </summary>
    Public Sub Header(ByVal str As String, ByVal ALIGN As String, Optional ByVal size As Integer = 3)
        Try
            If ALIGN = "L" Then
                ALIGN = "LEFT"
            ElseIf ALIGN = "R" Then
                ALIGN = "RIGHT"
            ElseIf ALIGN = "C" Then
                ALIGN = "CENTER"
            End If
            str = "<H" & size & " ALIGN =" & ALIGN & ">" & str & "</H" & size & ">"
            objWriter.Write(str & vbCrLf)
        Catch ex As Exception
            ErrorHandler.WriteErrorLog("frmVatSummary", "Header", ex.Message, True)
        End Try
    End Sub
    Public Sub ExportXls(ByVal str As String)

        ' Appends .xls to the given path and exports grd, which raises BeginExport where the first
        ' worksheet is renamed.
        UGExcelExporter.Export(grd, str & ".xls")
    End Sub
    Private Sub UGExcelExporter_BeginExport(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.ExcelExport.BeginExportEventArgs) Handles UGExcelExporter.BeginExport
        ' StName is set from the INI in consolidatedEFilling before ExportXls runs.
        e.CurrentWorksheet.Workbook.Worksheets(0).Name = StName
    End Sub
    Private Sub picVat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picVat.Click

        ' Creates the default folder if it is missing before opening it in explorer; the quotes
        ' keep paths with spaces intact.
        If Not System.IO.Directory.Exists(sDefPath) Then System.IO.Directory.CreateDirectory(sDefPath)
        Process.Start("explorer.exe", """" & sDefPath & """")

    End Sub

    Private Sub picWebSite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picWebSite.Click
        Try
            Dim strHtmlPath As String
            Dim XmlStNd As XmlNode
            Dim xmlnodelst As XmlNodeList
            Dim xmlTnVAT As New XmlDocument
            ' Each child of the first CONFIG/VAT node is an entry whose second child is compared
            ' with sState and whose third child is opened with explorer; the first match wins, and
            ' nothing happens if the file is absent.
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath + "\VAT_Config.XML") Then
                xmlTnVAT.Load(My.Application.Info.DirectoryPath + "\VAT_Config.XML")
                xmlnodelst = xmlTnVAT.SelectNodes("CONFIG/VAT")
                For Each XmlStNd In xmlnodelst.Item(0).ChildNodes
                    If sState = XmlStNd.ChildNodes.Item(1).InnerText Then
                        strHtmlPath = XmlStNd.ChildNodes.Item(2).InnerText
                        Process.Start("explorer.exe", strHtmlPath)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog("frmmain", "lblGovt click", ex.Message, True)
        End Try
    End Sub

    Private Sub cmbMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMonth.SelectedIndexChanged
        ' A nonzero number from dictionary is used as a month number, and the two pickers are
        ' locked to that whole month.
        If dictionary(cmbMonth.Text) <> 0 Then
            Dim strto As String
            Dim strFrom As String
            dtpFrom.Enabled = False
            dtpTo.Enabled = False
            ' Months above 3 follow a year that starts in April, so on a January to March date
            ' they fall in the previous calendar year; for example, month 6 chosen in February
            ' gives days 1 to 30 of that month last year.
            If dictionary(cmbMonth.Text) > 3 Then
                If Month(Now.Date) > 3 Then
                    strFrom = cmbMonth.Text & " 01, " & Year(Now.Date)
                    strto = cmbMonth.Text & " " & NDays(dictionary(cmbMonth.Text), Year(Now.Date)) & ", " & Year(Now.Date)
                Else
                    strFrom = cmbMonth.Text & " 01, " & Year(Now.Date) - 1
                    strto = cmbMonth.Text & " " & NDays(dictionary(cmbMonth.Text), Year(Now.Date)) & ", " & Year(Now.Date) - 1
                End If
            Else
                strFrom = cmbMonth.Text & " 01, " & Year(Now.Date)
                strto = cmbMonth.Text & " " & NDays(dictionary(cmbMonth.Text), Year(Now.Date)) & ", " & Year(Now.Date)

            End If
            ' Both strings have the form "Month 01, yyyy", built from the combo text, and are
            ' parsed with the current culture.
            dtpFrom.Value = Date.Parse(strFrom)
            dtpTo.Value = Date.Parse(strto)
        ElseIf dictionary(cmbMonth.Text) = 0 Then
            dtpFrom.Refresh()
            dtpTo.Refresh()
            dtpFrom.Enabled = True
            dtpTo.Enabled = True
            dtpFrom.Value = Now.Date
            dtpTo.Value = Now.Date
        End If
    End Sub
    ''' <summary>
    ''' Treats every year divisible by 4 as leap, so NDays(2, 2024) is 29 and NDays(2, 2023) is 28;
    ''' d = 0 gives 31, and any other unmatched value returns the default 0.
    ''' </summary>
    Function NDays(ByVal d As Integer, ByVal Y As Integer) As Integer
        Try
            If d = 1 Or d = 3 Or d = 5 Or d = 7 Or d = 8 Or d = 10 Or d = 12 Then 'month jan ,march,may,jly,oct,dec 
                NDays = 31
            ElseIf d = 4 Or d = 6 Or d = 9 Or d = 11 Then 'apr,june,sep,nov
                NDays = 30
            ElseIf d = 2 And Y Mod 4 = 0 Then  'leap year
                NDays = 29
            ElseIf d = 2 And Not Y Mod 4 = 0 Then
                NDays = 28
            ElseIf d = 0 Then
                NDays = 31
            End If

        Catch ex As Exception
            ErrorHandler.WriteErrorLog("frmmain", "lblGovt click", ex.Message, True)
        End Try
    End Function

    Private Sub DtGrid_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DtGrid.KeyDown
        If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Space Then
            Dim row As UltraGridRow
            ' Enter or Space flips the Select cell of the row whose index matches the active row,
            ' then stops scanning.
            For Each row In DtGrid.Rows
                If row.Index = DtGrid.ActiveRow.Index Then
                    If row.Cells("Select").Value = True Then
                        row.Cells("Select").Value = False
                    Else
                        row.Cells("Select").Value = True
                    End If
                    Exit For
                End If
            Next
        End If
    End Sub
    'exporting of reports.
    Private Sub CmdConsolidate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdConsolidate.Click
        Dim strto As String
        Dim strFrom As String
        Dim Printenable As Boolean
        Dim Strpath As String
        Dim obj As New Functions
        Dim ImportFileType As String = ""
        ' Stores the range and state in shared fields and disables the action buttons during the
        ' run; they are enabled again after the loop or in the file-in-use handler.
        Dtfrom = dtpFrom.Value
        Dtto = dtpTo.Value
        Dim sFolder As String = ""
        StrState = sState
        cmdExport.Enabled = False
        cmdVatSettings.Enabled = False
        cmdClose.Enabled = False
        Me.CmdConsolidate.Enabled = False
        Dim ToPath As String = ""
        Try
            pbMain.Value = 0
            pbMain.Minimum = 0
            pbMain.Maximum = 10
            pbMain.Value = 1
            ' Calls Functions.DynamicGroupValuesToForm with the chosen range and "PRINTER" before
            ' any template is processed.
            obj.DynamicGroupValuesToForm(dtpFrom.Value, dtpTo.Value, "PRINTER", Nothing)
            pbMain.Value = pbMain.Value + 1
            For i = 0 To DtGrid.Rows.Count - 1
                ' Only ticked rows whose FormName contains .XLS in any case are handled, and only
                ' when the template exists under Forms\<state>.
                If InStr(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLS") <> 0 AndAlso DtGrid.Rows(i).Cells("Select").Value = True Then
                    If System.IO.File.Exists(apppath & "\Forms\" & sState & "\" & DtGrid.Rows(i).Cells("FormName").Value) Then
                        Printenable = True
                        strFrom = Format(dtpFrom.Value, "ddMMMyyyy")
                        strto = Format(dtpTo.Value, "ddMMMyyyy")
                        ' The output folder is sDefPath\ddMMMyyyy_ddMMMyyyy from the two pickers;
                        ' CreateDirectory leaves an existing folder as it is.
                        sFolder = strFrom & "_" & strto
                        ToPath = CommonVariable.sDefPath & "\" & sFolder
                        System.IO.Directory.CreateDirectory(ToPath)
                        Strpath = ToPath & "\" & DtGrid.Rows(i).Cells("FormName").Value
                        ' The copy overwrites any earlier output, and a file open elsewhere ends
                        ' up in the in-use branch below. Templateselection receives the copy, the
                        ' .INI beside the original template, the still-empty import type, the
                        ' folder and the form name without .XLS.
                        System.IO.File.Copy(apppath & "\Forms\" & sState & "\" & DtGrid.Rows(i).Cells("FormName").Value, ToPath & "\" & DtGrid.Rows(i).Cells("FormName").Value, True)
                        Templateselection(ToPath & "\" & DtGrid.Rows(i).Cells("FormName").Value, apppath & "\Forms\" & sState & "\" & Replace(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLS", ".INI"), UCase(ImportFileType), ToPath, True, Replace(UCase(DtGrid.Rows(i).Cells("FormName").Value), ".XLS", ""))
                    End If
                End If
            Next
            pbMain.Value = 0
            ' Printenable is set only when at least one template was copied, so the message and
            ' explorer appear only then; ToPath holds the folder built for the last handled row.
            If Printenable = True Then
                MsgBox("Successfully Exported to Excel! Please find the Excel from Application Path", MsgBoxStyle.Information)
                Process.Start("explorer.exe", """" & ToPath & """")
            End If
            cmdExport.Enabled = True
            cmdClose.Enabled = True
            Me.CmdConsolidate.Enabled = True
            cmdVatSettings.Enabled = True
        Catch ex As Exception
            ' A file-in-use failure is recognised by its message text: it shows advice, restores
            ' the buttons and returns without logging, while other errors are logged.
            If InStr(ex.Message, "because it is being used by another process") <> 0 Then
                MsgBox("Some Excel Document is already opened in the same name of Exporting document." & _
                       "Kindly close and try again!", MsgBoxStyle.Information)
                cmdExport.Enabled = True
                cmdClose.Enabled = True
                Me.CmdConsolidate.Enabled = True
                cmdVatSettings.Enabled = True
                Exit Sub
            End If
            ErrorHandler.WriteErrorLog("frmMain", "cmdExport click", ex.Message, True)

        End Try

    End Sub
    Public Sub consolidatedEFilling(ByVal consolfolder As String, ByVal path As String, ByVal iniPath As String, ByVal excelname As String, Optional ByVal stype As String = "")
        Dim counter As Integer
        Dim tempfolder As DirectoryInfo
        Dim newlist As FileInfo()
        Dim fInfo As FileInfo
        Dim consoltable As String
        Dim str As String = ""
        Dim iniReader As StreamReader
        Dim strUnion As String = ""
        iniReader = New StreamReader(iniPath)
        Dim read1 As String
        read1 = ""
        ' Reads every INI line; a line containing <SNAME> sets StName to that line with the tag
        ' removed, so the last such line wins. Trim turns the final Nothing into an empty string
        ' before the loop ends.
        Do
            read1 = iniReader.ReadLine
            If Trim(read1) <> "" Then
                If InStr(read1, "<SNAME>") Then
                    StName = Replace(read1, "<SNAME>", "")
                End If
            End If
        Loop Until read1 Is Nothing
        iniReader.Close()
        tempfolder = New DirectoryInfo(consolfolder)
        newlist = tempfolder.GetFiles
        ' Each file gets a numbered table, Temp_Annexture_1, _2 and so on. Any table of that name
        ' is dropped first, then AP_Pur_imp.exe runs hidden, and Shell waits for it with no
        ' timeout. It receives the instance, the database, the quoted file path, StName and the
        ' table name.
        For Each fInfo In newlist
            counter = counter + 1
            consoltable = "Temp_Annexture_" & counter

            Cnobj.ExecuteQry("IF EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID('" & consoltable & "') " & _
                     "AND type in ('U')) DROP TABLE " & consoltable & "", Nothing, True)
            Call Shell(My.Application.Info.DirectoryPath & "\AP_Pur_imp.exe " & INSTANCE & " " & _
                dbname & " """ & fInfo.FullName & """ " & _
                StName & " " & consoltable, AppWinStyle.Hide, True, -1)
            ' With two files this builds "select * from Temp_Annexture_1 union all select * from
            ' Temp_Annexture_2", so all tables need matching columns.
            strUnion = strUnion & IIf(counter <> 1, " union all ", "") & " select * from " & consoltable

        Next

        ' An empty folder leaves strUnion empty, so no table is built and nothing is exported.
        If strUnion <> "" Then
            Dim newtable As DataTable
            newtable = New DataTable
            Cnobj.ExecuteQry("IF EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID('fnal_con_tbl') " & _
            "AND type in ('U')) DROP TABLE fnal_con_tbl", Nothing, True)
            ' The union is copied into a fresh fnal_con_tbl. A temporary identity column then
            ' overwrites serial_no with 1, 2, 3 and so on across all rows, and is dropped
            ' afterwards.
            Cnobj.ExecuteQry("select * into fnal_con_tbl from (" & strUnion & ") as a", Nothing, True)
            Cnobj.ExecuteQry("alter table fnal_con_tbl add Tsid int identity(1,1) ", Nothing, True)
            Cnobj.ExecuteQry("UPDATE fnal_con_tbl SET serial_no=TSID ", Nothing, True)
            Cnobj.ExecuteQry("ALTER TABLE fnal_con_tbl DROP COLUMN TSID ", Nothing, True)

            newtable = Cnobj.GetDataTable("select * from fnal_con_tbl ", SQLCONN)
            grd.DataSource = newtable
            ' DoEvents lets the grid take the new data before ExportXls writes path.xls.
            Application.DoEvents()
            ExportXls(path)
        End If
    End Sub

End Class
