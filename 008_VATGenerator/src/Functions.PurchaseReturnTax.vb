' Computes the input-tax reversal for a date range from purchase returns and cancelled purchases,
' and writes the totals for each tax rate into vat_values. GetPrhsReturnTax first rebuilds several
' SQL views when the product code is 5, including the return detail view it reads. It then runs
' two independent passes, one over returns and one over cancelled purchases. For each distinct tax
' rate, each pass sums the net amount, tax, discount and surcharge, and also the CST and URD
' portions by purchase type. The two passes fill separate arrays, which are merged per rate
' through the scratch table tblTotPurRet and written with the tag PRPC or PRPCMRP. The returned
' Double is the running tax plus surcharge, excluding CST and URD tax, and errors are logged
' rather than thrown.
Partial Public Class Functions
    Inherits classConnection

    ''' <summary>
    ''' dtpFrom and dtpTo are inclusive bounds, because every filter uses &gt;= and &lt;=.
    ''' iIncludeMedicalItems picks between query variants that differ only in where the empty
    ''' condition strings are placed. bMrpPur limits both passes to rows whose TAXON is 'MRP' and
    ''' changes the tag written to vat_values.
    ''' </summary>
    Public Function GetPrhsReturnTax(ByVal dtpFrom As Date, ByVal dtpTo As Date, ByVal iIncludeMedicalItems As Integer, Optional ByVal bMrpPur As Boolean = False) As Double
        Dim dtPurTax As New DataTable
        Dim dtTaxPerc As New DataTable
        Dim dtTotCancel As DataTable
        ' aDataArrNotInv holds the returns pass and aDataArr the cancelled pass. In both, columns
        ' 0 to 8 are: rate, tax, net amount, discount, surcharge, CST amount, CST tax, URD amount
        ' and URD tax. aDataArrMainVatType2 follows the same layout, except that columns 7 and 8
        ' are swapped.
        Dim aDataArr(,), aDataArrNotInv(,), aDataArrMainVatType2(,) As Double
        Dim iCount, iCount1 As Integer
        ' Accumulators ending in R belong to the cancelled-purchase pass. The others belong to the
        ' returns pass. TotPrhsTax is never reset inside the method, so it starts at zero and sums
        ' over both passes.
        Dim PrhsAmtR, PrhsTaxR, TotCSTAmt, TotCSTTaxAmt, TotWOAmt, TotWOTaxAmt, CDiscAmtR, STAmtR, TotCSTAmtR, TotCSTTaxAmtR, TotWOAmtR, TotWOTaxAmtR, TotPrhsTax As Double
        Dim dblPurchaseAmt, dblTotPurchaseRetTax, dblDiscAmt, dblTotSurchargeAmt As Double
        Dim StrSqlStmt As String = ""
        Dim sSqlCondtnPurRow As String = ""
        Dim iRow As Integer
        Dim strTransPur As String = ""
        Dim sSqlCondtnWRow As String = ""
        Dim sColType As String
        Dim strPRPC As String = ""
        ' The MRP condition starts with " and ", so it must always be appended after a complete
        ' condition. The separate tag PRPCMRP keeps the MRP-only rows apart from the normal PRPC
        ' rows in vat_values.
        If bMrpPur = True Then
            sSqlCondtnWRow = " and TAXON = 'MRP' "
            strPRPC = "PRPCMRP"
        Else
            sSqlCondtnWRow = ""
            strPRPC = "PRPC"
        End If
        Dim iTempCount As Integer
        Dim iLoopVar As Integer
        ' Every failure inside this block lands in the Catch, which logs it and does not rethrow.
        ' If the failure happens before the return value is assigned below, the caller receives 0.
        Try


            ' The views are dropped and recreated on every call for product code 5, because CREATE
            ' VIEW fails if the object already exists. The detail view is dropped before the two
            ' pivot views are built, and it is created only after them, because it joins both of
            ' them.
            If CoMMonVariable.PRODUCTCODE = 5 Then
                ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = " & "'" & "QryVATPurchaseRetDtl" & "' AND xtype=" & "'" & "V" & "') " & vbTab & _
                     "DROP view " & "QryVATPurchaseRetDtl", SQLCONN, True)


                ' This builds the pivot view VPurRetDedDtlVat, with one column per mprdd_desc,
                ' such as Tax, adnl.tax, DEDUCTIONS and CESS. Quotes are doubled because the
                ' SELECT is passed as a quoted string argument. Each row is signed by
                ' mprdd_addsub, so a '-' row of 12 contributes -12. Rows flagged as landing cost
                ' are left out.
                ExecuteQry("EXECUTE crosstab_view " & "'SELECT mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code,sum(mprdd_valuecalculate * case when mprdd_addsub=''-'' then -1 else 1 end) as Total " & _
                            IIf(CoMMonVariable.iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & " FROM med_pr_ded_dtl where mprdd_landingcost <> 1 GROUP BY mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code " & _
        IIf(CoMMonVariable.iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & "','sum(mprdd_valuecalculate * case when mprdd_addsub=''-'' then -1 else 1 end)','mprdd_desc','med_pr_ded_dtl','VPurRetDedDtlVat'", SQLCONN, True)

                ' The second pivot, VPurRetDedHdrVat, is built over mprdd_caption and sums the
                ' entered value rather than the calculated one. Its Tax column therefore carries
                ' the entered tax rate, which the detail view exposes as PTaxPerc.
                ExecuteQry("EXECUTE crosstab_view " & "'SELECT mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code,sum(mprdd_valuecalculate * case when mprdd_addsub=''-'' then -1 else 1 end) as Total " & _
            IIf(CoMMonVariable.iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & " FROM med_pr_ded_dtl where mprdd_landingcost <> 1 GROUP BY mprdd_pr_no,mprdd_pr_sl_no,mprdd_item_code " & _
            IIf(CoMMonVariable.iCenServ = 1, ",med_pr_ded_dtl.Retail_Outlet_Id", "") & "', " & "'sum(mprdd_valueenter)','mprdd_caption','med_pr_ded_dtl','VPurRetDedHdrVat'", SQLCONN, True)

                ' The view gives one row per return line. It keeps only returns with invoice type
                ' 1 whose tag is not 'C'. Location codes 1 to 4 map to the purchase type labels,
                ' and any other code gives NULL. The pivots are LEFT JOINed, so a line without
                ' deductions has a NULL TaxAmt and PTaxPerc, and the null filter below then drops
                ' it. DiscAmt uses abs because the pivot stores deductions as negative values.
                ' With iCenServ = 1, all joined tables must match the header's outlet.
                ExecuteQry("create view QryVATPurchaseRetDtl as " & _
                            "SELECT MPRH_PR_NO AS PRNo, MPRD_SLNO AS SNo, MPRH_PR_DT AS PRDate, MPRH_DIST_CODE AS DistCode, " & _
                            "MPRD_PR_AMOUNT AS PurchaseRetAmt,IH.MIH_MITEM_TYPE AS Type, MPRD_ADJ_DT AS PRADJDT, MPRD_ADJ_AMT AS PRADJAMT, " & _
                            "IH.MIH_INCLUSIVETAX AS IncTax, MPRH_compid AS COMPID,CASE DM.mdm_loc_code WHEN 1 THEN 'LOCAL PURCHASE' when 2 then 'CST PURCHASE' when 3 then " & _
                            "'IMPORT PURCHASE' when 4 then 'URD PURCHASE' END AS PurcType, " & _
                            "VPurRetDedDtlVat.Tax AS TaxAmt,isnull(VPurRetDedDtlVat.[adnl.tax],0) AS Surcharge,abs(VPurRetDedDtlVat.[DEDUCTIONS]) AS DiscAmt , VPurRetDedHdrVat.Tax as PTaxPerc ," & _
                            "MPRH_NO AS PRSeqNo,case when mprd_taxonmrp_tag='Y' then 'MRP' else 'PUR' end AS TAXON  " & _
                            IIf(CoMMonVariable.iCenServ = 1, ",MED_PR_HDR.RETAIL_OUTLET_ID AS OutletId ", "") & ",VPurRetDedDtlVat.CESS AS CESS,'N' as FreeTax FROM MED_PR_HDR " & _
                             "INNER JOIN MED_PR_DTL ON MPRH_NO=MPRD_NO " & _
                             "INNER JOIN dbo.med_item_hdr IH ON MPRD_ITEM_CODE = IH.MIH_ITEM_CODE " & _
                             "INNER JOIN dbo.med_distributor_mast DM ON DM.MDM_DIST_CODE = MPRH_dist_code " & _
                             "LEFT JOIN VPurRetDedHdrVat AS VPurRetDedHdrVat ON mprh_no=VPurRetDedHdrVat.mprdD_pr_NO " & _
                             " AND mprd_ITEM_CODE=VPurRetDedHdrVat.mprdD_ITEM_CODE AND mprd_slno=VPurRetDedHdrVat.mprdd_pr_SL_NO " & _
                             "LEFT JOIN VPurRetDedDtlVat AS VPurRetDedDtlVat ON mprh_no=VPurRetDedDtlVat.mprdD_pr_NO " & _
                             "AND mprd_ITEM_CODE=VPurRetDedDtlVat.mprdd_ITEM_CODE AND mprd_slno=VPurRetDedDtlVat.mprdd_pr_SL_NO " & _
                             "WHERE MPRH_INV_TYPE = 1 and MPRH_TAG <> 'C' " & _
                             IIf(CoMMonVariable.iCenServ = 1, " and VPurRetDedHdrVat.Retail_Outlet_Id = MED_PR_HDR.Retail_Outlet_Id " & _
                             "and VPurRetDedDtlVat.Retail_Outlet_Id = MED_PR_HDR.Retail_Outlet_Id " & _
                             "and MED_PR_DTL.Retail_Outlet_Id =MED_PR_HDR.Retail_Outlet_Id " & _
                             "and DM.Retail_Outlet_Id =MED_PR_HDR.Retail_Outlet_Id " & _
                             "and IH.Retail_Outlet_Id =MED_PR_HDR.Retail_Outlet_Id", ""), SQLCONN, True)

                ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = " & "'" & "QryVATPURTNA1" & "' AND xtype=" & "'" & "V" & "') " & vbTab & _
                                     "DROP view " & "QryVATPURTNA1", Nothing, True)

                ' This view groups receipt lines per bill and rate. The commodity code comes from
                ' the tax master column that matches the location: the TNGST rate for location 1,
                ' the CST rate for location 2 without a C-form, and the C-form CST rate for
                ' location 2 with one. Any other location gives NULL. PUR_CATG is 'E' for local
                ' purchases at a zero rate, 'O' for CST purchases, and 'R' otherwise.
                ExecuteQry(" CREATE VIEW QryVATPURTNA1 AS " & _
                        " select mmh.mmh_mrc_dt as MRC_DATE,mmh.mmh_dist_bill_no as Inv_No, " & _
                        " case when MMh.mmh_paid_flag = 'C' then 'C' else mmh.mmh_paid_flag end as status, " & _
                        " MDM.MDM_dist_name as DIST_NAME,mdm.MDM_DIST_ADDR1 as Dist_address,mdm.mdm_vat_tin as VAT_TIN, " & _
                        " (case when MMh.mmh_loc_code = 1 then MVCM.MVCM_COMMODITY_CODE else case when MMh.mmh_loc_code = 2 and MMh.mmh_cform_enabled = 0 then MVCMB.MVCM_COMMODITY_CODE " & _
                        "  else case when MMh.mmh_loc_code = 2 and MMh.mmh_cform_enabled = 1 then MVCMC.MVCM_COMMODITY_CODE end end end ) as COM_CODE, " & _
                        " sum(mmd.mmd_Pur_amount - VMrcDedDtlVat.TAX) as PUR_AMT, " & _
                        " VMrcDedDtlVatPerc.TAX AS PUR_TAX, sum(VMrcDedDtlVat.TAX) AS PTAX_AMT, CASE MDM.mdm_loc_code WHEN 1 THEN 'LOCAL PURCHASE' " & _
                        "when 2 then 'CST PURCHASE' when 3 then 'IMPORT' when 4 then 'URD PURCHASE' END as PRHSTYPE, " & _
                        " case when (mdm.mdm_loc_code = 1 and  VMrcDedDtlVatPerc.TAX =0) then 'E' else case when mdm.mdm_loc_code = 2 then 'O' else 'R' end end as PUR_CATG, " & _
                        "   MMH.MMH_COMPID as CompId,MMH.MMH_DIST_BILL_DT AS BILL_DATE, MMH.MMH_MRC_TYPE AS PrhsTag, " & _
                        "  sum(MMD.MMD_RECD_QTY) AS QTY, mpoh_po_prefix + cast(mpoh_po_no as varchar(10)) as Purchaseorder_No,convert(varchar(10),mpoh_po_dt,103) as Purchaseorder_Date, " & _
                        "   'Nos' as Unit,'' as Dispatched_Place, " & _
                        " mmh.mmh_transport_no as lorry_receipt,'' as Delivery_Date ,VMrcDedDtlVatPerc.[Adnl.Tax] SUR_TAX_PER, " & _
                        " isnull(VMrcDedDtlVat.[adnl.tax],0) as SURCHARGE  " & _
                        " from MED_MRC_HDR as MMh   " & _
                        " inner join Med_Mrc_dtl as MMD on MMh.MMH_no = MMd.MMd_NO   " & _
                        " inner join med_distributor_mast as MDM on MDM.MDM_DIST_CODE = MMH.MMH_DIST_CODE   " & _
                        " inner join VMrcDedDtlVat on VMrcDedDtlVat.mmdd_mrc_no = mmd.MMD_NO and VMrcDedDtlVat.mmdd_mrc_sl_no = mmd.MMD_MRC_SL_NO   " & _
                        " inner join VMrcDedDtlVatPerc on VMrcDedDtlVatPerc.mmdd_mrc_no = mmd.MMD_NO and VMrcDedDtlVatPerc.mmdd_mrc_sl_no = mmd.MMD_MRC_SL_NO   " & _
                        " left join po_mrc_dtl on mmd.mmd_no = pmd_mrc_no and mmd.mmd_mid_row_id = pmd_row_id and mmd.mmd_item_code = pmd_item_code and pmd_tag = 'P'   " & _
                        " left join med_po_hdr on mpoh_no = pmd_po_no and mpoh_tag = 'Y'   " & _
                        " inner join med_item_hdr as MIH on mih.mih_item_code = mmd.mmd_item_code    " & _
                        " left join med_tax_mast A on A.mtm_tngst_rate = VMrcDedDtlVatPerc.TAX and MMh.mmh_loc_code = 1  " & _
                        " left join med_tax_mast B on B.MTM_CST_RATE = VMrcDedDtlVatPerc.TAX  and MMh.mmh_loc_code = 2 and MMh.mmh_cform_enabled = 0 " & _
                        " left join med_tax_mast C on C.MTM_CST_W_CFORM = VMrcDedDtlVatPerc.TAX and MMh.mmh_loc_code = 2 and MMh.mmh_cform_enabled = 1  " & _
                        " left join MED_VAT_COMMODITY_MASTER as MVCM on MVCM.MVCM_COMMODITY_TAXRATE = A.MTM_TAX_CODE " & _
                        " left join MED_VAT_COMMODITY_MASTER as MVCMB on MVCMB.MVCM_COMMODITY_TAXRATE = B.MTM_TAX_CODE " & _
                        " left join MED_VAT_COMMODITY_MASTER as MVCMC on MVCMC.MVCM_COMMODITY_TAXRATE = C.MTM_TAX_CODE " & _
                        " where MMh.mmh_InvType = 1 " & _
                        " and mmd.mmd_pur_amount > 0   " & _
                        " group by mmh.mmh_mrc_dt,mmh.mmh_dist_bill_no,mmh.mmh_paid_flag, MDM.MDM_dist_name,mdm.MDM_DIST_ADDR1,mdm.mdm_vat_tin," & _
                        "MDM.mdm_loc_code,   " & _
                        " VMrcDedDtlVatPerc.TAX, " & _
                        " MMH.MMH_COMPID,MMH.MMH_DIST_BILL_DT, " & _
                        " MMH.MMH_MRC_TYPE, " & _
                        " mpoh_po_prefix,mpoh_po_no,mpoh_po_dt,  " & _
                        " (case when MMh.mmh_loc_code = 1 then MVCM.MVCM_COMMODITY_CODE else case when MMh.mmh_loc_code = 2 and MMh.mmh_cform_enabled = 0 then MVCMB.MVCM_COMMODITY_CODE " & _
                        " else case when MMh.mmh_loc_code = 2 and MMh.mmh_cform_enabled = 1 then MVCMC.MVCM_COMMODITY_CODE end end end ), " & _
                        " mmh.mmh_transport_no,VMrcDedDtlVatPerc.[Adnl.Tax],VMrcDedDtlVat.[adnl.tax] ", Nothing, True)
                ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = " & "'" & "QryVATPURRETTNA3" & "' AND xtype=" & "'" & "V" & "') " & vbTab & _
                                                            "DROP view " & "QryVATPURRETTNA3", Nothing, True)

                ' The view is the union of returns and purchases. Returns are tagged 'PR', with
                ' PRHSTAG '-', and take their commodity from the item's commodity id. Purchases
                ' are tagged 'P', limited to paid flag 'C', and take their commodity from the rate
                ' match. In this view, every location code not in 1 to 3 is labelled UNREGISTERED
                ' PURCHASE.
                ExecuteQry(" create VIEW QRYVATPURRETTNA3 AS " & _
                           "SELECT MPRH_PR_DT AS MRC_DATE,MVCM.MVCM_COMMODITY_CODE AS COM_CODE," & _
                           "SUM(MPRD_PR_AMOUNT - VPURRETDEDDTLVAT.TAX) AS PUR_AMT,VPURRETDEDHDRVAT.TAX AS PUR_TAX,MDM.MDM_VAT_TIN AS VAT_TIN," & _
                           "SUM(VPURRETDEDDTLVAT.TAX) AS PTAX_AMT,MPRH_COMPID AS COMPID,MPRD_ADJ_DT AS BILL_DATE,'PR' AS TAG,'-' AS PRHSTAG," & _
                           "CASE MDM.MDM_LOC_CODE  WHEN 1 THEN 'LOCAL PURCHASE' WHEN 2 THEN 'CST PURCHASE' WHEN 3 THEN 'IMPORT PURCHASE' " & _
                           "	ELSE 'UNREGISTERED PURCHASE' END AS PRHSTYPE  " & _
                           " FROM MED_PR_HDR INNER JOIN MED_PR_DTL ON MPRH_NO=MPRD_NO INNER JOIN MED_DISTRIBUTOR_MAST AS MDM ON MDM.MDM_DIST_CODE=MPRH_DIST_CODE  " & _
                           "INNER JOIN MED_ITEM_HDR AS MIH ON MIH.MIH_ITEM_CODE=MPRD_ITEM_CODE LEFT JOIN MED_VAT_COMMODITY_MASTER AS MVCM ON MVCM.MVCM_COMMODITY_ID=MIH.MIH_ITEM_COM_ID " & _
                           " LEFT JOIN VPURRETDEDHDRVAT AS VPURRETDEDHDRVAT ON MPRH_NO=VPURRETDEDHDRVAT.MPRDD_PR_NO	AND MPRD_ITEM_CODE=VPURRETDEDHDRVAT.MPRDD_ITEM_CODE " & _
                           "AND MPRD_SLNO=VPURRETDEDHDRVAT.MPRDD_PR_SL_NO LEFT JOIN VPURRETDEDDTLVAT AS VPURRETDEDDTLVAT ON MPRH_NO=VPURRETDEDDTLVAT.MPRDD_PR_NO  " & _
                           "AND MPRD_ITEM_CODE=VPURRETDEDDTLVAT.MPRDD_ITEM_CODE	AND MPRD_SLNO=VPURRETDEDDTLVAT.MPRDD_PR_SL_NO " & _
                           "WHERE MPRH_INV_TYPE = 1  AND MPRH_PR_AMT > 0 " & _
                           "GROUP BY MPRH_PR_DT,MPRD_ADJ_DT,MVCM.MVCM_COMMODITY_CODE,VPURRETDEDHDRVAT.TAX,MDM.MDM_VAT_TIN,MPRH_COMPID,MDM.MDM_LOC_CODE " & _
                           " UNION ALL " & _
                           "SELECT MMH.MMH_MRC_DT AS MRC_DATE,(case 	WHEN MMh.mmh_loc_code = 1 " & _
                           "	THEN MVCM.MVCM_COMMODITY_CODE  " & _
                           " ELSE case 	WHEN MMh.mmh_loc_code = 2	AND MMh.mmh_cform_enabled = 0 " & _
                           "	THEN MVCMB.MVCM_COMMODITY_CODE  " & _
                           " ELSE case 	WHEN MMh.mmh_loc_code = 2	AND MMh.mmh_cform_enabled = 1 " & _
                           "	THEN MVCMC.MVCM_COMMODITY_CODE END END END ) as COM_CODE," & _
                           "SUM(MMD.MMD_PUR_AMOUNT-VMRCDEDDTLVAT.TAX) AS PUR_AMT,VMRCDEDDTLVATPERC.TAX AS PUR_TAX,MDM.MDM_VAT_TIN AS VAT_TIN," & _
                           "SUM(VMRCDEDDTLVAT.TAX) AS PTAX_AMT,MMH.MMH_COMPID AS COMPID,MMH.MMH_DIST_BILL_DT AS BILL_DATE,'P' AS TAG,MMH.MMH_MRC_TYPE AS PRHSTAG," & _
                           "CASE MDM.MDM_LOC_CODE   WHEN 1 	THEN 'LOCAL PURCHASE' " & _
                           "	WHEN 2 	THEN 'CST PURCHASE' 	WHEN 3 " & _
                           "	THEN 'IMPORT PURCHASE' 	ELSE 'UNREGISTERED PURCHASE' " & _
                           "END AS PRHSTYPE " & _
                           "FROM MED_MRC_HDR AS MMH   " & _
                           "INNER JOIN MED_MRC_DTL AS MMD ON MMH.MMH_NO=MMD.MMD_NO " & _
                           "INNER JOIN MED_DISTRIBUTOR_MAST AS MDM ON MDM.MDM_DIST_CODE=MMH.MMH_DIST_CODE   " & _
                           "INNER JOIN MED_ITEM_HDR AS MIH ON MIH.MIH_ITEM_CODE=MMD.MMD_ITEM_CODE " & _
                           "INNER JOIN VMRCDEDDTLVATPERC ON VMRCDEDDTLVATPERC.MMDD_MRC_NO = MMD.MMD_NO  AND VMRCDEDDTLVATPERC.MMDD_MRC_SL_NO = MMD.MMD_MRC_SL_NO " & _
                           "LEFT JOIN med_tax_mast A ON A.mtm_tngst_rate = VMrcDedDtlVatPerc.TAX  AND MMh.mmh_loc_code = 1 " & _
                           "LEFT JOIN med_tax_mast B ON B.MTM_CST_RATE = VMrcDedDtlVatPerc.TAX	AND MMh.mmh_loc_code = 2  AND MMh.mmh_cform_enabled = 0 " & _
                           "LEFT JOIN med_tax_mast C ON C.MTM_CST_W_CFORM = VMrcDedDtlVatPerc.TAX	AND MMh.mmh_loc_code = 2  AND MMh.mmh_cform_enabled = 1 " & _
                           "LEFT JOIN MED_VAT_COMMODITY_MASTER as MVCM ON MVCM.MVCM_COMMODITY_TAXRATE = A.MTM_TAX_CODE   LEFT JOIN MED_VAT_COMMODITY_MASTER as MVCMB ON MVCMB.MVCM_COMMODITY_TAXRATE = B.MTM_TAX_CODE " & _
                           "LEFT JOIN MED_VAT_COMMODITY_MASTER as MVCMC ON MVCMC.MVCM_COMMODITY_TAXRATE = C.MTM_TAX_CODE  " & _
                           " INNER JOIN VMRCDEDDTLVAT ON VMRCDEDDTLVAT.MMDD_MRC_NO = MMD.MMD_NO	AND VMRCDEDDTLVAT.MMDD_MRC_SL_NO = MMD.MMD_MRC_SL_NO  " & _
                           " WHERE MMH.MMH_PAID_FLAG='C'	AND MMH.MMH_INVTYPE=1	AND MMD.MMD_PUR_AMOUNT > 0 " & _
                           "GROUP BY MMH.MMH_MRC_DT,(case 	WHEN MMh.mmh_loc_code = 1  " & _
                           " THEN MVCM.MVCM_COMMODITY_CODE 	ELSE case 	WHEN MMh.mmh_loc_code = 2	AND MMh.mmh_cform_enabled = 0 " & _
                           "	THEN MVCMB.MVCM_COMMODITY_CODE  " & _
                           " ELSE case 	WHEN MMh.mmh_loc_code = 2	AND MMh.mmh_cform_enabled = 1 " & _
                           "	THEN MVCMC.MVCM_COMMODITY_CODE END END END ),VMRCDEDDTLVATPERC.TAX,MDM.MDM_VAT_TIN,MMH.MMH_COMPID,MMH.MMH_DIST_BILL_DT,MMH.MMH_MRC_TYPE,MDM.MDM_LOC_CODE ", Nothing, True)
            End If

            ' When iHideReturn is nonzero, this whole pass is skipped and aDataArrNotInv is never
            ' allocated. The insert loop further down is guarded by the same flag, so the
            ' unallocated array is never read.
            If CoMMonVariable.iHideReturn = 0 Then
                If iIncludeMedicalItems = 1 Then
                    ' iPurRetAdjDate chooses whether returns are dated by the return date or by
                    ' the adjustment date. If iIncludeMedicalItems is neither 0 nor 1, StrSqlStmt
                    ' stays empty for this query.
                    If CoMMonVariable.iPurRetAdjDate = 0 Then
                        StrSqlStmt = "Select Distinct PTaxPerc From qryVATPurchaseRetDtl WHERE " & sSqlCondtnPurRow & " PRdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND PRdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND PTaxPerc IS NOT NULL"
                    Else
                        StrSqlStmt = "Select Distinct PTaxPerc From qryVATPurchaseRetDtl WHERE " & sSqlCondtnPurRow & " PRAdjdt >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND PRAdjdt <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND PTaxPerc IS NOT NULL"
                    End If
                ElseIf iIncludeMedicalItems = 0 Then
                    If CoMMonVariable.iPurRetAdjDate = 0 Then
                        StrSqlStmt = "Select Distinct PTaxPerc From qryVATPurchaseRetDtl WHERE PRdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND PRdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & "  AND PTaxPerc IS NOT NULL " & sSqlCondtnPurRow & ""
                    Else
                        StrSqlStmt = "Select Distinct PTaxPerc From qryVATPurchaseRetDtl WHERE PRAdjdt >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND PRAdjdt <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND PTaxPerc IS NOT NULL " & sSqlCondtnPurRow & ""
                    End If
                End If
                dtTaxPerc = GetDataTable(StrSqlStmt, SQLCONN)
                ' The first bound is the row count and VB bounds are inclusive, so there is one
                ' spare zero row. For example, 3 rates give rows 0 to 3, and the insert loop stops
                ' at UBound - 1, which is row 2. With no rates the bound is 0, and that loop does
                ' not run.
                ReDim aDataArrNotInv(dtTaxPerc.Rows.Count, 8)
                For iCount = 0 To dtTaxPerc.Rows.Count - 1
                    ' The totals are cleared for each rate, so each array row holds only that
                    ' rate's figures.
                    dblTotPurchaseRetTax = 0
                    dblPurchaseAmt = 0
                    dblDiscAmt = 0
                    dblTotSurchargeAmt = 0
                    TotCSTAmt = 0
                    TotCSTTaxAmt = 0
                    TotWOAmt = 0
                    TotWOTaxAmt = 0
                    If iIncludeMedicalItems = 1 Then
                        If CoMMonVariable.iPurRetAdjDate = 0 Then
                            ' This query gets one row per purchase type for the current rate.
                            ' TotPurAmt is net of tax and surcharge. For example, a return amount
                            ' of 1050 with tax 50 and surcharge 0 gives 1000. The rate value is
                            ' concatenated straight into the SQL text.
                            dtPurTax = GetDataTable("select sum(PurchaseRetAmt)- sum(TaxAmt) - sum(Surcharge) as TotPurAmt, sum(TaxAmt)  as TotPTaxamt, sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType  from qryVATPurchaseRetDtl WHERE " & sSqlCondtnPurRow & " PRDate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and PRDate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND PTaxPerc = " & dtTaxPerc.Rows(iCount)("PTaxPerc") & " Group By PurcType", SQLCONN)
                        Else
                            dtPurTax = GetDataTable("select sum(PurchaseRetAmt)- sum(TaxAmt) - sum(Surcharge) as TotPurAmt, sum(TaxAmt)  as TotPTaxamt, sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType  from qryVATPurchaseRetDtl WHERE " & sSqlCondtnPurRow & " PRAdjdt >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and PRAdjdt <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND PTaxPerc = " & dtTaxPerc.Rows(iCount)("PTaxPerc") & " Group By PurcType", SQLCONN)
                        End If
                    Else
                        ' This Else covers every value other than 1. So, unlike the rate list
                        ' above, a value such as 2 still queries with the unprefixed conditions.
                        If CoMMonVariable.iPurRetAdjDate = 0 Then
                            dtPurTax = GetDataTable("select sum(PurchaseRetAmt)- sum(TaxAmt) - sum(Surcharge) as TotPurAmt, sum(TaxAmt)  as TotPTaxamt, sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseRetDtl WHERE PRDate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and PRDate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " " & " AND PTaxPerc = " & dtTaxPerc.Rows(iCount)("PTaxPerc") & " Group By PurcType", SQLCONN)
                        Else
                            dtPurTax = GetDataTable("select sum(PurchaseRetAmt)- sum(TaxAmt) - sum(Surcharge) as TotPurAmt, sum(TaxAmt)  as TotPTaxamt, sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseRetDtl WHERE PRAdjdt >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and PRAdjdt <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND  PTaxPerc = " & dtTaxPerc.Rows(iCount)("PTaxPerc") & " Group By PurcType", SQLCONN)
                        End If

                    End If
                    For iCount1 = 0 To dtPurTax.Rows.Count - 1
                        ' SQL SUM returns NULL when all its inputs are NULL. A purchase type group
                        ' with no tax values therefore yields NULL totals and is skipped whole,
                        ' including its discount and surcharge.
                        If Not (IsDBNull(dtPurTax.Rows(iCount1)("TotPurAmt")) = True Or IsDBNull(dtPurTax.Rows(iCount1)("TotPTaxamt")) = True Or IsDBNull(dtPurTax.Rows(iCount1)("TotDiscAmt")) = True) Then
                            dblTotPurchaseRetTax += dtPurTax.Rows(iCount1)("TotPTaxAmt")
                            dblPurchaseAmt += dtPurTax.Rows(iCount1)("TotPurAmt")
                            dblDiscAmt += dtPurTax.Rows(iCount1)("TotDiscAmt")
                            dblTotSurchargeAmt += dtPurTax.Rows(iCount1)("TotSurchargeAmt")

                            ' The purchase type is compared upper-cased. A NULL type, from a
                            ' location code outside 1 to 4, becomes "" through ToString, so it
                            ' counts only in the overall totals and not in the CST or URD buckets.
                            If UCase(dtPurTax.Rows(iCount1)("PurcType").ToString) = "CST PURCHASE" Then
                                'cst amt added
                                TotCSTAmt += dtPurTax.Rows(iCount1)("TotPurAmt")
                                TotCSTTaxAmt += dtPurTax.Rows(iCount1)("TotPTaxAmt")

                            End If
                            If UCase(dtPurTax.Rows(iCount1)("PurcType").ToString) = "URD PURCHASE" Then
                                TotWOAmt += dtPurTax.Rows(iCount1)("TotPurAmt")
                                TotWOTaxAmt += dtPurTax.Rows(iCount1)("TotPTaxAmt")
                            End If
                        End If
                    Next iCount1

                    ' Only tax outside CST and URD is added, plus all surcharge. For example,
                    ' local tax 50, CST tax 20 and surcharge 5 give 70 + 5 - 20 = 55.
                    TotPrhsTax = TotPrhsTax + dblTotPurchaseRetTax + dblTotSurchargeAmt - TotCSTTaxAmt - TotWOTaxAmt

                    ' iTempCount starts at 0 and rises once per rate, so here it always equals
                    ' iCount.
                    aDataArrNotInv(iTempCount, 0) = dtTaxPerc.Rows(iCount)("PTaxPerc")
                    aDataArrNotInv(iTempCount, 1) = dblTotPurchaseRetTax
                    aDataArrNotInv(iTempCount, 2) = dblPurchaseAmt
                    aDataArrNotInv(iTempCount, 3) = dblDiscAmt
                    aDataArrNotInv(iTempCount, 4) = dblTotSurchargeAmt
                    aDataArrNotInv(iTempCount, 5) = TotCSTAmt
                    aDataArrNotInv(iTempCount, 6) = TotCSTTaxAmt
                    aDataArrNotInv(iTempCount, 7) = TotWOAmt
                    aDataArrNotInv(iTempCount, 8) = TotWOTaxAmt
                    iTempCount += 1
                Next iCount
            End If
            dtTaxPerc = Nothing

            ' This pass reads cancelled purchases (STATUS 'C') from qryVATPurchaseDtl.
            ' iPurRepGenOn chooses between the purchase date and the bill date. The MRP condition
            ' from bMrpPur applies here as well.
            If CoMMonVariable.iHideCancel = 0 Then
                If iIncludeMedicalItems = 1 Then
                    If CoMMonVariable.iPurRepGenOn = 0 Then
                        StrSqlStmt = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & sSqlCondtnPurRow & strTransPur & " STATUS = 'C' AND Pdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND Pdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND PrhsTaxPerc IS NOT NULL"
                    Else
                        StrSqlStmt = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & sSqlCondtnPurRow & strTransPur & " STATUS = 'C' AND BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND PrhsTaxPerc IS NOT NULL"
                    End If
                ElseIf iIncludeMedicalItems = 0 Then
                    If CoMMonVariable.iPurRepGenOn = 0 Then
                        StrSqlStmt = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & strTransPur & " STATUS = 'C' AND Pdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND Pdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND PrhsTaxPerc IS NOT NULL"
                    Else
                        StrSqlStmt = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " & strTransPur & " STATUS = 'C' AND BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " AND BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND PrhsTaxPerc IS NOT NULL"
                    End If
                End If
                dtTaxPerc = GetDataTable(StrSqlStmt, SQLCONN)
                ' The same spare-row sizing applies as for the returns array. iTempCount is reset,
                ' so this array is filled from row 0 regardless of how many return rates came
                ' before.
                ReDim aDataArr(dtTaxPerc.Rows.Count, 8)
                iTempCount = 0
                iRow = 0
                For iCount = 0 To dtTaxPerc.Rows.Count - 1
                    PrhsTaxR = 0
                    PrhsAmtR = 0
                    CDiscAmtR = 0
                    STAmtR = 0
                    TotCSTAmtR = 0
                    TotCSTTaxAmtR = 0
                    TotWOAmtR = 0
                    TotWOTaxAmtR = 0
                    If iIncludeMedicalItems = 1 Then
                        If CoMMonVariable.iPurRepGenOn = 0 Then
                            ' Tax here adds FQtyTaxAmt, while the net amount subtracts only
                            ' PrhsTaxAmt. For example, an amount of 525 with PrhsTaxAmt 25,
                            ' FQtyTaxAmt 3 and surcharge 0 gives TotPurAmt 500 and TotPTaxamt 28.
                            dtPurTax = GetDataTable("select sum(PurchaseAmt) - sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE " & sSqlCondtnPurRow & strTransPur & " Pdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and Pdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND STATUS = 'C' AND PrhsTaxPerc = " & dtTaxPerc.Rows(iCount)("PrhsTaxPerc") & " Group By PurcType", SQLCONN)
                        Else
                            dtPurTax = GetDataTable("select sum(PurchaseAmt) - sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE " & sSqlCondtnPurRow & strTransPur & " BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND STATUS = 'C' AND PrhsTaxPerc = " & dtTaxPerc.Rows(iCount)("PrhsTaxPerc") & " Group By PurcType", SQLCONN)
                        End If
                    Else
                        If CoMMonVariable.iPurRepGenOn = 0 Then
                            dtPurTax = GetDataTable("select sum(PurchaseAmt) - sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE " & strTransPur & " Pdate >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and Pdate <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND STATUS = 'C'  AND PrhsTaxPerc = " & dtTaxPerc.Rows(iCount)("PrhsTaxPerc") & " Group By PurcType", SQLCONN)
                        Else
                            dtPurTax = GetDataTable("select sum(PurchaseAmt) - sum(PrhsTaxAmt) - sum(Surcharge) as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, sum(DiscAmt) as TotDiscamt, sum(Surcharge) as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE " & strTransPur & " BILLDATE >= " & sDateSpliter & Format(dtpFrom, dteFormat) & sDateSpliter & " and BILLDATE <= " & sDateSpliter & Format(dtpTo, dteFormat) & sDateSpliter & sSqlCondtnWRow & " AND STATUS = 'C' AND PrhsTaxPerc = " & dtTaxPerc.Rows(iCount)("PrhsTaxPerc") & " Group By PurcType", SQLCONN)
                        End If
                    End If

                    For iCount1 = 0 To dtPurTax.Rows.Count - 1
                        ' The same NULL rule as in the returns pass applies: a group is skipped if
                        ' its amount, tax or discount total is NULL.
                        If Not (IsDBNull(dtPurTax.Rows(iCount1)("TotPurAmt")) = True Or IsDBNull(dtPurTax.Rows(iCount1)("TotPTaxamt")) = True Or IsDBNull(dtPurTax.Rows(iCount1)("TotDiscAmt")) = True) Then
                            PrhsTaxR += dtPurTax.Rows(iCount1)("TotPTaxAmt")
                            PrhsAmtR += dtPurTax.Rows(iCount1)("TotPurAmt")
                            CDiscAmtR += dtPurTax.Rows(iCount1)("TotDiscAmt")
                            STAmtR += dtPurTax.Rows(iCount1)("TotSurchargeAmt")
                            If UCase(dtPurTax.Rows(iCount1)("PurcType").ToString) = "CST PURCHASE" Then
                                'cst amt added
                                TotCSTAmtR += dtPurTax.Rows(iCount1)("TotPurAmt")
                                TotCSTTaxAmtR += dtPurTax.Rows(iCount1)("TotPTaxAmt")

                            End If
                            If UCase(dtPurTax.Rows(iCount1)("PurcType").ToString) = "URD PURCHASE" Then
                                TotWOAmtR += dtPurTax.Rows(iCount1)("TotPurAmt")
                                TotWOTaxAmtR += dtPurTax.Rows(iCount1)("TotPTaxAmt")
                            End If
                        End If
                    Next iCount1
                    ' This adds to the total already built by the returns pass. The same rule
                    ' applies: all tax plus surcharge, minus CST and URD tax.
                    TotPrhsTax = TotPrhsTax + PrhsTaxR + STAmtR - TotCSTTaxAmtR - TotWOTaxAmtR
                    aDataArr(iTempCount, 0) = dtTaxPerc.Rows(iCount)("PrhsTaxPerc")
                    aDataArr(iTempCount, 1) = PrhsTaxR
                    aDataArr(iTempCount, 2) = PrhsAmtR
                    aDataArr(iTempCount, 3) = CDiscAmtR
                    aDataArr(iTempCount, 4) = STAmtR
                    aDataArr(iTempCount, 5) = TotCSTAmtR
                    aDataArr(iTempCount, 6) = TotCSTTaxAmtR
                    aDataArr(iTempCount, 7) = TotWOAmtR
                    aDataArr(iTempCount, 8) = TotWOTaxAmtR
                    iTempCount += 1
                Next iCount
            End If

            ' The return value is assigned before the table work. If the later steps fail, the
            ' caller still receives this total, and the error is only logged.
            GetPrhsReturnTax = TotPrhsTax

            sColType = "float"

            ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = " & "'" & "tblTotPurRet" & "' AND xtype=" & "'" & "U" & "') " & vbTab & _
                       "DROP TABLE " & "tblTotPurRet", SQLCONN, True)
            ' The scratch table is dropped and recreated on each call, so rows from an earlier run
            ' cannot be merged in. Every column uses the float type from sColType.
            ExecuteQry("Create table tblTotPurRet (TaxPerc " & sColType & ", TaxAmt " & sColType & " , PurRetAmt  " & sColType & ", DiscAmt " & sColType & _
                       ", SurchargeAmt " & sColType & ", CSTTaxAmt " & sColType & " , CSTPurRetAmt  " & sColType & _
                       ", WOTaxAmt " & sColType & " , WOPurRetAmt  " & sColType & ")", SQLCONN, True)
            If CoMMonVariable.iHideReturn = 0 Then
                ' The loop stops at UBound - 1 so that the spare zero row is never inserted.
                ' Indices 6 and 5, and 8 and 7, are written in swapped order to match the column
                ' order, which lists tax before amount.
                For iLoopVar = 0 To UBound(aDataArrNotInv) - 1
                    ExecuteQry("Insert into tblTotPurRet(TaxPerc, TaxAmt,PurRetAmt, DiscAmt,SurchargeAmt,CSTTaxAmt,CSTPurRetAmt,WOTaxAmt,WOPurRetAmt) " & _
                    "values (" & aDataArrNotInv(iLoopVar, 0) & _
                    "," & aDataArrNotInv(iLoopVar, 1) & "," & aDataArrNotInv(iLoopVar, 2) & "," & aDataArrNotInv(iLoopVar, 3) & "," & aDataArrNotInv(iLoopVar, 4) & "," & aDataArrNotInv(iLoopVar, 6) & "," & aDataArrNotInv(iLoopVar, 5) & "," & aDataArrNotInv(iLoopVar, 8) & "," & aDataArrNotInv(iLoopVar, 7) & ")", SQLCONN, True)
                Next iLoopVar
            End If
            If CoMMonVariable.iHideCancel = 0 Then
                ' Cancelled-purchase rows go into the same table, so a rate found in both passes
                ' ends up in two rows until the grouping below.
                For iLoopVar = 0 To UBound(aDataArr) - 1
                    ExecuteQry("Insert into tblTotPurRet(TaxPerc, TaxAmt,PurRetAmt, DiscAmt,SurchargeAmt,CSTTaxAmt,CSTPurRetAmt,WOTaxAmt,WOPurRetAmt) " & _
                    "values (" & aDataArr(iLoopVar, 0) & _
                    "," & aDataArr(iLoopVar, 1) & "," & aDataArr(iLoopVar, 2) & "," & aDataArr(iLoopVar, 3) & "," & aDataArr(iLoopVar, 4) & "," & aDataArr(iLoopVar, 6) & "," & aDataArr(iLoopVar, 5) & "," & aDataArr(iLoopVar, 8) & "," & aDataArr(iLoopVar, 7) & ")", SQLCONN, True)
                Next iLoopVar
            End If
            ' Grouping by TaxPerc merges the two passes. For example, 5% with return tax 10 and
            ' cancelled tax 4 becomes one row with TotTaxForPerc 14.
            dtTotCancel = GetDataTable("Select TaxPerc , sum(TaxAmt) As TotTaxForPerc , sum(PurRetAmt) as TotRetAmtForPerc, sum(DiscAmt) as TotDiscAmtForPerc, sum(SurchargeAmt) as TotSurchargeForPerc, sum(CSTTaxAmt) As TotCSTTaxForPerc , sum(CSTPurRetAmt) as TotCSTRetAmtForPerc, sum(WOTaxAmt) As TotWOTaxForPerc , sum(WOPurRetAmt) as TotWORetAmtForPerc from tblTotPurRet group by TaxPerc", SQLCONN)
            ' This array also gets a spare row, and the loop below fills exactly Rows.Count rows.
            ReDim aDataArrMainVatType2(dtTotCancel.Rows.Count, 8)
            iLoopVar = 0
            For iLoopVar = 0 To dtTotCancel.Rows.Count - 1
                aDataArrMainVatType2(iLoopVar, 0) = dtTotCancel.Rows(iLoopVar)("TaxPerc")
                aDataArrMainVatType2(iLoopVar, 1) = dtTotCancel.Rows(iLoopVar)("TotTaxForPerc")
                aDataArrMainVatType2(iLoopVar, 2) = dtTotCancel.Rows(iLoopVar)("TotRetAmtForPerc")
                aDataArrMainVatType2(iLoopVar, 3) = dtTotCancel.Rows(iLoopVar)("TotDiscAmtForPerc")
                aDataArrMainVatType2(iLoopVar, 4) = dtTotCancel.Rows(iLoopVar)("TotSurchargeForPerc")
                aDataArrMainVatType2(iLoopVar, 5) = dtTotCancel.Rows(iLoopVar)("TotCSTRetAmtForPerc")
                aDataArrMainVatType2(iLoopVar, 6) = dtTotCancel.Rows(iLoopVar)("TotCSTTaxForPerc")
                ' Column 7 now holds URD tax and column 8 holds URD amount, which is the reverse
                ' of the two pass arrays. The insert below reads them accordingly.
                aDataArrMainVatType2(iLoopVar, 7) = dtTotCancel.Rows(iLoopVar)("TotWOTaxForPerc")
                aDataArrMainVatType2(iLoopVar, 8) = dtTotCancel.Rows(iLoopVar)("TotWORetAmtForPerc")

            Next iLoopVar
            ' The scratch table is dropped once its grouped contents have been copied into the
            ' array. Only the final insert into vat_values remains.
            ExecuteQry("IF EXISTS(SELECT name FROM [" & dbname & "]..sysobjects WHERE name = " & "'" & "tblTotPurRet" & "' AND xtype=" & "'" & "U" & "') " & vbTab & _
                       "DROP table " & "tblTotPurRet", SQLCONN, True)

            ' One vat_values row is appended for each merged rate, with the amount in vv_transamt,
            ' the tax in vv_taxamt, and the tag chosen from bMrpPur. Nothing in this method
            ' removes earlier vat_values rows.
            For iLoopVar = 0 To UBound(aDataArrMainVatType2) - 1
                ExecuteQry("insert into vat_values(vv_tax_perc, vv_transamt, vv_taxamt, vv_tag, VV_Discamt, vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt,vv_Suramt) " & _
                         "values (" & aDataArrMainVatType2(iLoopVar, 0) & "," & aDataArrMainVatType2(iLoopVar, 2) & "," & aDataArrMainVatType2(iLoopVar, 1) & _
                         ",'" & strPRPC & "'," & aDataArrMainVatType2(iLoopVar, 3) & "," & aDataArrMainVatType2(iLoopVar, 5) & "," & aDataArrMainVatType2(iLoopVar, 6) & "," & aDataArrMainVatType2(iLoopVar, 8) & "," & aDataArrMainVatType2(iLoopVar, 7) & "," & aDataArrMainVatType2(iLoopVar, 4) & ")", SQLCONN, True)
            Next iLoopVar

        Catch ex As Exception
            ' Only the exception message is logged. The function returns normally with whatever
            ' value was assigned before the failure.
            WriteErrorLog("Function method", "getPrhsReturnTax", ex.Message, True)
        End Try
    End Function
End Class
