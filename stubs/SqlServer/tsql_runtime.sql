-- Stand-in for Microsoft SQL Server: the PostgreSQL functions, operators and views that the T-SQL
-- translation (Translator.vb) relies on. Run by the listener at every start; safe to run again.
CREATE EXTENSION IF NOT EXISTS citext;
CREATE SCHEMA IF NOT EXISTS tsql;
CREATE SCHEMA IF NOT EXISTS master;
CREATE SCHEMA IF NOT EXISTS sys;
CREATE SEQUENCE IF NOT EXISTS tsql.dbts_seq;
CREATE UNLOGGED TABLE IF NOT EXISTS tsql.sessions (pid int PRIMARY KEY, dbname text, login text);

-- bit columns are boolean: 0/1 go in on assignment and compare with integers.
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'int4'::regtype AND casttarget = 'bool'::regtype AND castcontext = 'e';
CREATE OR REPLACE FUNCTION tsql.bool_eq_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $1 = ($2 <> 0) $$;
CREATE OR REPLACE FUNCTION tsql.bool_ne_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $1 <> ($2 <> 0) $$;
CREATE OR REPLACE FUNCTION tsql.int_eq_bool(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $2 = ($1 <> 0) $$;
CREATE OR REPLACE FUNCTION tsql.int_ne_bool(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $2 <> ($1 <> 0) $$;
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator o JOIN pg_namespace n ON n.oid = o.oprnamespace WHERE n.nspname = 'tsql' AND o.oprname = '=' AND o.oprleft = 'bool'::regtype AND o.oprright = 'int4'::regtype) THEN
    CREATE OPERATOR tsql.= (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql.bool_eq_int);
    CREATE OPERATOR tsql.<> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql.bool_ne_int);
    CREATE OPERATOR tsql.= (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = tsql.int_eq_bool);
    CREATE OPERATOR tsql.<> (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = tsql.int_ne_bool);
  END IF;
END $$;

-- String + string concatenates (NULL if either is NULL); datetime + number adds days.
CREATE OR REPLACE FUNCTION tsql.strcat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1 || $2 $$;
CREATE OR REPLACE FUNCTION tsql.citextcat(citext, citext) RETURNS citext LANGUAGE sql IMMUTABLE AS $$ SELECT ($1::text || $2::text)::citext $$;
CREATE OR REPLACE FUNCTION tsql.ts_plus(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 + $2 * interval '1 day' $$;
CREATE OR REPLACE FUNCTION tsql.ts_minus(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 - $2 * interval '1 day' $$;
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator o JOIN pg_namespace n ON n.oid = o.oprnamespace WHERE n.nspname = 'tsql' AND o.oprname = '+' AND o.oprleft = 'text'::regtype) THEN
    CREATE OPERATOR tsql.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql.strcat);
    CREATE OPERATOR tsql.+ (LEFTARG = citext, RIGHTARG = citext, FUNCTION = tsql.citextcat);
    CREATE OPERATOR tsql.+ (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = tsql.ts_plus);
    CREATE OPERATOR tsql.- (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = tsql.ts_minus);
  END IF;
END $$;

-- ISNULL: the replacement takes the first argument's type; ISNULL(x, '') gives the type's blank.
CREATE OR REPLACE FUNCTION tsql.isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;
CREATE OR REPLACE FUNCTION tsql.isnull(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2 <> 0) $$;
CREATE OR REPLACE FUNCTION tsql.isnull(citext, text) RETURNS citext LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2::citext) $$;
CREATE OR REPLACE FUNCTION tsql.isnull_blank(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, '') $$;
CREATE OR REPLACE FUNCTION tsql.isnull_blank(citext) RETURNS citext LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, '') $$;
CREATE OR REPLACE FUNCTION tsql.isnull_blank(numeric) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, 0) $$;
CREATE OR REPLACE FUNCTION tsql.isnull_blank(bigint) RETURNS bigint LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, 0) $$;
CREATE OR REPLACE FUNCTION tsql.isnull_blank(integer) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, 0) $$;
CREATE OR REPLACE FUNCTION tsql.isnull_blank(smallint) RETURNS smallint LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, 0::smallint) $$;
CREATE OR REPLACE FUNCTION tsql.isnull_blank(double precision) RETURNS double precision LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, 0) $$;
CREATE OR REPLACE FUNCTION tsql.isnull_blank(boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, false) $$;
CREATE OR REPLACE FUNCTION tsql.isnull_blank(timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, '1900-01-01') $$;

