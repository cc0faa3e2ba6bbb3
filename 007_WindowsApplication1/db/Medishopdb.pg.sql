-- 007 WindowsApplication1 (alert client), RPOS6 main catalog Medishopdb: the procedures and the
-- function the alert client calls and does not create, written for PostgreSQL (the SQL Server
-- stand-in loads .pg.sql files as they are, in the catalog's schema).

-- dbo.FormatDateTime(date, 'YYYY-MM-DD' | 'DD/MM/YYYY'): the date as text in that pattern.
CREATE OR REPLACE FUNCTION formatdatetime(d timestamp, fmt text) RETURNS text LANGUAGE sql STABLE AS $$
  SELECT to_char(d, CASE upper(fmt) WHEN 'DD/MM/YYYY' THEN 'DD/MM/YYYY' ELSE 'YYYY-MM-DD' END)
$$;

-- sp_my_gstinupdate @code, @type, @gstno, @statecode, OUTPUT @RESULT: stores a customer's (type C...)
-- or supplier's (other types) GSTIN and GST state code from the TA server's list; RESULT 'true' when
-- the master row was found, else 'false'.
CREATE OR REPLACE FUNCTION sp_my_gstinupdate(code int, type text, gstno text, statecode int, INOUT result text) LANGUAGE plpgsql AS $$
DECLARE n int;
BEGIN
  IF upper(left(type, 1)) = 'C' THEN
    UPDATE med_customer_mast SET mcm_gstin = gstno, mcm_gst_state_code = statecode WHERE mcm_cust_code = code;
  ELSE
    UPDATE med_supplier_mast SET msup_gstin = gstno, msup_gst_state_code = statecode WHERE msup_code = code;
  END IF;
  GET DIAGNOSTICS n = ROW_COUNT;
  result := CASE WHEN n > 0 THEN 'true' ELSE 'false' END;
END $$;

-- crosstab_view 'select ... from ... group by ...', 'SUM(x)', 'pivot column', 'pivot table', 'target':
-- the select with one more column per distinct value v of the pivot column in the pivot table,
-- SUM(CASE WHEN pivot = v THEN x END) AS "v", put before the select's FROM; the result replaces the
-- table named target.
CREATE OR REPLACE FUNCTION crosstab_view(p_select text, p_sum text, p_pivot text, p_table text, p_target text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
  agg text := split_part(p_sum, '(', 1);
  expr text := substring(p_sum FROM '\((.*)\)');
  cols text := '';
  v text;
  pos int := strpos(lower(p_select), ' from ');
BEGIN
  FOR v IN EXECUTE format('SELECT DISTINCT %s::text FROM %s WHERE %s IS NOT NULL ORDER BY 1', p_pivot, p_table, p_pivot) LOOP
    cols := cols || format(', %s(CASE WHEN %s = %L THEN %s END) AS %I', agg, p_pivot, v, expr, v);
  END LOOP;
  EXECUTE format('DROP TABLE IF EXISTS %s', p_target);
  EXECUTE format('CREATE TABLE %s AS %s', p_target, substr(p_select, 1, pos - 1) || cols || substr(p_select, pos));
END $$;
