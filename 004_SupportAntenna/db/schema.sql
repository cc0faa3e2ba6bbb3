-- Tables and views that 004 SupportAntenna reads and writes in the product database (T-SQL).
-- sys.master_files comes from the SQL Server stand-in.
CREATE TABLE post_to_crm (
    ptc_id INT IDENTITY(1,1) PRIMARY KEY,
    ptc_purpose VARCHAR(100) NULL,
    ptc_meta_data VARCHAR(MAX) NULL,
    ptc_attachment VARBINARY(MAX) NULL,
    ptc_status CHAR(1) NOT NULL DEFAULT 'P',
    ptc_remarks VARCHAR(4000) NULL
)
GO
CREATE TABLE RSM_CONFIG (
    USER_LIC_MAP_DTL VARCHAR(MAX) NULL
)
GO
INSERT INTO RSM_CONFIG (USER_LIC_MAP_DTL) VALUES (NULL)
GO
CREATE TABLE rsm_role_master (
    RRM_Role_Id INT PRIMARY KEY,
    rrm_role_name VARCHAR(100) NOT NULL
)
GO
CREATE TABLE rsm_employee_master (
    rem_emp_id INT PRIMARY KEY,
    rem_emp_userid VARCHAR(50) NOT NULL,
    rem_fullname VARCHAR(100) NULL,
    rem_emp_password VARCHAR(100) NULL,
    rem_system_access VARCHAR(20) NULL,
    rem_role_id INT NULL,
    rem_email VARCHAR(100) NULL,
    rem_mobile VARCHAR(20) NULL,
    rem_active CHAR(1) NOT NULL DEFAULT 'Y',
    is_mygftrole_synced BIT NOT NULL DEFAULT 0
)
GO
-- The employees given a myEvveVo role, and that role.
CREATE TABLE myEvveVo_user_role (
    mur_emp_id INT PRIMARY KEY,
    mur_role_id SMALLINT NOT NULL
)
GO
CREATE VIEW VU_myEvveVo_userlist AS
SELECT mur_emp_id AS emp_id, mur_role_id AS mygf_role_id FROM myEvveVo_user_role
GO
CREATE TABLE med_shop_mast (
    tsid INT IDENTITY(1,1) PRIMARY KEY,
    msm_yr_st_dt DATETIME NULL,
    msm_yr_ed_dt DATETIME NULL,
    msm_tag CHAR(1) NULL,
    msm_default INT NOT NULL DEFAULT 0,
    msm_rad_lic_no VARCHAR(50) NULL,
    msm_prod_code VARCHAR(200) NULL,
    msm_customerid VARCHAR(50) NULL,
    MSM_WR_URL VARCHAR(500) NULL
)
GO
CREATE TABLE SOLBENIA_patch_history (
    GPH_Id INT IDENTITY(1,1) PRIMARY KEY,
    GPH_VersionNo VARCHAR(50) NOT NULL,
    GPH_downloadlink VARCHAR(500) NULL,
    GPH_releasenoteslink VARCHAR(500) NULL,
    GPH_status CHAR(1) NOT NULL DEFAULT 'P'
)
GO
CREATE TABLE med_addon_lic_user_dtl (
    user_code VARCHAR(50) PRIMARY KEY,
    IS_ADDONMAPPING_SYNCED BIT NOT NULL DEFAULT 0
)
GO
