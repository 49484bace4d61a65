-- SQL Server stand-in: what its PostgreSQL database holds besides the user's databases. Run at each
-- start (idempotent). Each SQL Server database is a schema of the same name in lower case, holding
-- its tables and views, a table "tds$modules" with its procedures' and functions' T-SQL, and views
-- that answer SQL Server's catalog queries (sysobjects, sys.objects, INFORMATION_SCHEMA.COLUMNS...).
-- Schema tds holds the list of databases and the functions and operators that T-SQL expressions are
-- translated into. Text is citext, so comparisons are case-insensitive as in Chinese_PRC_CI_AS.

SET check_function_bodies = off;
CREATE EXTENSION IF NOT EXISTS citext SCHEMA public;
CREATE SCHEMA IF NOT EXISTS tds;

CREATE TABLE IF NOT EXISTS tds.databases (
    id serial,
    name citext PRIMARY KEY,
    schema_name text NOT NULL UNIQUE,
    created timestamp(3) NOT NULL DEFAULT localtimestamp,
    recovery text NOT NULL DEFAULT 'FULL',
    user_access text NOT NULL DEFAULT 'MULTI_USER',
    state text NOT NULL DEFAULT 'ONLINE'
);
CREATE TABLE IF NOT EXISTS tds.logins (
    name citext PRIMARY KEY,
    password text,
    default_database citext,
    created timestamp(3) NOT NULL DEFAULT localtimestamp
);
CREATE TABLE IF NOT EXISTS tds.users (
    db citext NOT NULL,
    name citext NOT NULL,
    login citext,
    roles text[] NOT NULL DEFAULT '{}',
    PRIMARY KEY (db, name)
);
CREATE TABLE IF NOT EXISTS tds.configuration (
    name citext PRIMARY KEY,
    value integer NOT NULL
);
CREATE SEQUENCE IF NOT EXISTS tds.module_ids START WITH 1000000000;

