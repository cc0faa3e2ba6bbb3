Imports VATGenerator.CoMMonVariable
Imports System.IO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Depends on apppath, SQLCONN, dtFrom, dtTo, dteFormat, obj and objWriter being set
    ''' beforehand. Any exception goes to WriteErrorLog, and the method returns without rethrowing
    ''' it.
    ''' </summary>
    Public Sub createVatsummary()
        Try
            Dim dt As DataTable
            Dim strline As String
            ' Running sums for the first table. The "Blc" variables hold the return tags ('SRBC'
            ' for sales, 'PRPC' for purchases), and the "cst" variables hold the
            ' VV_CSTAMT/VV_CSTTAXAMT columns rather than VV_TRANSAMT/VV_TAXAMT.
            Dim Tot_sls_amt As Double
            Dim Tot_Blclsls_amt As Double
            Dim Tot_Blclsls_tax As Double
            Dim tot_sls_tax As Double
            Dim Tot_prch_amt As Double
            Dim Tot_Blclprch_amt As Double
            Dim Tot_Blclprch_tax As Double
            Dim Tot_prch_tax As Double
            Dim Tot_cst_sls_amt As Double
            Dim Tot_Blccst_sls_amt As Double
            Dim Tot_Blccst_sls_tax As Double
            Dim Tot_cst_sls_tax As Double
            Dim Tot_cst_prch_amt As Double
            Dim Tot_Blccst_prch_amt As Double
            Dim Tot_Blccst_prch_tax As Double
            Dim Tot_cst_prch_tax As Double

            ' Per-row scratch values, reused by every percentage, other-tax and exempted row
            ' below.
            Dim Transamt As Double
            Dim Taxamt As Double

            Dim intcntr As Integer
            Dim I As Integer
            ' The report is always written to the same fixed path, so each run replaces the
            ' previous report.
            Dim strWebAddress As String = apppath & "\VatSummary.html"
            If File.Exists(strWebAddress) Then
                File.Delete(strWebAddress)
            End If
            ' The writer stays open for the whole method, and every later Write appends to this
            ' one file.
            objWriter = New System.IO.StreamWriter(strWebAddress)
            objWriter.Write("")
            ' vat_values must be emptied before the four fill calls below, or rows from an earlier
            ' run would be added into every sum.
            obj.ExecuteQry("delete from vat_values ", SQLCONN, True)
            ' Both dates go through dteFormat before reaching the fill calls, and all four calls
            ' take the same arguments, so purchases, sales and both kinds of return cover the same
            ' period.
            obj.GetPrhsReturnTax(Format(dtFrom, dteFormat), Format(dtTo, dteFormat), 1, False)
            obj.GetTotalPurchaseTax(Format(dtFrom, dteFormat), Format(dtTo, dteFormat), 1, False)
            obj.GetSlsReturnTax(Format(dtFrom, dteFormat), Format(dtTo, dteFormat), 1, False)
            obj.GetTotalSalesTax(Format(dtFrom, dteFormat), Format(dtTo, dteFormat), 1, False)
            ' Reads the freshly filled vat_values into the shared DT_vat_value after all four
            ' fills have run.
            DT_vat_value = obj.GetDataTable("SELECT * FROM VAT_VALUES", SQLCONN)

            ' The stylesheet is linked by a relative path, so sample.css must sit next to the
            ' generated HTML for the bordered-table class to take effect.
            strline = "<html> <head> </head><link href='sample.css' rel='stylesheet'><body>"
            objWriter.Write(strline)
            Header("VAT SUMMARY", "C", 3)
            Header("Total summary", "L", 4)

            strline = "<table  class='bordered-table'>"
            objWriter.Write(strline)
            strline = "<tr><th  width=40%  > Total  </th> <th  width=10% >Sale amt </th> <th  width=10%>sales tax</th> <th  width=10%>Return amt </th> <th  width=10%>Return tax</th> <th  width=10%>Total amt</th> <th  width=10%>Total tax</th>  </tr>"
            objWriter.Write(strline)


            ' Each sum is taken over the whole period, with no filter on tax percentage.
            Tot_sls_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TRANSAMT")
            tot_sls_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TAXAMT")
            Tot_Blclsls_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TRANSAMT")
            Tot_Blclsls_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TAXAMT")

            Tot_cst_sls_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTAMT")
            Tot_cst_sls_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTTAXAMT")
            Tot_Blccst_sls_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTAMT")
            Tot_Blccst_sls_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTTAXAMT")
            ' Each cell adds local and CST figures, and the last two cells subtract returns from
            ' sales. For example, local sales 1000, CST sales 200, local returns 100 and CST
            ' returns 50 give Sale amt 1200, Return amt 150 and Total amt 1050.
            strline = "<tr><td>Total sales (Local+CST) amount </td>  <td align='right'>" & _
            Tot_sls_amt + Tot_cst_sls_amt & " </td> <td>" & _
             tot_sls_tax + Tot_cst_sls_tax & "</td> <td>" & Tot_Blclsls_amt + Tot_Blccst_sls_amt & " </td> <td>" & Tot_Blclsls_tax + Tot_Blccst_sls_tax & "</td> <td>" & Tot_sls_amt + Tot_cst_sls_amt - (Tot_Blclsls_amt + Tot_Blccst_sls_amt) & " </td> <td>" & tot_sls_tax + Tot_cst_sls_tax - (Tot_Blclsls_tax + Tot_Blccst_sls_tax) & "</td>  </tr>"
            objWriter.Write(strline)

            '.......... purchase

            Tot_prch_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TRANSAMT")
            Tot_prch_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TAXAMT")
            Tot_Blclprch_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TRANSAMT")
            Tot_Blclprch_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TAXAMT")

            Tot_cst_prch_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTAMT")
            Tot_cst_prch_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTTAXAMT")
            Tot_Blccst_prch_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTAMT")
            Tot_Blccst_prch_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTTAXAMT")
            ' Built the same way as the sales row, using 'P' for purchases and 'PRPC' for purchase
            ' returns.
            strline = "<tr><td>Total Purchase (Local+CST) amount </td>  <td>" & _
           Tot_prch_amt + Tot_cst_prch_amt & " </td> <td>" & _
            Tot_prch_tax + Tot_cst_prch_tax & "</td> <td>" & Tot_Blclprch_amt + Tot_Blccst_prch_amt & " </td> <td>" & Tot_Blclprch_tax + Tot_Blccst_prch_tax & "</td> <td>" & Tot_prch_amt + Tot_cst_prch_amt - (Tot_Blclprch_amt + Tot_Blccst_prch_amt) & " </td> <td>" & Tot_prch_tax + Tot_cst_prch_tax - (Tot_Blclprch_tax + Tot_Blccst_prch_tax) & "</td> </tr>"
            objWriter.Write(strline)

            '............. payable tax

            strline = "<tr><tH>Total payable tax  amount </th>  <th>" & _
       Tot_sls_amt + Tot_cst_sls_amt - (Tot_prch_amt + Tot_cst_prch_amt) & " </th> <th>" & _
       tot_sls_tax + Tot_cst_sls_tax - (Tot_prch_tax + Tot_cst_prch_tax) & "</th> <th>" & Tot_Blclsls_amt + Tot_Blccst_sls_amt - (Tot_Blclprch_amt + Tot_Blccst_prch_amt) & " </th> <th>" & Tot_Blclsls_tax + Tot_Blccst_sls_tax - (Tot_Blclprch_tax + Tot_Blccst_prch_tax) & "</th> <th>" & _
                 Tot_sls_amt + Tot_cst_sls_amt - (Tot_prch_amt + Tot_cst_prch_amt) - (Tot_Blclsls_amt + Tot_Blccst_sls_amt - (Tot_Blclprch_amt + Tot_Blccst_prch_amt)) & " </th> <th>" & _
                 tot_sls_tax + Tot_cst_sls_tax - (Tot_prch_tax + Tot_cst_prch_tax) - (Tot_Blclsls_tax + Tot_Blccst_sls_tax - (Tot_Blclprch_tax + Tot_Blccst_prch_tax)) & "</th>  </tr>"
            ' Each payable cell is the sales figure minus the matching purchase figure. For
            ' example, sales tax 120 and purchase tax 80 give 40, and sales return tax 15 minus
            ' purchase return tax 10 gives 5. The last tax cell is then 40 − 5 = 35, the net of
            ' sales minus returns on both sides.
            objWriter.Write(strline)
            strline = "</table>"
            objWriter.Write(strline)

            '................ Local sale

            Header("Local sale percentage wise", "L", 4)
            ' Zero-rate entries are left out here because zero-rate rows are reported separately
            ' as exempted sales below.
            dt = obj.GetDataTable("select TAXPERC from vat_register where TAXPERC<>0", SQLCONN)
            strline = "<table  class='bordered-table' >"
            objWriter.Write(strline)
            strline = "<tr><th width=40% > Percentage </td> <th width=10%>Sale amt </td> <th width=10%>Output tax</td> <th width=10%>Return amt </td> <th width=10%>Input tax</td> <th  width=10%>Total amt</th> <th  width=10%>Total tax </th> </tr>"
            objWriter.Write(strline)

            ' Each registered rate produces two rows, a local row from VV_TRANSAMT/VV_TAXAMT and a
            ' CST row from VV_CSTAMT/VV_CSTTAXAMT. The rate value is pasted straight into the
            ' filter, so a TAXPERC of 5 gives "VV_TAG = 'S' and VV_TAX_PERC =5".
            For intcntr = 0 To dt.Rows.Count - 1
                Transamt = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC =" & dt.Rows(intcntr)("TAXPERC") & "", "VV_TRANSAMT")
                Taxamt = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC =" & dt.Rows(intcntr)("TAXPERC") & "", "VV_TAXAMT")
                ' Tot_Blclsls_amt and Tot_Blclsls_tax are reused here as per-row return scratch
                ' values, which overwrites the period totals read for the first table.
                Tot_Blclsls_amt = obj.GETVAT_VALUES("VV_TAG = 'SRBC' and VV_TAX_PERC =" & dt.Rows(intcntr)("TAXPERC") & "", "VV_TRANSAMT")
                Tot_Blclsls_tax = obj.GETVAT_VALUES("VV_TAG = 'SRBC'and VV_TAX_PERC =" & dt.Rows(intcntr)("TAXPERC") & "", "VV_TAXAMT")
                ' The last two cells are net figures for this rate. For example, sales 500 with
                ' returns 50 show a Total amt of 450.
                strline = "<tr><td>Local " & dt.Rows(intcntr)("TAXPERC") & "% <td>" & _
                 Transamt & " </td> <td>" & _
                  Taxamt & "</td> <td>" & Tot_Blclsls_amt & " </td> <td>" & Tot_Blclsls_tax & "</td>  <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>" & Taxamt - Tot_Blclsls_tax & "</td> </tr>"
                objWriter.Write(strline)
                'For cst sale 

                Transamt = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC =" & dt.Rows(intcntr)("TAXPERC") & "", "VV_CSTAMT")
                Taxamt = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC =" & dt.Rows(intcntr)("TAXPERC") & "", "VV_CSTTAXAMT")
                Tot_Blclsls_amt = obj.GETVAT_VALUES("VV_TAG = 'SRBC' and VV_TAX_PERC =" & dt.Rows(intcntr)("TAXPERC") & "", "VV_CSTAMT")
                Tot_Blclsls_tax = obj.GETVAT_VALUES("VV_TAG = 'SRBC' and VV_TAX_PERC =" & dt.Rows(intcntr)("TAXPERC") & "", "VV_CSTTAXAMT")
                strline = "<tr><td>CST " & dt.Rows(intcntr)("TAXPERC") & "% <td>" & _
                 Transamt & " </td> <td>" & _
                  Taxamt & "</td> <td>" & Tot_Blclsls_amt & " </td> <td>" & Tot_Blclsls_tax & "</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>" & Taxamt - Tot_Blclsls_tax & "</td> </tr>"
                objWriter.Write(strline)
            Next
            ' Catches rates that appear in vat_values but not in vat_register, so they still reach
            ' the report. For example, a 12.5 rate missing from the register is summed here.
            ' isnull makes the result 0 when no row matches.
            Transamt = obj.GetValueFromTbl("select isnull(sum(VV_TRANSAMT),0) from vat_values where VV_TAG = 'S' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Taxamt = obj.GetValueFromTbl("select isnull(sum(VV_TAXAMT),0) from vat_values where  VV_TAG = 'S' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Tot_Blclsls_amt = obj.GetValueFromTbl("select isnull(sum(VV_TRANSAMT),0) from vat_values where VV_TAG = 'SRBC' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Tot_Blclsls_tax = obj.GetValueFromTbl("select isnull(sum(VV_TAXAMT),0) from vat_values where  VV_TAG = 'SRBC' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            ' Only the first amount is formatted to two decimals, and the other cells use the
            ' default conversion of the Double to text.
            strline = "<tr><td width=40%  >Other tax local sales </td> <td> " & Format(Transamt, "0.00") & "</td> <td>" & _
                    Taxamt & "</td> <td>" & Tot_Blclsls_amt & " </td> <td>" & Tot_Blclsls_tax & "</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>" & Taxamt - Tot_Blclsls_tax & "</td></tr>"
            objWriter.Write(strline)
            'for cst at other tax

            Transamt = obj.GetValueFromTbl("select isnull(sum(VV_CSTAMT),0) from vat_values where VV_TAG = 'S' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Taxamt = obj.GetValueFromTbl("select isnull(sum(VV_CSTTAXAMT),0) from vat_values where  VV_TAG = 'S' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Tot_Blclsls_amt = obj.GetValueFromTbl("select isnull(sum(VV_CSTAMT),0) from vat_values where VV_TAG = 'SRBC' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Tot_Blclsls_tax = obj.GetValueFromTbl("select isnull(sum(VV_CSTTAXAMT),0) from vat_values where  VV_TAG = 'SRBC' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            strline = "<tr><td width=40%  >Other tax CST sales </td> <td> " & Format(Transamt, "0.00") & "</td> <td>" & _
                    Taxamt & "</td> <td>" & Tot_Blclsls_amt & " </td> <td>" & Tot_Blclsls_tax & "</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>" & Taxamt - Tot_Blclsls_tax & "</td> </tr>"
            objWriter.Write(strline)

            'for excempted sales
            Transamt = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC = 0", "VV_TRANSAMT")

            ' Zero-rate rows carry no tax, so only amounts are read, and the tax cells print the
            ' literal NIL.
            Tot_Blclsls_amt = obj.GETVAT_VALUES("VV_TAG = 'SRBC' and VV_TAX_PERC =0", "VV_TRANSAMT")

            ' Total amt is exempted sales minus exempted returns. For example, 300 − 20 gives 280.
            strline = "<tr><td  width=40% >Local excempted sales </td> <td width=10%> " & Format(Transamt, "0.00") & "</td> <td width=10%> NIL</td> <td>" & Tot_Blclsls_amt & " </td> <td width=10%>NIL</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>NIL</td> </tr>"
            objWriter.Write(strline)

            'Excempted cst sale

            Transamt = obj.GETVAT_VALUES("VV_TAG = 'S' and VV_TAX_PERC = 0", "VV_CSTAMT")
            ' CST amounts for zero-rate sales and sales returns, shown with NIL in the tax cells
            ' like the local exempted row.
            Tot_Blclsls_amt = obj.GETVAT_VALUES("VV_TAG = 'SRBC' and VV_TAX_PERC =0", "VV_CSTAMT")
            strline = "<tr><td  width=40% >CST excempted sales </td> <td width=10%> " & Format(Transamt, "0.00") & "</td> <td width=10%> NIL</td> <td>" & Tot_Blclsls_amt & " </td> <td width=10%>NIL</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>NIL</td> </tr>"
            objWriter.Write(strline)


            '...... total local sales
            Tot_sls_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TRANSAMT")
            tot_sls_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_TAXAMT")
            ' Tot_Blclsls_amt and Tot_Blclsls_tax were overwritten by the per-row loop above, so
            ' they must be read again here. The other totals are re-read with the same filters as
            ' in the first table.
            Tot_Blclsls_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TRANSAMT")
            Tot_Blclsls_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_TAXAMT")
            Tot_cst_sls_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTAMT")
            Tot_cst_sls_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'S'", "VV_CSTTAXAMT")
            Tot_Blccst_sls_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTAMT")
            Tot_Blccst_sls_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'SRBC'", "VV_CSTTAXAMT")
            ' Combines local and CST figures the same way as the first table. Only the sale amount
            ' cell is formatted to two decimals.
            strline = "<tr><th>Total  </th>  <th align='right'>" & _
           Format(Tot_sls_amt + Tot_cst_sls_amt, "0.00") & " </th> <th>" & _
            tot_sls_tax + Tot_cst_sls_tax & "</td> <th>" & Tot_Blclsls_amt + Tot_Blccst_sls_amt & " </th> <th>" & Tot_Blclsls_tax + Tot_Blccst_sls_tax & "</th> <th>" & Tot_sls_amt + Tot_cst_sls_amt - (Tot_Blclsls_amt + Tot_Blccst_sls_amt) & " </th> <th>" & tot_sls_tax + Tot_cst_sls_tax - (Tot_Blclsls_tax + Tot_Blccst_sls_tax) & "</th> </tr>"
            objWriter.Write(strline)

            ' Closes the sales table before the purchase heading is written.
            strline = "</table>"
            objWriter.Write(strline)

            '............. Local purchase..........

            Header("Local purchase percentage wise", "L", 4)
            ' Unlike the sales query, this query takes every registered rate with no TAXPERC<>0
            ' filter.
            dt = obj.GetDataTable("select TAXPERC from vat_register", SQLCONN)
            strline = "<table border=""1"" >"
            objWriter.Write(strline)
            strline = "<tr><th width=40% > Percentage </th> <th width=10%>purchase amt </th> <th width=10%>Output tax</th> <th width=10%>Return amt </th> <th width=10%>Input tax</th> <th width=10%>Total amt </th> <th width=10%>Total tax</th> </tr>"
            objWriter.Write(strline)
            ' Mirrors the sales loop with 'P' and 'PRPC'. It reuses Tot_Blclsls_amt and
            ' Tot_Blclsls_tax as scratch for purchase returns, leaving the Tot_Blclprch variables
            ' untouched.
            For I = 0 To dt.Rows.Count - 1
                Transamt = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC =" & dt.Rows(I)("TAXPERC") & "", "VV_TRANSAMT")
                Taxamt = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC =" & dt.Rows(I)("TAXPERC") & "", "VV_TAXAMT")
                Tot_Blclsls_amt = obj.GETVAT_VALUES("VV_TAG = 'PRPC' and VV_TAX_PERC =" & dt.Rows(I)("TAXPERC") & "", "VV_TRANSAMT")
                Tot_Blclsls_tax = obj.GETVAT_VALUES("VV_TAG = 'PRPC'and VV_TAX_PERC =" & dt.Rows(I)("TAXPERC") & "", "VV_TAXAMT")
                strline = "<tr><td>Local " & dt.Rows(I)("TAXPERC") & "% <td>" & _
               Transamt & " </td> <td>" & _
                  Taxamt & "</td> <td>" & Tot_Blclsls_amt & " </td> <td>" & Tot_Blclsls_tax & "</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>" & Taxamt - Tot_Blclsls_tax & "</td> </tr>"
                objWriter.Write(strline)

                'For cst purchase 

                Transamt = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC =" & dt.Rows(I)("TAXPERC") & "", "VV_CSTAMT")
                Taxamt = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC =" & dt.Rows(I)("TAXPERC") & "", "VV_CSTTAXAMT")
                Tot_Blclsls_amt = obj.GETVAT_VALUES("VV_TAG = 'PRPC' and VV_TAX_PERC =" & dt.Rows(I)("TAXPERC") & "", "VV_CSTAMT")
                Tot_Blclsls_tax = obj.GETVAT_VALUES("VV_TAG = 'PRPC' and VV_TAX_PERC =" & dt.Rows(I)("TAXPERC") & "", "VV_CSTTAXAMT")
                strline = "<tr><td>CST " & dt.Rows(I)("TAXPERC") & "% <td>" & _
               Transamt & " </td> <td>" & _
                  Taxamt & "</td> <td>" & Tot_Blclsls_amt & " </td> <td>" & Tot_Blclsls_tax & "</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>" & Taxamt - Tot_Blclsls_tax & "</td> </tr>"
                objWriter.Write(strline)
            Next

            ' Purchase rows whose nonzero rate is missing from vat_register. Unlike the sales
            ' version, these amounts are written unformatted.
            Transamt = obj.GetValueFromTbl("select isnull(sum(VV_TRANSAMT),0) from vat_values where VV_TAG = 'P' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Taxamt = obj.GetValueFromTbl("select isnull(sum(VV_TAXAMT),0) from vat_values where  VV_TAG = 'P' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Tot_Blclsls_amt = obj.GetValueFromTbl("select isnull(sum(VV_TRANSAMT),0) from vat_values where VV_TAG = 'PRPC' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Tot_Blclsls_tax = obj.GetValueFromTbl("select isnull(sum(VV_TAXAMT),0) from vat_values where  VV_TAG = 'PRPC' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            strline = "<tr><td width=40%  >Other tax local purchase </td> <td> " & Transamt & "</td> <td>" & _
                    Taxamt & "</td> <td>" & Tot_Blclsls_amt & " </td> <td>" & Tot_Blclsls_tax & "</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>" & Taxamt - Tot_Blclsls_tax & "</td> </tr>"
            objWriter.Write(strline)
            ' CST counterpart of the "other rate" purchase row, using the same subquery filter.
            Transamt = obj.GetValueFromTbl("select isnull(sum(VV_CSTAMT),0) from vat_values where VV_TAG = 'P' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Taxamt = obj.GetValueFromTbl("select isnull(sum(VV_CSTTAXAMT),0) from vat_values where  VV_TAG = 'P' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Tot_Blclsls_amt = obj.GetValueFromTbl("select isnull(sum(VV_CSTAMT),0) from vat_values where VV_TAG = 'PRPC' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            Tot_Blclsls_tax = obj.GetValueFromTbl("select isnull(sum(VV_CSTTAXAMT),0) from vat_values where  VV_TAG = 'PRPC' and VV_TAX_PERC not in (select TAXPERC from vat_register) AND VV_TAX_PERC <>0", SQLCONN, True)
            strline = "<tr><td width=40%  >Other tax CST purchase </td> <td> " & Transamt & "</td> <td>" & _
                    Taxamt & "</td> <td>" & Tot_Blclsls_amt & " </td> <td>" & Tot_Blclsls_tax & "</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>" & Taxamt - Tot_Blclsls_tax & "</td>  </tr>"
            objWriter.Write(strline)


            'for excempted purchase
            Transamt = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC = 0", "VV_TRANSAMT")

            ' Zero-rate purchases and their returns, reported with NIL in place of tax figures.
            Tot_Blclsls_amt = obj.GETVAT_VALUES("VV_TAG = 'PRPC' and VV_TAX_PERC =0", "VV_TRANSAMT")

            strline = "<tr><td  width=40% >Local excempted purchase </td> <td width=10%> " & Transamt & "</td> <td width=10%> NIL</td> <td>" & Tot_Blclsls_amt & " </td> <td width=10%>NIL</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>NIL</td> </tr>"
            objWriter.Write(strline)

            ' excempted cst purchase
            Transamt = obj.GETVAT_VALUES("VV_TAG = 'P' and VV_TAX_PERC = 0", "VV_CSTAMT")

            ' CST amounts for zero-rate purchases and purchase returns, with the tax cells printed
            ' as NIL.
            Tot_Blclsls_amt = obj.GETVAT_VALUES("VV_TAG = 'PRPC' and VV_TAX_PERC =0", "VV_CSTAMT")

            strline = "<tr><td  width=40% >CST excempted purchase </td> <td width=10%> " & Transamt & "</td> <td width=10%> NIL</td> <td>" & Tot_Blclsls_amt & " </td> <td width=10%>NIL</td> <td>" & Transamt - Tot_Blclsls_amt & " </td> <td>NIL</td> </tr>"
            objWriter.Write(strline)


            '...... total purchase
            Tot_prch_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TRANSAMT")
            Tot_prch_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_TAXAMT")
            ' Re-reads the purchase totals with the same filters used for the first table. The
            ' loop did not touch these variables, so the values match those shown there.
            Tot_Blclprch_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TRANSAMT")
            Tot_Blclprch_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_TAXAMT")

            Tot_cst_prch_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTAMT")
            Tot_cst_prch_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'P'", "VV_CSTTAXAMT")
            Tot_Blccst_prch_amt = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTAMT")
            Tot_Blccst_prch_tax = obj.GET_Sum_VAT_VALUES("VV_TAG = 'PRPC'", "VV_CSTTAXAMT")
            ' Net purchase figures are purchases minus purchase returns, with local and CST
            ' combined as in the first table.
            strline = "<tr><th>Total  </th>  <th>" & _
           Tot_prch_amt + Tot_cst_prch_amt & " </th> <th>" & _
            Tot_prch_tax + Tot_cst_prch_tax & "</th> <th>" & Tot_Blclprch_amt + Tot_Blccst_prch_amt & " </th> <th>" & Tot_Blclprch_tax + Tot_Blccst_prch_tax & "</th> <th>" & Tot_prch_amt + Tot_cst_prch_amt - (Tot_Blclprch_amt + Tot_Blccst_prch_amt) & " </th> <th>" & Tot_prch_tax + Tot_cst_prch_tax - (Tot_Blclprch_tax + Tot_Blccst_prch_tax) & "</th> </tr>"
            objWriter.Write(strline)
            strline = "</table>"
            objWriter.Write(strline)
            ' Ends the document after the last table is closed.
            strline = "</body> </html> "
            objWriter.Write(strline)
            ' Closing the writer flushes the buffered HTML to disk, so the file is complete only
            ' after this call.
            objWriter.Close()
        Catch ex As Exception
            ' Only the exception message reaches the log, so the stack trace is not kept.
            WriteErrorLog("frmVatSummary", "CreteVatSummary", ex.Message, True)
        End Try
    End Sub

End Class
