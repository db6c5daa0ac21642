-- Part of the SQL Server stand-in (stubs/SqlServer): the PostgreSQL helpers that the statements
-- Translator.vb produces rely on. The server runs this file at every start, so each statement
-- can run again (CREATE OR REPLACE, IF NOT EXISTS, duplicates ignored).

-- Character columns are citext: equality, ordering and LIKE ignore case as in
-- Chinese_Taiwan_Stroke_CI_AS.
CREATE EXTENSION IF NOT EXISTS citext;

-- ## temp tables are real tables here, seen by every session.
CREATE SCHEMA IF NOT EXISTS gtmp;

-- T-SQL + on strings concatenates (NULL stays NULL); + on numbers keeps PostgreSQL's operators.
-- A string literal, parameter or character column on either side picks this operator.
CREATE OR REPLACE FUNCTION tsql_concat(a text, b text) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT a || b';
DO $$ BEGIN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END $$;

-- SQL Server compares varchar with a number or a datetime by converting the varchar to the
-- other type, and converts on assignment (INSERT/UPDATE of a text value, or of an untyped NULL
-- that PostgreSQL has already made text, into a numeric or datetime column).
DO $$
DECLARE
    t text; c text; o text; n text; s text;
    ops text[] := ARRAY['=', '<>', '<', '>', '<=', '>='];
    nms text[] := ARRAY['eq', 'ne', 'lt', 'gt', 'le', 'ge'];
BEGIN
    FOREACH t IN ARRAY ARRAY['smallint', 'integer', 'bigint', 'numeric', 'double precision', 'timestamp', 'date'] LOOP
        c := replace(t, ' ', '_');
        FOR i IN 1 .. 6 LOOP
            o := ops[i]; n := nms[i];
            EXECUTE format('CREATE OR REPLACE FUNCTION tsql_%s_%s_text(a %s, b text) RETURNS boolean LANGUAGE sql IMMUTABLE AS %L',
                           n, c, t, format('SELECT a %s b::%s', o, t));
            EXECUTE format('CREATE OR REPLACE FUNCTION tsql_%s_text_%s(a text, b %s) RETURNS boolean LANGUAGE sql IMMUTABLE AS %L',
                           n, c, t, format('SELECT a::%s %s b', t, o));
            BEGIN
                EXECUTE format('CREATE OPERATOR %s (LEFTARG = %s, RIGHTARG = text, FUNCTION = tsql_%s_%s_text)', o, t, n, c);
            EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
            BEGIN
                EXECUTE format('CREATE OPERATOR %s (LEFTARG = text, RIGHTARG = %s, FUNCTION = tsql_%s_text_%s)', o, t, n, c);
            EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END;
        END LOOP;
        FOREACH s IN ARRAY ARRAY['text', 'varchar', 'citext'] LOOP
            BEGIN
                EXECUTE format('CREATE CAST (%s AS %s) WITH INOUT AS ASSIGNMENT', s, t);
            EXCEPTION WHEN duplicate_object THEN NULL; END;
        END LOOP;
    END LOOP;
END $$;

-- datetime holds 1753-01-01 .. 9999-12-31; SQL Server refuses a value outside (error 242), which
-- a plain timestamp would store.
DO $$ BEGIN
    CREATE DOMAIN tsql_datetime AS timestamp CHECK (VALUE >= '1753-01-01');
EXCEPTION WHEN duplicate_object THEN NULL; END $$;

