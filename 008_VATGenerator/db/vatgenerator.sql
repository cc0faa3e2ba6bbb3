-- 008 VATGenerator: the product database (catalog named on the command line) as the VAT forms
-- program reads and writes it. VAT_VALUES is dropped and created by the program at each start;
-- tblTotPurRet, tblTotSlsRet, Temp_Annexture_N and fnal_con_tbl are its scratch tables.
CREATE TABLE VAT_FORMS (VF_AUTOID int IDENTITY(1,1), VF_FORM_NAME varchar(50), VF_COUNTRY varchar(50))
GO
CREATE TABLE vat_register (taxperc float)
GO
CREATE TABLE med_tax_mast (MTM_TAX_CODE varchar(10), mtm_tngst_rate numeric(6,2), MTM_CST_RATE numeric(6,2), MTM_CST_W_CFORM numeric(6,2))
GO
CREATE TABLE med_shop_mast (tsid int IDENTITY(1,1), MSM_SHOP_NAME varchar(200), msm_shop_addr1 varchar(200), msm_shop_addr2 varchar(200), msm_shop_addr3 varchar(200), msm_shop_tel varchar(50), MSM_SHOP_FAX_NO varchar(50), MSM_VAT_TIN varchar(50))
GO
CREATE TABLE COMPANYMAST (cmpcode varchar(10) NOT NULL, GIRNO varchar(50) NOT NULL, CNAME varchar(200) NOT NULL, STREET varchar(200) NOT NULL, Address varchar(200) NOT NULL, Place varchar(100) NOT NULL, PHONE varchar(50) NOT NULL, Pin varchar(10) NOT NULL, EMAIL varchar(100) NOT NULL)
GO
CREATE TABLE MED_COMPANY (mc_id int, mc_name varchar(200))
GO
-- Purchases (goods receipts) and purchase returns, with their deduction lines (tax, adnl.tax,
-- DEDUCTIONS, CESS) that crosstab_view turns into columns for RPOS7.
CREATE TABLE med_distributor_mast (MDM_DIST_CODE int, mdm_loc_code int, MDM_DIST_NAME varchar(200), MDM_DIST_ADDR1 varchar(200), MDM_VAT_TIN varchar(50), Retail_Outlet_Id int)
GO
CREATE TABLE med_item_hdr (MIH_ITEM_CODE varchar(20), MIH_MITEM_TYPE varchar(10), MIH_INCLUSIVETAX int, MIH_ITEM_COM_ID int, Retail_Outlet_Id int)
GO
CREATE TABLE MED_VAT_COMMODITY_MASTER (MVCM_COMMODITY_ID int, MVCM_COMMODITY_CODE varchar(20), MVCM_COMMODITY_TAXRATE varchar(10))
GO
CREATE TABLE MED_PR_HDR (MPRH_NO int, MPRH_PR_NO int, MPRH_PR_DT datetime, MPRH_DIST_CODE int, MPRH_COMPID varchar(10), MPRH_INV_TYPE int, MPRH_TAG char(1), MPRH_PR_AMT numeric(18,2), RETAIL_OUTLET_ID int)
GO
CREATE TABLE MED_PR_DTL (MPRD_NO int, MPRD_SLNO int, MPRD_ITEM_CODE varchar(20), MPRD_PR_AMOUNT numeric(18,2), MPRD_ADJ_DT datetime, MPRD_ADJ_AMT numeric(18,2), mprd_taxonmrp_tag char(1), Retail_Outlet_Id int)
GO
CREATE TABLE med_pr_ded_dtl (mprdd_pr_no int, mprdd_pr_sl_no int, mprdd_item_code varchar(20), mprdd_valuecalculate numeric(18,2), mprdd_valueenter numeric(18,2), mprdd_addsub char(1), mprdd_landingcost int, mprdd_desc varchar(50), mprdd_caption varchar(50), Retail_Outlet_Id int)
GO
CREATE TABLE MED_MRC_HDR (MMH_NO int, MMH_MRC_DT datetime, MMH_DIST_BILL_NO varchar(30), MMH_PAID_FLAG char(1), MMH_LOC_CODE int, MMH_CFORM_ENABLED int, MMH_COMPID varchar(10), MMH_DIST_BILL_DT datetime, MMH_MRC_TYPE varchar(10), MMH_TRANSPORT_NO varchar(30), MMH_INVTYPE int, MMH_DIST_CODE int, RETAIL_OUTLET_ID int)
GO
CREATE TABLE MED_MRC_DTL (MMD_NO int, MMD_MRC_SL_NO int, MMD_PUR_AMOUNT numeric(18,2), MMD_CASH_DISC_AMT numeric(18,2), MMD_FQTY_TAX_AMT numeric(18,2), MMD_RECD_QTY numeric(18,3), MMD_MID_ROW_ID int, MMD_ITEM_CODE varchar(20), MMD_COMPID varchar(10), MMD_TAXONMRP_TAG char(1), Retail_Outlet_Id int)
GO
CREATE TABLE med_mrc_ded_dtl (MMdd_mrc_no int, MMdd_mrc_sl_no int, MMdd_item_code varchar(20), MMdd_valuecalculate numeric(18,2), MMdd_valueenter numeric(18,2), MMdd_addsub char(1), MMdd_landingcost int, MMdd_desc varchar(50), Retail_Outlet_Id int)
GO
CREATE TABLE po_mrc_dtl (pmd_mrc_no int, pmd_row_id int, pmd_item_code varchar(20), pmd_tag char(1), pmd_po_no int)
GO
CREATE TABLE med_po_hdr (mpoh_no int, mpoh_tag char(1), mpoh_po_prefix varchar(10), mpoh_po_no int, mpoh_po_dt datetime)
GO
-- One row per taxed line of a sale, a sales return, a purchase and a purchase return, as the VAT
-- reports read them (RPOS6 and DE; RPOS7 builds its purchase views from the tables above).
CREATE TABLE med_vat_sales (SDate datetime, TaxPerc float, BillType varchar(5), TAXON varchar(5), Status char(1), SlsAmount float, SlsTaxAmt float, Surcharge float, Discamt float, Inctaxamt float, SlsType varchar(20), PrhsType varchar(20), mrpValue float, mrpTaxvalue float, SalesType varchar(30), Compid varchar(10), FreeTax char(1))
GO
CREATE TABLE med_vat_sales_ret (SRDATE datetime, STaxPerc float, BillType varchar(5), TAXON varchar(5), SalesRetAmt float, SlsTaxRetAmt float, Surcharge float, SlsDiscAmt float, IncTaxAmt float, SlsType varchar(20), PrhsType varchar(20), MRPVALUE float, MRPTAXVALUE float, Compid varchar(10), FreeTax char(1))
GO
CREATE TABLE med_vat_purchase (Pdate datetime, BILLDATE datetime, PrhsTaxPerc float, PurchaseAmt float, PrhsTaxAmt float, Status char(1), DiscAmt float, FQtyTaxAmt float, PurcType varchar(20), Surcharge float, TAXON varchar(5), PRHSTAG varchar(10), Compid varchar(10), FreeTax char(1))
GO
CREATE TABLE med_vat_purchase_ret (PRDate datetime, PRADJDT datetime, PTaxPerc float, PurchaseRetAmt float, TaxAmt float, Surcharge float, DiscAmt float, PurcType varchar(20), TAXON varchar(5), Compid varchar(10), FreeTax char(1))
GO
CREATE TABLE med_vat_pur_base (pdate datetime, area varchar(5), ExcemptInterSt float, TaxbleInterSt float)
GO
CREATE VIEW QryVATSalesDtl AS SELECT SDate, TaxPerc, BillType, TAXON, Status, SlsAmount, SlsTaxAmt, Surcharge, Discamt, Inctaxamt, SlsType, PrhsType, mrpValue, mrpTaxvalue, SalesType, Compid, FreeTax FROM med_vat_sales
GO
CREATE VIEW QryVATSalesRetDtl AS SELECT SRDATE, STaxPerc, BillType, TAXON, SalesRetAmt, SlsTaxRetAmt, Surcharge, SlsDiscAmt, IncTaxAmt, SlsType, PrhsType, MRPVALUE, MRPTAXVALUE, Compid, FreeTax FROM med_vat_sales_ret
GO
CREATE VIEW qryVATPurchaseDtl AS SELECT Pdate, BILLDATE, PrhsTaxPerc, PurchaseAmt, PrhsTaxAmt, Status, DiscAmt, FQtyTaxAmt, PurcType, Surcharge, TAXON, PRHSTAG, Compid, FreeTax FROM med_vat_purchase
GO
CREATE VIEW qryVATPurchaseRetDtl AS SELECT PRDate, PRADJDT, PTaxPerc, PurchaseRetAmt, TaxAmt, Surcharge, DiscAmt, PurcType, TAXON, Compid, FreeTax FROM med_vat_purchase_ret
GO
CREATE VIEW QryVatPurBase AS SELECT pdate, area, ExcemptInterSt, TaxbleInterSt FROM med_vat_pur_base
GO
