-- Stand-in for SQL Server: functions, operators and catalog views that make PostgreSQL answer VATGenerator's T-SQL, loaded once before the seed.
CREATE EXTENSION IF NOT EXISTS citext;
CREATE EXTENSION IF NOT EXISTS pgcrypto;
CREATE SCHEMA IF NOT EXISTS sys;

-- Catalog: tables 'U', views 'V', functions 'FN', per schema (= SQL Server database).
CREATE OR REPLACE VIEW public.sysobjects_all AS
  SELECT c.relname::citext AS name, (CASE WHEN c.relkind = 'v' THEN 'V' ELSE 'U' END)::citext AS xtype,
         c.oid::int4 AS id, n.nspname::text AS sch
    FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace WHERE c.relkind IN ('r', 'v', 'p')
  UNION ALL
  SELECT p.proname::citext, 'FN'::citext, p.oid::int4, n.nspname::text
    FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace
   WHERE n.nspname NOT IN ('pg_catalog', 'information_schema', 'public');
CREATE OR REPLACE VIEW public.sysobjects AS SELECT name, xtype, id FROM public.sysobjects_all WHERE sch = current_schema();
CREATE OR REPLACE VIEW sys.objects AS SELECT name, xtype AS type, id AS object_id FROM public.sysobjects_all WHERE sch = current_schema();
CREATE OR REPLACE VIEW sys.tables AS SELECT name, object_id FROM sys.objects WHERE type = 'U';
CREATE OR REPLACE VIEW sys.views AS SELECT name, object_id FROM sys.objects WHERE type = 'V';
CREATE OR REPLACE VIEW sys.databases AS
  SELECT 'master'::citext AS name
  UNION ALL
  SELECT nspname::citext FROM pg_namespace
   WHERE nspname NOT LIKE 'pg\_%' AND nspname NOT IN ('information_schema', 'public', 'sys');

-- object_id('x'), object_id('[dbo].[x]'), object_id('db..x')
CREATE OR REPLACE FUNCTION public.object_id(n text) RETURNS int4 LANGUAGE sql STABLE AS $$
  SELECT o.id FROM public.sysobjects_all o,
         (SELECT lower(replace(replace(n, '[', ''), ']', '')) AS t) s
   WHERE o.sch = CASE WHEN position('..' IN s.t) > 0 THEN split_part(s.t, '..', 1) ELSE current_schema() END
     AND o.name = CASE WHEN position('..' IN s.t) > 0 THEN split_part(s.t, '..', 2) ELSE regexp_replace(s.t, '^dbo\.', '') END
   LIMIT 1
$$;

-- isnull: type of the first argument, also for text/number mixes.
CREATE OR REPLACE FUNCTION public.isnull(a anycompatible, b anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a, b) $$;
CREATE OR REPLACE FUNCTION public.isnull(a citext, b int4) RETURNS citext LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a, b::text::citext) $$;
-- A '' literal picks this one, not (citext, int4).
CREATE OR REPLACE FUNCTION public.isnull(a citext, b citext) RETURNS citext LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a, b) $$;
CREATE OR REPLACE FUNCTION public.isnull(a text, b int4) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a, b::text) $$;
CREATE OR REPLACE FUNCTION public.isnull(a int4, b text) RETURNS int4 LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a, nullif(b, '')::int4, 0) $$;

CREATE OR REPLACE FUNCTION public.len(s text) RETURNS int4 LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim(s)) $$;
CREATE OR REPLACE FUNCTION public.getdate() RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT localtimestamp::timestamp(3) $$;
CREATE OR REPLACE FUNCTION public.round(x float8, n int4) RETURNS float8 LANGUAGE sql IMMUTABLE AS $$ SELECT round(x::numeric, n)::float8 $$;
CREATE OR REPLACE FUNCTION public.day(d timestamp) RETURNS int4 LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM d)::int4 $$;
CREATE OR REPLACE FUNCTION public.month(d timestamp) RETURNS int4 LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM d)::int4 $$;
CREATE OR REPLACE FUNCTION public.year(d timestamp) RETURNS int4 LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM d)::int4 $$;
CREATE OR REPLACE FUNCTION public.space(n int4) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT repeat(' ', n) $$;

