' Computes sales VAT totals for each tax rate over a date range, stores them in vat_values and
' returns tax plus surcharge. GetTotalSalesTax first reads the distinct tax percentages in
' qryVATSalesDtl. For each rate it sums the detail rows grouped by sales and purchase type,
' keeping the results in a 2-D array with one row per rate. Once every rate has been summed, it
' inserts one vat_values row per rate. The CT-bill filter and the cancelled-row filter come from
' the shared settings iSalWOCT and CoMMonVariable.iHideCancel.
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports System.io
Partial Public Class Functions
    Inherits classConnection

    ''' <summary>
    ''' Both ends of dtpFrom..dtpTo are inclusive. iIncludeMedicalItems values 1 and 0 build the
    ''' same filters, because Medical stays empty. bMrpSal limits rows to TAXON 'MRP'.
    ''' </summary>
    Public Function GetTotalSalesTax(ByVal dtpFrom As Date, ByVal dtpTo As Date, ByVal iIncludeMedicalItems As Integer, Optional ByVal bMrpSal As Boolean = False) As Double
        Dim TaxRate(,) As Double
        Dim GrForTaxRate As Double
        Dim NetForTaxRate As Double
        Dim GrForTotalNet As Double
        Dim TotalSurcharge As Double
        Dim dtbTranDetails As New DataTable
        Dim dtbTaxDetails As DataTable
        Dim SlsAmtForTaxRate As Double
        Dim CITotalGrossAmt As Double
        Dim CINetAmount As Double
        Dim TOTCSTTaxAmt As Double
        Dim TOTCSTTaxablePurchaseAmt As Double
        Dim mrpval As Double
        Dim mrptax As Double
        Dim TotalTax As Double
        Dim TotalGross As Double
        Dim i As Integer
        Dim p As Integer = 0
        Dim j As Integer
        Dim WOCT As String
        Dim sSQL As String = ""
        Dim Medical As String = ""
        Dim sMrpSalType As String
        Dim Vattag As String
        Dim HideCancel As String
        Try
            'Sales
            If iSalWOCT = 1 Then
                ' The trailing "And" lets this fragment sit directly before the SDATE test. When
                ' the fragment is empty, the WHERE clause starts with the date condition.
                WOCT = " BillType <> 'CT' And "
            Else
                WOCT = ""
            End If
            If bMrpSal = True Then
                sMrpSalType = " And TAXON = 'MRP' "
                ' The tag goes into vv_tag, so the MRP run and the ordinary sales run are stored
                ' as separately tagged rows.
                Vattag = "SMRP"
            Else
                sMrpSalType = ""
                Vattag = "S"
            End If
            If CoMMonVariable.iHideCancel = 0 Then
                HideCancel = ""
            Else
                ' A nonzero iHideCancel drops rows with status 'C' from both the rate list and the
                ' sums.
                HideCancel = " and Status <> 'C' "
            End If

            If iIncludeMedicalItems = 1 Then
                ' Dates are formatted with dteFormat and wrapped in sDateSpliter. NOLOCK reads
                ' without taking shared locks. Rows with a null TaxPerc are excluded, so each
                ' value returned drives one pass of the loop below.
                sSQL = "SELECT DISTINCT TaxPerc From QryVATSalesDtl WITH (NOLOCK) Where " + Medical + WOCT + " SDATE >=" + CoMMonVariable.sDateSpliter + Format(dtpFrom, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + " And SDate <=" + CoMMonVariable.sDateSpliter + Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + sMrpSalType + HideCancel + " AND TaxPerc IS NOT NULL"
            ElseIf iIncludeMedicalItems = 0 Then
                sSQL = "SELECT DISTINCT TaxPerc From QryVATSalesDtl WITH (NOLOCK) Where " + WOCT + " SDATE >=" + CoMMonVariable.sDateSpliter + Format(dtpFrom, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + " And SDate <=" + CoMMonVariable.sDateSpliter + Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + sMrpSalType + HideCancel + "  AND TaxPerc IS NOT NULL"
            End If
            dtbTaxDetails = GetDataTable(sSQL, SQLCONN)
            ' VB upper bounds are inclusive. With 3 rates this allocates rows 0..3, so UBound is 3
            ' and the insert loop covers rows 0..2. With no rates, UBound is 0 and nothing is
            ' inserted.
            ReDim TaxRate(dtbTaxDetails.Rows.Count, 11)
            For i = 0 To dtbTaxDetails.Rows.Count - 1
                ' p is incremented once per pass, so it always equals i.
                TaxRate(p, 0) = dtbTaxDetails.Rows(i).Item("TaxPerc")
                ' These totals are reset for each rate, so each array row holds only that rate's
                ' sums.
                TotalTax = 0
                SlsAmtForTaxRate = 0
                GrForTaxRate = 0
                NetForTaxRate = 0
                TotalSurcharge = 0
                CITotalGrossAmt = 0
                CINetAmount = 0
                TOTCSTTaxablePurchaseAmt = 0
                TOTCSTTaxAmt = 0
                mrpval = 0
                mrptax = 0

                If iIncludeMedicalItems = 1 Then
                    ' TotSlsAmt is sales net of tax and surcharge. Grouping by SlsType and
                    ' PrhsType gives one row per combination, so CST sales and CST purchases can
                    ' be split out below.
                    dtbTranDetails = GetDataTable("select sum(SlsAmount)-sum(SlsTaxAmt)-sum(Surcharge) as TotSlsAmt, " + _
                     "sum(SlsTaxAmt) as TotSTaxamt, " + _
                     "sum(Discamt) as TotSDiscAmt, " + _
                     "sum(Inctaxamt) as TotIncTaxAmt, " + _
                     "sum(Surcharge) as TotSurchargeAmt,SlsType,PrhsType,sum(mrpValue) as mrpval,sum(mrpTaxvalue) as mrptax from qryVATSalesDtl WHERE " + _
                     Medical + WOCT + " sdate >= " + CoMMonVariable.sDateSpliter + Format(dtpFrom, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + " and sdate <= " + CoMMonVariable.sDateSpliter + Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + sMrpSalType + HideCancel + " AND TaxPerc = " & dtbTaxDetails.Rows(i).Item("TaxPerc") & " Group By SlsType,PrhsType", SQLCONN)
                Else
                    dtbTranDetails = GetDataTable("select sum(SlsAmount)-sum(SlsTaxAmt)-sum(Surcharge) as TotSlsAmt, " + _
                     "sum(SlsTaxAmt) as TotSTaxamt, " + _
                     "sum(Discamt) as TotSDiscAmt, " + _
                      "sum(Inctaxamt) as TotIncTaxAmt, " + _
                     "sum(Surcharge) as TotSurchargeAmt,SlsType,PrhsType,sum(mrpValue) as mrpval,sum(mrpTaxvalue) as mrptax from qryVATSalesDtl WHERE " + _
                      WOCT + " sdate >= " + CoMMonVariable.sDateSpliter + Format(dtpFrom, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + " and sdate <= " + CoMMonVariable.sDateSpliter + Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + sMrpSalType + HideCancel + "  AND TaxPerc = " & dtbTaxDetails.Rows(i).Item("TaxPerc") & " Group By SlsType,PrhsType", SQLCONN)
                End If


                For j = 0 To dtbTranDetails.Rows.Count - 1
                    ' A group is skipped whole if any of these four sums is null.
                    If IsDBNull(dtbTranDetails.Rows(j).Item("TotSlsAmt")) Or IsDBNull(dtbTranDetails.Rows(j).Item("TotSTaxamt")) Or IsDBNull(dtbTranDetails.Rows(j).Item("TotSDiscamt")) Or IsDBNull(dtbTranDetails.Rows(j).Item("TotIncTaxAmt")) Then
                        Continue For
                    End If

                    TotalTax = TotalTax + dtbTranDetails.Rows(j).Item("TotSTaxAmt")
                    SlsAmtForTaxRate = SlsAmtForTaxRate + dtbTranDetails.Rows(j).Item("TotSlsAmt")
                    ' Despite the names, GrForTaxRate sums discount and NetForTaxRate sums the
                    ' inclusive-tax amount.
                    GrForTaxRate = GrForTaxRate + dtbTranDetails.Rows(j).Item("TotSDiscAmt")
                    NetForTaxRate = NetForTaxRate + dtbTranDetails.Rows(j).Item("TotIncTaxamt")
                    TotalSurcharge = TotalSurcharge + dtbTranDetails.Rows(j).Item("TotSurchargeAmt")
                    mrpval = mrpval + dtbTranDetails.Rows(j).Item("mrpval")
                    mrptax = mrptax + dtbTranDetails.Rows(j).Item("mrpTAX")
                    ' The match ignores case. For a CST sales group with tax 40 and net sales 800,
                    ' 40 goes to column 7 and 800 to column 6.
                    If UCase(dtbTranDetails.Rows(j).Item("SlsType")) = "CST SALES" Then
                        CINetAmount = CINetAmount + dtbTranDetails.Rows(j).Item("TotSTaxAmt")
                        CITotalGrossAmt = CITotalGrossAmt + dtbTranDetails.Rows(j).Item("TotSlsAmt")
                    End If
                    ' CST purchase groups feed columns 9 and 8, which are written to vv_WOTaxAmt
                    ' and vv_WOAmt.
                    If UCase(dtbTranDetails.Rows(j).Item("PrhsType")) = "CST PURCHASE" Then
                        TOTCSTTaxAmt = TOTCSTTaxAmt + dtbTranDetails.Rows(j).Item("TotSTaxAmt")
                        TOTCSTTaxablePurchaseAmt = TOTCSTTaxablePurchaseAmt + dtbTranDetails.Rows(j).Item("TotSlsAmt")
                    End If
                Next
                ' The returned total is tax plus surcharge, not sales. With rate A at tax 50 and
                ' surcharge 2, and rate B at tax 125 and surcharge 0, the result is 177.
                TotalGross = TotalGross + TotalTax + TotalSurcharge
                GrForTotalNet = GrForTotalNet + SlsAmtForTaxRate
                ' Columns: 0 rate, 1 tax, 2 net sales, 3 discount, 4 inclusive tax, 5 surcharge,
                ' 6/7 CST sales amount/tax, 8/9 CST purchase amount/tax, 10/11 MRP value/tax.
                TaxRate(p, 1) = TotalTax
                TaxRate(p, 2) = SlsAmtForTaxRate
                TaxRate(p, 3) = GrForTaxRate
                TaxRate(p, 4) = NetForTaxRate
                TaxRate(p, 5) = TotalSurcharge
                TaxRate(p, 6) = CITotalGrossAmt
                TaxRate(p, 7) = CINetAmount
                TaxRate(p, 8) = TOTCSTTaxablePurchaseAmt
                TaxRate(p, 9) = TOTCSTTaxAmt
                TaxRate(p, 10) = mrpval
                TaxRate(p, 11) = mrptax
                p = p + 1
            Next
            'Updating the table
            GetTotalSalesTax = TotalGross
            ' Each insert runs separately. If one fails, the rows already inserted stay, and the
            ' return value has already been set.
            For i = 0 To UBound(TaxRate) - 1
                ExecuteQry("insert into vat_values(vv_tax_perc, vv_transamt, vv_taxamt, vv_tag, vv_discamt, vv_Inctaxamt, vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt,vv_Suramt,vv_mrpval,vv_mrptax) " + "values (" & TaxRate(i, 0) & "," & TaxRate(i, 2) & "," & TaxRate(i, 1) & ",'" & Vattag & "', " & TaxRate(i, 3) & ", " & TaxRate(i, 4) & "," & TaxRate(i, 6) & "," & TaxRate(i, 7) & "," & TaxRate(i, 8) & "," & TaxRate(i, 9) & "," & TaxRate(i, 5) & "," & TaxRate(i, 10) & "," & TaxRate(i, 11) & ")", SQLCONN, True)
            Next

        Catch ex As Exception
            ' The exception is logged and not rethrown. The caller gets 0 if the failure comes
            ' before the totals are assigned, otherwise the computed total.
            WriteErrorLog("Function method", "getTotalsalesTax", ex.Message, True)
        End Try

    End Function



End Class