-- CONVERT(varchar, x [, style]) and the implicit number/date -> string conversion of LTRIM(x),
-- LEN(x), LEFT/RIGHT(x, n).
CREATE OR REPLACE FUNCTION tsql_text(x text, style int DEFAULT 0) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT x';
CREATE OR REPLACE FUNCTION tsql_text(x bigint, style int DEFAULT 0) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT x::text';
CREATE OR REPLACE FUNCTION tsql_text(x integer, style int DEFAULT 0) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT x::text';
CREATE OR REPLACE FUNCTION tsql_text(x smallint, style int DEFAULT 0) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT x::text';
-- money (numeric(19,4) here) converts with two decimals, e.g. 1234.5000 -> 1234.50.
CREATE OR REPLACE FUNCTION tsql_text(x numeric, style int DEFAULT 0) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN scale(x) = 4 THEN round(x, 2)::text ELSE x::text END';
CREATE OR REPLACE FUNCTION tsql_text(x double precision, style int DEFAULT 0) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT x::text';
CREATE OR REPLACE FUNCTION tsql_text(x boolean, style int DEFAULT 0) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN x THEN ''1'' ELSE ''0'' END';
-- Style codes of CONVERT(varchar, datetime, style); 0/100 is the default 'Jan  2 2020 12:00AM'.
CREATE OR REPLACE FUNCTION tsql_text(x timestamp, style int DEFAULT 0) RETURNS text
    LANGUAGE sql IMMUTABLE AS $f$
    SELECT CASE style
        WHEN 1 THEN to_char(x, 'MM/DD/YY')     WHEN 101 THEN to_char(x, 'MM/DD/YYYY')
        WHEN 2 THEN to_char(x, 'YY.MM.DD')     WHEN 102 THEN to_char(x, 'YYYY.MM.DD')
        WHEN 3 THEN to_char(x, 'DD/MM/YY')     WHEN 103 THEN to_char(x, 'DD/MM/YYYY')
        WHEN 11 THEN to_char(x, 'YY/MM/DD')    WHEN 111 THEN to_char(x, 'YYYY/MM/DD')
        WHEN 12 THEN to_char(x, 'YYMMDD')      WHEN 112 THEN to_char(x, 'YYYYMMDD')
        WHEN 8 THEN to_char(x, 'HH24:MI:SS')   WHEN 108 THEN to_char(x, 'HH24:MI:SS')
        WHEN 23 THEN to_char(x, 'YYYY-MM-DD')
        WHEN 20 THEN to_char(x, 'YYYY-MM-DD HH24:MI:SS')     WHEN 120 THEN to_char(x, 'YYYY-MM-DD HH24:MI:SS')
        WHEN 21 THEN to_char(x, 'YYYY-MM-DD HH24:MI:SS.MS')  WHEN 121 THEN to_char(x, 'YYYY-MM-DD HH24:MI:SS.MS')
        ELSE to_char(x, 'Mon ') || lpad(to_char(x, 'FMDD'), 2) || to_char(x, ' YYYY ')
             || lpad(to_char(x, 'FMHH12'), 2) || to_char(x, ':MIAM') END $f$;

