Imports System.IO
Imports System.Reflection
Imports VATGenerator

''' <summary>008's jobs through frmMain and Functions as the start joins them, then the rules they rest on.</summary>
<Collection("vat")>
Public Class VatGeneratorTests
    ''' <summary>
    ''' xUnit injects the same collection fixture into every test instance.
    ''' </summary>
    Private ReadOnly fx As VatFixture
    ''' <summary>
    ''' Every seeded row falls inside this period except the May sales row, which checks that the
    ''' range end is honoured.
    ''' </summary>
    Private Shared ReadOnly FromDay As New Date(2024, 4, 1), ToDay As New Date(2024, 4, 30)

    Public Sub New(ByVal fixture As VatFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' Clears the four VAT tables and inserts known rows: sales taxes 50 and 145, a sales return
    ''' taxed 10, a purchase taxed 100 and a purchase return taxed 25.
    ''' </summary>
    Private Sub Seed()
        fx.Sql("DELETE FROM med_vat_sales") : fx.Sql("DELETE FROM med_vat_sales_ret") : fx.Sql("DELETE FROM med_vat_purchase") : fx.Sql("DELETE FROM med_vat_purchase_ret")
        ' The third row lies outside the period, so its 9999 amount and 99 tax must not appear in
        ' any total.
        fx.Sql("INSERT INTO med_vat_sales VALUES ('2024-04-05', 5, 'CT', 'PUR', 'N', 1050, 50, 0, 0, 0, 'LOCAL SALES', '', 0, 0, 'RETAIL INVOICE', '1', 'N'), " &
               "('2024-04-10', 14.5, 'CT', 'PUR', 'N', 1145, 145, 0, 0, 0, 'LOCAL SALES', '', 0, 0, 'RETAIL INVOICE', '1', 'N'), " &
               "('2024-05-02', 5, 'CT', 'PUR', 'N', 9999, 99, 0, 0, 0, 'LOCAL SALES', '', 0, 0, 'RETAIL INVOICE', '1', 'N')")
        fx.Sql("INSERT INTO med_vat_sales_ret VALUES ('2024-04-20', 5, 'CT', 'PUR', 210, 10, 0, 0, 0, 'LOCAL SALES', '', 0, 0, '1', 'N')")
        fx.Sql("INSERT INTO med_vat_purchase VALUES ('2024-04-03', '2024-04-03', 5, 2100, 100, 'N', 0, 0, 'LOCAL PURCHASE', 0, 'PUR', 'CA', '1', 'N')")
        fx.Sql("INSERT INTO med_vat_purchase_ret VALUES ('2024-04-15', '2024-04-15', 5, 525, 25, 0, 0, 'LOCAL PURCHASE', 'PUR', '1', 'N')")
    End Sub

    ''' <summary>
    ''' Runs a full export through the main window's own controls, with only the VAT100.xls form
    ''' ticked, and returns the output folder name built from the period.
    ''' </summary>
    Private Function Generate() As String
        Seed()
        Dim f = fx.Main
        ' Index 0 keeps the date pickers enabled, so the dates set next are kept; picking a month
        ' after them would overwrite both.
        f.cmbMonth.SelectedIndex = 0
        f.dtpFrom.Value = FromDay : f.dtpTo.Value = ToDay
        ' Each row's Select is assigned true or false, so forms ticked by earlier tests are
        ' cleared and only VAT100.xls is generated.
        For Each r As Infragistics.Win.UltraWinGrid.UltraGridRow In f.DtGrid.Rows
            r.Cells("Select").Value = (r.Cells("FormName").Value = "VAT100.xls")
        Next
        f.cmdExport.PerformClick()
        ' Backslashes are turned into slashes so the path works on this platform, and the folder
        ' name is the from and to days as day, short month and year joined by an underscore.
        Return Path.Combine(sDefPath.Replace("\", "/"), "01Apr2024_30Apr2024")
    End Function

    ''' <summary>
    ''' Reads FormValues.xml as written by DynamicGroupValuesToForm, where each tag is a child of
    ''' FORM200. A missing tag throws a NullReferenceException on InnerText.
    ''' </summary>
    Private Shared Function FormValue(ByVal tag As String) As String
        Dim x As New Xml.XmlDocument : x.Load(Path.Combine(apppath, "FormValues.xml"))
        Return x.SelectSingleNode("FORM200/" & tag).InnerText
    End Function

    ''' <summary>
    ''' Checks what frmMain's start set up: the state from the single form row, thirteen month
    ''' entries (a free-range entry plus twelve months), the shop name decrypted from the hex text
    ''' the fixture stored, and one register row for each of the two tax rates.
    ''' </summary>
    <Fact>
    Public Sub Start_lists_the_state_forms_and_prepares_the_period_and_tax_register()
        Dim f = fx.Main
        Assert.Equal("KARNATAKA", sState)
        Assert.Contains("VAT100.xls", f.DtGrid.Rows.Cast(Of Infragistics.Win.UltraWinGrid.UltraGridRow)().Select(Function(r) CStr(r.Cells("FormName").Value)))
        Assert.Equal("E", defExportType)
        Assert.Equal(13, f.cmbMonth.Items.Count)
        Assert.Equal("City Pharmacy", strshopname)
        Assert.Equal(2, CInt(Cnobj.GetValueFromTbl("SELECT count(*) FROM vat_register")))
        Assert.True(f.CmdConsolidate.Visible)
    End Sub

    ''' <summary>
    ''' cmdVatSettings opens a modal dialog, so PerformClick blocks. The timer ticks inside that
    ''' dialog's loop, records the country and state lists, picks KARNATAKA and clicks set. The
    ''' fixture's auto-closer skips VatSettings, so only this timer closes it.
    ''' </summary>
    <Fact>
    Public Sub Settings_dialog_saves_the_state_reloads_the_form_list_and_gives_the_main_window_back()
        Dim lists As String = ""
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.OfType(Of VatSettings)().FirstOrDefault(Function(d) d.Visible)
                               If dlg Is Nothing Then Return
                               ' Stopped first so a later tick during the set handling cannot act
                               ' on the dialog again.
                               t.Stop()
                               ' Called through reflection because OnActivated is protected.
                               GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dlg, {EventArgs.Empty}) ' the window comes to the front
                               lists = String.Join(",", dlg.cmbcountry.Items.Cast(Of String)()) & "|" & String.Join(",", dlg.Cmbstate.Items.Cast(Of String)())
                               dlg.Cmbstate.Text = "KARNATAKA"
                               dlg.cmdset.PerformClick()
                           End Sub
        t.Start()
        fx.Main.cmdVatSettings.PerformClick()
        Assert.Equal("INDIA|KARNATAKA", lists)
        Assert.Equal("KARNATAKA", CStr(Cnobj.GetValueFromTbl("SELECT VF_FORM_NAME FROM vat_forms")))
        Assert.Equal("INDIA", CStr(Cnobj.GetValueFromTbl("SELECT VF_COUNTRY FROM vat_forms")))
        Assert.True(fx.Main.DtGrid.Rows.Count > 0)
        ' After the dialog closes, the main window and its month list must both be enabled again.
        Assert.True(fx.Main.Enabled AndAlso fx.Main.cmbMonth.Enabled)
    End Sub

    ''' <summary>
    ''' Expects months April to December to fall in the previous year when the test runs from
    ''' January to March; run in February, index 6 gives June 1 of last year. Only the day of dtpTo
    ''' is compared, so a leap February's 29 is checked too.
    ''' </summary>
    <Fact>
    Public Sub Month_choice_sets_the_period_April_to_December_in_January_to_March_is_last_year()
        Dim f = fx.Main
        For m = 1 To 12
            f.cmbMonth.SelectedIndex = m
            Dim y As Integer = If(m > 3 AndAlso Now.Month <= 3, Now.Year - 1, Now.Year)
            Assert.Equal(New Date(y, m, 1), f.dtpFrom.Value.Date)
            Assert.Equal(New Date(y, m, Date.DaysInMonth(y, m)).Day, f.dtpTo.Value.Day)
            Assert.False(f.dtpFrom.Enabled)
        Next
        f.cmbMonth.SelectedIndex = 0
        Assert.True(f.dtpFrom.Enabled AndAlso f.dtpTo.Enabled)
    End Sub

    <Fact>
    Public Sub Header_double_click_and_space_tick_rows()
        Dim f = fx.Main
        Dim rows = f.DtGrid.Rows
        For Each r As Infragistics.Win.UltraWinGrid.UltraGridRow In rows : r.Cells("Select").Value = False : Next
        ' flgselect starts false so the first header double click ticks every row and the second
        ' clears them all.
        f.flgselect = False
        ' The handler is private, so reflection invokes it with the grid as sender and no event
        ' arguments.
        GetType(frmMain).GetMethod("DtGrid_DoubleClickHeader", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f.DtGrid, Nothing})
        Assert.True(rows.Cast(Of Infragistics.Win.UltraWinGrid.UltraGridRow)().All(Function(r) r.Cells("Select").Value = True))
        GetType(frmMain).GetMethod("DtGrid_DoubleClickHeader", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f.DtGrid, Nothing})
        Assert.True(rows.Cast(Of Infragistics.Win.UltraWinGrid.UltraGridRow)().All(Function(r) r.Cells("Select").Value = False))
    End Sub

    <Fact>
    Public Sub Generate_fills_the_template_copy_annexure_and_efiling_sheet()
        Dim folder = Generate()
        Dim xls = Path.Combine(folder, "VAT100.xls")
        ' Replace drops a trailing ".0", so the check holds whether the TIN cell was written as
        ' text or as a number.
        Assert.Equal("29123456789", CStr(VatFixture.Cell(xls, "FORM100", "B3")).Replace(".0", ""))
        ' F9 and F10 hold the seeded tax of each rate, 50 and 145.
        Assert.Equal(50.0, VatFixture.Cell(xls, "FORM100", "F9"))
        Assert.Equal(145.0, VatFixture.Cell(xls, "FORM100", "F10"))
        ' <<D5SLSTAX>>+<<D14.5SLSTAX>> through ProcessCommand, and the template's own =F12-C13.
        Assert.Equal(195.0, VatFixture.Cell(xls, "FORM100", "F12"))
        ' F14 is compared against whatever the template keeps in C13, read back from the cached
        ' formula results.
        Assert.Equal(195.0 - CDbl(VatFixture.Cell(xls, "FORM100", "C13")), VatFixture.Cell(xls, "FORM100", "F14"))
        ' Annexure: two sales rows from row 5 on, numbered by INC, the row below pushed down.
        Assert.Equal(1.0, VatFixture.Cell(xls, "ANNEX1", "A5"))
        ' Two annexure rows starting at row 5 push the template's closing line down to row 8.
        Assert.Equal(2.0, VatFixture.Cell(xls, "ANNEX1", "A6"))
        Assert.Equal(145.0, VatFixture.Cell(xls, "ANNEX1", "D6"))
        Assert.Equal("End of annexure", VatFixture.Cell(xls, "ANNEX1", "A8"))
        Assert.True(File.Exists(Path.Combine(folder, "EF_SALES.xls")))
        ' The shell command runs on its own, so the sleep gives it time to append its line. The
        ' trailing vbLf matches the folder exactly rather than as a prefix.
        Threading.Thread.Sleep(500)
        Assert.Contains("explorer.exe " & folder & vbLf, File.ReadAllText(VatFixture.ShellLog))
    End Sub

    <Fact>
    Public Sub Tag_totals_per_rate_for_the_four_kinds()
        Seed()
        ' Resets the shared main window's progress bar before a direct call that does not go
        ' through the export button.
        fx.Main.pbMain.Value = 0
        Call New Functions().DynamicGroupValuesToForm(FromDay, ToDay)
        ' Amounts are the stored value less tax, with two decimals: the purchase return gives 525
        ' - 25 = 500, the 5% sale gives 1050 - 50 = 1000, and the sales return gives 210 - 10 =
        ' 200.
        Assert.Equal("100.00", FormValue("D5PURTAX"))
        Assert.Equal("25.00", FormValue("D5PURRETTAX"))
        Assert.Equal("500.00", FormValue("D5PURRETAMT"))
        Assert.Equal("50.00", FormValue("D5SLSTAX"))
        Assert.Equal("1000.00", FormValue("D5SLSAMT"))
        Assert.Equal("145.00", FormValue("D14.5SLSTAX"))
        Assert.Equal("10.00", FormValue("D5SLSRETTAX"))
        Assert.Equal("200.00", FormValue("D5SLSRETAMT"))
        Assert.Equal("25.00", FormValue("TOTPURRETTAXAMT"))
    End Sub

    <Fact>
    Public Sub Tag_totals_take_every_purchase_kind_returns_with_cancelled_sales_hidden_and_an_address_with_ampersand()
        ' The added rows are a CST purchase of 1050 taxed 50 and a NULL-kind purchase of 525 taxed
        ' 25. D5PURTAX must become 100 + 50 + 25 = 175, and CSTPUR5 1050 - 50 = 1000.
        Seed()
        ' A CST purchase and one whose kind is unknown (NULL), both at 5%.
        fx.Sql("INSERT INTO med_vat_purchase VALUES ('2024-04-06', '2024-04-06', 5, 1050, 50, 'N', 0, 0, 'CST PURCHASE', 0, 'PUR', 'CA', '1', 'N'), " &
               "('2024-04-07', '2024-04-07', 5, 525, 25, 'N', 0, 0, NULL, 0, 'PUR', 'CA', '1', 'N')")
        Dim addr = strshopaddr1
        ' These globals are shared with every other test, so Finally restores them even when the
        ' run throws.
        strshopaddr1 = "12 Main Road & 3rd Cross" : iHideCancel = 1
        Try
            fx.Main.pbMain.Value = 0
            Call New Functions().DynamicGroupValuesToForm(FromDay, ToDay)
        Finally
            strshopaddr1 = addr : iHideCancel = 0
        End Try
        Assert.Equal("175.00", FormValue("D5PURTAX"))
        Assert.Equal("1000.00", FormValue("CSTPUR5"))
        Assert.Equal("10.00", FormValue("D5SLSRETTAX"))
        ' The ampersand must come back unchanged after passing through the XML file.
        Assert.Equal("12 Main Road & 3rd Cross", FormValue("SHOPADDR1"))
        ' The command each query ran with keeps the long timeout.
        Assert.Equal(6000000, SQLCMD.CommandTimeout)
    End Sub

    <Fact>
    Public Sub Purchase_return_tax_without_medical_items_lists_and_totals_by_the_return_date()
        ' The extra return carries tax 10, so 35 = 25 + 10 shows that the return date, not the
        ' adjustment date, places it in the period. The third argument is 0.
        Seed()
        ' Returned in April, adjusted in May.
        fx.Sql("INSERT INTO med_vat_purchase_ret VALUES ('2024-04-18', '2024-05-03', 5, 210, 10, 0, 0, 'LOCAL PURCHASE', 'PUR', '1', 'N')")
        Assert.Equal(35.0, New Functions().GetPrhsReturnTax(FromDay, ToDay, 0))
    End Sub

    <Fact>
    Public Sub Consolidated_report_sums_the_VC_cells_and_joins_the_efiling_sheets_of_the_branches()
        Dim folder = Generate()
        Dim xls = Path.Combine(folder, "VAT100.xls"), ef = Path.Combine(folder, "EF_SALES.xls")
        ' Two copies of the generated files stand as branches under C_VAT_FORM, each copy holding
        ' the same values.
        Dim branches = Path.Combine(apppath, "C_VAT_FORM", "VAT100"), efBranches = Path.Combine(apppath, "C_VAT_FORM", "EF_SALES")
        Directory.CreateDirectory(branches) : Directory.CreateDirectory(efBranches)
        For Each n In {"branch1.xls", "branch2.xls"}
            File.Copy(xls, Path.Combine(branches, n), True) : File.Copy(ef, Path.Combine(efBranches, n), True)
        Next
        Assert.True(fx.Main.CmdConsolidate.Visible)
        ' The handler is private, so reflection calls it with no sender, and it writes its totals
        ' back into the generated workbook.
        GetType(frmMain).GetMethod("CmdConsolidate_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fx.Main, {Nothing, EventArgs.Empty})
        ' F9 is 50 from each branch and F12 is 2 x 195 = 390. The TIN in B3 must stay as it was,
        ' not doubled.
        Assert.Equal(100.0, VatFixture.Cell(xls, "FORM100", "F9"))
        Assert.Equal(390.0, VatFixture.Cell(xls, "FORM100", "F12"))
        Assert.Equal("29123456789", CStr(VatFixture.Cell(xls, "FORM100", "B3")).Replace(".0", ""))
        ' Two branch sheets of two sales rows each, joined and numbered 1 to 4.
        Assert.Equal("serial_no", VatFixture.Cell(ef, "Sales", "A1"))
        ' Row 1 holds the header, so row 5 is the fourth joined row, the second branch's 14.5%
        ' sale with tax 145.
        Assert.Equal("4", CStr(VatFixture.Cell(ef, "Sales", "A5")))
        Assert.Equal("145", CStr(VatFixture.Cell(ef, "Sales", "E5")))
        ' Removed so later consolidation tests start with an empty branch folder.
        Directory.Delete(Path.Combine(apppath, "C_VAT_FORM"), True)
    End Sub

    ' --- Forms: formula, consolidation and settings dialog ---

    <Fact>
    Public Sub Formula_takes_plain_arithmetic_and_refuses_calls()
        ' ProcessCommand is private. Exceptions it throws reach the test wrapped in a
        ' TargetInvocationException, so the refusal is checked on InnerException.
        Dim m = GetType(frmMain).GetMethod("ProcessCommand", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.Equal(14.0, m.Invoke(fx.Main, {"2 * (3 + 4)"}))
        Dim ex = Assert.Throws(Of TargetInvocationException)(Function() m.Invoke(fx.Main, {"Math.Sqrt(16)"}))
        Assert.IsType(Of ArgumentOutOfRangeException)(ex.InnerException)
    End Sub

    <Fact>
    Public Sub Consolidated_report_adds_branch_numbers_stored_as_text()
        Dim xls = Path.Combine(Generate(), "VAT100.xls")
        Dim branches = Path.Combine(apppath, "C_VAT_FORM", "VAT100")
        Directory.CreateDirectory(branches)
        For Each n In {"branch1.xls", "branch2.xls"}
            Dim b As NPOI.HSSF.UserModel.HSSFWorkbook
            Using fs As New FileStream(xls, FileMode.Open, FileAccess.Read) : b = New NPOI.HSSF.UserModel.HSSFWorkbook(fs) : End Using
            ' Zero-based row 8 and column 5 are F9, now holding the text "50" in each branch.
            b.GetSheet("FORM100").GetRow(8).GetCell(5).SetCellValue("50") ' F9 as text
            Using fs As New FileStream(Path.Combine(branches, n), FileMode.Create) : b.Write(fs) : End Using
        Next
        GetType(frmMain).GetMethod("CmdConsolidate_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fx.Main, {Nothing, EventArgs.Empty})
        ' The folder is deleted before the asserts, so a failing check does not leave branches
        ' behind for other tests.
        Directory.Delete(Path.Combine(apppath, "C_VAT_FORM"), True)
        ' The text "50" from two branches still adds up to 100, while F12 stays numeric and gives
        ' 2 x 195.
        Assert.Equal(100.0, VatFixture.Cell(xls, "FORM100", "F9"))
        Assert.Equal(390.0, VatFixture.Cell(xls, "FORM100", "F12"))
    End Sub

    <Fact>
    Public Sub Settings_dialog_restores_the_saved_region_of_a_later_country()
        Dim cfg = Path.Combine(apppath, "VAT_Config.XML"), old = File.ReadAllText(cfg)
        ' OMAN's region is listed first, yet the dialog must open on the saved INDIA and KARNATAKA
        ' and list only INDIA's regions. GOA and MUSCAT get Forms folders only for this test.
        File.WriteAllText(cfg, "<CONFIG><VAT><S><C>OMAN</C><N>MUSCAT</N></S><S><C>INDIA</C><N>GOA</N></S><S><C>INDIA</C><N>KARNATAKA</N></S></VAT>" &
                          "<COUNTRY_MASTER><C><N>OMAN</N></C><C><N>INDIA</N></C></COUNTRY_MASTER></CONFIG>")
        For Each d In {"GOA", "MUSCAT"} : Directory.CreateDirectory(Path.Combine(apppath, "Forms", d)) : Next
        Dim dlg As New VatSettings
        Try
            dlg.Show() : Application.DoEvents()
            Assert.Equal("INDIA|KARNATAKA|GOA,KARNATAKA", dlg.cmbcountry.Text & "|" & dlg.Cmbstate.Text & "|" & String.Join(",", dlg.Cmbstate.Items.Cast(Of String)()))
        Finally
            ' Finally puts back the original config and removes the two folders even when the
            ' assert fails.
            dlg.Close() : File.WriteAllText(cfg, old)
            For Each d In {"GOA", "MUSCAT"} : Directory.Delete(Path.Combine(apppath, "Forms", d)) : Next
        End Try
    End Sub

    <Fact>
    Public Sub Vat_summary_writes_the_page_and_shows_it()
        Seed()
        Dim f = fx.Main
        f.dtpFrom.Value = FromDay : f.dtpTo.Value = ToDay
        ' The summary button reads the tag values, so DynamicGroupValuesToForm runs first for the
        ' same period set on the pickers.
        Call New Functions().DynamicGroupValuesToForm(FromDay, ToDay)
        f.cmdVatsummary.PerformClick()
        Dim html = File.ReadAllText(Path.Combine(apppath, "VatSummary.html"))
        Assert.Contains("sample.css", html)
        Assert.Contains("Other tax local sales", html)
        ' Sales 2000 (tax 195) less returns 200 (tax 10); purchases 2000 (tax 100) less returns 500 (tax 25).
        Assert.Contains("Total sales (Local+CST) amount </td>  <td align='right'>2000 </td> <td>195</td> <td>200 </td> <td>10</td> <td>1800 </td> <td>185</td>", html)
        Assert.Contains("Total Purchase (Local+CST) amount </td>  <td>2000 </td> <td>100</td> <td>500 </td> <td>25</td> <td>1500 </td> <td>75</td>", html)
    End Sub

    <Fact>
    Public Sub Column_letters_go_past_AZ()
        Dim f = fx.Main
        Assert.Equal("Z", f.ConvertToLetter(26))
        Assert.Equal("AA", f.ConvertToLetter(27))
        Assert.Equal("AZ", f.ConvertToLetter(52))
        Assert.Equal("BA", f.ConvertToLetter(53))
    End Sub

    <Fact>
    Public Sub Output_folder_and_state_web_site_open_through_the_shell()
        ' Both private handlers are invoked through reflection, and each opens its target through
        ' explorer.exe. After the sleep the log must hold both lines, and the output folder must
        ' exist.
        GetType(frmMain).GetMethod("picVat_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fx.Main, {Nothing, EventArgs.Empty})
        GetType(frmMain).GetMethod("picWebSite_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fx.Main, {Nothing, EventArgs.Empty})
        Threading.Thread.Sleep(500)
        Dim folder = sDefPath.Replace("\", "/")
        Assert.Contains("explorer.exe " & folder & vbLf, File.ReadAllText(VatFixture.ShellLog))
        Assert.True(Directory.Exists(folder))
        Assert.Contains("explorer.exe http://vat.kar.nic.in/", File.ReadAllText(VatFixture.ShellLog))
    End Sub
End Class