-- CONVERT(varchar(n), x, style): the listener rewrites it to left(tsql_str(x, style), n).
CREATE OR REPLACE FUNCTION public.tsql_str(d timestamp, style int4) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT to_char(d, CASE style
    WHEN 0 THEN 'Mon FMDD YYYY FMHH12:MIAM' WHEN 100 THEN 'Mon FMDD YYYY FMHH12:MIAM'
    WHEN 1 THEN 'MM/DD/YY' WHEN 101 THEN 'MM/DD/YYYY' WHEN 2 THEN 'YY.MM.DD' WHEN 102 THEN 'YYYY.MM.DD'
    WHEN 3 THEN 'DD/MM/YY' WHEN 103 THEN 'DD/MM/YYYY' WHEN 4 THEN 'DD.MM.YY' WHEN 104 THEN 'DD.MM.YYYY'
    WHEN 5 THEN 'DD-MM-YY' WHEN 105 THEN 'DD-MM-YYYY' WHEN 106 THEN 'DD Mon YYYY' WHEN 8 THEN 'HH24:MI:SS'
    WHEN 108 THEN 'HH24:MI:SS' WHEN 10 THEN 'MM-DD-YY' WHEN 110 THEN 'MM-DD-YYYY' WHEN 12 THEN 'YYMMDD'
    WHEN 112 THEN 'YYYYMMDD' WHEN 22 THEN 'MM/DD/YY HH12:MI:SS AM' WHEN 23 THEN 'YYYY-MM-DD'
    WHEN 120 THEN 'YYYY-MM-DD HH24:MI:SS' WHEN 121 THEN 'YYYY-MM-DD HH24:MI:SS.MS'
    ELSE 'YYYY-MM-DD HH24:MI:SS' END)
$$;
CREATE OR REPLACE FUNCTION public.tsql_str(x float8, style int4) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT x::text $$;