CREATE OR REPLACE FUNCTION tsql_ltrim(x text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT ltrim(x, '' '')';
CREATE OR REPLACE FUNCTION tsql_rtrim(x text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT rtrim(x, '' '')';
CREATE OR REPLACE FUNCTION tsql_len(x text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim(x, '' ''))';
CREATE OR REPLACE FUNCTION tsql_left(x text, n bigint) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT left(x, n::int)';
CREATE OR REPLACE FUNCTION tsql_right(x text, n bigint) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT right(x, n::int)';
DO $$
DECLARE t text;
BEGIN
    FOREACH t IN ARRAY ARRAY['bigint', 'integer', 'smallint', 'numeric', 'double precision', 'boolean', 'timestamp'] LOOP
        EXECUTE format('CREATE OR REPLACE FUNCTION tsql_ltrim(x %s) RETURNS text LANGUAGE sql IMMUTABLE AS %L', t, 'SELECT tsql_text(x)');
        EXECUTE format('CREATE OR REPLACE FUNCTION tsql_rtrim(x %s) RETURNS text LANGUAGE sql IMMUTABLE AS %L', t, 'SELECT tsql_text(x)');
        EXECUTE format('CREATE OR REPLACE FUNCTION tsql_len(x %s) RETURNS integer LANGUAGE sql IMMUTABLE AS %L', t, 'SELECT length(tsql_text(x))');
        EXECUTE format('CREATE OR REPLACE FUNCTION tsql_left(x %s, n bigint) RETURNS text LANGUAGE sql IMMUTABLE AS %L', t, 'SELECT left(tsql_text(x), n::int)');
        EXECUTE format('CREATE OR REPLACE FUNCTION tsql_right(x %s, n bigint) RETURNS text LANGUAGE sql IMMUTABLE AS %L', t, 'SELECT right(tsql_text(x), n::int)');
    END LOOP;
END $$;

-- ISNULL(x, '') keeps the type of x: '' becomes 0 for numbers and 1900-01-01 for datetimes.
DO $$
DECLARE t text; b text;
BEGIN
    FOR t, b IN VALUES ('text', ''''''), ('citext', ''''''), ('smallint', '0'), ('integer', '0'),
                       ('bigint', '0'), ('numeric', '0'), ('double precision', '0'), ('boolean', 'false'),
                       ('timestamp', '''1900-01-01'''), ('date', '''1900-01-01''') LOOP
        EXECUTE format('CREATE OR REPLACE FUNCTION tsql_isnullblank(x %s) RETURNS %s LANGUAGE sql IMMUTABLE AS %L',
                       t, t, format('SELECT coalesce(x, %s)', b));
    END LOOP;
END $$;

-- REPLICATE gives NULL for a negative count (repeat gives '').
CREATE OR REPLACE FUNCTION tsql_replicate(x text, n numeric) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN n < 0 THEN NULL ELSE repeat(x, n::int) END';

-- STR(x [, length [, decimals]]): rounded, right-justified in length (default 10) characters,
-- all '*' when the number does not fit.
CREATE OR REPLACE FUNCTION tsql_str(x double precision, len int DEFAULT 10, decimals int DEFAULT 0) RETURNS text
    LANGUAGE plpgsql IMMUTABLE AS $f$
DECLARE s text; d int := least(greatest(decimals, 0), 16);
BEGIN
    IF x IS NULL OR len IS NULL THEN RETURN NULL; END IF;
    LOOP
        s := round(x::numeric, d)::text;
        EXIT WHEN length(s) <= len OR d = 0;
        d := d - 1;
    END LOOP;
    IF length(s) > len THEN RETURN repeat('*', len); END IF;
    RETURN lpad(s, len);
END $f$;

-- CHARINDEX(find, in [, start]): 1-based position ignoring case, 0 when absent.
CREATE OR REPLACE FUNCTION tsql_charindex(f text, s text, st bigint DEFAULT 1) RETURNS integer
    LANGUAGE sql IMMUTABLE AS $f$
    SELECT CASE WHEN p = 0 THEN 0 ELSE p + greatest(st, 1)::int - 1 END
    FROM (SELECT strpos(lower(substr(s, greatest(st, 1)::int)), lower(f)) AS p) q $f$;

-- DATEPART / YEAR / MONTH / DAY, DATEADD and DATEDIFF (DATEDIFF counts boundaries crossed, as
-- SQL Server does).
CREATE OR REPLACE FUNCTION tsql_datepart_name(part text) RETURNS text
    LANGUAGE sql IMMUTABLE AS $f$
    SELECT CASE lower(part)
        WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year' WHEN 'qq' THEN 'quarter' WHEN 'q' THEN 'quarter'
        WHEN 'mm' THEN 'month' WHEN 'm' THEN 'month' WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day'
        WHEN 'dy' THEN 'doy' WHEN 'y' THEN 'doy' WHEN 'dayofyear' THEN 'doy' WHEN 'wk' THEN 'week' WHEN 'ww' THEN 'week'
        WHEN 'hh' THEN 'hour' WHEN 'mi' THEN 'minute' WHEN 'n' THEN 'minute' WHEN 'ss' THEN 'second' WHEN 's' THEN 'second'
        WHEN 'ms' THEN 'millisecond' WHEN 'weekday' THEN 'dow' WHEN 'dw' THEN 'dow'
        ELSE lower(part) END $f$;
CREATE OR REPLACE FUNCTION tsql_datepart(part text, d timestamp) RETURNS integer
    LANGUAGE sql IMMUTABLE AS $f$
    SELECT CASE WHEN p = 'dow' THEN date_part('dow', d)::int + 1 ELSE floor(date_part(p, d))::int END
    FROM (SELECT tsql_datepart_name(part) AS p) q $f$;
CREATE OR REPLACE FUNCTION tsql_dateadd(part text, n numeric, d timestamp) RETURNS timestamp
    LANGUAGE sql IMMUTABLE AS $f$
    SELECT CASE WHEN p = 'quarter' THEN d + make_interval(months => 3 * n::int)
                WHEN p IN ('doy', 'dow') THEN d + make_interval(days => n::int)
                WHEN p = 'millisecond' THEN d + n * interval '1 millisecond'
                ELSE d + n::int * ('1 ' || p)::interval END
    FROM (SELECT tsql_datepart_name(part) AS p) q $f$;
CREATE OR REPLACE FUNCTION tsql_datediff(part text, a timestamp, b timestamp) RETURNS integer
    LANGUAGE sql IMMUTABLE AS $f$
    SELECT CASE p
        WHEN 'year' THEN date_part('year', b) - date_part('year', a)
        WHEN 'quarter' THEN (date_part('year', b) - date_part('year', a)) * 4 + date_part('quarter', b) - date_part('quarter', a)
        WHEN 'month' THEN (date_part('year', b) - date_part('year', a)) * 12 + date_part('month', b) - date_part('month', a)
        WHEN 'week' THEN (b::date - date_part('dow', b)::int - (a::date - date_part('dow', a)::int)) / 7
        WHEN 'hour' THEN floor(date_part('epoch', date_trunc('hour', b) - date_trunc('hour', a)) / 3600)
        WHEN 'minute' THEN floor(date_part('epoch', date_trunc('minute', b) - date_trunc('minute', a)) / 60)
        WHEN 'second' THEN floor(date_part('epoch', date_trunc('second', b) - date_trunc('second', a)))
        ELSE b::date - a::date END::int
    FROM (SELECT tsql_datepart_name(part) AS p) q $f$;
