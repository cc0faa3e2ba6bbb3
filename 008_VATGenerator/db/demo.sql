-- Demo data for a try of 008 (load after vatgenerator.sql): the state the forms are for, two tax
-- rates, the shop (its name stored encrypted as the product keeps it: "City Pharmacy", key LAMBENT)
-- and a few April 2024 sales, a sales return and a purchase to generate the VAT form from.
INSERT INTO VAT_FORMS (VF_FORM_NAME, VF_COUNTRY) VALUES ('KARNATAKA', 'INDIA')
GO
INSERT INTO med_tax_mast VALUES ('T1', 5, 2, 1), ('T2', 14.5, 2, 1)
GO
INSERT INTO med_shop_mast (MSM_SHOP_NAME, msm_shop_addr1, msm_shop_tel, MSM_VAT_TIN) VALUES ('0F28393B651E3C2D3320232637', 'MG Road, Bengaluru', '080-2222222', '29123456789')
GO
INSERT INTO med_vat_sales VALUES ('2024-04-05', 5, 'CT', 'PUR', 'N', 1050, 50, 0, 0, 0, 'LOCAL SALES', '', 0, 0, 'RETAIL INVOICE', '1', 'N'), ('2024-04-10', 14.5, 'CT', 'PUR', 'N', 1145, 145, 0, 0, 0, 'LOCAL SALES', '', 0, 0, 'RETAIL INVOICE', '1', 'N')
GO
INSERT INTO med_vat_sales_ret VALUES ('2024-04-20', 5, 'CT', 'PUR', 210, 10, 0, 0, 0, 'LOCAL SALES', '', 0, 0, '1', 'N')
GO
INSERT INTO med_vat_purchase VALUES ('2024-04-03', '2024-04-03', 5, 2100, 100, 'N', 0, 0, 'LOCAL PURCHASE', 0, 'PUR', 'CA', '1', 'N')
GO