-- Body of the program's FormatDateTime(@dt, @format); CREATE FUNCTION FormatDateTime is answered with a wrapper over it.
CREATE OR REPLACE FUNCTION public.tsql_formatdatetime(dt timestamp, fmt text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE upper(fmt)
    WHEN 'LONGDATE' THEN to_char(dt, 'FMDay, FMMonth FMDD, YYYY')
    WHEN 'LONGDATEANDTIME' THEN to_char(dt, 'FMDay, FMMonth FMDD, YYYY ') || to_char(dt, 'HH12:MI:SS AM')
    WHEN 'SHORTDATE' THEN to_char(dt, 'Mon DD YYYY')
    WHEN 'SHORTDATEANDTIME' THEN to_char(dt, 'Mon DD YYYY HH12:MI AM')
    WHEN 'UNIXTIMESTAMP' THEN extract(epoch FROM dt)::bigint::text
    WHEN 'YYYYMMDD' THEN to_char(dt, 'YYYYMMDD') WHEN 'YYYY-MM-DD' THEN to_char(dt, 'YYYY-MM-DD')
    WHEN 'YYMMDD' THEN to_char(dt, 'YYMMDD') WHEN 'YY-MM-DD' THEN to_char(dt, 'YY-MM-DD')
    WHEN 'MMDDYY' THEN to_char(dt, 'MMDDYY') WHEN 'MM-DD-YY' THEN to_char(dt, 'MM-DD-YY')
    WHEN 'MM/DD/YY' THEN to_char(dt, 'MM/DD/YY') WHEN 'MM/DD/YYYY' THEN to_char(dt, 'MM/DD/YYYY')
    WHEN 'MM/YYYY' THEN to_char(dt, 'MM/YYYY') WHEN 'MM-YYYY' THEN to_char(dt, 'MM/YYYY')
    WHEN 'MM/YY' THEN to_char(dt, 'MM/YY') WHEN 'MM-YY' THEN to_char(dt, 'MM/YY')
    WHEN 'DDMMYY' THEN to_char(dt, 'DDMMYY') WHEN 'DD-MM-YY' THEN to_char(dt, 'DD-MM-YY')
    WHEN 'DD/MM/YY' THEN to_char(dt, 'DD/MM/YY') WHEN 'DD/MM/YYYY' THEN to_char(dt, 'DD/MM/YYYY')
    WHEN 'HH:MM:SS 24' THEN to_char(dt, 'HH24:MI:SS') WHEN 'HH:MM 24' THEN to_char(dt, 'HH24:MI')
    WHEN 'HH:MM:SS 12' THEN to_char(dt, 'FMHH12:MI:SS AM') WHEN 'HH:MM 12' THEN to_char(dt, 'FMHH12:MI AM')
    ELSE 'Invalid format specified' END
$$;

-- '+' on strings; citext = number and bit = number comparisons.
CREATE OR REPLACE FUNCTION public.tsql_cat(a text, b text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT a || b $$;
CREATE OR REPLACE FUNCTION public.tsql_cat(a citext, b citext) RETURNS citext LANGUAGE sql IMMUTABLE AS $$ SELECT (a::text || b::text)::citext $$;
CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = public.tsql_cat);
CREATE OPERATOR public.+ (LEFTARG = citext, RIGHTARG = citext, FUNCTION = public.tsql_cat);
CREATE OR REPLACE FUNCTION public.tsql_eq(a citext, b numeric) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT nullif(trim(a::text), '')::numeric = b $$;
CREATE OR REPLACE FUNCTION public.tsql_ne(a citext, b numeric) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT nullif(trim(a::text), '')::numeric <> b $$;
CREATE OR REPLACE FUNCTION public.tsql_eq(a citext, b int4) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT nullif(trim(a::text), '')::numeric = b $$;
CREATE OR REPLACE FUNCTION public.tsql_ne(a citext, b int4) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT nullif(trim(a::text), '')::numeric <> b $$;
CREATE OPERATOR public.= (LEFTARG = citext, RIGHTARG = numeric, FUNCTION = public.tsql_eq);
CREATE OPERATOR public.<> (LEFTARG = citext, RIGHTARG = numeric, FUNCTION = public.tsql_ne);
CREATE OPERATOR public.= (LEFTARG = citext, RIGHTARG = int4, FUNCTION = public.tsql_eq);
CREATE OPERATOR public.<> (LEFTARG = citext, RIGHTARG = int4, FUNCTION = public.tsql_ne);
CREATE OR REPLACE FUNCTION public.tsql_eq(a boolean, b int4) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT a::int4 = b $$;
CREATE OR REPLACE FUNCTION public.tsql_ne(a boolean, b int4) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT a::int4 <> b $$;
CREATE OPERATOR public.= (LEFTARG = boolean, RIGHTARG = int4, FUNCTION = public.tsql_eq);
CREATE OPERATOR public.<> (LEFTARG = boolean, RIGHTARG = int4, FUNCTION = public.tsql_ne);

-- Spellings of names seen in DDL, so result columns keep the case they were created with.
CREATE TABLE IF NOT EXISTS public.tds_names (lname text PRIMARY KEY, name text NOT NULL);
-- Definitions of views created through the listener, to re-create dependants after DROP ... CASCADE.
CREATE TABLE IF NOT EXISTS public.tds_views (sch text, name text, sql text, pending boolean NOT NULL DEFAULT false, PRIMARY KEY (sch, name));

-- SQL Server lets a view be dropped while other views use it; here DROP ... CASCADE drops them too,
-- so the listener marks them first and re-creates them from tds_views once their sources exist again.
CREATE OR REPLACE FUNCTION public.tds_mark_dependants(obj text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
    target oid := to_regclass(obj);
BEGIN
    IF target IS NULL THEN RETURN; END IF;
    UPDATE public.tds_views v SET pending = true
      FROM (WITH RECURSIVE d(id) AS (
                SELECT r.ev_class FROM pg_depend dp JOIN pg_rewrite r ON r.oid = dp.objid
                 WHERE dp.refobjid = target AND r.ev_class <> target
                UNION
                SELECT r.ev_class FROM pg_depend dp JOIN pg_rewrite r ON r.oid = dp.objid JOIN d ON dp.refobjid = d.id
                 WHERE r.ev_class <> d.id)
            SELECT n.nspname, c.relname FROM d JOIN pg_class c ON c.oid = d.id JOIN pg_namespace n ON n.oid = c.relnamespace) x
     WHERE v.sch = x.nspname AND v.name = x.relname;
END $$;

CREATE OR REPLACE FUNCTION public.tds_remember_view(obj text, def text) RETURNS void LANGUAGE sql AS $$
    INSERT INTO public.tds_views (sch, name, sql, pending)
    SELECT n.nspname, c.relname, def, false FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
     WHERE c.oid = to_regclass(obj)
    ON CONFLICT (sch, name) DO UPDATE SET sql = excluded.sql, pending = false
$$;

CREATE OR REPLACE FUNCTION public.tds_recreate_pending() RETURNS int LANGUAGE plpgsql AS $$
DECLARE
    v record;
    done int := 0;
    progress boolean := true;
BEGIN
    WHILE progress LOOP
        progress := false;
        FOR v IN SELECT * FROM public.tds_views WHERE pending AND sch = current_schema() LOOP
            BEGIN
                IF to_regclass(quote_ident(v.sch) || '.' || quote_ident(v.name)) IS NULL THEN
                    EXECUTE v.sql;
                END IF;
                UPDATE public.tds_views SET pending = false WHERE sch = v.sch AND name = v.name;
                progress := true;
                done := done + 1;
            EXCEPTION WHEN others THEN
                NULL;
            END;
        END LOOP;
    END LOOP;
    RETURN done;
END $$;