-- ---------------------------------------------------------------- operators
CREATE OR REPLACE FUNCTION tds.plus_text(text, text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 || $2';
CREATE OR REPLACE FUNCTION tds.plus_citext(citext, citext) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS 'SELECT ($1::text || $2::text)::citext';
CREATE OR REPLACE FUNCTION tds.plus_days(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 + $2 * interval ''1 day''';
CREATE OR REPLACE FUNCTION tds.minus_days(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 - $2 * interval ''1 day''';
CREATE OR REPLACE FUNCTION tds.plus_days_int(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 + $2 * interval ''1 day''';
CREATE OR REPLACE FUNCTION tds.minus_days_int(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 - $2 * interval ''1 day''';
CREATE OR REPLACE FUNCTION tds.text_eq_num(text, numeric) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1::numeric = $2';
DO $$
DECLARE
    op record;
BEGIN
    FOR op IN SELECT * FROM (VALUES
        ('+', 'text', 'text', 'tds.plus_text'),
        ('+', 'citext', 'citext', 'tds.plus_citext'),
        ('+', 'timestamp', 'numeric', 'tds.plus_days'),
        ('-', 'timestamp', 'numeric', 'tds.minus_days'),
        ('+', 'timestamp', 'integer', 'tds.plus_days_int'),
        ('-', 'timestamp', 'integer', 'tds.minus_days_int')) AS t(name, l, r, f)
    LOOP
        IF NOT EXISTS (SELECT 1 FROM pg_operator o WHERE o.oprname = op.name AND o.oprleft = op.l::regtype AND o.oprright = op.r::regtype) THEN
            EXECUTE format('CREATE OPERATOR tds.%s (LEFTARG = %s, RIGHTARG = %s, FUNCTION = %s)', op.name, op.l, op.r, op.f);
        END IF;
    END LOOP;
END $$;

-- ---------------------------------------------------------------- aggregates with T-SQL's result types
CREATE OR REPLACE FUNCTION tds.sum_small(integer, smallint) RETURNS integer LANGUAGE sql IMMUTABLE AS
    'SELECT CASE WHEN $2 IS NULL THEN $1 WHEN $1 IS NULL THEN $2::integer ELSE $1 + $2 END';
CREATE OR REPLACE FUNCTION tds.avg_int_final(bigint[]) RETURNS integer LANGUAGE sql IMMUTABLE AS
    'SELECT CASE WHEN $1[1] = 0 THEN NULL ELSE trunc($1[2]::numeric / $1[1])::integer END';
CREATE OR REPLACE FUNCTION tds.avg_num_step(numeric[], numeric) RETURNS numeric[] LANGUAGE sql IMMUTABLE AS
    'SELECT CASE WHEN $2 IS NULL THEN $1 ELSE ARRAY[$1[1] + 1, $1[2] + $2] END';
CREATE OR REPLACE FUNCTION tds.avg_num_final(numeric[]) RETURNS numeric LANGUAGE sql IMMUTABLE AS
    'SELECT CASE WHEN $1[1] = 0 THEN NULL ELSE round($1[2] / $1[1], greatest(scale($1[2]), 6)) END';
CREATE OR REPLACE FUNCTION tds.avg_flt_step(double precision[], double precision) RETURNS double precision[] LANGUAGE sql IMMUTABLE AS
    'SELECT CASE WHEN $2 IS NULL THEN $1 ELSE ARRAY[$1[1] + 1, $1[2] + $2] END';
CREATE OR REPLACE FUNCTION tds.avg_flt_final(double precision[]) RETURNS double precision LANGUAGE sql IMMUTABLE AS
    'SELECT CASE WHEN $1[1] = 0 THEN NULL ELSE $1[2] / $1[1] END';
DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_proc WHERE proname = 'tsum' AND pronamespace = 'tds'::regnamespace) THEN
        CREATE AGGREGATE tds.tsum(integer) (SFUNC = int4pl, STYPE = integer);
        CREATE AGGREGATE tds.tsum(smallint) (SFUNC = tds.sum_small, STYPE = integer);
        CREATE AGGREGATE tds.tsum(bigint) (SFUNC = int8pl, STYPE = bigint);
        CREATE AGGREGATE tds.tsum(numeric) (SFUNC = numeric_add, STYPE = numeric);
        CREATE AGGREGATE tds.tsum(double precision) (SFUNC = float8pl, STYPE = double precision);
        CREATE AGGREGATE tds.tsum(real) (SFUNC = float4pl, STYPE = real);
        CREATE AGGREGATE tds.tavg(integer) (SFUNC = int4_avg_accum, STYPE = bigint[], FINALFUNC = tds.avg_int_final, INITCOND = '{0,0}');
        CREATE AGGREGATE tds.tavg(smallint) (SFUNC = int2_avg_accum, STYPE = bigint[], FINALFUNC = tds.avg_int_final, INITCOND = '{0,0}');
        CREATE AGGREGATE tds.tavg(numeric) (SFUNC = tds.avg_num_step, STYPE = numeric[], FINALFUNC = tds.avg_num_final, INITCOND = '{0,0}');
        CREATE AGGREGATE tds.tavg(double precision) (SFUNC = tds.avg_flt_step, STYPE = double precision[], FINALFUNC = tds.avg_flt_final, INITCOND = '{0,0}');
    END IF;
END $$;

-- ---------------------------------------------------------------- string functions
CREATE OR REPLACE FUNCTION tds.len(text) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$SELECT length(rtrim($1, ' '))$$;
CREATE OR REPLACE FUNCTION tds.len(numeric) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$SELECT length($1::text)$$;
CREATE OR REPLACE FUNCTION tds.datalength(text) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$SELECT octet_length($1)$$;
CREATE OR REPLACE FUNCTION tds.datalength(bytea) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$SELECT octet_length($1)$$;
CREATE OR REPLACE FUNCTION tds.datalength(numeric) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$SELECT 8$$;
CREATE OR REPLACE FUNCTION tds.charindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$SELECT strpos(lower($2), lower($1))$$;
CREATE OR REPLACE FUNCTION tds.charindex(text, text, integer) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT CASE WHEN $3 <= 1 THEN strpos(lower($2), lower($1))
                WHEN strpos(lower(substr($2, $3)), lower($1)) = 0 THEN 0
                ELSE strpos(lower(substr($2, $3)), lower($1)) + $3 - 1 END$$;
CREATE OR REPLACE FUNCTION tds.like_regex(pattern text) RETURNS text LANGUAGE plpgsql IMMUTABLE STRICT AS $$
DECLARE
    result text := '';
    i integer := 1;
    c text;
    j integer;
BEGIN
    WHILE i <= length(pattern) LOOP
        c := substr(pattern, i, 1);
        IF c = '%' THEN result := result || '.*';
        ELSIF c = '_' THEN result := result || '.';
        ELSIF c = '[' THEN
            j := strpos(substr(pattern, i + 1), ']');
            IF j = 0 THEN result := result || '\['; ELSE
                result := result || '[' || replace(substr(pattern, i + 1, j - 1), '\', '\\') || ']';
                i := i + j;
            END IF;
        ELSIF c ~ '[\\.^$|?*+(){}]' THEN result := result || '\' || c;
        ELSE result := result || c;
        END IF;
        i := i + 1;
    END LOOP;
    RETURN '^' || result || '$';
END $$;
CREATE OR REPLACE FUNCTION tds.like(text, text) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1 ~* tds.like_regex($2)$$;
CREATE OR REPLACE FUNCTION tds.patindex(text, text) RETURNS integer LANGUAGE plpgsql IMMUTABLE STRICT AS $$
DECLARE
    rx text := tds.like_regex($1);
BEGIN
    -- A leading % lets the match start anywhere; the position is where the rest of the pattern starts.
    rx := substr(rx, 2, length(rx) - 2);
    IF rx LIKE '.*%' THEN rx := substr(rx, 3); ELSE rx := '^' || rx; END IF;
    IF rx LIKE '%.*' THEN rx := substr(rx, 1, length(rx) - 2); ELSE rx := rx || '$'; END IF;
    RETURN regexp_instr($2, rx, 1, 1, 0, 'i');
END $$;
CREATE OR REPLACE FUNCTION tds.replicate(text, integer) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT repeat($1, greatest($2, 0))$$;
CREATE OR REPLACE FUNCTION tds.space(integer) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT repeat(' ', greatest($1, 0))$$;
CREATE OR REPLACE FUNCTION tds.stuff(text, integer, integer, text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN $1 IS NULL OR $2 < 1 OR $2 > length($1) + 1 OR $3 < 0 THEN NULL
                ELSE overlay($1 placing coalesce($4, '') from $2 for $3) END$$;
CREATE OR REPLACE FUNCTION tds.replace(text, text, text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT CASE WHEN $2 = '' THEN $1 ELSE regexp_replace($1, regexp_replace($2, '([\\.^$|?*+()\[\]{}])', '\\\1', 'g'), replace($3, '\', '\\'), 'gi') END$$;
CREATE OR REPLACE FUNCTION tds.ltrim(citext) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS $$SELECT ltrim($1::text)::citext$$;
CREATE OR REPLACE FUNCTION tds.rtrim(citext) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS $$SELECT rtrim($1::text)::citext$$;
CREATE OR REPLACE FUNCTION tds.trim(text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT btrim($1, ' ')$$;
CREATE OR REPLACE FUNCTION tds.trim(citext) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS $$SELECT btrim($1::text, ' ')::citext$$;
CREATE OR REPLACE FUNCTION tds.upper(citext) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS $$SELECT upper($1::text)::citext$$;
CREATE OR REPLACE FUNCTION tds.lower(citext) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS $$SELECT lower($1::text)::citext$$;
CREATE OR REPLACE FUNCTION tds.substring(citext, integer, integer) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS $$SELECT substring($1::text, $2, $3)::citext$$;
CREATE OR REPLACE FUNCTION tds.left(citext, integer) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS $$SELECT left($1::text, greatest($2, 0))::citext$$;
CREATE OR REPLACE FUNCTION tds.right(citext, integer) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS $$SELECT right($1::text, greatest($2, 0))::citext$$;
CREATE OR REPLACE FUNCTION tds.left(text, integer) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT left($1, greatest($2, 0))$$;
CREATE OR REPLACE FUNCTION tds.right(text, integer) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT right($1, greatest($2, 0))$$;
CREATE OR REPLACE FUNCTION tds.left(numeric, integer) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT left($1::text, greatest($2, 0))$$;
CREATE OR REPLACE FUNCTION tds.right(numeric, integer) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT right($1::text, greatest($2, 0))$$;
CREATE OR REPLACE FUNCTION tds.quotename(text, text DEFAULT '[') RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT CASE WHEN $2 IN ('[', ']') THEN '[' || replace($1, ']', ']]') || ']'
                WHEN $2 = '''' THEN '''' || replace($1, '''', '''''') || ''''
                ELSE '"' || replace($1, '"', '""') || '"' END$$;
CREATE OR REPLACE FUNCTION tds.isnumeric(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN $1 ~ '^\s*[-+]?[$]?\s*([0-9]+(\.[0-9]*)?|\.[0-9]+)([eEdD][-+]?[0-9]+)?\s*$' THEN 1 ELSE 0 END$$;
CREATE OR REPLACE FUNCTION tds.isnumeric(numeric) RETURNS integer LANGUAGE sql IMMUTABLE AS $$SELECT CASE WHEN $1 IS NULL THEN 0 ELSE 1 END$$;
CREATE OR REPLACE FUNCTION tds.str(double precision, integer DEFAULT 10, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT CASE WHEN length(round($1::numeric, $3)::text) > $2 THEN repeat('*', $2) ELSE lpad(round($1::numeric, $3)::text, $2) END$$;
CREATE OR REPLACE FUNCTION tds.char(integer) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT chr($1)$$;

-- ---------------------------------------------------------------- numbers
CREATE OR REPLACE FUNCTION tds.round(double precision, integer) RETURNS double precision LANGUAGE sql IMMUTABLE STRICT AS $$SELECT round($1::numeric, $2)::double precision$$;
CREATE OR REPLACE FUNCTION tds.round(numeric, integer, integer) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$SELECT CASE WHEN $3 = 0 THEN round($1, $2) ELSE trunc($1, $2) END$$;
CREATE OR REPLACE FUNCTION tds.round(double precision, integer, integer) RETURNS double precision LANGUAGE sql IMMUTABLE STRICT AS $$SELECT (CASE WHEN $3 = 0 THEN round($1::numeric, $2) ELSE trunc($1::numeric, $2) END)::double precision$$;
CREATE OR REPLACE FUNCTION tds.square(double precision) RETURNS double precision LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1 * $1$$;
-- CAST/CONVERT to a whole number: a fraction is cut off, not rounded; a date counts days since 1900-01-01.
CREATE OR REPLACE FUNCTION tds.whole(numeric) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$SELECT trunc($1)$$;
CREATE OR REPLACE FUNCTION tds.whole(double precision) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$SELECT trunc($1::numeric)$$;
CREATE OR REPLACE FUNCTION tds.whole(integer) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1$$;
CREATE OR REPLACE FUNCTION tds.whole(bigint) RETURNS bigint LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1$$;
CREATE OR REPLACE FUNCTION tds.whole(smallint) RETURNS smallint LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1$$;
CREATE OR REPLACE FUNCTION tds.whole(text) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$SELECT CASE WHEN btrim($1) = '' THEN 0 ELSE btrim($1)::bigint END$$;
CREATE OR REPLACE FUNCTION tds.whole(timestamp) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$SELECT round(extract(epoch FROM $1 - timestamp '1900-01-01') / 86400)$$;
CREATE OR REPLACE FUNCTION tds.whole(uuid) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1::text::numeric$$;
CREATE OR REPLACE FUNCTION tds.decimal_of(text) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$SELECT CASE WHEN btrim($1) = '' THEN 0 ELSE btrim($1)::numeric END$$;
CREATE OR REPLACE FUNCTION tds.decimal_of(numeric) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1$$;
CREATE OR REPLACE FUNCTION tds.decimal_of(double precision) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1::numeric$$;
CREATE OR REPLACE FUNCTION tds.float_of(text) RETURNS double precision LANGUAGE sql IMMUTABLE STRICT AS $$SELECT CASE WHEN btrim($1) = '' THEN 0 ELSE btrim($1)::double precision END$$;
CREATE OR REPLACE FUNCTION tds.float_of(double precision) RETURNS double precision LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1$$;
CREATE OR REPLACE FUNCTION tds.float_of(timestamp) RETURNS double precision LANGUAGE sql IMMUTABLE STRICT AS $$SELECT extract(epoch FROM $1 - timestamp '1900-01-01') / 86400$$;
CREATE OR REPLACE FUNCTION tds.bit_of(text) RETURNS smallint LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT CASE WHEN lower(btrim($1)) = 'true' THEN 1 WHEN lower(btrim($1)) = 'false' THEN 0 WHEN btrim($1)::numeric <> 0 THEN 1 ELSE 0 END::smallint$$;
CREATE OR REPLACE FUNCTION tds.bit_of(numeric) RETURNS smallint LANGUAGE sql IMMUTABLE STRICT AS $$SELECT CASE WHEN $1 <> 0 THEN 1 ELSE 0 END::smallint$$;
CREATE OR REPLACE FUNCTION tds.bit_of(boolean) RETURNS smallint LANGUAGE sql IMMUTABLE STRICT AS $$SELECT CASE WHEN $1 THEN 1 ELSE 0 END::smallint$$;

-- ---------------------------------------------------------------- dates
CREATE OR REPLACE FUNCTION tds.getdate() RETURNS timestamp(3) LANGUAGE sql STABLE AS $$SELECT date_trunc('milliseconds', statement_timestamp()::timestamp)$$;
CREATE OR REPLACE FUNCTION tds.getutcdate() RETURNS timestamp(3) LANGUAGE sql STABLE AS $$SELECT date_trunc('milliseconds', statement_timestamp() AT TIME ZONE 'UTC')$$;
CREATE OR REPLACE FUNCTION tds.datepart_name(text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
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
        ELSE lower($1) END$$;
CREATE OR REPLACE FUNCTION tds.dateadd(text, numeric, timestamp) RETURNS timestamp LANGUAGE plpgsql IMMUTABLE STRICT AS $$
DECLARE
    n integer := trunc($2);
BEGIN
    CASE tds.datepart_name($1)
        WHEN 'year' THEN RETURN $3 + make_interval(years => n);
        WHEN 'quarter' THEN RETURN $3 + make_interval(months => 3 * n);
        WHEN 'month' THEN RETURN $3 + make_interval(months => n);
        WHEN 'week' THEN RETURN $3 + make_interval(days => 7 * n);
        WHEN 'hour' THEN RETURN $3 + make_interval(hours => n);
        WHEN 'minute' THEN RETURN $3 + make_interval(mins => n);
        WHEN 'second' THEN RETURN $3 + make_interval(secs => n);
        WHEN 'millisecond' THEN RETURN $3 + n * interval '1 millisecond';
        ELSE RETURN $3 + make_interval(days => n);
    END CASE;
END $$;
CREATE OR REPLACE FUNCTION tds.datediff(text, timestamp, timestamp) RETURNS integer LANGUAGE plpgsql IMMUTABLE STRICT AS $$
BEGIN
    -- T-SQL counts the boundaries crossed between the two dates, not whole periods.
    CASE tds.datepart_name($1)
        WHEN 'year' THEN RETURN extract(year FROM $3) - extract(year FROM $2);
        WHEN 'quarter' THEN RETURN (extract(year FROM $3) * 4 + extract(quarter FROM $3)) - (extract(year FROM $2) * 4 + extract(quarter FROM $2));
        WHEN 'month' THEN RETURN (extract(year FROM $3) * 12 + extract(month FROM $3)) - (extract(year FROM $2) * 12 + extract(month FROM $2));
        WHEN 'week' THEN RETURN (($3::date - extract(dow FROM $3)::integer) - ($2::date - extract(dow FROM $2)::integer)) / 7;
        WHEN 'hour' THEN RETURN (extract(epoch FROM date_trunc('hour', $3)) - extract(epoch FROM date_trunc('hour', $2))) / 3600;
        WHEN 'minute' THEN RETURN (extract(epoch FROM date_trunc('minute', $3)) - extract(epoch FROM date_trunc('minute', $2))) / 60;
        WHEN 'second' THEN RETURN extract(epoch FROM date_trunc('second', $3)) - extract(epoch FROM date_trunc('second', $2));
        WHEN 'millisecond' THEN RETURN round((extract(epoch FROM $3) - extract(epoch FROM $2)) * 1000);
        ELSE RETURN $3::date - $2::date;
    END CASE;
END $$;
CREATE OR REPLACE FUNCTION tds.datepart(text, timestamp) RETURNS integer LANGUAGE plpgsql IMMUTABLE STRICT AS $$
BEGIN
    CASE tds.datepart_name($1)
        WHEN 'year' THEN RETURN extract(year FROM $2);
        WHEN 'quarter' THEN RETURN extract(quarter FROM $2);
        WHEN 'month' THEN RETURN extract(month FROM $2);
        WHEN 'dayofyear' THEN RETURN extract(doy FROM $2);
        WHEN 'week' THEN RETURN (extract(doy FROM $2)::integer + extract(dow FROM date_trunc('year', $2))::integer - 1) / 7 + 1;
        WHEN 'weekday' THEN RETURN extract(dow FROM $2) + 1;
        WHEN 'hour' THEN RETURN extract(hour FROM $2);
        WHEN 'minute' THEN RETURN extract(minute FROM $2);
        WHEN 'second' THEN RETURN trunc(extract(second FROM $2));
        WHEN 'millisecond' THEN RETURN trunc(extract(milliseconds FROM $2)) % 1000;
        ELSE RETURN extract(day FROM $2);
    END CASE;
END $$;
CREATE OR REPLACE FUNCTION tds.datename(text, timestamp) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT CASE tds.datepart_name($1)
        WHEN 'month' THEN trim(to_char($2, 'Month'))
        WHEN 'weekday' THEN trim(to_char($2, 'Day'))
        ELSE tds.datepart($1, $2)::text END$$;
CREATE OR REPLACE FUNCTION tds.year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$SELECT extract(year FROM $1)::integer$$;
CREATE OR REPLACE FUNCTION tds.month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$SELECT extract(month FROM $1)::integer$$;
CREATE OR REPLACE FUNCTION tds.day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$SELECT extract(day FROM $1)::integer$$;
CREATE OR REPLACE FUNCTION tds.eomonth(timestamp) RETURNS date LANGUAGE sql IMMUTABLE STRICT AS $$SELECT (date_trunc('month', $1) + interval '1 month - 1 day')::date$$;
CREATE OR REPLACE FUNCTION tds.isdate(text) RETURNS integer LANGUAGE plpgsql IMMUTABLE AS $$
BEGIN
    PERFORM $1::timestamp;
    RETURN CASE WHEN $1 IS NULL THEN 0 ELSE 1 END;
EXCEPTION WHEN others THEN
    RETURN 0;
END $$;

-- ---------------------------------------------------------------- CONVERT and CAST to text and dates
CREATE OR REPLACE FUNCTION tds.text_of(timestamp, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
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
        WHEN 14 THEN to_char($1, 'HH24:MI:SS:MS') WHEN 114 THEN to_char($1, 'HH24:MI:SS:MS')
        WHEN 20 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS') WHEN 120 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS')
        WHEN 21 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS.MS') WHEN 121 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS.MS')
        WHEN 23 THEN to_char($1, 'YYYY-MM-DD')
        WHEN 126 THEN to_char($1, 'YYYY-MM-DD"T"HH24:MI:SS.MS')
        WHEN 127 THEN to_char($1, 'YYYY-MM-DD"T"HH24:MI:SS.MS')
        ELSE to_char($1, 'Mon FMDD YYYY FMHH12:MIAM') END$$;
CREATE OR REPLACE FUNCTION tds.text_of(date, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT CASE WHEN $2 = 0 THEN to_char($1, 'YYYY-MM-DD') ELSE tds.text_of($1::timestamp, $2) END$$;
CREATE OR REPLACE FUNCTION tds.text_of(text, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1$$;
CREATE OR REPLACE FUNCTION tds.text_of(numeric, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1::text$$;
CREATE OR REPLACE FUNCTION tds.text_of(double precision, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1::text$$;
CREATE OR REPLACE FUNCTION tds.text_of(integer, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1::text$$;
CREATE OR REPLACE FUNCTION tds.text_of(bigint, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1::text$$;
CREATE OR REPLACE FUNCTION tds.text_of(uuid, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT upper($1::text)$$;
CREATE OR REPLACE FUNCTION tds.text_of(bytea, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT convert_from($1, 'UTF8')$$;
CREATE OR REPLACE FUNCTION tds.text_of(boolean, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT CASE WHEN $1 THEN '1' ELSE '0' END$$;
CREATE OR REPLACE FUNCTION tds.datetime_of(text, integer DEFAULT 0) RETURNS timestamp LANGUAGE plpgsql IMMUTABLE STRICT AS $$
DECLARE
    s text := btrim($1);
BEGIN
    IF s = '' THEN RETURN timestamp '1900-01-01'; END IF;
    CASE $2
        WHEN 103, 3 THEN RETURN to_timestamp(s, 'DD/MM/YYYY HH24:MI:SS')::timestamp;
        WHEN 104, 4 THEN RETURN to_timestamp(s, 'DD.MM.YYYY HH24:MI:SS')::timestamp;
        WHEN 105, 5 THEN RETURN to_timestamp(s, 'DD-MM-YYYY HH24:MI:SS')::timestamp;
        ELSE
            IF s ~ '^[0-9]{8}$' THEN RETURN to_timestamp(s, 'YYYYMMDD')::timestamp; END IF;
            IF s ~ '^[0-9]{8} ' THEN RETURN to_timestamp(substr(s, 1, 8), 'YYYYMMDD')::timestamp + substr(s, 10)::time; END IF;
            RETURN s::timestamp;
    END CASE;
END $$;
CREATE OR REPLACE FUNCTION tds.datetime_of(timestamp, integer DEFAULT 0) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1$$;
CREATE OR REPLACE FUNCTION tds.datetime_of(date, integer DEFAULT 0) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1::timestamp$$;
CREATE OR REPLACE FUNCTION tds.datetime_of(timestamptz, integer DEFAULT 0) RETURNS timestamp LANGUAGE sql STABLE STRICT AS $$SELECT $1::timestamp$$;
CREATE OR REPLACE FUNCTION tds.datetime_of(numeric, integer DEFAULT 0) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS $$SELECT timestamp '1900-01-01' + $1 * interval '1 day'$$;
CREATE OR REPLACE FUNCTION tds.datetime_of(double precision, integer DEFAULT 0) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS $$SELECT timestamp '1900-01-01' + $1 * interval '1 day'$$;

-- ---------------------------------------------------------------- the server and its databases
CREATE OR REPLACE FUNCTION tds.db_name() RETURNS citext LANGUAGE sql STABLE AS $$
    SELECT name FROM tds.databases WHERE schema_name = current_schema()$$;
CREATE OR REPLACE FUNCTION tds.db_name(integer) RETURNS citext LANGUAGE sql STABLE AS $$SELECT name FROM tds.databases WHERE id = $1$$;
CREATE OR REPLACE FUNCTION tds.db_id() RETURNS integer LANGUAGE sql STABLE AS $$SELECT id FROM tds.databases WHERE schema_name = current_schema()$$;
CREATE OR REPLACE FUNCTION tds.db_id(text) RETURNS integer LANGUAGE sql STABLE AS $$SELECT id FROM tds.databases WHERE name = $1::citext$$;
-- The parts of a T-SQL object name ('[db].[dbo].[name]', 'dbo.name', 'tempdb..#t'): db and name.
CREATE OR REPLACE FUNCTION tds.name_parts(text) RETURNS text[] LANGUAGE plpgsql IMMUTABLE STRICT AS $$
DECLARE
    parts text[] := '{}';
    part text := '';
    quoted boolean := false;
    c text;
    i integer := 1;
BEGIN
    WHILE i <= length($1) LOOP
        c := substr($1, i, 1);
        IF quoted THEN
            IF c = ']' OR c = '"' THEN
                IF substr($1, i + 1, 1) = c THEN part := part || c; i := i + 1; ELSE quoted := false; END IF;
            ELSE part := part || c; END IF;
        ELSIF c = '[' OR c = '"' THEN quoted := true;
        ELSIF c = '.' THEN parts := parts || part; part := '';
        ELSE part := part || c;
        END IF;
        i := i + 1;
    END LOOP;
    parts := parts || btrim(part);
    RETURN ARRAY[CASE WHEN array_length(parts, 1) >= 3 THEN parts[array_length(parts, 1) - 2] ELSE '' END, parts[array_length(parts, 1)]];
END $$;
CREATE OR REPLACE FUNCTION tds.object_id(text, text DEFAULT NULL) RETURNS integer LANGUAGE plpgsql STABLE AS $$
DECLARE
    p text[] := tds.name_parts($1);
    sch text;
    result integer;
BEGIN
    IF $1 IS NULL THEN RETURN NULL; END IF;
    IF left(p[2], 1) = '#' THEN
        SELECT c.oid::integer INTO result FROM pg_class c WHERE c.relnamespace = pg_my_temp_schema() AND c.relname = lower(p[2]) AND c.relkind IN ('r', 'v');
        RETURN result;
    END IF;
    IF p[1] = '' THEN sch := current_schema()::text; ELSE SELECT schema_name INTO sch FROM tds.databases WHERE name = p[1]::citext; END IF;
    IF sch IS NULL THEN RETURN NULL; END IF;
    SELECT o.id INTO result FROM tds.objects(sch) o WHERE o.name = p[2]::citext AND ($2 IS NULL OR btrim(o.type) = upper(btrim($2))) LIMIT 1;
    RETURN result;
END $$;
CREATE OR REPLACE FUNCTION tds.object_name(integer) RETURNS citext LANGUAGE sql STABLE AS $$SELECT name FROM tds.objects(current_schema()::text) WHERE id = $1 LIMIT 1$$;
CREATE OR REPLACE FUNCTION tds.objectproperty(integer, text) RETURNS integer LANGUAGE plpgsql STABLE AS $$
DECLARE
    t text;
BEGIN
    SELECT btrim(o.type) INTO t FROM tds.objects(current_schema()::text) o WHERE o.id = $1 LIMIT 1;
    IF t IS NULL THEN
        SELECT CASE c.relkind WHEN 'r' THEN 'U' WHEN 'v' THEN 'V' END INTO t FROM pg_class c WHERE c.oid = $1::oid AND c.relnamespace = pg_my_temp_schema();
    END IF;
    IF t IS NULL THEN RETURN NULL; END IF;
    CASE lower($2)
        WHEN 'isusertable' THEN RETURN (t = 'U')::integer;
        WHEN 'istable' THEN RETURN (t IN ('U', 'S'))::integer;
        WHEN 'isview' THEN RETURN (t = 'V')::integer;
        WHEN 'isprocedure' THEN RETURN (t = 'P')::integer;
        WHEN 'istrigger' THEN RETURN (t = 'TR')::integer;
        WHEN 'isscalarfunction' THEN RETURN (t = 'FN')::integer;
        WHEN 'istablefunction' THEN RETURN (t IN ('IF', 'TF'))::integer;
        WHEN 'isinlinefunction' THEN RETURN (t = 'IF')::integer;
        WHEN 'isprimarykey' THEN RETURN (t = 'PK')::integer;
        WHEN 'isconstraint' THEN RETURN (t IN ('PK', 'UQ', 'F', 'C', 'D'))::integer;
        WHEN 'isforeignkey' THEN RETURN (t = 'F')::integer;
        WHEN 'ismsshipped' THEN RETURN 0;
        WHEN 'ownerid' THEN RETURN 1;
        ELSE RETURN NULL;
    END CASE;
END $$;
CREATE OR REPLACE FUNCTION tds.col_length(text, text) RETURNS integer LANGUAGE plpgsql STABLE AS $$
DECLARE
    id integer := tds.object_id($1);
    t text;
BEGIN
    IF id IS NULL THEN RETURN NULL; END IF;
    SELECT c.type_name INTO t FROM tds.columns(id::oid) c WHERE c.name = $2::citext;
    IF t IS NULL THEN RETURN NULL; END IF;
    RETURN tds.type_length(t);
END $$;
CREATE OR REPLACE FUNCTION tds.databasepropertyex(text, text) RETURNS citext LANGUAGE sql STABLE AS $$
    SELECT CASE lower($2)
        WHEN 'status' THEN d.state
        WHEN 'recovery' THEN d.recovery
        WHEN 'useraccess' THEN d.user_access
        WHEN 'updateability' THEN 'READ_WRITE'
        WHEN 'collation' THEN 'Chinese_PRC_CI_AS'
        WHEN 'version' THEN '706'
        WHEN 'isautoshrink' THEN '0'
        WHEN 'isautoclose' THEN '0'
        ELSE NULL END::citext
    FROM tds.databases d WHERE d.name = $1::citext$$;

-- Objects of one database as sysobjects lists them: tables, views, constraints, procedures, functions.
CREATE OR REPLACE FUNCTION tds.objects(sch text) RETURNS TABLE (name citext, id integer, type citext, parent_obj integer, crdate timestamp(3))
LANGUAGE plpgsql STABLE AS $$
BEGIN
    RETURN QUERY
        SELECT coalesce(obj_description(c.oid, 'pg_class'), c.relname)::citext, c.oid::integer,
               (CASE c.relkind WHEN 'r' THEN 'U' ELSE 'V' END)::citext, 0, localtimestamp(3)
        FROM pg_class c
        WHERE c.relnamespace = sch::regnamespace AND c.relkind IN ('r', 'v') AND c.relname NOT LIKE 'tds$%' AND c.relname NOT LIKE '%.%'
              AND c.relname NOT IN ('sysobjects', 'syscolumns', 'sysindexes', 'sysdatabases', 'syscomments', 'syslogins', 'sysusers')
        UNION ALL
        SELECT k.conname::citext, k.oid::integer,
               (CASE k.contype WHEN 'p' THEN 'PK' WHEN 'u' THEN 'UQ' WHEN 'f' THEN 'F' ELSE 'C' END)::citext, k.conrelid::integer, localtimestamp(3)
        FROM pg_constraint k WHERE k.connamespace = sch::regnamespace AND k.contype IN ('p', 'u', 'f', 'c');
    IF to_regclass(format('%I.%I', sch, 'tds$modules')) IS NOT NULL THEN
        RETURN QUERY EXECUTE format('SELECT m.name, m.id, m.type, 0, m.created FROM %I."tds$modules" m', sch);
    END IF;
    IF to_regclass(format('%I.%I', sch, 'tds$defaults')) IS NOT NULL THEN
        RETURN QUERY EXECUTE format('SELECT d.name, d.id, ''D''::citext, coalesce(to_regclass(d.table_name)::oid::integer, 0), localtimestamp(3) FROM %I."tds$defaults" d', sch);
    END IF;
END $$;

-- The T-SQL type of a column: from its comment ("Name<tab>type") or else from its PostgreSQL type.
CREATE OR REPLACE FUNCTION tds.type_name_of(comment text, pgtype text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT coalesce(nullif(split_part(comment, E'\t', 2), ''),
        CASE WHEN pgtype = 'integer' THEN 'int' WHEN pgtype = 'bigint' THEN 'bigint' WHEN pgtype = 'smallint' THEN 'smallint'
             WHEN pgtype LIKE 'numeric(%' THEN 'decimal' || substr(pgtype, 8) WHEN pgtype = 'numeric' THEN 'decimal(38,10)'
             WHEN pgtype = 'double precision' THEN 'float' WHEN pgtype = 'real' THEN 'real' WHEN pgtype = 'boolean' THEN 'bit'
             WHEN pgtype LIKE 'timestamp%' THEN 'datetime' WHEN pgtype = 'date' THEN 'date' WHEN pgtype LIKE 'time%' THEN 'time'
             WHEN pgtype = 'uuid' THEN 'uniqueidentifier' WHEN pgtype = 'bytea' THEN 'varbinary(max)'
             ELSE 'nvarchar(max)' END)$$;
CREATE OR REPLACE FUNCTION tds.type_base(text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT lower(btrim(split_part($1, '(', 1)))$$;
CREATE OR REPLACE FUNCTION tds.type_code(text) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT CASE tds.type_base($1)
        WHEN 'int' THEN 56 WHEN 'bigint' THEN 127 WHEN 'smallint' THEN 52 WHEN 'tinyint' THEN 48 WHEN 'bit' THEN 104
        WHEN 'decimal' THEN 106 WHEN 'numeric' THEN 108 WHEN 'money' THEN 60 WHEN 'smallmoney' THEN 122
        WHEN 'float' THEN 62 WHEN 'real' THEN 59 WHEN 'datetime' THEN 61 WHEN 'smalldatetime' THEN 58 WHEN 'date' THEN 40
        WHEN 'time' THEN 41 WHEN 'datetime2' THEN 42 WHEN 'char' THEN 175 WHEN 'varchar' THEN 167 WHEN 'nchar' THEN 239
        WHEN 'nvarchar' THEN 231 WHEN 'text' THEN 35 WHEN 'ntext' THEN 99 WHEN 'uniqueidentifier' THEN 36
        WHEN 'image' THEN 34 WHEN 'varbinary' THEN 165 WHEN 'binary' THEN 173 WHEN 'xml' THEN 241 WHEN 'sysname' THEN 231
        WHEN 'timestamp' THEN 189 ELSE 231 END$$;
CREATE OR REPLACE FUNCTION tds.type_length(text) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT CASE
        WHEN tds.type_base($1) IN ('int', 'real', 'smallmoney', 'smalldatetime') THEN 4
        WHEN tds.type_base($1) IN ('bigint', 'money', 'float', 'datetime', 'timestamp', 'datetime2', 'time') THEN 8
        WHEN tds.type_base($1) = 'smallint' THEN 2 WHEN tds.type_base($1) IN ('tinyint', 'bit') THEN 1
        WHEN tds.type_base($1) = 'date' THEN 3 WHEN tds.type_base($1) = 'uniqueidentifier' THEN 16
        WHEN tds.type_base($1) IN ('decimal', 'numeric') THEN 17
        WHEN tds.type_base($1) IN ('text', 'ntext', 'image', 'xml') THEN 16
        WHEN $1 ~* '\(max\)' THEN -1
        WHEN tds.type_base($1) IN ('nchar', 'nvarchar') THEN coalesce(substring($1 FROM '\((\d+)')::integer, 1) * 2
        WHEN tds.type_base($1) = 'sysname' THEN 256
        ELSE coalesce(substring($1 FROM '\((\d+)')::integer, 1) END$$;
CREATE OR REPLACE FUNCTION tds.columns(rel oid) RETURNS TABLE (id integer, name citext, colid smallint, type_name text, is_nullable integer, is_identity integer, default_text text)
LANGUAGE sql STABLE AS $$
    SELECT a.attrelid::integer, coalesce(nullif(split_part(col_description(a.attrelid, a.attnum), E'\t', 1), ''), a.attname)::citext, a.attnum,
           tds.type_name_of(col_description(a.attrelid, a.attnum), format_type(a.atttypid, a.atttypmod)),
           (NOT a.attnotnull)::integer, (a.attidentity <> '')::integer, pg_get_expr(d.adbin, d.adrelid)
    FROM pg_attribute a LEFT JOIN pg_attrdef d ON d.adrelid = a.attrelid AND d.adnum = a.attnum
    WHERE a.attrelid = rel AND a.attnum > 0 AND NOT a.attisdropped
    ORDER BY a.attnum$$;

-- Creates the schema of a new database with its catalog views.
CREATE OR REPLACE FUNCTION tds.create_database(dbname text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
    sch text := lower(dbname);
    v record;
BEGIN
    INSERT INTO tds.databases (name, schema_name) VALUES (dbname, sch);
    EXECUTE format('CREATE SCHEMA %I', sch);
    PERFORM tds.create_catalog_views(sch);
END $$;

CREATE OR REPLACE FUNCTION tds.create_catalog_views(sch text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
    q text := quote_literal(sch);
    v record;
    a record;
BEGIN
    EXECUTE format('CREATE TABLE IF NOT EXISTS %I."tds$modules" (id integer PRIMARY KEY DEFAULT nextval(''tds.module_ids''), name citext NOT NULL UNIQUE, type citext NOT NULL, definition text NOT NULL, created timestamp(3) NOT NULL DEFAULT localtimestamp)', sch);
    EXECUTE format('CREATE TABLE IF NOT EXISTS %I."tds$defaults" (id integer PRIMARY KEY DEFAULT nextval(''tds.module_ids''), name citext NOT NULL UNIQUE, table_name text NOT NULL, column_name text NOT NULL)', sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I.sysobjects AS
        SELECT o.name, o.id, o.type AS xtype, 1 AS uid, 0::smallint AS info, 0 AS status, o.parent_obj, o.crdate, o.type, 0 AS category, 0 AS base_schema_ver, 0 AS replinfo
        FROM tds.objects(%s) o$v$, sch, q);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.objects" AS
        SELECT o.name, o.id AS object_id, NULL::integer AS principal_id, 1 AS schema_id, o.parent_obj AS parent_object_id, o.type,
               (CASE btrim(o.type) WHEN 'U' THEN 'USER_TABLE' WHEN 'V' THEN 'VIEW' WHEN 'P' THEN 'SQL_STORED_PROCEDURE'
                    WHEN 'FN' THEN 'SQL_SCALAR_FUNCTION' WHEN 'IF' THEN 'SQL_INLINE_TABLE_VALUED_FUNCTION' WHEN 'TF' THEN 'SQL_TABLE_VALUED_FUNCTION'
                    WHEN 'TR' THEN 'SQL_TRIGGER' WHEN 'PK' THEN 'PRIMARY_KEY_CONSTRAINT' WHEN 'UQ' THEN 'UNIQUE_CONSTRAINT'
                    WHEN 'F' THEN 'FOREIGN_KEY_CONSTRAINT' ELSE 'CHECK_CONSTRAINT' END)::citext AS type_desc,
               o.crdate AS create_date, o.crdate AS modify_date, 0 AS is_ms_shipped, 0 AS is_published, 0 AS is_schema_published
        FROM tds.objects(%s) o$v$, sch, q);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.tables" AS SELECT * FROM %I."sys.objects" WHERE type = 'U'$v$, sch, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.views" AS SELECT * FROM %I."sys.objects" WHERE type = 'V'$v$, sch, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.procedures" AS SELECT * FROM %I."sys.objects" WHERE type = 'P'$v$, sch, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.triggers" AS SELECT name, object_id, parent_object_id AS parent_id, 0 AS is_disabled FROM %I."sys.objects" WHERE type = 'TR'$v$, sch, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.schemas" AS SELECT 'dbo'::citext AS name, 1 AS schema_id, 1 AS principal_id$v$, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I.syscolumns AS
        SELECT c.name, c.id, tds.type_code(c.type_name)::smallint AS xtype, 0 AS typestat, tds.type_code(c.type_name)::smallint AS xusertype,
               tds.type_length(c.type_name)::smallint AS length, c.colid, c.colid AS colorder, c.is_nullable AS isnullable,
               c.is_identity AS autoval, 0 AS iscomputed
        FROM pg_class t CROSS JOIN LATERAL tds.columns(t.oid) c
        WHERE t.relnamespace = %s::regnamespace AND t.relkind IN ('r', 'v')$v$, sch, q);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.columns" AS
        SELECT c.id AS object_id, c.name, c.colid::integer AS column_id, tds.type_code(c.type_name)::smallint AS system_type_id,
               tds.type_code(c.type_name) AS user_type_id, tds.type_length(c.type_name)::smallint AS max_length,
               coalesce(substring(c.type_name FROM '\((\d+)')::integer, 0)::smallint AS precision,
               coalesce(substring(c.type_name FROM ',\s*(\d+)')::integer, 0)::smallint AS scale,
               c.is_nullable, c.is_identity, 0 AS is_computed, 'Chinese_PRC_CI_AS'::citext AS collation_name
        FROM pg_class t CROSS JOIN LATERAL tds.columns(t.oid) c
        WHERE t.relnamespace = %s::regnamespace AND t.relkind IN ('r', 'v')$v$, sch, q);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."information_schema.tables" AS
        SELECT d.name AS table_catalog, 'dbo'::citext AS table_schema, o.name AS table_name,
               (CASE btrim(o.type) WHEN 'U' THEN 'BASE TABLE' ELSE 'VIEW' END)::citext AS table_type
        FROM tds.objects(%s) o, tds.databases d WHERE d.schema_name = %s AND btrim(o.type) IN ('U', 'V')$v$, sch, q, q);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."information_schema.columns" AS
        SELECT d.name AS table_catalog, 'dbo'::citext AS table_schema, coalesce(obj_description(t.oid, 'pg_class'), t.relname)::citext AS table_name,
               c.name AS column_name, c.colid::integer AS ordinal_position, c.default_text::citext AS column_default,
               (CASE WHEN c.is_nullable = 1 THEN 'YES' ELSE 'NO' END)::citext AS is_nullable, tds.type_base(c.type_name)::citext AS data_type,
               (CASE WHEN tds.type_base(c.type_name) IN ('char', 'varchar', 'nchar', 'nvarchar', 'binary', 'varbinary')
                     THEN CASE WHEN c.type_name ~* '\(max\)' THEN -1 ELSE coalesce(substring(c.type_name FROM '\((\d+)')::integer, 1) END END) AS character_maximum_length,
               (CASE WHEN tds.type_base(c.type_name) IN ('decimal', 'numeric') THEN substring(c.type_name FROM '\((\d+)')::integer END)::smallint AS numeric_precision,
               (CASE WHEN tds.type_base(c.type_name) IN ('decimal', 'numeric') THEN coalesce(substring(c.type_name FROM ',\s*(\d+)')::integer, 0) END) AS numeric_scale
        FROM pg_class t CROSS JOIN LATERAL tds.columns(t.oid) c, tds.databases d
        WHERE t.relnamespace = %s::regnamespace AND t.relkind IN ('r', 'v') AND d.schema_name = %s
              AND t.relname <> 'tds$modules' AND t.relname NOT LIKE '%%.%%'$v$, sch, q, q);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."information_schema.routines" AS
        SELECT d.name AS specific_catalog, 'dbo'::citext AS specific_schema, o.name AS specific_name, d.name AS routine_catalog,
               'dbo'::citext AS routine_schema, o.name AS routine_name,
               (CASE btrim(o.type) WHEN 'P' THEN 'PROCEDURE' ELSE 'FUNCTION' END)::citext AS routine_type
        FROM tds.objects(%s) o, tds.databases d WHERE d.schema_name = %s AND btrim(o.type) IN ('P', 'FN', 'IF', 'TF')$v$, sch, q, q);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.indexes" AS
        SELECT i.indrelid::integer AS object_id, coalesce(obj_description(i.indexrelid, 'pg_class'), c.relname)::citext AS name,
               row_number() OVER (PARTITION BY i.indrelid ORDER BY i.indisprimary DESC, i.indexrelid)::integer AS index_id,
               (CASE WHEN i.indisprimary THEN 1 ELSE 2 END)::smallint AS type, i.indisunique::integer AS is_unique,
               i.indisprimary::integer AS is_primary_key, 0 AS is_disabled
        FROM pg_index i JOIN pg_class c ON c.oid = i.indexrelid WHERE c.relnamespace = %s::regnamespace$v$, sch, q);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I.sysindexes AS SELECT object_id AS id, name, index_id::smallint AS indid, 0 AS status FROM %I."sys.indexes"$v$, sch, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.sql_modules" AS
        SELECT m.id AS object_id, m.definition::citext AS definition FROM %I."tds$modules" m$v$, sch, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I.syscomments AS
        SELECT m.id, 1::smallint AS colid, m.definition::citext AS text FROM %I."tds$modules" m$v$, sch, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.database_files" AS
        SELECT 1 AS file_id, 0::smallint AS type, 'ROWS'::citext AS type_desc, d.name AS name, (d.name || '.mdf')::citext AS physical_name, 'ONLINE'::citext AS state_desc
        FROM tds.databases d WHERE d.schema_name = %s
        UNION ALL
        SELECT 2, 1::smallint, 'LOG'::citext, (d.name || '_log')::citext, (d.name || '_log.ldf')::citext, 'ONLINE'::citext
        FROM tds.databases d WHERE d.schema_name = %s$v$, sch, q, q);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I."sys.databases" AS
        SELECT d.name, d.id AS database_id, d.created AS create_date, 110::smallint AS compatibility_level,
               'Chinese_PRC_CI_AS'::citext AS collation_name, d.state::citext AS state_desc, d.recovery::citext AS recovery_model_desc,
               d.user_access::citext AS user_access_desc, 0 AS is_read_only
        FROM tds.databases d$v$, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I.sysdatabases AS
        SELECT d.name, d.id::smallint AS dbid, 1::smallint AS sid, 0::smallint AS mode,
               (CASE WHEN d.recovery = 'SIMPLE' THEN 8 ELSE 0 END + CASE WHEN d.user_access = 'SINGLE_USER' THEN 4096 ELSE 0 END + 65536) AS status,
               0 AS status2, d.created AS crdate, 110::smallint AS cmptlevel, (d.name || '.mdf')::citext AS filename, 661::smallint AS version
        FROM tds.databases d$v$, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I.syslogins AS
        SELECT l.name, l.name AS loginname, coalesce(l.default_database, 'master')::citext AS dbname, l.created AS createdate,
               (l.password IS NULL)::integer AS isntname, 0 AS sysadmin
        FROM tds.logins l$v$, sch);
    EXECUTE format($v$CREATE OR REPLACE VIEW %I.sysusers AS
        SELECT u.name, u.uid::smallint AS uid, u.issqlrole FROM (
            SELECT 'dbo'::citext AS name, 1 AS uid, 0 AS issqlrole UNION ALL SELECT 'guest'::citext, 2, 0 UNION ALL SELECT 'public'::citext, 0, 1
            UNION ALL SELECT x.name, 5 + row_number() OVER (ORDER BY x.name), 0 FROM tds.users x, tds.databases d WHERE x.db = d.name AND d.schema_name = %s) u$v$, sch, q);
    -- Result columns of these views keep SQL Server's spelling.
    FOR v IN SELECT c.oid, c.relname FROM pg_class c WHERE c.relnamespace = sch::regnamespace AND c.relname LIKE 'information\_schema.%' LOOP
        FOR a IN SELECT attnum, attname FROM pg_attribute WHERE attrelid = v.oid AND attnum > 0 LOOP
            EXECUTE format('COMMENT ON COLUMN %I.%I.%I IS %L', sch, v.relname, a.attname, upper(a.attname));
        END LOOP;
    END LOOP;
END $$;

CREATE OR REPLACE FUNCTION tds.ident_current(text) RETURNS numeric LANGUAGE plpgsql STABLE AS $$
DECLARE
    rel integer := tds.object_id($1);
    seq text;
    v numeric;
BEGIN
    IF rel IS NULL THEN RETURN NULL; END IF;
    SELECT pg_get_serial_sequence(rel::oid::regclass::text, a.attname) INTO seq FROM pg_attribute a WHERE a.attrelid = rel::oid AND a.attidentity <> '';
    IF seq IS NULL THEN RETURN NULL; END IF;
    EXECUTE 'SELECT last_value FROM ' || seq INTO v;
    RETURN v;
END $$;

-- ---------------------------------------------------------------- T-SQL's implicit conversions
-- ISNULL(x, literal): the literal in x's type, as ISNULL returns the type of its first argument ('' is 0 or 1900-01-01).
CREATE OR REPLACE FUNCTION tds.as_type_of(v text, sample anyelement) RETURNS anyelement LANGUAGE plpgsql STABLE AS $$
DECLARE
    t text := pg_typeof(sample)::text;
    r sample%TYPE;
BEGIN
    IF v IS NULL THEN RETURN NULL; END IF;
    IF btrim(v) = '' AND t IN ('integer', 'bigint', 'smallint', 'double precision', 'real', 'numeric') THEN v := '0'; END IF;
    IF btrim(v) = '' AND t LIKE 'timestamp%' THEN v := '1900-01-01'; END IF;
    IF t = 'smallint' AND lower(btrim(v)) IN ('true', 'false') THEN v := CASE WHEN lower(btrim(v)) = 'true' THEN '1' ELSE '0' END; END IF;
    EXECUTE format('SELECT %L::%s', v, t) INTO r;
    RETURN r;
END $$;
-- '' compared with a value: '' in the value's type (1900-01-01 for a date, 0 for a number).
CREATE OR REPLACE FUNCTION tds.blank_of(sample anyelement) RETURNS anyelement LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    t text := pg_typeof(sample)::text;
BEGIN
    IF t LIKE 'timestamp%' THEN RETURN '1900-01-01'; END IF;
    IF t IN ('integer', 'bigint', 'smallint', 'double precision', 'real', 'numeric') THEN RETURN 0; END IF;
    RETURN '';
END $$;
-- A string compared with a number, a date or a uniqueidentifier is converted to that type first.
CREATE OR REPLACE FUNCTION tds.num_of(text) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT CASE WHEN lower(btrim($1)) = 'true' THEN 1 WHEN lower(btrim($1)) = 'false' THEN 0 WHEN btrim($1) = '' THEN 0 ELSE btrim($1)::numeric END$$;
CREATE OR REPLACE FUNCTION tds.uuid_text(uuid) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$SELECT $1::text$$;
DO $$
DECLARE
    op record;
    s text;
    t text;
BEGIN
    FOR op IN SELECT * FROM (VALUES ('=', 'eq'), ('<>', 'ne'), ('<', 'lt'), ('>', 'gt'), ('<=', 'le'), ('>=', 'ge')) AS o(name, tag) LOOP
        FOREACH s IN ARRAY ARRAY['citext', 'text'] LOOP
            FOREACH t IN ARRAY ARRAY['numeric', 'timestamp', 'uuid'] LOOP
                EXECUTE format('CREATE OR REPLACE FUNCTION tds.cmp_%s_%s_%s(%s, %s) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS %L',
                    op.tag, s, t, s, t, 'SELECT ' || CASE t
                        WHEN 'numeric' THEN 'tds.num_of($1::text) ' || op.name || ' $2'
                        WHEN 'timestamp' THEN 'tds.datetime_of($1::text) ' || op.name || ' $2'
                        ELSE 'lower($1::text) ' || op.name || ' tds.uuid_text($2)' END);
                EXECUTE format('CREATE OR REPLACE FUNCTION tds.cmp_%s_%s_%s(%s, %s) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS %L',
                    op.tag, t, s, t, s, 'SELECT ' || CASE t
                        WHEN 'numeric' THEN '$1 ' || op.name || ' tds.num_of($2::text)'
                        WHEN 'timestamp' THEN '$1 ' || op.name || ' tds.datetime_of($2::text)'
                        ELSE 'tds.uuid_text($1) ' || op.name || ' lower($2::text)' END);
                IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = op.name AND oprleft = s::regtype AND oprright = t::regtype) THEN
                    EXECUTE format('CREATE OPERATOR tds.%s (LEFTARG = %s, RIGHTARG = %s, FUNCTION = tds.cmp_%s_%s_%s)', op.name, s, t, op.tag, s, t);
                END IF;
                IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = op.name AND oprleft = t::regtype AND oprright = s::regtype) THEN
                    EXECUTE format('CREATE OPERATOR tds.%s (LEFTARG = %s, RIGHTARG = %s, FUNCTION = tds.cmp_%s_%s_%s)', op.name, t, s, op.tag, t, s);
                END IF;
            END LOOP;
        END LOOP;
    END LOOP;
END $$;

-- A uniqueidentifier put into a string column is written in upper case, as SQL Server writes it.
CREATE OR REPLACE FUNCTION tds.uuid_citext(uuid) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS $$SELECT upper($1::text)::citext$$;
DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'uuid'::regtype AND casttarget = 'citext'::regtype) THEN
        CREATE CAST (uuid AS citext) WITH FUNCTION tds.uuid_citext(uuid) AS ASSIGNMENT;
    END IF;
END $$;

-- T-SQL triggers run in the stand-in after the statement; PostgreSQL's statement triggers keep the
-- rows the statement inserted and deleted for them, in the session's tables tds$ins$<table oid> and
-- tds$del$<table oid> (T-SQL's inserted and deleted).
CREATE OR REPLACE FUNCTION tds.capture() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    ins text := 'tds$ins$' || TG_RELID;
    del text := 'tds$del$' || TG_RELID;
BEGIN
    EXECUTE format('CREATE TEMP TABLE IF NOT EXISTS %I (LIKE %I.%I)', ins, TG_TABLE_SCHEMA, TG_TABLE_NAME);
    EXECUTE format('CREATE TEMP TABLE IF NOT EXISTS %I (LIKE %I.%I)', del, TG_TABLE_SCHEMA, TG_TABLE_NAME);
    IF TG_OP IN ('INSERT', 'UPDATE') THEN
        EXECUTE format('INSERT INTO pg_temp.%I SELECT * FROM tds_new', ins);
    END IF;
    IF TG_OP IN ('DELETE', 'UPDATE') THEN
        EXECUTE format('INSERT INTO pg_temp.%I SELECT * FROM tds_old', del);
    END IF;
    RETURN NULL;
END $$;

DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM tds.databases WHERE name = 'master') THEN
        PERFORM tds.create_database('master');
    END IF;
    -- Catalog views follow this file: make them anew for every database at each start.
    PERFORM tds.create_catalog_views(schema_name) FROM tds.databases;
END $$;
