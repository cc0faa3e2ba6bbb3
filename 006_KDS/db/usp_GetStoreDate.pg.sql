-- 006 KDS: usp_GetStoreDate(@GetDate datetime OUTPUT), written for PostgreSQL (the SQL Server
-- stand-in loads it as it is): the store's business date, today's date with no time part.
CREATE OR REPLACE FUNCTION medishopdb.usp_getstoredate(OUT getdate timestamp)
LANGUAGE sql AS $$ SELECT current_date::timestamp $$;
