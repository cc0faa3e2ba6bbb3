-- 007 WindowsApplication1 (alert client), RPOS6 trac catalog RPOSTracDB: the alert queue the POS
-- fills and the sequence row (ALERTINST) that registration sets.
CREATE TABLE alert_product_notify (aid int IDENTITY(1,1), apn_message varchar(max), apn_submit_time datetime, apn_status char(1), apn_complete_time datetime, APN_ALERT_ID int, APN_DELIVERY_DESC varchar(500), APN_DB_NAME varchar(50), apn_retail_outletid int, apn_tran_year varchar(20))
GO
CREATE TABLE med_seq_mast (MSQM_TRAN_TYPE varchar(20), MSQM_TRAN_SLNO varchar(20))
GO
