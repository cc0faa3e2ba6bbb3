-- 007 WindowsApplication1 (alert client), RPOS6 main catalog Medishopdb: the tables the alert
-- client reads and writes (settings, registration, schedulers, queue, mail queue) and the POS tables
-- its alerts, reminders and master upload read. Master tables carry a rowversion column named
-- timestamp (UploadMasters filters on it against @@dbts).
CREATE TABLE TA_SETTINGSLIST (TAS_ID int, TAS_NAME varchar(100), TAS_DESCRIPTION varchar(500), TAS_STATUS char(1), TAS_COMPANYCODE varchar(20), TAS_CONFIG_DATE varchar(50))
GO
CREATE TABLE TA_EMail_Alerts (TEA_ID int IDENTITY(1,1), TEA_ALERT_ID int, TEA_ACTIVE_STS char(1), TEA_CONTENT varchar(max), TEA_TYPE char(1))
GO
CREATE TABLE TA_Emp_EMailAlert (TEE_EMP_ID int, TEE_ALERT_ID int)
GO
CREATE TABLE rsm_employee_master (REM_EMP_ID int, REM_EMAIL varchar(100), REM_EMP_USERID varchar(50), REM_ACTIVE char(1))
GO
CREATE TABLE TA_ORDERNO (TAO_ORDERNO int, TAO_SG_USER_NAME varchar(100), TAO_SG_PASSWORD varchar(100), TAO_SYSTEMNAME varchar(100), TAO_ACTIVE int, TAO_LAST_UPTIME datetime, TAO_IS_AUTO char(1), TAO_EMAIL_ID varchar(100))
GO
CREATE TABLE TA_Active_Sts (TAS_SMS_STS int, TAS_EMAIL_STS int, TAS_EMAIL_SIGN varchar(500), TAS_REP_MAIL_CONTENT varchar(max))
GO
CREATE TABLE TA_TIMPSTAMP_HDR (TTH_LAST_TIMESTAMP bigint, TTH_NEW_TIMESTAMP bigint)
GO
CREATE TABLE TA_MASTERS_LIST (TML_ID int, TML_CAPTION varchar(100), TML_COLUMN_LIST varchar(max), TML_COLUMN_QUERY varchar(max), TML_EDIT_COLNAME varchar(100), TML_SLNO_COLUMNNAME varchar(100), TML_MAX_SLNO varchar(50), TML_MASTER_NAME varchar(100))
GO
CREATE TABLE TA_SCHEDULER (AS_ID int IDENTITY(1,1), AS_ACH_ID int, AS_ACD_ID int, AS_TYPE varchar(20), AS_PERFORM varchar(100), AS_ENABLED int, AS_DATE varchar(30), AS_TIME varchar(5), AS_CMP_CODE int)
GO
CREATE TABLE TA_SCHEDULER_LOG (ASL_ID int IDENTITY(1,1), ASL_AS_ID int, ASL_TIME varchar(5), ASL_DATE datetime, ASL_STATUS char(1), ASL_DETAIL varchar(500))
GO
CREATE TABLE TA_REP_SCHEDULER (TRS_ID int, TRS_TYPE varchar(20), TRS_DATE varchar(100), TRS_EMPID int, TRS_REPORTNAME varchar(100), TRS_REPID varchar(20))
GO
CREATE TABLE TA_REP_SCH_TIME (TRST_SCH_ID int, TRST_TIME varchar(5))
GO
CREATE TABLE TA_REP_SCHEDULER_LOG (TRS_AS_ID int, TRS_TIME varchar(5), TRS_DATE datetime, TRS_STATUS char(1), TRS_DETAIL varchar(500))
GO
CREATE TABLE TA_Mail_Sent_History (TMSH_ID int IDENTITY(1,1), TMSH_DATE datetime, TMSH_ALERT_DESC varchar(200), TMSH_CONTENT varchar(max), TMSH_TO_EMAILID varchar(200), TMSH_SOURCE varchar(100), TMSH_ERROR_DESC varchar(200))
GO
CREATE TABLE TA_Mail_Content_sts (TMCS_SUBJECT varchar(200), TMCS_CONTENT varchar(max), TMCS_TOEMAILID varchar(200), TMCS_HIS_ID int, TMCS_IS_ATTACH varchar(5), TMCS_REPORTID varchar(20))
GO
CREATE TABLE MED_SHOP_MAST (MSM_PROD_CODE varchar(200), MSM_RAD_LIC_NO varchar(50), MSM_SHOP_NAME varchar(200), MSM_SHOP_DEC_NAME varchar(200), MSM_SHOP_ADDR1 varchar(200), MSM_SHOP_ADDR2 varchar(200), MSM_SHOP_ADDR3 varchar(200), MSM_VAT_TIN varchar(50), MSM_COMP_ID varchar(10))
GO
CREATE TABLE med_seq_mast (MSQM_TRAN_TYPE varchar(20), MSQM_TRAN_SLNO varchar(20))
GO
CREATE TABLE alert_product_notify (aid int IDENTITY(1,1), apn_message varchar(max), apn_submit_time datetime, apn_status char(1), apn_complete_time datetime, APN_ALERT_ID int, APN_DELIVERY_DESC varchar(500), APN_DB_NAME varchar(50), apn_retail_outletid int, apn_tran_year varchar(20))
GO
CREATE TABLE alert_config_dtl (acd_id int, acd_tag varchar(50))
GO
CREATE TABLE alert_message_config (AMC_MSG_CONTENT varchar(max), AMC_MSG_QRY varchar(max), AMC_ALERT_ACD_FK int, AMC_PRODUCT_ID int)
GO
CREATE TABLE ALERT_MESSAGE_IDENTIFIER (AMI_VAR_NAME varchar(50), AMI_IDENTIFIER varchar(50), AMI_FIELD_ID int, AMI_HQ_TAG varchar(50), AMI_ALERT_ID int)
GO
CREATE TABLE ALERT_MESSAGE_FIELDNAME (AMF_ID int, AMF_FIELD_NAME varchar(100), AMF_PRODUCT_ID int, AMF_ALERT_ID int)
GO
CREATE TABLE ALERT_QRY_EXEC (AQE_ACD_ID int, AQE_PRODUCT_ID int, AQE_COLUMN_NAME varchar(500), AQE_COLUMN_CAPTION varchar(100), AQE_FROM_TAB varchar(500), AQE_WHERE_COND varchar(1000), AQE_AUD_DB varchar(50))
GO
CREATE TABLE MED_ITEM_HDR (MIH_ITEM_CODE varchar(20), MIH_ITEM_NAME varchar(200), MIH_ITEM_TOT_STOCK numeric(18,3), MIH_ITEM_MIN_QTY numeric(18,3), MIH_ITEM_MAX_QTY numeric(18,3), timestamp rowversion)
GO
CREATE TABLE med_customer_mast (MCM_CUST_CODE numeric(18,0), MCM_CUST_NAME varchar(200), MCM_PHONE2 varchar(30), MCM_BDATE datetime, MCM_MAR_DATE datetime, MCM_LOYALTY_ALLOWED int, MCM_EDIT_DATE datetime, MCM_GSTIN varchar(20), MCM_GST_STATE_CODE int, timestamp rowversion)
GO
CREATE TABLE med_bill_hdr (MBH_BILL_NO numeric(18,0), MBH_BILL_CUST_CODE numeric(18,0), MBH_BILL_DATE datetime, MBH_BILL_STATUS char(1))
GO
CREATE TABLE med_bill_dtl (MBD_BILL_NO numeric(18,0), MBD_ITEM_CODE varchar(20), MBD_ITEM_RATE numeric(18,2), MBD_ITEM_QTY numeric(18,3), MBD_ITEM_UNIT numeric(18,3))
GO
CREATE TABLE srv_asset_dtl (SAD_CUSTOMER_ID numeric(18,0), SAD_PRODUCT_ID varchar(20), SAD_ASSET_ID int)
GO
CREATE TABLE SRV_Asset_AMC_Dtl (SAAD_ASSET_ID int, SAAD_ASSET_AMC_VALIDTO datetime)
GO
CREATE TABLE Med_Tender (TID_PK int, DESCRIPTION varchar(50), TENDERTYPE int, HIDE_TENDER int)
GO
CREATE TABLE MED_TENDER_HDR (MTH_TENDERTYPE int)
GO
CREATE TABLE Med_Tender_Dtl (MTD_TOTAL numeric(18,2), MTD_TENDERTYPE int, MTD_BILLNO numeric(18,0), MTD_TRAN_TYPE varchar(5))
GO
CREATE TABLE med_supplier_mast (MSUP_CODE numeric(18,0), MSUP_NAME varchar(200), MSUP_GSTIN varchar(20), MSUP_GST_STATE_CODE int, timestamp rowversion)
GO
CREATE TABLE tbl_app_ticket_hdr (TATH_TICKET_PK int, TATH_CUSTOMER_CODE numeric(18,0), TATH_CUSTOMER_NAME varchar(200), TATH_CUSTOMER_PHONE varchar(30))
GO
CREATE TABLE tbl_app_ticket_dtl (TATD_ID int, TATD_TICKETFK int, TATD_APP_BEGINTIME datetime, TATD_APP_DURATION varchar(20), TATD_AMOUNT numeric(18,2), TATD_ITEM_CODE varchar(20))
GO
