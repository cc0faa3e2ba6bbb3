' Builds VAT purchase totals per tax rate for a date range, writes one vat_values row per rate,
' and returns the overall purchase tax. When the product code is 5, it first rebuilds the view
' qryVATPurchaseDtl from two pivot views over purchase deduction detail; otherwise that view must
' already exist. It then reads the distinct tax rates in the range. For each rate it sums amounts
' grouped by purchase type and keeps separate CST and URD subtotals. The same filter fragments
' (type, MRP, cancelled status, date column) are reused in both queries.
Imports System.Data.SqlClient
Imports System
Partial Public Class Functions
    Inherits classConnection

    ''*************************************************************************************
    ''Name:GetTotalPurchaseTax()
    ''Page: Form_VAT_Purchase_report
    ''Params:Date,Date
    ''Purpose:Get Purchase Tax 
    ''Modification : Added Outlet Id
    ''Date: 18-04-2006
    '********************************************************************************************
    Public Function GetTotalPurchaseTax(ByVal dtpFrom As Date, ByVal dtpTo As Date, ByVal iIncludeMedicalItems As Integer, Optional ByVal bMrpPur As Boolean = False) As Double
        ' Each row holds one rate: 0 rate, 1 tax (including free-quantity tax), 2 net purchase, 3
        ' discount, 4 surcharge, 5 CST purchase, 6 CST tax, 7 URD purchase, 8 URD tax.
        Dim dArr(,) As Double
        Dim dtPurcTax As New DataTable
        Dim dtVATPurchase As System.Data.DataTable
        Dim dSTotPurchaseTax, dTotPurAmt, dTotPurTaxAmt, CancTax As Double
        Dim dTotDiscAmt, dtotSurcharge As Double
        Dim dCstPurAmt, dCstPTaxAmt, dWoTAxPurAmt As Double
        Dim dWoTaxPurTaxAmt As Double
        Dim RowCount As Integer
        Dim sSp As Integer
        Dim sSqlStr As String = ""
        Dim sStatus As String
        Dim sSqlStrMed As String = ""
        Dim StrMrcType, strMrpPur, strFieldPur As String
        Dim ir As Integer
        Try

            ' Fragments ending in "and" go before the date condition, while those starting with
            ' "And" are appended after it, so both kinds splice into one WHERE clause.
            If CoMMonVariable.iSalWOCT = 1 Then
                StrMrcType = " PrhsTag <> 'CA' and "
            Else
                StrMrcType = ""
            End If

            ' The MRP mode keeps only rows the view marks TAXON = 'MRP' and tags the written rows
            ' 'PMRP' instead of 'P', so both kinds can sit side by side in vat_values.
            If bMrpPur = True Then
                strMrpPur = " And TAXON = 'MRP' "
                strFieldPur = "PMRP"
            Else
                strMrpPur = ""
                strFieldPur = "P"
            End If

            ' Status comes from the header paid flag in the view, so a nonzero setting drops
            ' purchases flagged 'C'.
            If CoMMonVariable.iHideCancel = 0 Then
                sStatus = ""
            Else
                sStatus = " AND Status <> 'C' "
            End If

            If CoMMonVariable.PRODUCTCODE = 5 Then ' just for the purpose of execution fast take temp table and delete it.


                ' The old view is dropped first so the CREATE VIEW below does not fail on an
                ' existing name.
                ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = 'QryVatPurchaseDtl' AND xtype='V') " & _
                vbTab & "DROP view QryVatPurchaseDtl", SQLCONN, True)


                ' Deduction amounts are signed, with '-' rows negated, and landing-cost rows are
                ' excluded; the view below reads TAX, DEDUCTIONS, [adnl.tax] and CESS from the
                ' VMrcDedDtlVat result. With iCenServ = 1 the outlet id is selected and grouped
                ' too, so the views can be joined per outlet.
                ExecuteQry("EXECUTE crosstab_view 'SELECT MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code,sum(MMdd_valuecalculate * case when MMdd_addsub=''-'' then -1 else 1 end) as Total " & _
                           "" & IIf(CoMMonVariable.iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & " " & _
                        "FROM med_mrc_ded_dtl WHERE MMdd_landingcost <> 1  GROUP BY MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code " & _
                        "" & IIf(CoMMonVariable.iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & "', " & _
                        "'sum(MMdd_valuecalculate * case when MMdd_addsub=''-'' then -1 else 1 end)','MMdd_desc','med_mrc_ded_dtl','VMrcDedDtlVat' ", CoMMonVariable.SQLCONN, True)


                ' The VMrcDedDtlVatPerc result supplies the view's PrhsTaxPerc through its TAX
                ' column, so the distinct rates read later come from here.
                ExecuteQry("EXECUTE crosstab_view 'SELECT MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code,sum(MMdd_valueenter * case when MMdd_addsub=''-'' then -1 else 1 end) as Total " & _
                           "" & IIf(CoMMonVariable.iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & " " & _
                        "FROM med_mrc_ded_dtl where MMdd_landingcost <> 1  GROUP BY MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code " & _
                        "" & IIf(CoMMonVariable.iCenServ = 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "") & "'," & _
                        "'sum(MMdd_valueenter)','MMdd_desc','med_mrc_ded_dtl','VMrcDedDtlVatPerc'", CoMMonVariable.SQLCONN, True)

                ' Only invoice type 1 lines with a positive purchase amount appear. PurchaseAmt is
                ' net of cash discount, and PurcType maps location codes 1 to 4 to names, leaving
                ' other codes NULL.
                ExecuteQry("create view QryVatPurchaseDtl as " & _
                            "SELECT MED_MRC_HDR.MMH_MRC_DT AS Pdate, ([MED_MRC_DTL].[MMD_PUR_AMOUNT]-[MED_MRC_DTL].[MMD_CASH_DISC_AMT]) AS PurchaseAmt," & _
                            "VMrcDedDtlVatPerc.TAX AS PrhsTaxPerc, VMrcDedDtlVat.TAX AS PrhsTaxAmt, " & _
                            "med_item_hdr.MIH_mITEM_TYPE AS Type, MED_MRC_HDR.MMH_PAID_FLAG AS Status, isnull(abs(VMrcDedDtlVat.[DEDUCTIONS]),0) AS DiscAmt, " & _
                            "MED_MRC_DTL.MMD_FQTY_TAX_AMT AS FQtyTaxAmt, " & _
                            "CASE mdm_loc_code WHEN 1 THEN 'LOCAL PURCHASE' when 2 then 'CST PURCHASE' when 3 then 'IMPORT' when 4 then 'URD PURCHASE' END AS PurcType, MED_MRC_DTL.MMD_COMPID As CompId, " & _
                            "MED_MRC_HDR.MMH_DIST_BILL_DT AS BILLDATE,isnull(VMrcDedDtlVat.[adnl.tax],0) AS Surcharge,case when mmd_taxonmrp_tag='Y' then 'MRP' else 'PUR' end AS TAXON " & _
                            "" & IIf(CoMMonVariable.iCenServ = 1, ",MED_MRC_HDR.RETAIL_OUTLET_ID AS OutletId", "") & "" & _
                            ",VMrcDedDtlVat.CESS as CESS,MMh_mrc_type as PRHSTAG ,'N' as FreeTax " & _
                            " FROM MED_MRC_HDR, MED_MRC_DTL, med_item_hdr,VMrcDedDtlVat,VMrcDedDtlVatPerc, MED_DISTRIBUTOR_MAST " & _
                            "WHERE (((MED_MRC_HDR.MMH_NO)=[MED_MRC_DTL].[MMD_NO]) AND ((MED_MRC_DTL.MMD_ITEM_CODE)=[med_item_hdr].[MIH_ITEM_CODE]) AND " & _
                            "(([MED_MRC_HDR].[MMH_DIST_CODE])=[MED_DISTRIBUTOR_MAST].[MDM_DIST_CODE]))" & _
                            " and VMrcDedDtlVat.MMdd_mrc_no = Med_Mrc_dtl.MMD_NO and " & _
                            "VMrcDedDtlVat.MMdd_mrc_sl_no = MED_MRC_DTL.MMD_MRC_SL_NO and VMrcDedDtlVatPerc.MMdd_mrc_no = Med_Mrc_dtl.MMD_NO and" & _
                            " VMrcDedDtlVatPerc.MMdd_mrc_sl_no=Med_Mrc_dtl.MMD_MRC_SL_NO and MMH_InvType=1 and Med_Mrc_dtl.MMd_pur_amount > 0" & _
                            "" & IIf(CoMMonVariable.iCenServ = 1, " and MED_MRC_HDR.Retail_Outlet_Id = MED_MRC_DTL.Retail_Outlet_Id " & _
                            " and MED_MRC_DTL.Retail_Outlet_Id = MED_ITEM_HDR.Retail_Outlet_Id and MED_MRC_HDR.Retail_Outlet_Id = MED_DISTRIBUTOR_MAST.Retail_Outlet_Id " & _
                            "and MED_MRC_DTL.Retail_Outlet_Id = VMrcDedDtlVat.Retail_Outlet_Id and " & _
                            "MED_MRC_DTL.Retail_Outlet_Id = VMrcDedDtlVatPerc.Retail_Outlet_Id", ""), CoMMonVariable.SQLCONN, True)


            End If



            ' Any value other than 0 or 1 leaves sSqlStr empty. iPurRepGenOn chooses the date
            ' being filtered: 0 uses the receipt date Pdate, any other value uses the distributor
            ' BILLDATE.
            If iIncludeMedicalItems = 1 Then
                If CoMMonVariable.iPurRepGenOn = 0 Then
                    sSqlStr = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & sSqlStrMed & _
                                     StrMrcType & " Pdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND Pdate <=" & _
                                     sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMrpPur & sStatus & " AND PrhsTaxPerc IS NOT NULL"
                Else
                    sSqlStr = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & sSqlStrMed & StrMrcType & " BILLDATE >=" & sDateSpliter & _
                                    Format(dtpFrom, dteFormat) & sDateSpliter & " AND BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & _
                                    strMrpPur & sStatus & " AND PrhsTaxPerc IS NOT NULL"
                End If
            ElseIf iIncludeMedicalItems = 0 Then
                If CoMMonVariable.iPurRepGenOn = 0 Then
                    sSqlStr = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & StrMrcType & _
                                     " Pdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND Pdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & _
                                     sDateSpliter & strMrpPur & sStatus & " AND PrhsTaxPerc IS NOT NULL"

                Else
                    sSqlStr = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & StrMrcType & " BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                                     sDateSpliter & " AND BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMrpPur & sStatus & " AND PrhsTaxPerc IS NOT NULL"
                End If
            End If
            ' Gives one row per distinct non-null rate within the filtered range.
            dtVATPurchase = GetDataTable(sSqlStr, CoMMonVariable.SQLCONN)
            ' ReDim bounds are inclusive, so this allocates Rows.Count + 1 rows; the loop fills
            ' only the first Rows.Count, and the write loop stops one short of UBound for that
            ' reason.
            ReDim dArr(dtVATPurchase.Rows.Count, 8)
            For sSp = 0 To dtVATPurchase.Rows.Count - 1
                ' RowCount advances once per pass, so it always equals sSp here.
                dArr(RowCount, 0) = dtVATPurchase.Rows(sSp)("PrhsTaxPerc")
                ' The totals are reset for each rate, because the purchase-type rows below add
                ' into them.
                dTotPurAmt = 0
                dTotPurTaxAmt = 0
                dTotDiscAmt = 0
                dtotSurcharge = 0
                dCstPurAmt = 0
                dCstPTaxAmt = 0
                dWoTAxPurAmt = 0
                dWoTaxPurTaxAmt = 0
                If iIncludeMedicalItems = 1 Then
                    If CoMMonVariable.iPurRepGenOn = 0 Then
                        ' TotPurAmt takes tax and surcharge out of the discounted purchase amount,
                        ' giving the taxable value. Grouping by PurcType returns up to one row per
                        ' type for this rate. The rate is spliced into the SQL text as read from
                        ' the row.
                        dtPurcTax = GetDataTable("select sum(PurchaseAmt)- sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, " & _
                                                "(sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt)as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType " & _
                                                "from qryVATPurchaseDtl WHERE " & sSqlStrMed & StrMrcType & " Pdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & _
                                                " and Pdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMrpPur & sStatus & " AND PrhsTaxPerc = " & dtVATPurchase.Rows(sSp)("PrhsTaxPerc") & " Group By PurcType", CoMMonVariable.SQLCONN)

                    Else
                        dtPurcTax = GetDataTable("select sum(PurchaseAmt)-  sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, " & _
                                                 "(sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt)as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType " & _
                                                 "from qryVATPurchaseDtl WHERE " & sSqlStrMed & StrMrcType & " BILLDATE >= " & sDateSpliter & _
                                                 Format(dtpFrom, dteFormat) & sDateSpliter & " and BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMrpPur & sStatus & _
                                                 " AND PrhsTaxPerc = " & dtVATPurchase.Rows(sSp)("PrhsTaxPerc") & " Group By PurcType", CoMMonVariable.SQLCONN)
                    End If
                Else
                    If CoMMonVariable.iPurRepGenOn = 0 Then
                        dtPurcTax = GetDataTable("select sum(PurchaseAmt)- sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, " & _
                                                "(sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt)as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType " & _
                                                "from qryVATPurchaseDtl WHERE " & StrMrcType & " Pdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and Pdate <= " & _
                                                sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMrpPur & sStatus & " AND PrhsTaxPerc = " & dtVATPurchase.Rows(sSp)("PrhsTaxPerc") & " Group By PurcType", CoMMonVariable.SQLCONN)
                    Else
                        dtPurcTax = GetDataTable("select sum(PurchaseAmt)- sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, " & _
                                                  "(sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt)as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType " & _
                                                  "from qryVATPurchaseDtl WHERE " & StrMrcType & " BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & _
                                                  sDateSpliter & " and BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & strMrpPur & sStatus & " AND PrhsTaxPerc = " & _
                                                  dtVATPurchase.Rows(sSp)("PrhsTaxPerc") & " Group By PurcType", CoMMonVariable.SQLCONN)
                    End If
                End If
                ' Every purchase-type row adds to the overall totals. CST and URD rows are also
                ' copied into their own columns, so columns 5 to 8 are subsets of columns 1 and 2.
                For ir = 0 To dtPurcTax.Rows.Count - 1
                    ' Prefixing "0" makes a null sum, which concatenates as empty, parse as
                    ' Val("0") = 0.
                    dTotPurAmt = dTotPurAmt + Val("0" & dtPurcTax.Rows(ir)("TotPurAmt"))
                    dTotPurTaxAmt = dTotPurTaxAmt + Val("0" & dtPurcTax.Rows(ir)("TotPTaxAmt"))
                    dTotDiscAmt = dTotDiscAmt + Val("0" & dtPurcTax.Rows(ir)("TotDiscAmt"))
                    dtotSurcharge = dtotSurcharge + Val("0" & dtPurcTax.Rows(ir)("TotSurchargeAmt"))
                    ' A NULL PurcType becomes an empty string and matches neither named type.
                    If UCase(dtPurcTax.Rows(ir)("PurcType").ToString) = "CST PURCHASE" Then
                        dCstPurAmt = dCstPurAmt + Val("0" & dtPurcTax.Rows(ir)("TotPurAmt"))
                        dCstPTaxAmt = dCstPTaxAmt + Val("0" & dtPurcTax.Rows(ir)("TotPTaxAmt"))
                    End If
                    If UCase(dtPurcTax.Rows(ir)("PurcType").ToString) = "URD PURCHASE" Then
                        dWoTAxPurAmt = dWoTAxPurAmt + Val("0" & dtPurcTax.Rows(ir)("TotPurAmt"))
                        dWoTaxPurTaxAmt = dWoTaxPurTaxAmt + Val("0" & dtPurcTax.Rows(ir)("TotPTaxAmt"))
                    End If
                Next
                dArr(RowCount, 1) = dTotPurTaxAmt
                dArr(RowCount, 2) = dTotPurAmt
                dArr(RowCount, 3) = dTotDiscAmt
                dArr(RowCount, 4) = dtotSurcharge
                dArr(RowCount, 5) = dCstPurAmt
                dArr(RowCount, 6) = dCstPTaxAmt
                dArr(RowCount, 7) = dWoTAxPurAmt
                dArr(RowCount, 8) = dWoTaxPurTaxAmt
                ' CST and URD tax are taken back out of the running total. For example, a rate
                ' whose local tax is 100, CST tax is 20 and surcharge is 10 adds 120 + 10 - 20 =
                ' 110.
                dSTotPurchaseTax = dSTotPurchaseTax + dTotPurTaxAmt + dtotSurcharge - dCstPTaxAmt - dWoTaxPurTaxAmt
                RowCount = RowCount + 1
            Next
            ' The value is set only after every rate is processed, so an error before this point
            ' returns 0.
            CancTax = dSTotPurchaseTax
            ' The columns are written in a different order from dArr: transamt takes column 2,
            ' taxamt column 1, and surcharge goes last. When there are no rates, UBound is 0 and
            ' nothing is inserted.
            For sSp = 0 To UBound(dArr) - 1
                ExecuteQry("insert into vat_values(vv_tax_perc, vv_transamt, vv_taxamt, vv_tag, vv_Discamt, vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt,vv_Suramt) values (" & dArr(sSp, 0) & "," & dArr(sSp, 2) & _
                "," & dArr(sSp, 1) & ",'" & strFieldPur & "', " & dArr(sSp, 3) & "," & dArr(sSp, 5) & "," & dArr(sSp, 6) & "," & _
                dArr(sSp, 7) & "," & dArr(sSp, 8) & "," & dArr(sSp, 4) & ")", CoMMonVariable.SQLCONN, True)
            Next
        Catch ex As Exception
            ' The error is logged and not rethrown, so callers get whatever CancTax held when the
            ' failure happened.
            ErrorHandler.WriteErrorLog("Function method", "getTotalPurchaseTax", ex.Message, True)
        End Try
        Return CancTax
    End Function

End Class
