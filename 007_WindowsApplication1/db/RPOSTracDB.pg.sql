-- 007 WindowsApplication1 (alert client), RPOS6 trac catalog RPOSTracDB: the procedure its queue's GST
-- message calls, written for PostgreSQL. sp_my_gstinupdate here updates the same customer and supplier
-- masters, those of the main catalog Medishopdb, through that catalog's own procedure.
CREATE OR REPLACE FUNCTION sp_my_gstinupdate(code int, type text, gstno text, statecode int, INOUT result text) LANGUAGE plpgsql
SET search_path = medishopdb, tsql, public AS $$
BEGIN
  result := medishopdb.sp_my_gstinupdate(code, type, gstno, statecode, result);
END $$;
