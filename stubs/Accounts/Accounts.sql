-- Stand-in for the accounts component's tables (stubs/Accounts), loaded into the trac catalog it is
-- pointed at (RPOSTracDB for RPOS6): ledgers with their group and phone, and vouchers (VCH_TYPE R
-- received, P paid, E expense, S sale; VCH_AMOUNT debit positive, credit negative; due date of a sale).
CREATE TABLE ACC_LEDGER (LED_CODE int, LED_NAME varchar(200), LED_PHONE varchar(30), LED_GROUP_ID int)
GO
CREATE TABLE ACC_VOUCHER (VCH_DATE datetime, VCH_TYPE char(1), VCH_LED_CODE int, VCH_AMOUNT numeric(18,2), VCH_DUE_DATE datetime)
GO
