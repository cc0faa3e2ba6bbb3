' Totals VAT on sales returns and on cancelled sales for a date range, one set of figures per tax
' rate, and writes them to vat_values. GetSlsReturnTax first asks the database for each distinct
' rate, then runs a query for each rate grouped by SlsType and PrhsType, and folds its rows into
' ArRate for returns and ArCancelRate for cancellations. Both arrays are written to the scratch
' table tblTotSlsRet, summed again by rate so that a return and a cancellation at the same rate
' merge into one row, and the table is then dropped. The merged rows go into vat_values under the
' tag SRBC, or SRBCMRP when only MRP-taxed items are counted. Settings in CoMMonVariable decide
' whether returns, cancellations and CT bills take part at all.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop


Partial Public Class Functions
    Inherits classConnection

#Region "Function to get Sales Return tax value"
    ''' <summary>
    ''' Returns the sum of tax plus surcharge over every included return and cancellation rate, and
    ''' writes the per-rate detail to vat_values as a side effect. iIncludeMedicalItems picks
    ''' between two query branches which, with strDataFilter left empty, build the same text.
    ''' </summary>
    Public Function GetSlsReturnTax(ByVal dtpFrom As Date, ByVal dtpTo As Date, ByVal iIncludeMedicalItems As Integer, Optional ByVal bMrpSal As Boolean = False) As Double
        'bMrpSal: This variable indicates which data are filtered for MRP

        Dim ArRate(,) As Double, dblSalesRT(,) As Double, ArCancelRate(,) As Double
        ' strDataFilter is never given a value in this method, so it adds nothing to any WHERE
        ' clause it is concatenated into.
        Dim dtSalRtn As DataTable, dtTotSlsRet As DataTable, strQryMain As String = "", strDataFilter As String = "", strQryDetl As String
        Dim TotSrbc As Double, TotTax As Double, TotDisc As Double, TotIncTax As Double, TotCancelAmt As Double, strVatTag As String
        Dim TotSurcharge As Double = 0
        ' iCountr is the next row to fill in ArRate or ArCancelRate. It starts at 0 by default and
        ' is reset before the cancellation pass.
        Dim dtSalRtnDetl As New DataTable, iCount As Integer, iCountr As Integer, iCancelRow As Integer, iCancelCount As Integer
        Dim Countr As Integer, tTotAmt As Double = 0
        Dim vCstNet As Double, vWoNet As Double, tCstTaxAmt As Double, tWOTaxAmt As Double
        Dim strMrpSalFilter As String, strWOCTFilter As String
        Dim tTotMRPAmt As Double = 0, tTotMRPTaxAmt As Double = 0, sColType As String
        Try
            ' strWOCTFilter ends in " And " so it can sit directly before the date condition. When
            ' it is empty, the WHERE clause begins with the date test.
            If CoMMonVariable.iSalWOCT = 1 Then
                strWOCTFilter = " BillType <> 'CT'" & " And " 'Used to have sales along with CT item or not
            Else
                strWOCTFilter = ""
            End If

            'When bMrpSal is true then filtering the taxable items only which has MRP
            If bMrpSal = True Then
                strMrpSalFilter = " And TAXON = 'MRP' " 'When bMrpSal is true then filtering the taxable items only which has MRP
                ' strVatTag goes into vv_tag of every vat_values row inserted at the end, which
                ' keeps MRP-only runs apart from full runs.
                strVatTag = "SRBCMRP"
            Else
                strMrpSalFilter = "" 'When bMrpSal is false then all taxable items data are filtered
                strVatTag = "SRBC"
            End If

            'Filtering the sales return data based on the value got in the CommonVariables
            If CoMMonVariable.iHideReturn = 0 Then
                ' When iHideReturn is nonzero the whole returns pass is skipped, ArRate is never
                ' sized, and the returns insert further down is skipped by the same test.
                If iIncludeMedicalItems = 1 Then 'If inlcude medical items option was selected
                    ' Both dates are formatted with dteFormat and wrapped in sDateSpliter on each
                    ' side, and the range is inclusive at both ends. NULL rates are excluded
                    ' because each rate is later pasted into the detail query as a bare number.
                    strQryMain = "SELECT DISTINCT STaxPerc From QryVATSalesRetDtl Where " & strDataFilter & strWOCTFilter & _
                                 " SRDATE >= " & _
                                  CoMMonVariable.sDateSpliter & Format(dtpFrom, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & _
                                 " And SRDATE  <=" & _
                                  CoMMonVariable.sDateSpliter & Format(dtpTo, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & strMrpSalFilter & " AND STaxPerc IS NOT NULL"
                ElseIf iIncludeMedicalItems = 0 Then  'If exlude medical items option was selected
                    strQryMain = "SELECT DISTINCT STaxPerc From QryVATSalesRetDtl Where " & strWOCTFilter & _
                                 " SRDATE >= " & _
                                  CoMMonVariable.sDateSpliter & Format(dtpFrom, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & _
                                 " And SRDATE  <=" & _
                                  CoMMonVariable.sDateSpliter & Format(dtpTo, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & strMrpSalFilter & " AND  STaxPerc IS NOT NULL"
                End If
                'Executing the above query 
                dtSalRtn = GetDataTable(strQryMain, CoMMonVariable.SQLCONN)
                ' ReDim takes upper bounds, so a result with 3 rates gives rows 0 to 3. Row 3
                ' stays unused, and the insert loop stops at UBound - 1 = 2. Columns 0 to 11 hold
                ' rate, tax, net, discount, inclusive tax, surcharge, CST net, CST tax,
                ' CST-purchase net, CST-purchase tax, MRP value and MRP tax.
                ReDim ArRate(dtSalRtn.Rows.Count, 11)
                For Countr = 0 To dtSalRtn.Rows.Count - 1
                    ' Every per-rate accumulator is cleared here, so totals of one rate never
                    ' carry into the next.
                    TotTax = 0 : TotSrbc = 0 : TotDisc = 0 : TotIncTax = 0 : TotSurcharge = 0
                    vCstNet = 0 : tCstTaxAmt = 0 : vWoNet = 0 : tWOTaxAmt = 0 : tTotMRPAmt = 0 : tTotMRPTaxAmt = 0
                    ' The net amount is gross minus tax minus surcharge: a group with SalesRetAmt
                    ' 118, SlsTaxRetAmt 12 and Surcharge 1 yields TotSalesRetAmt 105. Grouping by
                    ' SlsType and PrhsType splits one rate into several rows, so CST items can be
                    ' picked out below.
                    If iIncludeMedicalItems = 1 Then
                        'Getting sales details 
                        strQryDetl = "SELECT sum(SalesRetAmt)- sum(SlsTaxRetAmt)- sum(Surcharge) As TotSalesRetAmt, " & _
                                      "sum(SlsTaxRetAmt) As TotSalesTaxRetAmt, sum(SlsDiscAmt) As TotSalesDiscAmt, " & _
                                      "sum(IncTaxAmt) As TotsalesIncTaxAmt, sum(Surcharge) as TotSurchargeAmt," & _
                                      "SlsType,PrhsType,Sum(MRPVALUE) AS MRPVAL,sum(MRPTAXVALUE) AS MRPTAX " & _
                                      "FROM " & _
                                      "qryVATSalesRetDtl WHERE " & strDataFilter & strWOCTFilter & " SRDate >= " & CoMMonVariable.sDateSpliter & _
                                      Format(dtpFrom, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & " and SRDate <= " & CoMMonVariable.sDateSpliter & Format(dtpTo, CoMMonVariable.dteFormat) & _
                                       CoMMonVariable.sDateSpliter & strMrpSalFilter & " AND STaxPerc =" & dtSalRtn.Rows(Countr)("STaxPerc") & " Group By SlsType,PrhsType"
                    Else
                        strQryDetl = "SELECT sum(SalesRetAmt)-sum(SlsTaxRetAmt) -sum(Surcharge) As TotSalesRetAmt," & _
                                      "sum(SlsTaxRetAmt) As TotSalesTaxRetAmt, sum(SlsDiscAmt) As TotSalesDiscAmt, " & _
                                      "sum(IncTaxAmt) As TotsalesIncTaxAmt, sum(Surcharge) as TotSurchargeAmt,SlsType,PrhsType " & _
                                      ",Sum(MRPVALUE) AS MRPVAL,sum(MRPTAXVALUE) AS MRPTAX FROM " & _
                                      "qryVATSalesRetDtl WHERE " & strWOCTFilter & " SRDate >= " & CoMMonVariable.sDateSpliter & Format(dtpFrom, CoMMonVariable.dteFormat) & _
                                      CoMMonVariable.sDateSpliter & " and SRDate <= " & CoMMonVariable.sDateSpliter & Format(dtpTo, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & _
                                      strMrpSalFilter & " AND STaxPerc =" & dtSalRtn.Rows(Countr)("STaxPerc") & " " & " Group By SlsType,PrhsType"
                    End If
                    ' The rate from the first query is pasted back as STaxPerc = value, so each
                    ' detail result holds only rows of that one rate.
                    dtSalRtnDetl = GetDataTable(strQryDetl, CoMMonVariable.SQLCONN)
                    For iCount = 0 To dtSalRtnDetl.Rows.Count - 1
                        ' A grouped row whose net, tax, discount or inclusive-tax sum is NULL is
                        ' skipped whole, including its surcharge and MRP values. The surcharge and
                        ' MRP sums are not tested.
                        If Not (IsDBNull(dtSalRtnDetl.Rows(iCount)("TotSalesRetAmt")) Or IsDBNull(dtSalRtnDetl.Rows(iCount)("TotSalesTaxRetAmt")) _
                        Or IsDBNull(dtSalRtnDetl.Rows(iCount)("TotSalesDiscAmt")) Or IsDBNull(dtSalRtnDetl.Rows(iCount)("TotsalesIncTaxAmt"))) Then
                            'Adding up the total from the above query details 
                            TotTax += dtSalRtnDetl.Rows(iCount)("TotSalesTaxRetAmt")
                            ' TotSrbc is the net return amount. It lands in column 2 and ends up
                            ' as vv_transamt.
                            TotSrbc += dtSalRtnDetl.Rows(iCount)("TotSalesRetAmt")
                            TotDisc += dtSalRtnDetl.Rows(iCount)("TotSalesDiscAmt")
                            TotIncTax += dtSalRtnDetl.Rows(iCount)("TotsalesIncTaxAmt")
                            TotSurcharge += dtSalRtnDetl.Rows(iCount)("TotSurchargeAmt")
                            tTotMRPAmt += dtSalRtnDetl.Rows(iCount)("MRPVAL") : tTotMRPTaxAmt += dtSalRtnDetl.Rows(iCount)("MRPTAX")
                            ' The CST SALES and CST PURCHASE tests are independent, so one row can
                            ' add its net and tax to both buckets.
                            If dtSalRtnDetl.Rows(iCount)("SlsType") = "CST SALES" Then
                                tCstTaxAmt += dtSalRtnDetl.Rows(iCount)("TotSalesTaxRetAmt")
                                vCstNet += dtSalRtnDetl.Rows(iCount)("TotSalesRetAmt")
                            End If
                            ' PrhsType is upper-cased before the comparison, but SlsType above is
                            ' compared as returned.
                            If UCase(dtSalRtnDetl.Rows(iCount)("PrhsType")) = "CST PURCHASE" Then
                                tWOTaxAmt += dtSalRtnDetl.Rows(iCount)("TotSalesTaxRetAmt")
                                vWoNet += dtSalRtnDetl.Rows(iCount)("TotSalesRetAmt")
                            End If
                        End If
                    Next
                    'Fixing the total to the array .
                    ArRate(iCountr, 0) = dtSalRtn.Rows(Countr)("STaxPerc")
                    ArRate(iCountr, 1) = TotTax
                    ArRate(iCountr, 2) = TotSrbc
                    ArRate(iCountr, 3) = TotDisc
                    ArRate(iCountr, 4) = TotIncTax
                    ArRate(iCountr, 5) = TotSurcharge
                    ArRate(iCountr, 6) = vCstNet
                    ArRate(iCountr, 7) = tCstTaxAmt
                    ArRate(iCountr, 8) = vWoNet
                    ArRate(iCountr, 9) = tWOTaxAmt
                    ArRate(iCountr, 10) = tTotMRPAmt
                    ArRate(iCountr, 11) = tTotMRPTaxAmt
                    ' iCountr advances in step with Countr here, so rate i of dtSalRtn lands in
                    ' row i of ArRate.
                    iCountr = iCountr + 1
                    ' Only tax and surcharge reach the return value. Net, discount and MRP figures
                    ' go only to the tables. Two rates with tax 12 plus surcharge 1 and tax 4 plus
                    ' surcharge 0 add 17.
                    tTotAmt = tTotAmt + TotTax + TotSurcharge
                Next
            End If
            dtSalRtn = Nothing
            'Filtering the cancelled sales data based on the value got in the CommonVariables
            If CoMMonVariable.iHideCancel = 0 Then
                If iIncludeMedicalItems = 1 Then
                    ' Cancelled sales are rows of QryVATSalesDtl with STATUS 'C', filtered on
                    ' SDATE instead of SRDATE. The CT, MRP and medical-item settings apply as they
                    ' do for returns.
                    strQryMain = "SELECT DISTINCT TaxPerc From QryVATSalesDtl Where " & strDataFilter & strWOCTFilter & _
                                 " STATUS = 'C' AND SDATE >= " & _
                                  CoMMonVariable.sDateSpliter & Format(dtpFrom, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & _
                                 " And SDate <= " & _
                                  CoMMonVariable.sDateSpliter & Format(dtpTo, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & strMrpSalFilter & "  AND TaxPerc IS NOT NULL"
                ElseIf iIncludeMedicalItems = 0 Then
                    strQryMain = "SELECT DISTINCT TaxPerc From QryVATSalesDtl Where " & strWOCTFilter & _
                                 " STATUS = 'C' AND SDATE >= " & _
                                  CoMMonVariable.sDateSpliter & Format(dtpFrom, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & _
                                 " And SDate <= " & _
                                  CoMMonVariable.sDateSpliter & Format(dtpTo, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & strMrpSalFilter & "  AND TaxPerc IS NOT NULL"
                End If
                dtSalRtn = GetDataTable(strQryMain, CoMMonVariable.SQLCONN)
                ' Sized by the same rule as ArRate, with one spare row that the insert loop never
                ' reads.
                ReDim ArCancelRate(dtSalRtn.Rows.Count, 11)
                ' The reset is needed because the returns pass leaves iCountr at the number of
                ' return rates. Without it, 3 return rates and 2 cancelled rates would write
                ' cancellation row 3 into an array whose last row is 2.
                iCountr = 0 : iCancelCount = 0
                For Countr = 0 To dtSalRtn.Rows.Count - 1
                    ArCancelRate(iCountr, 0) = dtSalRtn.Rows(Countr)("TaxPerc")
                    TotTax = 0 : TotCancelAmt = 0 : TotDisc = 0 : TotIncTax = 0 : TotSurcharge = 0
                    vCstNet = 0 : tCstTaxAmt = 0 : vWoNet = 0 : tWOTaxAmt = 0 : tTotMRPAmt = 0 : tTotMRPTaxAmt = 0
                    If iIncludeMedicalItems = 1 Then
                        ' The net here is SlsAmount minus SlsTaxAmt minus Surcharge, the same
                        ' shape as the returns net, so both passes can share the columns of
                        ' tblTotSlsRet.
                        dtSalRtnDetl = GetDataTable("select sum(SlsAmount)-sum(SlsTaxAmt) - sum(Surcharge) as TotSlsAmt, sum(SlsTaxAmt) as TotSTaxamt, " & _
                                      "sum(Discamt) as TotSDiscAmt, sum(Inctaxamt) as TotIncTaxAmt, sum(Surcharge) as TotSurchargeAmt,SlsType,PrhsType, " & _
                                      "sum(mrpvalue) as mrpval, sum(mrptaxvalue) as mrptax from qryVATSalesDtl WHERE " & strDataFilter & strWOCTFilter & _
                                      " sdate >= " & CoMMonVariable.sDateSpliter & Format(dtpFrom, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & _
                                      " and sdate <= " & CoMMonVariable.sDateSpliter & Format(dtpTo, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & _
                                      strMrpSalFilter & " AND STATUS = 'C' AND TaxPerc = " & dtSalRtn.Rows(Countr)("TaxPerc") & " Group By SlsType,PrhsType", CoMMonVariable.SQLCONN)
                    Else
                        dtSalRtnDetl = GetDataTable("select sum(SlsAmount)-sum(SlsTaxAmt)-sum(Surcharge) as TotSlsAmt, sum(SlsTaxAmt) as TotSTaxamt, " & _
                                      "sum(Discamt) as TotSDiscAmt, sum(Inctaxamt) as TotIncTaxAmt, sum(Surcharge) as TotSurchargeAmt,SlsType,PrhsType, " & _
                                      "sum(mrpvalue) as mrpval, sum(mrptaxvalue) as mrptax  from qryVATSalesDtl WHERE " & strWOCTFilter & _
                                      " sdate >= " & CoMMonVariable.sDateSpliter & Format(dtpFrom, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & _
                                      " and sdate <= " & CoMMonVariable.sDateSpliter & Format(dtpTo, CoMMonVariable.dteFormat) & CoMMonVariable.sDateSpliter & _
                                      strMrpSalFilter & " AND STATUS = 'C'  AND TaxPerc = " & dtSalRtn.Rows(Countr)("TaxPerc") & " Group By SlsType,PrhsType", CoMMonVariable.SQLCONN)
                    End If
                    For iCancelRow = 0 To dtSalRtnDetl.Rows.Count - 1
                        If Not (IsDBNull(dtSalRtnDetl.Rows(iCancelRow)("TotSlsAmt")) Or IsDBNull(dtSalRtnDetl.Rows(iCancelRow)("TotSTaxamt")) _
                        Or IsDBNull(dtSalRtnDetl.Rows(iCancelRow)("TotSDiscAmt")) Or IsDBNull(dtSalRtnDetl.Rows(iCancelRow)("TotIncTaxAmt"))) Then
                            'Adding up the total from the above query details 
                            TotTax += dtSalRtnDetl.Rows(iCancelRow)("TotSTaxAmt")
                            TotCancelAmt += dtSalRtnDetl.Rows(iCancelRow)("TotSlsAmt")
                            TotDisc += dtSalRtnDetl.Rows(iCancelRow)("TotSDiscAmt")
                            TotIncTax += dtSalRtnDetl.Rows(iCancelRow)("TotIncTaxAmt")
                            TotSurcharge += dtSalRtnDetl.Rows(iCancelRow)("TotSurchargeAmt")
                            tTotMRPAmt += dtSalRtnDetl.Rows(iCancelRow)("mrpval") : tTotMRPTaxAmt += dtSalRtnDetl.Rows(iCancelRow)("mrptax")
                            ' As for returns, the CST checks run only for a grouped row that passed
                            ' the null test above.
                            If dtSalRtnDetl.Rows(iCancelRow)("SlsType") = "CST SALES" Then
                                tCstTaxAmt += dtSalRtnDetl.Rows(iCancelRow)("TotSTaxAmt")
                                vCstNet += dtSalRtnDetl.Rows(iCancelRow)("TotSlsAmt")
                            End If
                            If UCase(dtSalRtnDetl.Rows(iCancelRow)("PrhsType")) = "CST PURCHASE" Then
                                tWOTaxAmt += dtSalRtnDetl.Rows(iCancelRow)("TotSTaxAmt")
                                vWoNet += dtSalRtnDetl.Rows(iCancelRow)("TotSlsAmt")
                            End If
                        End If
                    Next
                    ' Cancellation tax and surcharge go into the same running total as returns.
                    ' With both passes on, a 5% return of tax 12 and a 5% cancellation of tax 3
                    ' give 15.
                    tTotAmt = tTotAmt + TotTax + TotSurcharge
                    'Fixing the total to the array .
                    ArCancelRate(iCountr, 1) = TotTax
                    ArCancelRate(iCountr, 2) = TotCancelAmt
                    ArCancelRate(iCountr, 3) = TotDisc
                    ArCancelRate(iCountr, 4) = TotIncTax
                    ArCancelRate(iCountr, 5) = TotSurcharge
                    ArCancelRate(iCountr, 6) = vCstNet
                    ArCancelRate(iCountr, 7) = tCstTaxAmt
                    ArCancelRate(iCountr, 8) = vWoNet
                    ArCancelRate(iCountr, 9) = tWOTaxAmt
                    ArCancelRate(iCountr, 10) = tTotMRPAmt
                    ArCancelRate(iCountr, 11) = tTotMRPTaxAmt
                    iCountr = iCountr + 1
                Next
            End If
                ' This is the only place the return value is set. It covers the return totals
                ' and the cancelled totals gathered above, whichever of the two are not hidden.
                ' For example, returns at 5% with tax 12 and surcharge 1 give 13 when cancelled
                ' sales are hidden.
                GetSlsReturnTax = tTotAmt
                sColType = "float"
                ' Any leftover scratch table in dbname is dropped first, so the CREATE cannot fail
                ' on an existing table and each call starts from an empty one.
                ExecuteQry("IF EXISTS(SELECT name FROM [" + CoMMonVariable.dbname + "]..sysobjects WHERE name = 'tblTotSlsRet' AND xtype='U') " + _
                         vbTab + "DROP table tblTotSlsRet", CoMMonVariable.SQLCONN, True)
                ' Column order is rate, tax, net, discount, inclusive tax, surcharge, CST tax, CST
                ' net, CST-purchase tax, CST-purchase net, MRP value and MRP tax. sColType makes
                ' every column float.
                ExecuteQry("Create table tblTotSlsRet (TaxPerc " + sColType + ", TaxAmt " + sColType + " , PurRetAmt  " + sColType + ", DiscAmt " + _
                           sColType + ", IncTaxAmt " + sColType + ", SurchargeAmt " + sColType + ", CSTTaxAmt " + sColType + " , CSTPurRetAmt  " + sColType + _
                           ", WOTaxAmt " + sColType + " , WOPurRetAmt  " + sColType + ", MRPval " + sColType + ", MRPTax " + sColType + ")", CoMMonVariable.SQLCONN, True)
                If CoMMonVariable.iHideReturn = 0 Then
                    For Countr = 0 To UBound(ArRate, 1) - 1
                        ' ArRate keeps CST net in column 6 and CST tax in column 7, so the two are
                        ' swapped here to match the table's tax-then-amount order. Columns 8 and 9
                        ' are swapped the same way.
                        ExecuteQry("Insert into tblTotSlsRet(TaxPerc, TaxAmt,PurRetAmt, DiscAmt, Inctaxamt, SurchargeAmt,CSTTaxAmt,CSTPurRetAmt,WOTaxAmt,WOPurRetAmt,MRPVal,MRPTax) values (" & _
                                   ArRate(Countr, 0) & "," & ArRate(Countr, 1) & "," & ArRate(Countr, 2) & ", " & ArRate(Countr, 3) & ", " & _
                                   ArRate(Countr, 4) & "," & ArRate(Countr, 5) & ", " & ArRate(Countr, 7) & ", " & ArRate(Countr, 6) & ", " & _
                                   ArRate(Countr, 9) & ", " & ArRate(Countr, 8) & ", " & ArRate(Countr, 10) & ", " & ArRate(Countr, 11) & ")", CoMMonVariable.SQLCONN, True)
                    Next
                End If
                ' Cancelled rows are inserted only when they were gathered. Otherwise
                ' ArCancelRate was never sized.
                If CoMMonVariable.iHideCancel = 0 Then
                    For Countr = 0 To UBound(ArCancelRate, 1) - 1
                        ' Uses the same column mapping as the returns insert, so cancellation rows
                        ' line up with return rows in the GROUP BY below.
                        ExecuteQry("Insert into tblTotSlsRet(TaxPerc, TaxAmt,PurRetAmt, DiscAmt, IncTaxAmt, SurchargeAmt,CSTTaxAmt,CSTPurRetAmt,WOTaxAmt,WOPurRetAmt,MRPVal,MRPTax) values (" & _
                                   ArCancelRate(Countr, 0) & "," & ArCancelRate(Countr, 1) & "," & ArCancelRate(Countr, 2) & ", " & ArCancelRate(Countr, 3) & ", " & _
                                   ArCancelRate(Countr, 4) & "," & ArCancelRate(Countr, 5) & "," & ArCancelRate(Countr, 7) & "," & ArCancelRate(Countr, 6) & "," & _
                                   ArCancelRate(Countr, 9) & "," & ArCancelRate(Countr, 8) & "," & ArCancelRate(Countr, 10) & "," & ArCancelRate(Countr, 11) & ")", CoMMonVariable.SQLCONN, True)
                    Next
                End If

                ' Summing by TaxPerc merges a return row and a cancellation row of the same rate:
                ' a 5% return with net 105 and a 5% cancellation with net 40 become one 5% row
                ' with 145. A rate found in only one pass comes through unchanged.
                dtTotSlsRet = GetDataTable("Select TaxPerc , sum(TaxAmt) As TotTaxForPerc , sum(PurRetAmt) as TotRetAmtForPerc, " & _
                                        "sum(DiscAmt) as TotRetDiscAmtForPerc, sum(IncTaxAmt) as TotretIncTaxAmt, " & _
                                        "sum(SurchargeAmt) as TotretSurchargAmt, sum(CSTTaxAmt) As TotCSTTaxForPerc , " & _
                                        "sum(CSTPurRetAmt) as TotCSTRetAmtForPerc, sum(WOTaxAmt) As TotWOTaxForPerc , " & _
                                        "sum(WOPurRetAmt) as TotWORetAmtForPerc,sum(mrpval) as mrpval,sum(mrptax) as mrptax  from tblTotSlsRet group by TaxPerc", CoMMonVariable.SQLCONN)
                ' Unlike ArRate, dblSalesRT follows the table's order: CST tax in 6, CST net in 7,
                ' CST-purchase tax in 8 and CST-purchase net in 9. It is sized with one spare row,
                ' which the final loop skips.
                ReDim dblSalesRT(dtTotSlsRet.Rows.Count, 11)
                Countr = 0
                For Countr = 0 To dtTotSlsRet.Rows.Count - 1
                    dblSalesRT(Countr, 0) = dtTotSlsRet.Rows(Countr)("TaxPerc")
                    dblSalesRT(Countr, 1) = dtTotSlsRet.Rows(Countr)("TotTaxForPerc")
                    dblSalesRT(Countr, 2) = dtTotSlsRet.Rows(Countr)("TotRetAmtForPerc")
                    dblSalesRT(Countr, 3) = dtTotSlsRet.Rows(Countr)("TotRetDiscAmtForPerc")
                    dblSalesRT(Countr, 4) = dtTotSlsRet.Rows(Countr)("TotretIncTaxAmt")
                    dblSalesRT(Countr, 5) = dtTotSlsRet.Rows(Countr)("TotretSurchargAmt")
                    dblSalesRT(Countr, 6) = dtTotSlsRet.Rows(Countr)("TotCSTTaxForPerc")
                    dblSalesRT(Countr, 7) = dtTotSlsRet.Rows(Countr)("TotCSTRetAmtForPerc")
                    dblSalesRT(Countr, 8) = dtTotSlsRet.Rows(Countr)("TotWOTaxForPerc")
                    dblSalesRT(Countr, 9) = dtTotSlsRet.Rows(Countr)("TotWORetAmtForPerc")
                    dblSalesRT(Countr, 10) = dtTotSlsRet.Rows(Countr)("mrpval")
                    dblSalesRT(Countr, 11) = dtTotSlsRet.Rows(Countr)("mrptax")
                Next
                ' The scratch table is dropped once its sums are in dblSalesRT. An exception
                ' before this point leaves it in place until the next call drops it at the start
                ' of the table writes.
                ExecuteQry("IF EXISTS(SELECT name FROM [" + CoMMonVariable.dbname + "]..sysobjects WHERE name = 'tblTotSlsRet' AND xtype='U') " + _
                         vbTab + "DROP table tblTotSlsRet", CoMMonVariable.SQLCONN, True)
                For Countr = 0 To UBound(dblSalesRT, 1) - 1
                    ' vv_transamt takes the net amount and vv_taxamt the tax, while the CST and
                    ' CST-purchase amounts and taxes come from columns 7 and 6 and from 9 and 8.
                    ' This method only inserts, so nothing here removes earlier rows with the same
                    ' tag.
                    ExecuteQry("insert into vat_values(vv_tax_perc, vv_transamt, vv_taxamt, vv_tag, vv_Discamt, vv_Inctaxamt, vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt,vv_Suramt,vv_mrpval,vv_mrptax) values (" & _
                              dblSalesRT(Countr, 0) & "," & dblSalesRT(Countr, 2) & "," & dblSalesRT(Countr, 1) & ",'" & strVatTag & "', " & _
                              dblSalesRT(Countr, 3) & ", " & dblSalesRT(Countr, 4) & ", " & dblSalesRT(Countr, 7) & ", " & dblSalesRT(Countr, 6) & ", " & _
                              dblSalesRT(Countr, 9) & ", " & dblSalesRT(Countr, 8) & "," & dblSalesRT(Countr, 5) & "," & dblSalesRT(Countr, 10) & "," & dblSalesRT(Countr, 11) & ")", CoMMonVariable.SQLCONN, True)
                Next
        Catch ex As Exception
            ' Any failure in the queries or writes ends here. The message is logged under the
            ' method name, and the function returns whatever value was assigned: 0 if it failed
            ' before the total was set, or the full total if it failed during the table writes.
            ErrorHandler.WriteErrorLog("Function method", "GetSlsReturnTax", ex.Message, True)
        End Try
    End Function
#End Region


End Class
