-- 002 BITool: a small demo (load after medishopdb.sql), also the tests' data: three shop years (the
-- newest tagged one is 2024-25), one sales table and four dashboards in two groups (the last has a
-- date filter but no where, so it counts every sale).
CREATE TABLE med_sales (ms_date datetime, ms_item varchar(50), ms_qty int, ms_amount decimal(12,2))
INSERT INTO med_sales VALUES ('2024-04-10', 'Paracetamol', 40, 200.00)
INSERT INTO med_sales VALUES ('2024-05-12', 'Paracetamol', 25, 125.00)
INSERT INTO med_sales VALUES ('2024-05-20', 'Amoxicillin', 10, 450.00)
INSERT INTO med_sales VALUES ('2024-07-02', 'Cough Syrup', 15, 300.00)
INSERT INTO med_sales VALUES ('2024-09-15', 'Vitamin C', 30, 240.00)
INSERT INTO med_sales VALUES ('2024-12-01', 'Amoxicillin', 6, 270.00)
INSERT INTO med_sales VALUES ('2025-06-01', 'Vitamin C', 99, 999.00)

INSERT INTO med_shop_mast (msm_shop_name, msm_yr_st_dt, msm_yr_ed_dt, msm_tag) VALUES ('Demo Pharmacy', '2023-04-01', '2024-03-31', 'Y')
INSERT INTO med_shop_mast (msm_shop_name, msm_yr_st_dt, msm_yr_ed_dt, msm_tag) VALUES ('Demo Pharmacy', '2024-04-01', '2025-03-31', 'Y')
INSERT INTO med_shop_mast (msm_shop_name, msm_yr_st_dt, msm_yr_ed_dt, msm_tag) VALUES ('Demo Pharmacy', '2025-04-01', '2026-03-31', 'N')

INSERT INTO med_dash_groups VALUES (1, 'Sales')
INSERT INTO med_dash_groups VALUES (2, 'Stock')
INSERT INTO med_dash_query VALUES (1, 1, 'Top Sellers', '', 0, 1, 3, 'B')
INSERT INTO med_dash_query VALUES (2, 1, 'Sales Share', '', 0, 1, 0, 'P')
INSERT INTO med_dash_query VALUES (3, 1, 'Sales by Date', '', 0, 1, 0, 'L')
INSERT INTO med_dash_query VALUES (4, 2, 'Items Sold', '', 1, 0, 0, 'B')

INSERT INTO med_report_base VALUES (1, 1, 'FROM MED_SALES', 'ms_qty > 0', 'ms_date', '', 0)
INSERT INTO med_report_base VALUES (2, 2, 'FROM MED_SALES', 'ms_qty > 0', 'ms_date', '', 0)
INSERT INTO med_report_base VALUES (3, 3, 'FROM MED_SALES', 'ms_qty > 0', 'ms_date', '', 1)
INSERT INTO med_report_base VALUES (4, 4, 'FROM MED_SALES', '', 'ms_date', 'sum(ms_qty) > 0', 1)

INSERT INTO med_report_field VALUES (1, 'Item', 'ms_item', 1, 0, 1, 0, 'x', 15, 0)
INSERT INTO med_report_field VALUES (1, 'Amount', 'sum(ms_amount)', 2, 0, 0, 1, 'y', 10, 1)
INSERT INTO med_report_field VALUES (1, 'Qty', 'sum(ms_qty)', 3, 0, 0, 0, 'z', 8, 1)
INSERT INTO med_report_field VALUES (2, 'Item', 'ms_item', 1, 0, 1, 0, 'x', 15, 0)
INSERT INTO med_report_field VALUES (2, 'Amount', 'sum(ms_amount)', 2, 0, 0, 1, 'y', 10, 1)
INSERT INTO med_report_field VALUES (3, 'Date', 'ms_date', 1, 0, 1, 1, 'x', 12, 0)
INSERT INTO med_report_field VALUES (3, 'Amount', 'sum(ms_amount)', 2, 0, 0, 0, 'y', 10, 1)
INSERT INTO med_report_field VALUES (4, 'Item', 'ms_item', 1, 0, 1, 1, '', 15, 0)
INSERT INTO med_report_field VALUES (4, 'Qty', 'sum(ms_qty)', 2, 0, 0, 0, '', 8, 1)
