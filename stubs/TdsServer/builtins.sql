-- SQL Server built-ins used by the product's T-SQL, defined once for PostgreSQL.
-- Loaded by start.sh into schema dbo (after DROP SCHEMA dbo CASCADE), before db/schema.sql.
-- The TDS server rewrites some constructs to call these:
--   CONVERT/CAST to date or string types -> dbo.tsql_todatetime / dbo.tsql_tostr / dbo.tsql_tobin
--   DATEADD/DATEDIFF/DATEPART/DATENAME(unit, ...) -> dbo.dateadd('unit', ...) etc.
CREATE SCHEMA IF NOT EXISTS dbo;
SET search_path = dbo, public;
DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET search_path = dbo, public', current_database()); END $$;

-- A timestamp rounded as SQL Server's datetime stores it (1/300 s, shown as .000/.003/.007 ms).
-- getdate() returns such values, so they survive the round trip through a TDS DATETIME
-- (e.g. in the WHERE clause of SqlCommandBuilder's optimistic-concurrency UPDATE).
-- Columns holding them are best declared timestamp(3).
CREATE FUNCTION dbo.tsql_datetime_round(timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS $$
  SELECT date_trunc('day', $1)
       + round(round(extract(epoch FROM $1 - date_trunc('day', $1)) * 300) * 1000 / 300) * interval '1 millisecond' $$;
CREATE FUNCTION dbo.getdate() RETURNS timestamp LANGUAGE sql VOLATILE AS
$$ SELECT dbo.tsql_datetime_round(clock_timestamp()::timestamp) $$;
CREATE FUNCTION dbo.getutcdate() RETURNS timestamp LANGUAGE sql VOLATILE AS
$$ SELECT dbo.tsql_datetime_round((clock_timestamp() AT TIME ZONE 'UTC')::timestamp) $$;
CREATE FUNCTION dbo.sysdatetime() RETURNS timestamp LANGUAGE sql VOLATILE AS
$$ SELECT clock_timestamp()::timestamp $$;
CREATE FUNCTION dbo.newid() RETURNS uuid LANGUAGE sql VOLATILE AS $$ SELECT gen_random_uuid() $$;

-- String functions.
CREATE FUNCTION dbo.len(text) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim($1)) $$;
CREATE FUNCTION dbo.len(numeric) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT length($1::text) $$;
CREATE FUNCTION dbo.datalength(text) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT octet_length($1) $$;
CREATE FUNCTION dbo.datalength(bytea) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT octet_length($1) $$;
CREATE FUNCTION dbo.charindex(text, text) RETURNS int LANGUAGE sql IMMUTABLE AS
$$ SELECT strpos(lower($2), lower($1)) $$;
CREATE FUNCTION dbo.charindex(text, text, int) RETURNS int LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN strpos(lower(substr($2, greatest($3, 1))), lower($1)) = 0 THEN 0
               ELSE strpos(lower(substr($2, greatest($3, 1))), lower($1)) + greatest($3, 1) - 1 END $$;
CREATE FUNCTION dbo.replicate(text, int) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT repeat($1, $2) $$;
CREATE FUNCTION dbo.space(int) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT repeat(' ', $1) $$;
CREATE FUNCTION dbo.isnumeric(text) RETURNS int LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1 ~ '^\s*[-+]?([0-9]+\.?[0-9]*|\.[0-9]+)([eE][-+]?[0-9]+)?\s*$' THEN 1 ELSE 0 END $$;
CREATE FUNCTION dbo.round(double precision, int) RETURNS double precision LANGUAGE sql IMMUTABLE AS
$$ SELECT round($1::numeric, $2)::double precision $$;
CREATE FUNCTION dbo.round(numeric, int, int) RETURNS numeric LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $3 = 0 THEN round($1, $2) ELSE trunc($1, $2) END $$;

-- '+' on strings (T-SQL concatenation). NULL + 'x' stays NULL, as in SQL Server.
CREATE FUNCTION dbo.tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$ SELECT $1 || $2 $$;
CREATE OPERATOR dbo.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = dbo.tsql_concat);
-- datetime +/- number of days
CREATE FUNCTION dbo.tsql_addays(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS
$$ SELECT $1 + $2 * interval '1 day' $$;
CREATE FUNCTION dbo.tsql_subdays(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS
$$ SELECT $1 - $2 * interval '1 day' $$;
CREATE OPERATOR dbo.+ (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = dbo.tsql_addays);
CREATE OPERATOR dbo.- (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = dbo.tsql_subdays);
-- string <> number: SQL Server converts the string to a number (and fails on a non-number, as there)
CREATE FUNCTION dbo.tsql_ne_strnum(text, numeric) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS
$$ SELECT $1::numeric <> $2 $$;
CREATE OPERATOR dbo.<> (LEFTARG = text, RIGHTARG = numeric, FUNCTION = dbo.tsql_ne_strnum);
-- string = number: SQL Server converts the string to a number; a string that is no number is
-- taken as unequal here (there the whole statement fails on it)
CREATE FUNCTION dbo.tsql_eq_strnum(text, numeric) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS
$$ SELECT CASE WHEN $1 ~ '^\s*[-+]?[0-9]+(\.[0-9]*)?\s*$' THEN $1::numeric = $2 ELSE false END $$;
CREATE OPERATOR dbo.= (LEFTARG = text, RIGHTARG = numeric, FUNCTION = dbo.tsql_eq_strnum);

-- Date parts. Units as SQL Server spells them (and their abbreviations).
CREATE FUNCTION dbo.tsql_unit(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE lower(trim($1))
    WHEN 'year' THEN 'year' WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year'
    WHEN 'quarter' THEN 'quarter' WHEN 'qq' THEN 'quarter' WHEN 'q' THEN 'quarter'
    WHEN 'month' THEN 'month' WHEN 'mm' THEN 'month' WHEN 'm' THEN 'month'
    WHEN 'dayofyear' THEN 'dayofyear' WHEN 'dy' THEN 'dayofyear' WHEN 'y' THEN 'dayofyear'
    WHEN 'day' THEN 'day' WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day'
    WHEN 'week' THEN 'week' WHEN 'wk' THEN 'week' WHEN 'ww' THEN 'week'
    WHEN 'weekday' THEN 'weekday' WHEN 'dw' THEN 'weekday' WHEN 'w' THEN 'weekday'
    WHEN 'hour' THEN 'hour' WHEN 'hh' THEN 'hour'
    WHEN 'minute' THEN 'minute' WHEN 'mi' THEN 'minute' WHEN 'n' THEN 'minute'
    WHEN 'second' THEN 'second' WHEN 'ss' THEN 'second' WHEN 's' THEN 'second'
    WHEN 'millisecond' THEN 'millisecond' WHEN 'ms' THEN 'millisecond'
    ELSE lower(trim($1)) END $$;

CREATE FUNCTION dbo.dateadd(text, numeric, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE dbo.tsql_unit($1)
    WHEN 'year' THEN $3 + trunc($2)::int * interval '1 year'
    WHEN 'quarter' THEN $3 + trunc($2)::int * interval '3 months'
    WHEN 'month' THEN $3 + trunc($2)::int * interval '1 month'
    WHEN 'week' THEN $3 + trunc($2)::int * interval '7 days'
    WHEN 'hour' THEN $3 + trunc($2)::int * interval '1 hour'
    WHEN 'minute' THEN $3 + trunc($2)::int * interval '1 minute'
    WHEN 'second' THEN $3 + trunc($2)::int * interval '1 second'
    WHEN 'millisecond' THEN $3 + trunc($2)::int * interval '1 millisecond'
    ELSE $3 + trunc($2)::int * interval '1 day' END $$;

CREATE FUNCTION dbo.datediff(text, timestamp, timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE dbo.tsql_unit($1)
    WHEN 'year' THEN (extract(year FROM $3) - extract(year FROM $2))::int
    WHEN 'quarter' THEN ((extract(year FROM $3) * 4 + extract(quarter FROM $3)) - (extract(year FROM $2) * 4 + extract(quarter FROM $2)))::int
    WHEN 'month' THEN ((extract(year FROM $3) * 12 + extract(month FROM $3)) - (extract(year FROM $2) * 12 + extract(month FROM $2)))::int
    WHEN 'week' THEN (($3::date - extract(dow FROM $3)::int) - ($2::date - extract(dow FROM $2)::int)) / 7
    WHEN 'hour' THEN ((extract(epoch FROM date_trunc('hour', $3)) - extract(epoch FROM date_trunc('hour', $2))) / 3600)::int
    WHEN 'minute' THEN ((extract(epoch FROM date_trunc('minute', $3)) - extract(epoch FROM date_trunc('minute', $2))) / 60)::int
    WHEN 'second' THEN (extract(epoch FROM date_trunc('second', $3)) - extract(epoch FROM date_trunc('second', $2)))::int
    WHEN 'millisecond' THEN round((extract(epoch FROM $3) - extract(epoch FROM $2)) * 1000)::int
    ELSE ($3::date - $2::date) END $$;

CREATE FUNCTION dbo.datepart(text, timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE dbo.tsql_unit($1)
    WHEN 'weekday' THEN extract(dow FROM $2)::int + 1
    WHEN 'dayofyear' THEN extract(doy FROM $2)::int
    WHEN 'week' THEN ((extract(doy FROM $2)::int - 1 + extract(dow FROM date_trunc('year', $2))::int) / 7) + 1
    WHEN 'millisecond' THEN (extract(milliseconds FROM $2)::int % 1000)
    WHEN 'second' THEN floor(extract(second FROM $2))::int
    ELSE date_part(dbo.tsql_unit($1), $2)::int END $$;

CREATE FUNCTION dbo.datename(text, timestamp) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE dbo.tsql_unit($1)
    WHEN 'month' THEN trim(to_char($2, 'FMMonth'))
    WHEN 'weekday' THEN trim(to_char($2, 'FMDay'))
    ELSE dbo.datepart($1, $2)::text END $$;

CREATE FUNCTION dbo.year(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM $1)::int $$;
CREATE FUNCTION dbo.month(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM $1)::int $$;
CREATE FUNCTION dbo.day(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM $1)::int $$;

-- CONVERT(datetime, x [, style]). Lenient like SQL Server: digit groups read in the style's order.
CREATE FUNCTION dbo.tsql_todatetime(s text, style int) RETURNS timestamp LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE g text[]; st int := style % 100; y int; m int; d int; i int := 4; hh int := 0; mi int := 0; sec numeric := 0;
        pm boolean := false;
BEGIN
  IF s IS NULL THEN RETURN NULL; END IF;
  s := trim(s);
  IF s = '' THEN RETURN timestamp '1900-01-01'; END IF;
  IF style < 0 THEN RETURN s::timestamp; END IF;   -- no style: SET DATEFORMAT (DateStyle) decides
  IF st IN (0, 9, 13) OR s !~ '^\d' THEN
    BEGIN RETURN s::timestamp; EXCEPTION WHEN others THEN NULL; END;
  END IF;
  IF st IN (8, 14, 24) THEN      -- time only
    g := ARRAY(SELECT (regexp_matches(s, '\d+', 'g'))[1]);
    hh := coalesce(g[1], '0')::int; mi := coalesce(g[2], '0')::int; sec := coalesce(g[3], '0')::int;
    IF g[4] IS NOT NULL THEN sec := sec + ('0.' || g[4])::numeric; END IF;
    IF s ~* 'pm' AND hh < 12 THEN hh := hh + 12; END IF;
    RETURN timestamp '1900-01-01' + make_interval(hours => hh, mins => mi, secs => sec);
  END IF;
  IF s ~ '^\d{8}' AND st = 12 THEN
    s := substr(s, 1, 4) || '-' || substr(s, 5, 2) || '-' || substr(s, 7, 2) || substr(s, 9);
    st := 20;
  END IF;
  g := ARRAY(SELECT (regexp_matches(s, '\d+', 'g'))[1]);
  IF array_length(g, 1) IS NULL OR array_length(g, 1) < 3 THEN RETURN s::timestamp; END IF;
  IF st IN (3, 4, 5, 6, 7, 13) THEN d := g[1]::int; m := g[2]::int; y := g[3]::int;
  ELSIF st IN (1, 10, 0, 9) THEN m := g[1]::int; d := g[2]::int; y := g[3]::int;
  ELSE y := g[1]::int; m := g[2]::int; d := g[3]::int;
  END IF;
  IF y < 100 THEN y := y + CASE WHEN y < 50 THEN 2000 ELSE 1900 END; END IF;
  IF array_length(g, 1) >= 4 THEN hh := g[4]::int; END IF;
  IF array_length(g, 1) >= 5 THEN mi := g[5]::int; END IF;
  IF array_length(g, 1) >= 6 THEN sec := g[6]::int; END IF;
  IF array_length(g, 1) >= 7 THEN sec := sec + ('0.' || g[7])::numeric; END IF;
  IF s ~* '\dpm|\spm' AND hh < 12 THEN hh := hh + 12; END IF;
  IF s ~* '\dam|\sam' AND hh = 12 THEN hh := 0; END IF;
  RETURN make_timestamp(y, m, d, hh, mi, sec::double precision);
END $$;
CREATE FUNCTION dbo.tsql_todatetime(numeric, int) RETURNS timestamp LANGUAGE sql IMMUTABLE AS
$$ SELECT timestamp '1900-01-01' + $1 * interval '1 day' $$;
CREATE FUNCTION dbo.tsql_todatetime(timestamp, int) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;

-- CONVERT(varchar, x [, style]).
CREATE FUNCTION dbo.tsql_tostr(timestamp, int) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $2
    WHEN 1 THEN to_char($1, 'MM/DD/YY')           WHEN 101 THEN to_char($1, 'MM/DD/YYYY')
    WHEN 2 THEN to_char($1, 'YY.MM.DD')           WHEN 102 THEN to_char($1, 'YYYY.MM.DD')
    WHEN 3 THEN to_char($1, 'DD/MM/YY')           WHEN 103 THEN to_char($1, 'DD/MM/YYYY')
    WHEN 4 THEN to_char($1, 'DD.MM.YY')           WHEN 104 THEN to_char($1, 'DD.MM.YYYY')
    WHEN 5 THEN to_char($1, 'DD-MM-YY')           WHEN 105 THEN to_char($1, 'DD-MM-YYYY')
    WHEN 10 THEN to_char($1, 'MM-DD-YY')          WHEN 110 THEN to_char($1, 'MM-DD-YYYY')
    WHEN 11 THEN to_char($1, 'YY/MM/DD')          WHEN 111 THEN to_char($1, 'YYYY/MM/DD')
    WHEN 12 THEN to_char($1, 'YYMMDD')            WHEN 112 THEN to_char($1, 'YYYYMMDD')
    WHEN 8 THEN to_char($1, 'HH24:MI:SS')         WHEN 108 THEN to_char($1, 'HH24:MI:SS')
    WHEN 14 THEN to_char($1, 'HH24:MI:SS:MS')     WHEN 114 THEN to_char($1, 'HH24:MI:SS:MS')
    WHEN 20 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS')  WHEN 120 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS')
    WHEN 21 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS.MS') WHEN 121 THEN to_char($1, 'YYYY-MM-DD HH24:MI:SS.MS')
    WHEN 126 THEN to_char($1, 'YYYY-MM-DD"T"HH24:MI:SS.MS')
    WHEN 9 THEN to_char($1, 'Mon ') || lpad(extract(day FROM $1)::text, 2) || to_char($1, ' YYYY FMHH12:MI:SS:MSAM')
    WHEN 109 THEN to_char($1, 'Mon ') || lpad(extract(day FROM $1)::text, 2) || to_char($1, ' YYYY FMHH12:MI:SS:MSAM')
    ELSE to_char($1, 'Mon ') || lpad(extract(day FROM $1)::text, 2) || to_char($1, ' YYYY ') || lpad(to_char($1, 'FMHH12:MIAM'), 7)
  END $$;
CREATE FUNCTION dbo.tsql_tostr(date, int) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT dbo.tsql_tostr($1::timestamp, $2) $$;
CREATE FUNCTION dbo.tsql_tostr(text, int) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE FUNCTION dbo.tsql_tostr(boolean, int) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 THEN '1' ELSE '0' END $$;
CREATE FUNCTION dbo.tsql_tostr(anyelement, int) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1::text $$;

-- CONVERT(varbinary, 'string') takes the string's bytes, as SQL Server does.
CREATE FUNCTION dbo.tsql_tobin(text) RETURNS bytea LANGUAGE sql IMMUTABLE AS $$ SELECT convert_to($1, 'LATIN1') $$;
CREATE FUNCTION dbo.tsql_tobin(bytea) RETURNS bytea LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