-- Dates.
CREATE OR REPLACE FUNCTION tsql.getdate() RETURNS timestamp LANGUAGE sql VOLATILE AS $$ SELECT date_trunc('milliseconds', clock_timestamp()::timestamp) $$;
CREATE OR REPLACE FUNCTION tsql.to_datetime(text, integer DEFAULT 0) RETURNS timestamp LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE s text := btrim($1);
BEGIN
  IF s IS NULL THEN RETURN NULL; END IF;
  IF s = '' THEN RETURN timestamp '1900-01-01'; END IF;
  IF $2 IN (103, 3, 105, 5, 104, 4) THEN RETURN to_timestamp(s, 'DD/MM/YYYY HH24:MI:SS')::timestamp; END IF;
  IF s ~ '^\d{8}$' THEN RETURN to_timestamp(s, 'YYYYMMDD')::timestamp; END IF;
  RETURN s::timestamp;
END $$;
CREATE OR REPLACE FUNCTION tsql.unit(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE lower($1)
    WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year' WHEN 'year' THEN 'year'
    WHEN 'qq' THEN 'quarter' WHEN 'q' THEN 'quarter' WHEN 'quarter' THEN 'quarter'
    WHEN 'mm' THEN 'month' WHEN 'm' THEN 'month' WHEN 'month' THEN 'month'
    WHEN 'dy' THEN 'dayofyear' WHEN 'y' THEN 'dayofyear' WHEN 'dayofyear' THEN 'dayofyear'
    WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day' WHEN 'day' THEN 'day'
    WHEN 'wk' THEN 'week' WHEN 'ww' THEN 'week' WHEN 'week' THEN 'week'
    WHEN 'dw' THEN 'weekday' WHEN 'w' THEN 'weekday' WHEN 'weekday' THEN 'weekday'
    WHEN 'hh' THEN 'hour' WHEN 'hour' THEN 'hour'
    WHEN 'mi' THEN 'minute' WHEN 'n' THEN 'minute' WHEN 'minute' THEN 'minute'
    WHEN 'ss' THEN 'second' WHEN 's' THEN 'second' WHEN 'second' THEN 'second'
    WHEN 'ms' THEN 'millisecond' WHEN 'millisecond' THEN 'millisecond'
    ELSE lower($1) END $$;
CREATE OR REPLACE FUNCTION tsql.dateadd(text, numeric, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE tsql.unit($1)
    WHEN 'year' THEN $3 + make_interval(years => trunc($2)::int)
    WHEN 'quarter' THEN $3 + make_interval(months => 3 * trunc($2)::int)
    WHEN 'month' THEN $3 + make_interval(months => trunc($2)::int)
    WHEN 'week' THEN $3 + make_interval(days => 7 * trunc($2)::int)
    WHEN 'hour' THEN $3 + make_interval(hours => trunc($2)::int)
    WHEN 'minute' THEN $3 + make_interval(mins => trunc($2)::int)
    WHEN 'second' THEN $3 + make_interval(secs => trunc($2)::int)
    WHEN 'millisecond' THEN $3 + trunc($2) * interval '1 millisecond'
    ELSE $3 + make_interval(days => trunc($2)::int) END $$;
CREATE OR REPLACE FUNCTION tsql.dateadd(text, numeric, text) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.dateadd($1, $2, tsql.to_datetime($3)) $$;
CREATE OR REPLACE FUNCTION tsql.datediff(text, timestamp, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT (CASE tsql.unit($1)
    WHEN 'year' THEN extract(year FROM $3) - extract(year FROM $2)
    WHEN 'quarter' THEN (extract(year FROM $3) * 4 + extract(quarter FROM $3)) - (extract(year FROM $2) * 4 + extract(quarter FROM $2))
    WHEN 'month' THEN (extract(year FROM $3) * 12 + extract(month FROM $3)) - (extract(year FROM $2) * 12 + extract(month FROM $2))
    WHEN 'week' THEN (date_trunc('day', $3)::date - extract(dow FROM $3)::int) - (date_trunc('day', $2)::date - extract(dow FROM $2)::int)
    WHEN 'hour' THEN floor(extract(epoch FROM date_trunc('hour', $3)) / 3600) - floor(extract(epoch FROM date_trunc('hour', $2)) / 3600)
    WHEN 'minute' THEN floor(extract(epoch FROM date_trunc('minute', $3)) / 60) - floor(extract(epoch FROM date_trunc('minute', $2)) / 60)
    WHEN 'second' THEN floor(extract(epoch FROM date_trunc('second', $3))) - floor(extract(epoch FROM date_trunc('second', $2)))
    WHEN 'millisecond' THEN floor(extract(epoch FROM $3) * 1000) - floor(extract(epoch FROM $2) * 1000)
    ELSE $3::date - $2::date END)::integer $$;
CREATE OR REPLACE FUNCTION tsql.datediff(text, text, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.datediff($1, tsql.to_datetime($2), $3) $$;
CREATE OR REPLACE FUNCTION tsql.datediff(text, timestamp, text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.datediff($1, $2, tsql.to_datetime($3)) $$;
CREATE OR REPLACE FUNCTION tsql.datediff(text, text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.datediff($1, tsql.to_datetime($2), tsql.to_datetime($3)) $$;
CREATE OR REPLACE FUNCTION tsql.datepart(text, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT (CASE tsql.unit($1) WHEN 'weekday' THEN extract(dow FROM $2) + 1 WHEN 'dayofyear' THEN extract(doy FROM $2)
    WHEN 'millisecond' THEN floor(extract(milliseconds FROM $2))::int % 1000
    WHEN 'second' THEN floor(extract(second FROM $2)) ELSE date_part(tsql.unit($1), $2) END)::integer $$;
CREATE OR REPLACE FUNCTION tsql.datepart(text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.datepart($1, tsql.to_datetime($2)) $$;
CREATE OR REPLACE FUNCTION tsql.datename(text, timestamp) RETURNS citext LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE tsql.unit($1) WHEN 'month' THEN trim(to_char($2, 'Month')) WHEN 'weekday' THEN trim(to_char($2, 'Day')) ELSE tsql.datepart($1, $2)::text END::citext $$;
CREATE OR REPLACE FUNCTION tsql.year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION tsql.month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION tsql.day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION tsql.year(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.year(tsql.to_datetime($1)) $$;
CREATE OR REPLACE FUNCTION tsql.month(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.month(tsql.to_datetime($1)) $$;
CREATE OR REPLACE FUNCTION tsql.day(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.day(tsql.to_datetime($1)) $$;

-- CONVERT/CAST to character types, with the date styles.
CREATE OR REPLACE FUNCTION tsql.to_varchar(timestamp, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $2
    WHEN 1 THEN to_char($1, 'MM/DD/YY') WHEN 101 THEN to_char($1, 'MM/DD/YYYY')
    WHEN 2 THEN to_char($1, 'YY.MM.DD') WHEN 102 THEN to_char($1, 'YYYY.MM.DD')
    WHEN 3 THEN to_char($1, 'DD/MM/YY') WHEN 103 THEN to_char($1, 'DD/MM/YYYY')
    WHEN 4 THEN to_char($1, 'DD.MM.YY') WHEN 104 THEN to_char($1, 'DD.MM.YYYY')
    WHEN 5 THEN to_char($1, 'DD-MM-YY') WHEN 105 THEN to_char($1, 'DD-MM-YYYY')
    WHEN 6 THEN to_char($1, 'DD Mon YY') WHEN 106 THEN to_char($1, 'DD Mon YYYY')
    WHEN 7 THEN to_char($1, 'Mon DD, YY') WHEN 107 THEN to_char($1, 'Mon DD, YYYY')
    WHEN 8 THEN to_char($1, 'HH24:MI:SS') WHEN 108 THEN to_char($1, 'HH24:MI:SS')
    WHEN 10 THEN to_char($1, 'MM-DD-YY') WHEN 110 THEN to_char($1, 'MM-DD-YYYY')
    WHEN 11 THEN to_char($1, 'YY/MM/DD') WHEN 111 THEN to_char($1, 'YYYY/MM/DD')
    WHEN 12 THEN to_char($1, 'YYMMDD') WHEN 112 THEN to_char($1, 'YYYYMMDD')
    WHEN 13 THEN to_char($1, 'DD Mon YYYY HH24:MI:SS:MS') WHEN 113 THEN to_char($1, 'DD Mon YYYY HH24:MI:SS:MS')
    WHEN 14 THEN to_char($1, 'HH24:MI:SS:MS') WHEN 114 THEN to_char($1, 'HH24:MI:SS:MS')
    WHEN 20 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS') WHEN 120 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS')
    WHEN 21 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS.MS') WHEN 121 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS.MS')
    WHEN 23 THEN to_char($1, 'YYYY-MM-DD')
    WHEN 126 THEN to_char($1, 'YYYY-MM-DD"T"HH24:MI:SS.MS')
    ELSE to_char($1, 'Mon ') || lpad(to_char($1, 'FMDD'), 2) || to_char($1, ' YYYY ') || lpad(to_char($1, 'FMHH12:MI'), 5) || to_char($1, 'AM') END $$;
CREATE OR REPLACE FUNCTION tsql.to_varchar(text, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE OR REPLACE FUNCTION tsql.to_varchar(numeric, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1::text $$;
CREATE OR REPLACE FUNCTION tsql.to_varchar(double precision, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1::text $$;
CREATE OR REPLACE FUNCTION tsql.to_varchar(boolean, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 THEN '1' ELSE '0' END $$;
CREATE OR REPLACE FUNCTION tsql.to_varchar(anyelement, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1::text $$;

-- Strings.
CREATE OR REPLACE FUNCTION tsql.len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim($1, ' ')) $$;
CREATE OR REPLACE FUNCTION tsql.datalength(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT octet_length($1) $$;
CREATE OR REPLACE FUNCTION tsql.charindex(text, text, integer DEFAULT 1) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN $3 IS NULL OR $3 < 1 THEN strpos(lower($2), lower($1))
    ELSE CASE WHEN strpos(lower(substr($2, $3)), lower($1)) = 0 THEN 0 ELSE strpos(lower(substr($2, $3)), lower($1)) + $3 - 1 END END $$;
CREATE OR REPLACE FUNCTION tsql.patindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT coalesce((SELECT min(i) FROM generate_series(1, greatest(length($2), 1)) i WHERE substr($2, i) ILIKE ltrim($1, '%')), 0) $$;
CREATE OR REPLACE FUNCTION tsql.space(integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT repeat(' ', $1) $$;
CREATE OR REPLACE FUNCTION tsql.replicate(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT repeat($1, $2) $$;
CREATE OR REPLACE FUNCTION tsql.stuff(text, integer, integer, text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT overlay($1 placing coalesce($4, '') from $2 for $3) $$;
CREATE OR REPLACE FUNCTION tsql.str(double precision, integer DEFAULT 10, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT lpad(round($1::numeric, $3)::text, $2) $$;
CREATE OR REPLACE FUNCTION tsql.isnumeric(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 ~ '^\s*[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?\s*$' THEN 1 ELSE 0 END $$;
CREATE OR REPLACE FUNCTION tsql.isdate(text) RETURNS integer LANGUAGE plpgsql IMMUTABLE AS $$ BEGIN PERFORM $1::timestamp; RETURN 1; EXCEPTION WHEN others THEN RETURN 0; END $$;
CREATE OR REPLACE FUNCTION tsql.square(double precision) RETURNS double precision LANGUAGE sql IMMUTABLE AS $$ SELECT $1 * $1 $$;

-- Catalog functions and system views. A catalog is a schema; ids are the schema's/relation's oid.
CREATE OR REPLACE FUNCTION tsql.db_id(text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS $$
  SELECT oid::integer FROM pg_namespace WHERE nspname = lower(coalesce($1, current_schema())) $$;
CREATE OR REPLACE FUNCTION tsql.db_name(integer DEFAULT NULL) RETURNS citext LANGUAGE sql STABLE AS $$
  SELECT nspname::citext FROM pg_namespace WHERE oid = coalesce($1::oid, (SELECT oid FROM pg_namespace WHERE nspname = current_schema())) $$;
CREATE OR REPLACE FUNCTION tsql.split_name(text) RETURNS text[] LANGUAGE sql IMMUTABLE AS $$
  SELECT array_remove(string_to_array(lower(replace(replace(replace($1, '[', ''), ']', ''), '"', '')), '.'), '') $$;
CREATE OR REPLACE FUNCTION tsql.object_id(text, text DEFAULT NULL) RETURNS integer LANGUAGE plpgsql STABLE AS $$
DECLARE p text[] := tsql.split_name($1); obj text; sch text; r integer;
BEGIN
  IF $1 LIKE '#%' THEN
    SELECT c.oid::integer INTO r FROM pg_class c WHERE c.relname = lower(substr($1, 2)) AND c.relnamespace = pg_my_temp_schema();
    RETURN r;
  END IF;
  obj := p[array_length(p, 1)];
  sch := CASE WHEN array_length(p, 1) >= 3 THEN p[1] WHEN array_length(p, 1) = 2 AND p[1] <> 'dbo' THEN p[1] ELSE current_schema() END;
  SELECT c.oid::integer INTO r FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
   WHERE n.nspname = sch AND c.relname = obj AND c.relkind IN ('r', 'v', 'm', 'p', 'f');
  IF r IS NULL THEN
    SELECT min(f.oid)::integer INTO r FROM pg_proc f JOIN pg_namespace n ON n.oid = f.pronamespace WHERE n.nspname = sch AND f.proname = obj;
  END IF;
  RETURN r;
END $$;
CREATE OR REPLACE FUNCTION tsql.sysobjects(text) RETURNS TABLE (name citext, id integer, xtype citext, type citext, uid smallint, crdate timestamp, parent_obj integer)
LANGUAGE sql STABLE AS $$
  SELECT c.relname::citext, c.oid::integer, CASE WHEN c.relkind = 'v' THEN 'V' ELSE 'U' END::citext,
         CASE WHEN c.relkind = 'v' THEN 'V' ELSE 'U' END::citext, 1::smallint, timestamp '2000-01-01', 0
    FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
   WHERE n.nspname = lower($1) AND c.relkind IN ('r', 'v', 'm', 'p')
  UNION ALL
  SELECT f.proname::citext, f.oid::integer, CASE WHEN f.prokind = 'p' OR f.prorettype = 'void'::regtype OR f.proretset THEN 'P' ELSE 'FN' END::citext,
         CASE WHEN f.prokind = 'p' OR f.prorettype = 'void'::regtype OR f.proretset THEN 'P' ELSE 'FN' END::citext, 1::smallint, timestamp '2000-01-01', 0
    FROM pg_proc f JOIN pg_namespace n ON n.oid = f.pronamespace WHERE n.nspname = lower($1) $$;
CREATE OR REPLACE VIEW sys.objects AS
  SELECT name, id AS object_id, xtype AS type,
         (CASE xtype WHEN 'U' THEN 'USER_TABLE' WHEN 'V' THEN 'VIEW' WHEN 'P' THEN 'SQL_STORED_PROCEDURE' ELSE 'SQL_SCALAR_FUNCTION' END)::citext AS type_desc,
         1 AS schema_id, 0 AS parent_object_id, crdate AS create_date, crdate AS modify_date
    FROM tsql.sysobjects(current_schema());
CREATE OR REPLACE VIEW sys.tables AS SELECT * FROM sys.objects WHERE type = 'U';
CREATE OR REPLACE VIEW sys.views AS SELECT * FROM sys.objects WHERE type = 'V';
CREATE OR REPLACE VIEW sys.procedures AS SELECT * FROM sys.objects WHERE type = 'P';
CREATE OR REPLACE VIEW sys.columns AS
  SELECT a.attrelid::integer AS object_id, a.attname::citext AS name, a.attnum::integer AS column_id,
         a.atttypid::integer AS system_type_id, NOT a.attnotnull AS is_nullable, a.attidentity <> '' AS is_identity
    FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace
   WHERE n.nspname = current_schema() AND a.attnum > 0 AND NOT a.attisdropped;
CREATE OR REPLACE VIEW sys.databases AS
  SELECT n.nspname::citext AS name, n.oid::integer AS database_id, timestamp '2000-01-01' AS create_date
    FROM pg_namespace n WHERE n.nspname NOT LIKE 'pg\_%' AND n.nspname NOT IN ('information_schema', 'tsql', 'sys', 'public');
CREATE OR REPLACE VIEW sys.master_files AS
  SELECT d.database_id, 1 AS file_id, 0::smallint AS type, 'ROWS'::citext AS type_desc, d.name AS name,
         ('/var/opt/mssql/data/' || d.name || '.mdf')::citext AS physical_name,
         greatest(1, ceil(coalesce((SELECT sum(pg_total_relation_size(c.oid)) FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
                                     WHERE n.nspname = d.name::text AND c.relkind IN ('r', 'm')), 0) / 8192.0))::integer AS size
    FROM sys.databases d
  UNION ALL
  SELECT d.database_id, 2, 1::smallint, 'LOG'::citext, (d.name || '_log')::citext, ('/var/opt/mssql/data/' || d.name || '_log.ldf')::citext,
         greatest(1, ceil(coalesce((SELECT sum(pg_total_relation_size(c.oid)) FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
                                     WHERE n.nspname = d.name::text AND c.relkind IN ('r', 'm')), 0) / 8192.0 / 4))::integer
    FROM sys.databases d;
CREATE OR REPLACE VIEW master.sysdatabases AS SELECT name, database_id AS dbid, create_date AS crdate FROM sys.databases;
CREATE OR REPLACE VIEW master.sysprocesses AS
  SELECT a.pid::smallint AS spid, coalesce(tsql.db_id(s.dbname), 0)::smallint AS dbid, coalesce(a.application_name, '')::citext AS program_name,
         coalesce(s.login, a.usename)::citext AS loginame, coalesce(host(a.client_addr), '')::citext AS hostname,
         (CASE WHEN a.state = 'active' THEN 'runnable' ELSE 'sleeping' END)::citext AS status,
         a.backend_start::timestamp AS login_time, coalesce(a.state_change, a.backend_start)::timestamp AS last_batch
    FROM pg_stat_activity a JOIN tsql.sessions s ON s.pid = a.pid;

-- Identity and rowversion.
CREATE OR REPLACE FUNCTION tsql.ident_current(text) RETURNS numeric LANGUAGE plpgsql VOLATILE AS $$
DECLARE p text[] := tsql.split_name($1); sch text; seq text; v numeric; called boolean;
BEGIN
  sch := CASE WHEN array_length(p, 1) >= 3 THEN p[1] WHEN array_length(p, 1) = 2 AND p[1] <> 'dbo' THEN p[1] ELSE current_schema() END;
  SELECT pg_get_serial_sequence(quote_ident(sch) || '.' || quote_ident(c.relname), a.attname) INTO seq
    FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace JOIN pg_attribute a ON a.attrelid = c.oid
   WHERE n.nspname = sch AND c.relname = p[array_length(p, 1)] AND a.attidentity <> '' LIMIT 1;
  IF seq IS NULL THEN RETURN NULL; END IF;
  EXECUTE 'SELECT last_value, is_called FROM ' || seq INTO v, called;
  RETURN v;
END $$;
CREATE OR REPLACE FUNCTION tsql.dbts() RETURNS bigint LANGUAGE sql VOLATILE AS $$ SELECT CASE WHEN is_called THEN last_value ELSE 2000 END FROM tsql.dbts_seq $$;
CREATE OR REPLACE FUNCTION tsql.rowversion_trigger() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
  NEW := jsonb_populate_record(NEW, jsonb_build_object(TG_ARGV[0], nextval('tsql.dbts_seq')));
  RETURN NEW;
END $$;
SELECT setval('tsql.dbts_seq', 2000) WHERE NOT (SELECT is_called FROM tsql.dbts_seq);

-- Conversions used by CAST/CONVERT, tinyint, rounding, identity.
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_type t JOIN pg_namespace n ON n.oid = t.typnamespace WHERE n.nspname = 'tsql' AND t.typname = 'tinyint') THEN
    CREATE DOMAIN tsql.tinyint AS smallint CHECK (VALUE BETWEEN 0 AND 255);
  END IF;
END $$;
CREATE OR REPLACE FUNCTION tsql.to_number(text) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN btrim($1) = '' THEN 0 ELSE btrim($1)::numeric END $$;
CREATE OR REPLACE FUNCTION tsql.to_number(numeric) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE OR REPLACE FUNCTION tsql.to_number(integer) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE OR REPLACE FUNCTION tsql.to_number(bigint) RETURNS bigint LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE OR REPLACE FUNCTION tsql.to_number(smallint) RETURNS smallint LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE OR REPLACE FUNCTION tsql.to_number(double precision) RETURNS double precision LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE OR REPLACE FUNCTION tsql.to_number(real) RETURNS real LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE OR REPLACE FUNCTION tsql.to_number(boolean) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 THEN 1 ELSE 0 END $$;
CREATE OR REPLACE FUNCTION tsql.to_number(timestamp) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT (extract(epoch FROM $1 - timestamp '1900-01-01') / 86400)::numeric $$;
CREATE OR REPLACE FUNCTION tsql.to_datetime(timestamp, integer DEFAULT 0) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE OR REPLACE FUNCTION tsql.to_datetime(date, integer DEFAULT 0) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1::timestamp $$;
CREATE OR REPLACE FUNCTION tsql.to_datetime(numeric, integer DEFAULT 0) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT timestamp '1900-01-01' + $1 * interval '1 day' $$;
CREATE OR REPLACE FUNCTION tsql.to_varchar(date, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.to_varchar($1::timestamp, $2) $$;
CREATE OR REPLACE FUNCTION tsql.round(numeric, integer, integer DEFAULT 0) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $3 <> 0 THEN trunc($1, $2) ELSE round($1, $2) END $$;
CREATE OR REPLACE FUNCTION tsql.round(double precision, integer, integer DEFAULT 0) RETURNS double precision LANGUAGE sql IMMUTABLE AS $$ SELECT (CASE WHEN $3 <> 0 THEN trunc($1::numeric, $2) ELSE round($1::numeric, $2) END)::double precision $$;
CREATE OR REPLACE FUNCTION tsql.scope_identity() RETURNS numeric LANGUAGE plpgsql VOLATILE AS $$ BEGIN RETURN lastval(); EXCEPTION WHEN others THEN RETURN NULL; END $$;

-- COUNT gives int; SUM of int/smallint gives int, of other types as PostgreSQL sums them.
CREATE OR REPLACE FUNCTION tsql.int4(bigint) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT $1::integer $$;
CREATE OR REPLACE FUNCTION tsql.sum_int4(integer, integer) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 IS NULL THEN $2 WHEN $2 IS NULL THEN $1 ELSE $1 + $2 END $$;
CREATE OR REPLACE FUNCTION tsql.sum_int2(integer, smallint) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 IS NULL THEN $2 WHEN $2 IS NULL THEN $1 ELSE $1 + $2 END $$;
CREATE OR REPLACE FUNCTION tsql.sum_f4(double precision, real) RETURNS double precision LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 IS NULL THEN $2 WHEN $2 IS NULL THEN $1 ELSE $1 + $2 END $$;
CREATE OR REPLACE FUNCTION tsql.sum_num(numeric, numeric) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 IS NULL THEN $2 WHEN $2 IS NULL THEN $1 ELSE $1 + $2 END $$;
CREATE OR REPLACE FUNCTION tsql.sum_f8(double precision, double precision) RETURNS double precision LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 IS NULL THEN $2 WHEN $2 IS NULL THEN $1 ELSE $1 + $2 END $$;
CREATE OR REPLACE FUNCTION tsql.sum_i8(bigint, bigint) RETURNS bigint LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 IS NULL THEN $2 WHEN $2 IS NULL THEN $1 ELSE $1 + $2 END $$;
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace WHERE n.nspname = 'tsql' AND p.proname = 'sum') THEN
    CREATE AGGREGATE tsql.sum(integer) (SFUNC = tsql.sum_int4, STYPE = integer);
    CREATE AGGREGATE tsql.sum(smallint) (SFUNC = tsql.sum_int2, STYPE = integer);
    CREATE AGGREGATE tsql.sum(bigint) (SFUNC = tsql.sum_i8, STYPE = bigint);
    CREATE AGGREGATE tsql.sum(numeric) (SFUNC = tsql.sum_num, STYPE = numeric);
    CREATE AGGREGATE tsql.sum(double precision) (SFUNC = tsql.sum_f8, STYPE = double precision);
    CREATE AGGREGATE tsql.sum(real) (SFUNC = tsql.sum_f4, STYPE = double precision);
  END IF;
END $$;

-- SQL Server converts character values on assignment (INSERT ... SELECT, UPDATE SET) to the column's type.
DO $$
DECLARE src text; dst text;
BEGIN
  FOREACH src IN ARRAY ARRAY['text', 'citext', 'character varying'] LOOP
    FOREACH dst IN ARRAY ARRAY['integer', 'bigint', 'smallint', 'numeric', 'double precision', 'real', 'timestamp without time zone', 'date', 'boolean'] LOOP
      IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = src::regtype AND casttarget = dst::regtype) THEN
        EXECUTE format('CREATE CAST (%s AS %s) WITH INOUT AS ASSIGNMENT', src, dst);
      END IF;
    END LOOP;
  END LOOP;
END $$;

-- Identity values given explicitly (IDENTITY_INSERT, seed data): move the identity past them.
CREATE OR REPLACE FUNCTION tsql.resync_identity(sch text, tbl text DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
DECLARE r record; m numeric; lv numeric; ic boolean;
BEGIN
  FOR r IN SELECT c.relname, a.attname, pg_get_serial_sequence(quote_ident(n.nspname) || '.' || quote_ident(c.relname), a.attname) AS seq
             FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace
            WHERE n.nspname = sch AND (tbl IS NULL OR c.relname = tbl) AND a.attidentity <> '' AND NOT a.attisdropped LOOP
    EXECUTE format('SELECT max(%I) FROM %I.%I', r.attname, sch, r.relname) INTO m;
    EXECUTE 'SELECT last_value, is_called FROM ' || r.seq INTO lv, ic;
    IF m IS NOT NULL AND (m > lv OR (NOT ic AND m >= lv)) THEN PERFORM setval(r.seq, m::bigint); END IF;
  END LOOP;
END $$;
