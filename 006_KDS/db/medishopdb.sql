-- 006 KDS: the tables of catalog medishopdb that the kitchen display reads and writes (T-SQL).
create table med_kot_hdr (
    mkh_kot_no int not null,
    mkh_date datetime not null,
    mkh_stew_id int not null,
    mkh_table_no int not null,
    mkh_kitchen_note varchar(200) null,
    mkh_Track_status int null,
    mkh_waiter_no int null,
    mkh_orderRef_no int not null default 0,
    mkh_status char(1) null,
    mkh_bill_no int not null default 0,
    mkh_Kot_modified tinyint null,
    ts datetime not null default getdate(),
    tsid int identity(1,1) not null primary key
)
go
create table med_kot_dtl (
    mkd_date datetime not null,
    mkd_stew_id int not null,
    mkd_kot_no int not null,
    mkd_qty decimal(18,3) not null default 0,
    mkd_modifier int not null default 0,
    mkd_modifier_desc varchar(100) null,
    mkd_status char(1) null,
    mkd_item_code int not null,
    mkd_item_remarks varchar(200) null,
    mkd_track_status int null,
    mkd_order_serve int null,
    tsid int identity(1,1) not null primary key
)
go
create table med_Kot_Group (
    mkg_OrderRef_No int not null,
    mkg_date datetime not null,
    mkg_kot_count int not null default 1
)
go
create table Med_Table_Mast (
    Mtm_Table_id int not null primary key,
    Mtm_Table_Name varchar(50) not null,
    mtm_reserve char(1) null
)
go
create table RSM_EMPLOYEE_MASTER (
    REM_EMP_ID int not null primary key,
    REM_EMP_USERID varchar(50) not null
)
go
create table med_item_hdr (
    MIH_ITEM_CODE int not null primary key,
    mih_item_name varchar(100) not null,
    MIH_CATEGORY_1 int null,
    MIH_CATEGORY_2 int null,
    MIH_CATEGORY_3 int null
)
go
create table med_bill_hdr (
    mbh_bill_no int not null primary key,
    mbh_pbill_no int not null,
    mbh_token_no int not null default 0,
    mbh_bill_status char(1) null,
    MBH_LOG_ID varchar(50) null,
    mbh_order_type int not null,
    MBH_BILL_NARRATION varchar(200) null,
    mbh_bill_date datetime not null,
    ts datetime not null default getdate()
)
go
create table med_bill_dtl (
    mbd_bill_no int not null,
    mbd_item_qty decimal(18,3) not null default 0,
    mbd_modifier int not null default 0,
    Mbd_Modifier_Desc varchar(100) null,
    mbd_item_code int not null,
    mbd_item_remarks varchar(200) null,
    tsid int identity(1,1) not null primary key,
    ts datetime not null default getdate()
)
go
create table med_order_type (
    mot_order_id int not null primary key,
    mot_order_Name varchar(50) not null,
    mot_status char(1) null,
    mot_track_status int null
)
go
create table med_track_status (
    mts_bill_no int not null,
    mts_status int not null default 1,
    mts_closed int not null default 0,
    tsid int identity(1,1) not null primary key
)
go
create table med_seq_mast (
    msqm_tran_type varchar(20) not null primary key,
    msqm_tran_slno numeric(18,0) not null default 0
)
go
create table med_config (
    mc_screencode int not null,
    mc_keyvalue int not null,
    mc_value numeric(18,2) null
)
go
create table med_category_dtl (
    mcd_cat_code int not null primary key,
    mcd_cat_name varchar(50) not null,
    mcd_cat_aname varchar(50) null
)
go
create table med_addon_lic_mast (
    addon_prod_code int not null,
    addon_status varchar(10) not null,
    addon_lic_type varchar(200) null,
    addon_exp_date varchar(200) null,
    addon_ncl varchar(200) null
)
go
