Option Explicit On
Imports System.IO
Imports VATGenerator.CoMMonVariable

Partial Public Class Functions
    Inherits classConnection


    ''' <summary>
    ''' Writes FormValues.xml under apppath for the period dtpFrom to dtpTo. The file holds the
    ''' dealer's details, the per-rate, other-rate and exempt totals, and then the overall and
    ''' tax-free totals. VAT_VALUES is rebuilt on every call.
    ''' </summary>
    Public Sub DynamicGroupValuesToForm(ByVal dtpFrom As Date, ByVal dtpTo As Date, Optional ByVal sMode As String = "PRINTER", Optional ByVal MYform_lblStatus As Label = Nothing)
        Dim strAmtInwrds As String
        Dim dbCarryFwd As Double
        Dim dbCarryfwdCess As Double
        ' dbAmt holds the rounded amount for the current tag. It is given a "#0.00" string and
        ' converts it back to Double, so it never carries more than two decimals into the Write
        ' that follows. Each tag overwrites it, and nothing carries over from one tag to the next.
        Dim dbAmt As Double
        Dim PurchAmt As Double
        ' dTot holds the raw total returned for one tag, before any rounding. Every read below
        ' overwrites it, so its value only matters between the read and the Format that follows
        ' it.
        Dim dTot As Double
        ' dValue is typed Object because it takes the TaxPerc cell just as the DataTable returns
        ' it. Every use concatenates it into text. Tag names and filter strings therefore carry
        ' that value's own string form rather than a fixed number format.
        Dim dValue As Object
        ' iCnt serves two loops: the COMPANYMAST row loop and the per-rate loop. They run one
        ' after the other and are never nested, so each starts again from 0 without disturbing the
        ' other.
        Dim iCnt As Integer
        Dim dbRetailSal As Double
        Dim dbRetailSlsRet As Double
        Dim iMonth As Integer
        Dim iYear As Integer
        Dim DefaultValue As String
        ' sTxDesc holds the element name for the current amount. The same string builds both the
        ' opening and the closing tag, so the two always match, even for names that carry a rate
        ' such as D12.5PURTAX.
        Dim sTxDesc As String
        Dim dbTotSaleAmt As Double
        Dim dbDiscAmt As Double
        ' dbAmt1 is the scratch amount for the TOT* totals and the tax-free totals near the end of
        ' the file. It follows the same round-to-string-and-back pattern as dbAmt.
        Dim dbAmt1 As Double
        Dim strValue As String = ""
        Dim strDiscValue As String = ""
        Dim strComp As String
        ' dtFrm and dtTo hold already formatted text, not dates. They are built once from the
        ' parameters and written unchanged into the FROMDATE and TODATE elements.
        Dim dtFrm As Object
        Dim dtTo As Object
        Dim strfieldTxPerc As String = ""
        Dim strField As String = ""
        Dim strAmount As String
        Dim strPurAmount As String
        Dim strPurTax As String
        Dim strPurSur As String
        Dim strPurAddTax As String
        Dim strNormalCol As String
        Dim strNormalCol1 As String
        Dim strNormalCol2 As String
        Dim strNormalCol3 As String
        Dim strNormalCol4 As String
        Dim strNormalCol5 As String
        Dim strDisAmount As String
        ' dt2 holds the distinct rates found in VAT_REGISTER. Its row count decides how many
        ' blocks of D-, CST- and WO- tags the file contains: one full block per row, in the order
        ' the query returns them.
        Dim dt2 As DataTable

        ' objWriter is the only writer to FormValues.xml, and every element is appended through it
        ' in program order. The order of the Write calls below is therefore the order of the
        ' elements in the file, and moving a block of statements moves its tags in the output.
        Dim objWriter As StreamWriter
        Dim FilePath As String

        ' The whole run sits inside one Try, in phases that must stay in this order. First
        ' VAT_VALUES is cleared and refilled, then the file is opened, then totals are read back
        ' and written. Reading before the Get* calls finish would write totals from an incomplete
        ' table.
        Try
            ' Runs before the Get* calls for a reason. Every total below is read back from
            ' VAT_VALUES by tag and rate only, with no date filter. Any row left from an earlier
            ' period would therefore be added into this period's figures.
            ExecuteQry("delete from vat_values ", SQLCONN, True)

            ' Seven progress steps are taken in all. ProgressBar.Value throws
            ' ArgumentOutOfRangeException above Maximum, and that would land in the Catch and stop
            ' the file. pbMain.Maximum must leave room for seven steps past the current Value.
            ' DoEvents lets the form repaint between the long queries.
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1
            My.Application.DoEvents()

            ''Purchase
            GetPrhsReturnTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, False)
            ' This routine is called once with False and once with True over the same period. Both
            ' calls must finish before VAT_VALUES is read further down. The D-, OTHER, EXEMPT and
            ' TOT tags read only what the Get* routines have left in that table.
            GetPrhsReturnTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, True)
            ' This is the second of the seven progress steps. It is taken once both
            ' purchase-return calls have returned.
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1
            My.Application.DoEvents()

            ' Like the return routines, each total routine runs twice over the same formatted
            ' period, first with False and then with True.
            GetTotalPurchaseTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, False)
            GetTotalPurchaseTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, True)

            '''Sales

            frmMain.pbMain.Value = frmMain.pbMain.Value + 1
            ' DoEvents after the third step lets the bar repaint before the sales-side queries
            ' start, which can take a while on a large period.
            My.Application.DoEvents()

            ' The sales-return routine also runs twice, with False and then True, over the same
            ' formatted period as the purchase routines. Purchase and sales rows in VAT_VALUES
            ' therefore cover the same dates.
            GetSlsReturnTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, False)
            GetSlsReturnTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, True)

            frmMain.pbMain.Value = frmMain.pbMain.Value + 1
            My.Application.DoEvents()

            ' This is the last pair of Get* calls. After it, this method writes nothing more to
            ' VAT_VALUES; everything below only reads from it or from other tables and views.
            GetTotalSalesTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, False)
            GetTotalSalesTax(Format(dtpFrom, dteFormat), Format(dtpTo, dteFormat), 1, True)

            ' The fifth progress step is taken before the file is touched. A failure while
            ' deleting or creating FormValues.xml therefore leaves the bar five steps along when
            ' the Catch logs the error.
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1
            My.Application.DoEvents()

            ' The file name is fixed, so each run replaces the FormValues.xml left by the previous
            ' one.
            FilePath = apppath & "\FormValues.xml"
            ' If the old file is open elsewhere and cannot be deleted, File.Delete throws. The run
            ' then ends in the Catch before a single element of the new file is written.
            If (File.Exists(FilePath)) Then
                File.Delete(FilePath)
            End If

            ' No XML declaration is written. The StreamWriter's default UTF-8 encoding, without a
            ' byte order mark, applies.
            objWriter = New StreamWriter(FilePath)
            ' Writing an empty string adds no characters. The file already exists, empty, once the
            ' constructor returns, so the first real content is the FORM200 opening element.
            objWriter.Write("")

            ' FROMDATE and TODATE use literal hyphens and a four-digit year, for example
            ' 01-04-2015. The split fields below use a two-digit year instead.
            dtFrm = Format(dtpFrom, "dd-MM-yyyy")
            dtTo = Format(dtpTo, "dd-MM-yyyy")

            If PRODUCTCODE = 5 Then
                ' strComp is used only by the RETAILSAL query. For PRODUCTCODE 5 it limits that
                ' query to the current company.
                strComp = " And Compid = " & iglbCompCode & ""
            Else
                ' Any PRODUCTCODE other than 5 leaves strComp empty. The RETAILSAL query then ends
                ' at the date filter and counts matching rows of every company in QryVatSalesDtl.
                strComp = ""
            End If

            ' The shop details come from a different place per product. PRODUCTCODE 1 reads
            ' COMPANYMAST, PRODUCTCODE 5 reads only the name from MED_COMPANY, and any other value
            ' reads nothing. The address, phone, PIN and e-mail fields keep whatever they held
            ' before this call unless the COMPANYMAST branch overwrites them.
            If (PRODUCTCODE = 1) Then
                Dim dtable As DataTable
                ' The company key is the letter C followed by the company code, so iglbCompCode 3
                ' looks up cmpcode 'C3'. The MED_COMPANY lookup for PRODUCTCODE 5 matches the same
                ' code against mc_id without the prefix.
                dtable = GetDataTable("SELECT * From COMPANYMAST where cmpcode = 'C" & iglbCompCode & "'", SQLCONN)

                ' Every row overwrites the same shared fields, so with several rows the last one
                ' wins. With no row, the fields keep the values they already held. Each column
                ' must be non-NULL: a DBNull cannot be converted to String, so it throws and ends
                ' the run in the Catch.
                For iCnt = 0 To dtable.Rows.Count - 1

                    ' strVATTIN is a shared field. Assigning the cell to it converts the value to
                    ' String, and the TIN element below writes it escaped.
                    strVATTIN = dtable.Rows(iCnt).Item("GIRNO")
                    ' A bare "&" cannot stand in XML text, so it is replaced with "-" in the shop
                    ' name. The other fields are escaped where they are written below.
                    strshopname = Replace(dtable.Rows(iCnt).Item("CNAME"), "&", "-")
                    ' STREET, Address and Place go, in that order, to SHOPADDR1, SHOPADDR2 and
                    ' SHOPADDR3. Only the shop name has its ampersands replaced. An "&" in an
                    ' address line is kept and turned into an entity when written, not changed to
                    ' "-".
                    strshopaddr1 = dtable.Rows(iCnt).Item("STREET")
                    strshopaddr2 = dtable.Rows(iCnt).Item("Address")
                    strshopaddr3 = dtable.Rows(iCnt).Item("Place")
                    strshoptel = dtable.Rows(iCnt).Item("PHONE")
                    strshopPin = dtable.Rows(iCnt).Item("Pin")
                    strshopEmail = dtable.Rows(iCnt).Item("EMAIL")
                Next
            ElseIf PRODUCTCODE = 5 Then
                ' The same "&" to "-" replacement is done inside the SQL here, matching the
                ' COMPANYMAST branch.
                strshopname = GetValueFromTbl("SELECT replace(mc_name,'&','-') From MED_COMPANY where mc_id = '" & iglbCompCode & "'", SQLCONN, True)

            End If


            ' PurchAmt is set only for PRODUCTCODE 1; otherwise it stays 0 and INTERSTATPUR is
            ' written as 0.00. It adds the exempt and taxable inter-state columns of area '1'
            ' purchases in the period, both end dates included.
            If (PRODUCTCODE = 1) Then
                ' GetValueFromTbl returns a single value, which is assigned to a Double. Each
                ' isnull makes its own sum 0 when no area '1' purchase falls in the period, so the
                ' addition never sees NULL. For example, exempt inter-state 200 and taxable
                ' inter-state 800 give 1000.00 in INTERSTATPUR.
                PurchAmt = GetValueFromTbl("SELECT isnull(sum(ExcemptInterSt),0)+ isnull(sum(TaxbleInterSt),0) AS InnerPurAmt FROM QryVatPurBase AS a WHERE a.pdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and a.pdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & " AND a.area='1'", SQLCONN, True)
            End If

            '' Retrieve Last Month's Year to Print the previous financial year
            If Month(dtpFrom) = 1 Then
                iMonth = 12
                iYear = Year(dtpFrom) - 1
            Else
                iMonth = Month(dtpFrom) - 1
                iYear = Year(dtpFrom)
            End If

            ' sCarryFwd is not set in this method, so AMTINWORDS spells whatever value it holds
            ' when the method is called. The spelled text is written later as it is, without
            ' escaping.
            strAmtInwrds = amtINwords.SpellNumber((sCarryFwd))

            ' The YEAR tag holds the calendar year of dtpFrom itself, for example 2015 for a
            ' period starting 01-01-2015.
            iYear = Year(dtpFrom)
            ' False asks for the full month name, such as March, in the current culture's
            ' language.
            sMonth = MonthName(dtpFrom.Month, False)

            strAmount = ""
            strPurAmount = ""
            strPurTax = ""
            strPurSur = ""
            strPurAddTax = ""
            strNormalCol = ""
            strNormalCol1 = ""
            strNormalCol2 = ""
            strNormalCol3 = ""
            strNormalCol4 = ""
            strNormalCol5 = ""
            strDisAmount = ""


            ''''Dynamic field value 

            objWriter.Write("<FORM200>" & vbNewLine)

            ' SecurityElement.Escape turns <, >, &, double quotes and apostrophes into XML
            ' entities, so a value containing any of them still gives well-formed XML. A Nothing
            ' value comes back as Nothing, and the concatenation then writes an empty element.
            objWriter.Write("<TIN>" & System.Security.SecurityElement.Escape(strVATTIN) & "</TIN>" & vbNewLine)

            ' DATE is the day the file is made, not a date within the period.
            objWriter.Write("<DATE>" & Format(Now(), "dd/MM/yy") & "</DATE>" & vbNewLine)

            ' MonthName follows the current culture, so on a machine set to another language MONTH
            ' holds that language's month name. It is written without escaping.
            objWriter.Write("<MONTH>" & sMonth & "</MONTH>" & vbNewLine)

            ' iYear is an Integer, so the concatenation writes plain digits with no grouping, for
            ' example 2015.
            objWriter.Write("<YEAR>" & iYear & "</YEAR>" & vbNewLine)
            ' Left and Mid take fixed positions from "dd/MM/yy", so 05/03/15 gives day 05, month
            ' 03 and year 15. In a .NET date format, "/" stands for the culture's date separator.
            ' The positions hold only while that separator is one character.
            objWriter.Write("<FROMDD>" & Left(Format(dtpFrom, "dd/MM/yy"), 2) & "</FROMDD>" & vbNewLine)
            ' Mid starting at position 4 for two characters picks the MM part. On the next line,
            ' Mid starting at position 7 with no length takes everything from there to the end,
            ' which is the two-digit year.
            objWriter.Write("<FROMMM>" & Mid(Format(dtpFrom, "dd/MM/yy"), 4, 2) & "</FROMMM>" & vbNewLine)
            objWriter.Write("<FROMYY>" & Mid(Format(dtpFrom, "dd/MM/yy"), 7) & "</FROMYY>" & vbNewLine)

            ' The TO fields repeat the same slicing on dtpTo. A period ending 30/04/15 gives TODD
            ' 30, TOMM 04 and TOYY 15.
            objWriter.Write("<TODD>" & Left(Format(dtpTo, "dd/MM/yy"), 2) & "</TODD>" & vbNewLine)
            objWriter.Write("<TOMM>" & Mid(Format(dtpTo, "dd/MM/yy"), 4, 2) & "</TOMM>" & vbNewLine)
            objWriter.Write("<TOYY>" & Mid(Format(dtpTo, "dd/MM/yy"), 7) & "</TOYY>" & vbNewLine)

            ' dtFrm is an Object holding the formatted string, so the concatenation writes that
            ' text unchanged, for example <FROMDATE>01-04-2015</FROMDATE>.
            objWriter.Write("<FROMDATE>" & dtFrm & "</FROMDATE>" & vbNewLine)
            objWriter.Write("<TODATE>" & dtTo & "</TODATE>" & vbNewLine)

            ' The name is escaped even after the "&" replacement, so quotes, apostrophes and angle
            ' brackets in it still become entities.
            objWriter.Write("<SHOPNAME>" & System.Security.SecurityElement.Escape(strshopname) & "</SHOPNAME>" & vbNewLine)

            objWriter.Write("<SHOPADDR1>" & System.Security.SecurityElement.Escape(strshopaddr1) & "</SHOPADDR1>" & vbNewLine)
            objWriter.Write("<SHOPADDR2>" & System.Security.SecurityElement.Escape(strshopaddr2) & "</SHOPADDR2>" & vbNewLine)
            objWriter.Write("<SHOPADDR3>" & System.Security.SecurityElement.Escape(strshopaddr3) & "</SHOPADDR3>" & vbNewLine)
            ' Neither shop-detail branch above sets strShopFAX. FAXNO carries whatever value the
            ' shared field already holds, escaped like the other shop fields.
            objWriter.Write("<FAXNO>" & System.Security.SecurityElement.Escape(strShopFAX) & "</FAXNO>" & vbNewLine)
            objWriter.Write("<PHONENO>" & System.Security.SecurityElement.Escape(strshoptel) & "</PHONENO>" & vbNewLine)
            objWriter.Write("<PIN>" & System.Security.SecurityElement.Escape(strshopPin) & "</PIN>" & vbNewLine)
            objWriter.Write("<EMAIL>" & System.Security.SecurityElement.Escape(strshopEmail) & "</EMAIL>" & vbNewLine)
            objWriter.Write("<CARRYFWD>" & Format(dbCarryFwd, "#0.00") & "</CARRYFWD>" & vbNewLine)
            objWriter.Write("<CARRYFWDCESS>" & Format(dbCarryfwdCess, "#0.00") & "</CARRYFWDCESS>" & vbNewLine)

            ' This method does not set TaxPeriod or TypeofReturn. Both are written unescaped, so
            ' they appear in the file exactly as they are held.
            objWriter.Write("<TaxPeriod>" & TaxPeriod & "</TaxPeriod>" & vbNewLine)
            objWriter.Write("<ReturnType>" & TypeofReturn & "</ReturnType>" & vbNewLine)

            objWriter.Write("<LVO>" & DefaultValue & "</LVO>" & vbNewLine)
            objWriter.Write("<AMTINWORDS>" & strAmtInwrds & "</AMTINWORDS>" & vbNewLine)

            ' This is read once, after all the Get* calls and before the per-rate loop starts.
            DT_vat_value = GetDataTable(" SELECT * FROM VAT_VALUES", SQLCONN)
            ' The loop makes one pass per distinct rate in VAT_REGISTER. The rate is pasted as
            ' text into the tag names and into the VV_TAX_PERC filter. A rate of 12.5 yields tags
            ' such as D12.5PURAMT and CSTPUR12.5 and the filter VV_TAX_PERC = 12.5. That text
            ' follows the current culture's number format.
            dt2 = GetDataTable("select distinct TaxPerc from VAT_REGISTER", SQLCONN)
            ' This DoEvents runs after the VAT_VALUES and VAT_REGISTER reads and before the first
            ' rate is processed. The form can repaint before the longest stretch of the method
            ' begins.
            My.Application.DoEvents()

            ' If VAT_REGISTER is empty, the loop body never runs and no D-, CST- or WO- rate tags
            ' are written at all. The other-rate queries below then match every nonzero rate,
            ' because NOT IN over an empty subquery is true for every row.
            For iCnt = 0 To dt2.Rows.Count - 1
                ' DoEvents runs once per rate. Each pass makes over forty separate value reads, so
                ' without it the form would not repaint until the whole loop had finished.
                My.Application.DoEvents()

                dValue = dt2.Rows(iCnt).Item("TaxPerc")
                ' The rate appears in both the tag name and its text, so rate 5 writes
                ' <TaxPercent5>5%</TaxPercent5>.
                objWriter.Write("<TaxPercent" & dValue & ">" & dValue & "%</TaxPercent" & dValue & ">" & vbNewLine)
                ' The filter is text built by concatenation. For rate 5 it reads VV_TAG = 'P' AND
                ' VV_TAX_PERC = 5. The spacing around "=" varies between the calls below and does
                ' not change which rows match.
                dTot = GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & dValue & "", "VV_TRANSAMT")
                ' Assigning the "#0.00" string to a Double rounds to two decimals. The second
                ' Format, when writing, pads it again, so 1500.4 is written as 1500.40 and 0 as
                ' 0.00. Every amount tag below follows this pattern.
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "PURAMT"
                ' Both the conversion to Double and the final Format follow the current culture.
                ' In a culture that uses a comma as the decimal separator, 1500.4 is written as
                ' 1500,40, and the round trip still parses back correctly there.
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                ' PURRETAMT reads the 'PRPC' rows at the same rate. Each measure below comes as a
                ' pair, first 'P' and then 'PRPC', under the same tag name with RET inserted.
                dTot = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC =" & dValue, "VV_TRANSAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "PURRETAMT"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                ' The same 'P' rows are read again for a different column. For rate 5, purchases
                ' of 10000 with tax of 500 give D5PURAMT 10000.00 and D5PURTAX 500.00.
                dTot = GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & dValue, "VV_TAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "PURTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = " & dValue, "VV_TAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "PURRETTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                ' The SUR tags read VV_SURAMT, the same column that TOTPURADDTAX and TOTSALADDTAX
                ' add up across all rates near the end.
                dTot = GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & dValue, "VV_SURAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "PURSUR"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = " & dValue, "VV_SURAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "PURRETSUR"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                ' Here dbTotSaleAmt holds the purchase discount despite its name. The variable is
                ' reused as scratch for unrelated totals throughout the method, so its value means
                ' something only until the next assignment.
                dbTotSaleAmt = GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & dValue, "VV_DISCAMT")
                dbDiscAmt = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = " & dValue, "VV_DISCAMT")
                strDiscValue = strDiscValue & dbDiscAmt & ";"
                ' PURDISCAMT adds the purchase and purchase-return discounts at this rate. For
                ' example, 100 on 'P' rows and 20 on 'PRPC' rows are written as 120.00.
                dbAmt = Format(dbTotSaleAmt + dbDiscAmt, "#0.00")
                sTxDesc = "D" & dValue & "PURDISCAMT"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
                '''''''''''''''''''''''' FOR SALES '''''''''''''''''''

                dTot = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_TRANSAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "SLSAMT"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_TRANSAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "SLSRETAMT"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_TAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "SLSTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_TAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "SLSRETTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_SURAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "SLSSUR"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_SURAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "SLSRETSUR"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                ''''''''''''''''Discount''''''''
                dbTotSaleAmt = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_DISCAMT")
                dbDiscAmt = GetValueFromTbl("SELECT VV_DISCAMT FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, SQLCONN, True)
                ' SLSDISCAMT adds the sales and sales-return discounts. SLSRETDISCAMT below then
                ' writes the return part again on its own. For example, 300 and 50 give 350.00 and
                ' 50.00.
                dbAmt = Format(dbTotSaleAmt + dbDiscAmt, "#0.00")
                sTxDesc = "D" & dValue & "SLSDISCAMT"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                ' The sales-return discount is read again through GETVAT_VALUES for its own tag.
                ' SLSRETDISCAMT therefore stands alone, while SLSDISCAMT above already includes
                ' it.
                dbDiscAmt = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_DISCAMT")
                dbAmt = Format(dbDiscAmt, "#0.00")
                sTxDesc = "D" & dValue & "SLSRETDISCAMT"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                'CSTAMT

                dTot = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_INCTAXAMT")
                ' dbTotSaleAmt now holds the 'SRBC' tax-inclusive amount, replacing the discount
                ' it held above.
                dbTotSaleAmt = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_INCTAXAMT")

                ' SLSINCTAX is the sum of the tax-inclusive amounts of sales ('S') and sales
                ' returns ('SRBC') at this rate. For example, 5000 and 400 give 5400.00.
                dbAmt = Format(dTot + dbTotSaleAmt, "#0.00")
                sTxDesc = "D" & dValue & "SLSINCTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                ' CSTPUR reads VV_CSTAMT of the 'P' rows. The CST columns are separate from
                ' VV_TRANSAMT and VV_TAXAMT, so one row with values in both can contribute to the
                ' D-tags and to the CST tags.
                dTot = GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & dValue, "VV_CSTAMT")

                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTPUR" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
                dTot = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC =" & dValue, "VV_CSTAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTPURRET" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
                ' CST and works-contract tags put the rate after the name, as in CSTPURTAX5. The
                ' D-tags put it before, as in D5PURTAX.
                dTot = GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & dValue, "VV_CSTTAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTPURTAX" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
                dTot = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = " & dValue, "VV_CSTTAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTPURRETTAX" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                ' The works-contract purchase tags read VV_WOAMT and VV_WOTAXAMT of the 'P' and
                ' 'PRPC' rows, with the rate placed after the tag name.
                dTot = GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & dValue, "VV_WOAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "WOPUR" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC =" & dValue, "VV_WOAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "WOPURRET" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = " & dValue, "VV_WOTAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "WOPURTAX" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = " & dValue, "VV_WOTAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "WOPURRETTAX" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                ''CST  Sales ,Purchase

                dTot = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_CSTAMT")
                ' The CST sales tags follow the same 'S' and 'SRBC' pairing, reading VV_CSTAMT and
                ' then VV_CSTTAXAMT.
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTSAL" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
                dTot = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_CSTAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTSALRET" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
                dTot = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_CSTTAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTSALTAX" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
                dTot = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_CSTTAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTSALRETTAX" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                ' The CSTPURSAL* tags carry the works-contract columns VV_WOAMT and VV_WOTAXAMT of
                ' sales and sales returns, not VV_CSTAMT.
                dTot = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_WOAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTPURSAL" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_WOAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTPURSALRET" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_WOTAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTPURSALTAX" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


                dTot = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_WOTAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "CSTPURSALRETTAX" & dValue
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                'MRPAmt
                dTot = GETVAT_VALUES("VV_TAG = 'PMRP' AND VV_TAX_PERC = " & dValue, "VV_TRANSAMT")
                ' The MRP tags read rows tagged 'PMRP', 'PRPCMRP', 'SMRP' and 'SRBCMRP'. The plain
                ' 'P', 'PRPC', 'S' and 'SRBC' filters do not match these, so MRP amounts appear
                ' only under MRP tags and are left out of the TOT* totals further down.
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPPURAMT"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'PRPCMRP' AND VV_TAX_PERC =" & dValue, "VV_TRANSAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPPURRETAMT"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES(" VV_TAG = 'PMRP' AND VV_TAX_PERC = " & dValue, "VV_TAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPPURTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'PRPCMRP' AND VV_TAX_PERC = " & dValue, "VV_TAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPPURRETTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                '''''Sales MRP GROUP
                dTot = GETVAT_VALUES("VV_TAG = 'SMRP' AND VV_TAX_PERC = " & dValue, "VV_TRANSAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPSLSAMT"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'SRBCMRP' AND VV_TAX_PERC = " & dValue, "VV_TRANSAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPSLSRETAMT"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'SMRP' AND VV_TAX_PERC = " & dValue, "VV_TAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPSLSTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'SRBCMRP' AND VV_TAX_PERC = " & dValue, "VV_TAXAMT")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPSLSRETTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                'MRPVAL
                dTot = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_MRPVAL")
                ' MRPVAL and MRPTAX come from VV_MRPVAL and VV_MRPTAX of the plain 'S' and 'SRBC'
                ' rows, not from the 'SMRP' rows used just above.
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPVAL"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_MRPVAL")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPRETVAL"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


                dTot = GETVAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = " & dValue, "VV_MRPTAX")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

                dTot = GETVAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = " & dValue, "VV_MRPTAX")
                dbAmt = Format(dTot, "#0.00")
                sTxDesc = "D" & dValue & "MRPRETTAX"
                objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            Next



            'Other tax PERC


            frmMain.pbMain.Value = frmMain.pbMain.Value + 1

            ' This first OtherTaxPercent element opens the other-rate section. Its text is fixed
            ' rather than a rate, because this section adds many rates into one set of tags.
            objWriter.Write("<OtherTaxPercent>OTHER TAX%</OtherTaxPercent>" & vbNewLine)

            ' The other-rate set is every nonzero VV_TAX_PERC that VAT_REGISTER does not list. It
            ' never overlaps the per-rate loop or the rate-0 exempt block. If vat_register.taxperc
            ' holds a NULL, NOT IN matches no row and every OTHER* tag is written as 0.00.
            ' isnull(sum(...),0) writes 0.00 when nothing matches.
            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            ' Unlike the per-rate loop, which reads through GETVAT_VALUES, the other-rate block
            ' asks the database directly with its own sum. For example, 'P' rows at 3% worth 300
            ' and at 7% worth 700, with neither rate listed in VAT_REGISTER, give OTHERPURAMT
            ' 1000.00.
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERPURAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' The purchase-return figures use the same subquery and nonzero test as the purchase
            ' figures above, so both sides cover exactly the same set of other rates.
            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERPURRETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERPURTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERPURRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_SURAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERPURSUR"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_SURAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERPURRETSUR"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            'DISCOUNT AMOUNT
            dbTotSaleAmt = GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbDiscAmt = GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            ' As in the per-rate loop, the purchase and purchase-return discounts are added into
            ' one tag.
            dbAmt = Format(dbTotSaleAmt + dbDiscAmt, "#0.00")
            sTxDesc = "OTHERDISCAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
            '''''''''''''''''''''''''''''Sales
            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            ' The sales other-rate tags mirror the purchase ones, with 'S' and 'SRBC' for 'P' and
            ' 'PRPC'.
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERSLSAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERSLSRETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERSLSTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERSLSRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_SURAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERSLSSUR"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_SURAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERSLSRETSUR"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            '''Include tax 

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_INCTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbTotSaleAmt = GetValueFromTbl("SELECT isnull(sum(VV_INCTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            ' As SLSINCTAX does per rate, this adds the 'S' and 'SRBC' tax-inclusive amounts of
            ' the other rates.
            dbAmt = Format(dTot + dbTotSaleAmt, "#0.00")
            sTxDesc = "OTHERSLSINCTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            ' OTHERSLSDISCAMT adds the sales and sales-return discounts of the other rates. For
            ' example, 80 and 15 give 95.00, and OTHERSLSRETDISCAMT then writes 15.00 from a
            ' second read of the same 'SRBC' query.
            dbTotSaleAmt = GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbDiscAmt = GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)

            dbAmt = Format(dbTotSaleAmt + dbDiscAmt, "#0.00")
            sTxDesc = "OTHERSLSDISCAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
            dbDiscAmt = GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dbDiscAmt, "#0.00")
            sTxDesc = "OTHERSLSRETDISCAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' The other-rate CST purchase tags sum VV_CSTAMT and VV_CSTTAXAMT over the same
            ' other-rate set, matching the CSTPUR and CSTPURTAX tags written per rate.
            dTot = GetValueFromTbl("SELECT isnull(sum(VV_CSTAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTPUR"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_CSTAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTPURRET"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_CSTTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTPURTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_CSTTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTPURRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' The other-rate works-contract purchase tags sum VV_WOAMT and VV_WOTAXAMT of 'P' and
            ' 'PRPC' rows.
            dTot = GetValueFromTbl("SELECT isnull(sum(VV_WOAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERWOPUR"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_WOAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERWOPURRET"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_WOTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'P' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERWOPURTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_WOTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERWOPURRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_CSTAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTSAL"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_CSTAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTSALRET"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_CSTTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTSALTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_CSTTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTSALRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' OTHERCSTPURSAL reads VV_WOAMT of the 'S' rows, as CSTPURSAL does per rate, so these
            ' tags carry works-contract sales rather than CST amounts.
            dTot = GetValueFromTbl("SELECT isnull(sum(VV_WOAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTPURSAL"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_WOAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTPURSALRET"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dTot = GetValueFromTbl("SELECT isnull(sum(VV_WOTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTPURSALTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_WOTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERCSTPURSALRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' The same OtherTaxPercent element is written a second time here. The file holds it
            ' twice: around the other-rate VAT, CST and works-contract tags, with the MRP
            ' other-rate tags after the second one.
            objWriter.Write("<OtherTaxPercent>OTHER TAX%</OtherTaxPercent>" & vbNewLine)

            ''''''''''End Of tax column''''''''''''''''''''''''

            '''MRP Value PurSide


            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            ' The MRP other-rate tags use the MRP tag values with the same other-rate subquery, so
            ' they are the other-rate counterpart of the per-rate MRP tags.
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPOTHERPURAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPCMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPOTHERPURRETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPOTHERPURTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPCMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPOTHERPURRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ''Sales
            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPOTHERSLSAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TRANSAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBCMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPOTHERSLSRETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPOTHERSLSTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_TAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBCMRP' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPOTHERSLSRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            'MRP VALUE
            dTot = GetValueFromTbl("SELECT isnull(sum(VV_MRPVAL),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            ' OTHERMRPVAL and OTHERMRPTAX read the plain 'S' and 'SRBC' rows, as their per-rate
            ' counterparts do.
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERMRPVAL"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_MRPVAL),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERMRPRETVAL"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dTot = GetValueFromTbl("SELECT isnull(sum(VV_MRPTAX),0) FROM VAT_VALUES WHERE VV_TAG = 'S' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERMRPTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GetValueFromTbl("SELECT isnull(sum(VV_MRPTAX),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC not in (select taxperc from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "OTHERMRPRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' Exempt means VV_TAX_PERC = 0. Rate 0 is excluded from the other-rate block, so its
            ' amounts appear here. If VAT_REGISTER also lists 0, the same amounts appear under D0*
            ' tags as well.
            objWriter.Write("<ExemptTaxPercent>NT</ExemptTaxPercent>" & vbNewLine)
            'Exempt tax perc
            ''Purchase
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            ' In the exempt block, rate 0 is fixed in the filter text rather than taken from dt2.
            ' These tags are therefore written whether or not VAT_REGISTER lists a rate 0.
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTPURAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTPURRETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_TAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTPURTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_TAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTPURRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbTotSaleAmt = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_DISCAMT")
            ' The purchase-return discount is read with a direct SQL sum, while the purchase
            ' discount above goes through GET_Sum_VAT_VALUES. Both read VAT_VALUES rows at rate 0.
            dbDiscAmt = GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", SQLCONN, True)
            ' Like PURDISCAMT, this adds the 'P' and 'PRPC' discounts, here at rate 0.
            dbAmt = Format(dbTotSaleAmt + dbDiscAmt, "#0.00")
            sTxDesc = "EXEMPTPURDISCAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
            '''''''''Sales
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            ' The exempt sales tags mirror the exempt purchase ones, with 'S' and 'SRBC' in place
            ' of 'P' and 'PRPC'.
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTSLSAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTSLSRETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
            ' "=0" without spaces matches the same rows as "= 0" in the filters above.
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_TAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTSLSTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC =0", "VV_TAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTSLSRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)
            'INCTAX
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_INCTAXAMT")
            dbTotSaleAmt = GetValueFromTbl("SELECT isnull(sum(VV_INCTAXAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC =0", SQLCONN, True)
            ' Sales and sales-return tax-inclusive amounts at rate 0 are added, as for the
            ' registered rates.
            dbAmt = Format(dTot + dbTotSaleAmt, "#0.00")
            sTxDesc = "EXEMPTSLSINCTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            'Discount
            dbTotSaleAmt = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_DISCAMT")
            dbDiscAmt = GetValueFromTbl("SELECT isnull(sum(VV_DISCAMT),0) FROM VAT_VALUES WHERE VV_TAG = 'SRBC' AND VV_TAX_PERC =0", SQLCONN, True)
            ' The exempt sales discount includes the sales-return discount. EXEMPTSLSRETDISCAMT
            ' below repeats the return part alone.
            dbAmt = Format(dbTotSaleAmt + dbDiscAmt, "#0.00")
            sTxDesc = "EXEMPTSLSDISCAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' With 100 on 'S' rows and 40 on 'SRBC' rows at rate 0, EXEMPTSLSDISCAMT above is
            ' 140.00 and this tag is 40.00.
            dbDiscAmt = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC =0", "VV_DISCAMT")
            dbAmt = Format(dbDiscAmt, "#0.00")
            sTxDesc = "EXEMPTSLSRETDISCAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' INTERSTATPUR is written inside the exempt block, but its value comes from PurchAmt
            ' above.
            objWriter.Write("<INTERSTATPUR>" & Format(PurchAmt, "#0.00") & "</INTERSTATPUR>" & vbNewLine)
            ' The exempt CST tags read VV_CSTAMT and VV_CSTTAXAMT of rate-0 rows in the same 'P'
            ' and 'PRPC' pairs as the per-rate block.
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_CSTAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTPUR"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_CSTAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTPURRET"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_CSTTAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTPURTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_CSTTAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTPURRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' The exempt works-contract purchase tags read VV_WOAMT and VV_WOTAXAMT at rate 0.
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_WOAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTWOPUR"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_WOAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTWOPURRET"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'P' AND VV_TAX_PERC = 0", "VV_WOTAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTWOPURTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC' AND VV_TAX_PERC = 0", "VV_WOTAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTWOPURRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = 0", "VV_CSTAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTSAL"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = 0", "VV_CSTAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTSALRET"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_CSTTAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTSALTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC =0", "VV_CSTTAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTSALRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' EXEMPTCSTPURSAL and the tags after it read works-contract columns of 'S' and 'SRBC'
            ' rows at rate 0, as the per-rate CSTPURSAL tags do.
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = 0", "VV_WOAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTPURSAL"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = 0", "VV_WOAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTPURSALRET"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_WOTAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTPURSALTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC =0", "VV_WOTAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTCSTPURSALRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' The exempt MRP tags read the MRP tag values at rate 0, so MRP amounts at rate 0
            ' never mix into EXEMPTPURAMT or EXEMPTSLSAMT.
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'PMRP' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPEXEMPTPURAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPCMRP' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPEXEMPTPURRETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'PMRP' AND VV_TAX_PERC = 0", "VV_TAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPEXEMPTPURTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'PRPCMRP' AND VV_TAX_PERC = 0", "VV_TAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPEXEMPTPURRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SMRP' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPEXEMPTSLSAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBCMRP' AND VV_TAX_PERC = 0", "VV_TRANSAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPEXEMPTSLSRETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SMRP' AND VV_TAX_PERC =0", "VV_TAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPEXEMPTSLSTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBCMRP' AND VV_TAX_PERC =0", "VV_TAXAMT")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "MRPEXEMPTSLSRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' EXEMPTMRPVAL and EXEMPTMRPTAX read the plain 'S' and 'SRBC' rows at rate 0, like
            ' their per-rate counterparts.
            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC = 0", "VV_MRPVAL")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTMRPVAL"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC = 0", "VV_MRPVAL")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTMRPRETVAL"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'S' AND VV_TAX_PERC =0", "VV_MRPTAX")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTMRPTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dTot = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC' AND VV_TAX_PERC =0", "VV_MRPTAX")
            dbAmt = Format(dTot, "#0.00")
            sTxDesc = "EXEMPTMRPRETTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' RETAILSAL is net of tax and surcharge. For example, SlsAmount 1180, SlsTaxAmt 160
            ' and Surcharge 20 give 1000.00. Only taxed, local, retail-invoice rows whose Status
            ' is not 'C' are counted. For PRODUCTCODE 5, only the current company's rows count. An
            ' empty range makes the inner sums NULL, and the outer isnull turns that into 0.
            dbRetailSal = GetValueFromTbl("Select isnull(Sum(isnull(SlsAmount,0)) - sum(isnull(SlsTaxAmt,0))-sum(isnull(Surcharge,0)),0) From QryVatSalesDtl where TAXPERC <> 0 and Status <> 'C' and SlsType ='LOCAL SALES' " _
                 & "and SalesType = 'RETAIL INVOICE' and Sdate >=" & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and Sdate <=" & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strComp, SQLCONN, True)

            ' dbRetailSal is a Double, so RETAILSAL is written with two decimals in the current
            ' culture's format, for example 1000.00.
            objWriter.Write("<RETAILSAL>" & Format(dbRetailSal, "#0.00") & "</RETAILSAL>" & vbNewLine)

            objWriter.Write("<RETAILSR>" & Format(dbRetailSlsRet, "#0.00") & "</RETAILSR>" & vbNewLine)

            dbAmt1 = 0
            ' The TOT* totals filter on tag only, so they cover registered, other and exempt rates
            ' together. For example, 'S' rows of 1000 at 5%, 2000 at 12.5% and 500 at 0% give
            ' TOTSALEAMT 3500.00.
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TRANSAMT")
            ' As with dbAmt, formatting to a "#0.00" string and assigning it back to the Double
            ' rounds the total to two decimals before it is written.
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTSALEAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            ' TOTSALERETAMT sums every 'SRBC' row regardless of rate. Returns of 100 at 5% and 50
            ' at 0% give 150.00.
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TRANSAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTSALERETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0

            ' The CST sale totals sum VV_CSTAMT over all 'S' or all 'SRBC' rows, with no rate
            ' filter.
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTCSTSALEAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTCSTSALERETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TAXAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTSALETAXAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TAXAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")

            sTxDesc = "TOTSALERETTAXAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTTAXAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")

            sTxDesc = "TOTCSTSALETAXAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTTAXAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")

            sTxDesc = "TOTCSTSALERETTAXAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            ' TOTSALDISCAMT holds only the 'S' discount. The per-rate, other and exempt SLSDISCAMT
            ' tags add the 'SRBC' discount in; here the return discount gets its own total just
            ' below.
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_DISCAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTSALDISCAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_DISCAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTSALRETDISCAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            ' TOTSALADDTAX sums the surcharge column over every 'S' row. This is the same column
            ' the per-rate SLSSUR and OTHERSLSSUR tags read.
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_Suramt")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTSALADDTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_Suramt")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTSALRETADDTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            ''Purchase
            dbAmt1 = 0
            ' The purchase totals mirror the sales totals, with 'P' and 'PRPC' and no rate filter.
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TRANSAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTPURAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TRANSAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTPURRETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTCSTPURAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTCSTPURRETAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TAXAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTPURTAXAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TAXAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTPURRETTAXAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTTAXAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTCSTPURTAXAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTTAXAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTCSTPURRETTAXAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            ' TOTPURDISCAMT holds only the 'P' discount, whereas the per-rate PURDISCAMT and
            ' OTHERDISCAMT tags also add the 'PRPC' discount.
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_DISCAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTPURDISCAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_DISCAMT")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTPURRETDISCAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_Suramt")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTPURADDTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)


            dbAmt1 = 0
            dbAmt1 = GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_Suramt")
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTPURRETADDTAX"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            ' The tax-free totals come from the detail views, not from VAT_VALUES, and cover
            ' rate-0 rows marked Freetax 'Y'. BETWEEN includes both end dates, like the >= and <=
            ' pairs above. Here the dates are wrapped in single quotes rather than sDateSpliter.
            dbAmt1 = GetValueFromTbl(" select ISNULL(sum(PurchaseAmt),0) from qryVATPurchaseDtl where Freetax='Y' and PrhsTaxPerc=0 and pdate between '" & Format(dtpFrom.Date, dteFormat) & "' and '" & Format(dtpTo.Date, dteFormat) & "' ", Nothing, True)
            ' The range is built from dtpFrom.Date and dtpTo.Date, so any time of day in the
            ' parameters is dropped before formatting.
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTPURTAXFREEAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            ' The sales tax-free total reads slsamount directly from qryvatsalesdtl. Unlike
            ' RETAILSAL, it has no Status, sale-type or company filter.
            dbAmt1 = GetValueFromTbl(" select ISNULL(sum(slsamount),0) from qryvatsalesdtl where FreeTax='Y' and taxperc=0 and sdate between  '" & Format(dtpFrom.Date, dteFormat) & "' and '" & Format(dtpTo.Date, dteFormat) & "' ", Nothing, True)
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTSALETAXFREEAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            ' The sales-return tax-free total uses the return view's own column names: staxperc
            ' for the rate and srdate for the date.
            dbAmt1 = GetValueFromTbl(" select ISNULL(sum(salesretamt),0) from qryvatsalesretdtl where FreeTax='Y' and staxperc=0 and srdate between '" & Format(dtpFrom.Date, dteFormat) & "' and '" & Format(dtpTo.Date, dteFormat) & "' ", Nothing, True)
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTSALERETTAXFREEAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            dbAmt1 = 0
            ' The purchase-return tax-free total reads qryvatpurchaseretdtl and filters on
            ' PTaxPerc and PRDate.
            dbAmt1 = GetValueFromTbl(" select ISNULL(sum(PurchaseRetAmt),0) from qryvatpurchaseretdtl where FreeTax='Y' and PTaxPerc=0 and PRDate between '" & Format(dtpFrom.Date, dteFormat) & "' and '" & Format(dtpTo.Date, dteFormat) & "' ", Nothing, True)
            dbAmt1 = Format(dbAmt1, "#0.00")
            sTxDesc = "TOTPURRETTAXFREEAMT"
            objWriter.Write("<" & sTxDesc & ">" & Format(dbAmt1, "#0.00") & "</" & sTxDesc & ">" & vbNewLine)

            ' This is the seventh and last progress step. The bar advances before the closing
            ' element is written and the writer is closed, so it can show complete a moment before
            ' the file is finished.
            frmMain.pbMain.Value = frmMain.pbMain.Value + 1

            '''''''''''''''''''End Of Values'''''''''''''''''''''''''''''''''''''


            objWriter.Write("</FORM200>" & vbNewLine)
            ' Close flushes the buffered text. FormValues.xml is complete only once this line has
            ' run.
            objWriter.Close()
        Catch ex As Exception

            ' Any failure above ends here. Only ex.Message is logged and the method returns
            ' normally, so the caller gets no signal. Whatever was written before the failure
            ' stays in FormValues.xml, without the closing FORM200 tag.
            ErrorHandler.WriteErrorLog("Function method", "DynamicGroupValuesToForm", ex.Message, True)

        End Try

    End Sub


End Class
