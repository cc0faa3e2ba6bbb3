-- 002 BITool: the dashboard's tables in catalog medishopdb (T-SQL).
IF OBJECT_ID('med_dash_groups') IS NOT NULL DROP TABLE med_dash_groups
CREATE TABLE med_dash_groups (mdg_id int NOT NULL PRIMARY KEY, mdg_name varchar(100))

IF OBJECT_ID('med_dash_query') IS NOT NULL DROP TABLE med_dash_query
CREATE TABLE med_dash_query (
    mdq_no int NOT NULL PRIMARY KEY, mdq_group_id int, mdq_title varchar(100), mdq_script varchar(4000),
    mdq_card_view bit, mdq_show_chart bit, mdq_top_rows int, mdq_chart_type char(1))

IF OBJECT_ID('med_report_base') IS NOT NULL DROP TABLE med_report_base
CREATE TABLE med_report_base (
    mrb_id int NOT NULL PRIMARY KEY, mrb_show_dash int, mrb_Sql varchar(max), mrb_where varchar(4000),
    mrb_date_filter varchar(200), mrb_having varchar(4000), mrb_asc_desc bit)

IF OBJECT_ID('med_report_field') IS NOT NULL DROP TABLE med_report_field
CREATE TABLE med_report_field (
    mrf_report_id int, mrf_title varchar(100), mrf_column varchar(400), mrf_position int, mrf_filter bit,
    mrf_groupby bit, mrf_orderby bit, mrf_dash_axis char(1), mrf_width int, mrf_total bit)

IF OBJECT_ID('med_shop_mast') IS NOT NULL DROP TABLE med_shop_mast
CREATE TABLE med_shop_mast (
    tsid int IDENTITY(1,1), msm_shop_name varchar(200), msm_yr_st_dt datetime, msm_yr_ed_dt datetime, msm_tag char(1))
