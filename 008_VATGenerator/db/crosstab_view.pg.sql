-- crosstab_view for the SQL Server stand-in (PostgreSQL), as 008 (and 007) call it:
--   EXECUTE crosstab_view '<select ... FROM ... [GROUP BY ...]>', '<sum(expr)>', '<pivot column>', '<table>', '<view>'
-- (Re)creates <view> as the select with one more column per distinct value v of <pivot column> in
-- <table>, named v (lower case), holding sum(CASE WHEN <pivot column> = v THEN expr END).
CREATE OR REPLACE FUNCTION crosstab_view(p_select text, p_sumfunc text, p_pivot text, p_table text, p_view text)
RETURNS void LANGUAGE plpgsql AS $$
DECLARE
  v text;
  cols text := '';
  open_at int := position('(' in p_sumfunc);
  close_at int := length(p_sumfunc) - position(')' in reverse(p_sumfunc)) + 1;
  from_at int := position(' from ' in lower(p_select));
BEGIN
  FOR v IN EXECUTE format('SELECT DISTINCT CAST(%s AS text) FROM %s WHERE %s IS NOT NULL ORDER BY 1', p_pivot, p_table, p_pivot) LOOP
    cols := cols || ', ' || substr(p_sumfunc, 1, open_at) || 'CASE WHEN ' || p_pivot || ' = ' || quote_literal(v)
            || ' THEN ' || substr(p_sumfunc, open_at + 1, close_at - open_at - 1) || ' END' || substr(p_sumfunc, close_at)
            || ' AS ' || quote_ident(lower(v));
  END LOOP;
  EXECUTE format('DROP VIEW IF EXISTS %I', lower(p_view));
  EXECUTE format('CREATE VIEW %I AS %s', lower(p_view), substr(p_select, 1, from_at - 1) || cols || substr(p_select, from_at));
END $$;
