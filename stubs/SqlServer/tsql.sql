-- Stand-in for SQL Server: the T-SQL built-in functions, types and operators the program's SQL uses, created in PostgreSQL
-- before db/*.sql is loaded (psql -f). The SQL Server stand-in (stubs/SqlServer) rewrites what these cannot cover.
CREATE EXTENSION IF NOT EXISTS citext;
CREATE SCHEMA IF NOT EXISTS dbo;
DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET search_path = public, dbo', current_database()); END $$;
SET search_path = public, dbo;

-- Type names of T-SQL that PostgreSQL lacks (CAST(x AS NVARCHAR), DECLARE-free column types in db/ if wanted)
CREATE DOMAIN nvarchar AS varchar;
CREATE DOMAIN datetime AS timestamp(3);
CREATE DOMAIN smalldatetime AS timestamp(0);
CREATE DOMAIN tinyint AS smallint;

-- ISNULL(a, b)
CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
  LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';

-- GETDATE(): local time, milliseconds as SQL Server's datetime keeps them
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql VOLATILE AS 'SELECT clock_timestamp()::timestamp(3)';
CREATE FUNCTION getutcdate() RETURNS timestamp LANGUAGE sql VOLATILE AS $$SELECT (clock_timestamp() AT TIME ZONE 'UTC')::timestamp(3)$$;

-- Unit words of DATEADD/DATEDIFF/DATENAME/DATEPART (the stand-in passes them quoted) -> canonical names
CREATE FUNCTION tsql_unit(u text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
SELECT CASE lower(u)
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
  ELSE lower(u) END $$;

-- DATEADD(unit, n, d): n is truncated to an integer as SQL Server does
CREATE FUNCTION dateadd(unit text, n numeric, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
SELECT d + trunc(n) * CASE tsql_unit(unit)
  WHEN 'year' THEN interval '1 year' WHEN 'quarter' THEN interval '3 months' WHEN 'month' THEN interval '1 month'
  WHEN 'week' THEN interval '7 days' WHEN 'hour' THEN interval '1 hour' WHEN 'minute' THEN interval '1 minute'
  WHEN 'second' THEN interval '1 second' WHEN 'millisecond' THEN interval '1 millisecond'
  ELSE interval '1 day' END $$;
CREATE FUNCTION dateadd(unit text, n numeric, d text) RETURNS timestamp LANGUAGE sql IMMUTABLE AS
  'SELECT dateadd($1, $2, $3::timestamp)';

-- DATEPART(unit, d) with SQL Server's defaults (DATEFIRST 7: Sunday = 1; week 1 holds 1 January)
CREATE FUNCTION datepart(unit text, d timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
SELECT CASE tsql_unit(unit)
  WHEN 'year' THEN extract(year FROM d)::int WHEN 'quarter' THEN extract(quarter FROM d)::int
  WHEN 'month' THEN extract(month FROM d)::int WHEN 'dayofyear' THEN extract(doy FROM d)::int
  WHEN 'day' THEN extract(day FROM d)::int
  WHEN 'week' THEN ((extract(doy FROM d)::int + extract(dow FROM date_trunc('year', d))::int - 1) / 7) + 1
  WHEN 'weekday' THEN extract(dow FROM d)::int + 1
  WHEN 'hour' THEN extract(hour FROM d)::int WHEN 'minute' THEN extract(minute FROM d)::int
  WHEN 'second' THEN floor(extract(second FROM d))::int
  WHEN 'millisecond' THEN (floor(extract(milliseconds FROM d))::int % 1000)
  END $$;
CREATE FUNCTION datepart(unit text, d text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT datepart($1, $2::timestamp)';

-- DATENAME(unit, d)
CREATE FUNCTION datename(unit text, d timestamp) RETURNS text LANGUAGE sql IMMUTABLE AS $$
SELECT CASE tsql_unit(unit)
  WHEN 'weekday' THEN trim(to_char(d, 'FMDay')) WHEN 'month' THEN trim(to_char(d, 'FMMonth'))
  ELSE datepart(unit, d)::text END $$;
CREATE FUNCTION datename(unit text, d text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT datename($1, $2::timestamp)';

-- DATEDIFF(unit, a, b): number of unit boundaries crossed from a to b
CREATE FUNCTION datediff(unit text, a timestamp, b timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
SELECT CASE tsql_unit(unit)
  WHEN 'year' THEN extract(year FROM b)::int - extract(year FROM a)::int
  WHEN 'quarter' THEN (extract(year FROM b)::int - extract(year FROM a)::int) * 4 + extract(quarter FROM b)::int - extract(quarter FROM a)::int
  WHEN 'month' THEN (extract(year FROM b)::int - extract(year FROM a)::int) * 12 + extract(month FROM b)::int - extract(month FROM a)::int
  WHEN 'week' THEN ((b::date - extract(dow FROM b)::int) - (a::date - extract(dow FROM a)::int)) / 7
  WHEN 'hour' THEN floor(extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)::int
  WHEN 'minute' THEN floor(extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::int
  WHEN 'second' THEN floor(extract(epoch FROM date_trunc('second', b) - date_trunc('second', a)))::int
  WHEN 'millisecond' THEN floor(extract(epoch FROM date_trunc('milliseconds', b) - date_trunc('milliseconds', a)) * 1000)::int
  ELSE b::date - a::date END $$;
CREATE FUNCTION datediff(unit text, a text, b text) RETURNS int LANGUAGE sql IMMUTABLE AS
  'SELECT datediff($1, $2::timestamp, $3::timestamp)';

CREATE FUNCTION year(d timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM d)::int';
CREATE FUNCTION month(d timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM d)::int';
CREATE FUNCTION day(d timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(day FROM d)::int';

-- CHARINDEX(needle, haystack [, start]): 1-based, 0 when absent, without regard to case (default collation)
CREATE FUNCTION charindex(needle text, hay text) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS
  'SELECT strpos(lower(hay), lower(needle))';
CREATE FUNCTION charindex(needle text, hay text, start int) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS $$
SELECT CASE WHEN start <= 1 THEN strpos(lower(hay), lower(needle))
            WHEN strpos(lower(substr(hay, start)), lower(needle)) = 0 THEN 0
            ELSE strpos(lower(substr(hay, start)), lower(needle)) + start - 1 END $$;

-- LEN(x): length without trailing blanks
CREATE FUNCTION len(x text) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS $$SELECT length(rtrim(x, ' '))$$;
CREATE FUNCTION len(x numeric) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT length(x::text)';

-- ISNUMERIC(x): 1 when x converts to a number
CREATE FUNCTION isnumeric(x text) RETURNS int LANGUAGE sql IMMUTABLE AS $$
SELECT CASE WHEN x ~ '^\s*[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?\s*$' THEN 1 ELSE 0 END $$;
CREATE FUNCTION isnumeric(x numeric) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN x IS NULL THEN 0 ELSE 1 END';

-- datetime -> varchar style 0 ('Mar  5 2024  9:05AM'), as SQL Server converts a datetime given to a string function
CREATE FUNCTION tsql_style0(d timestamp) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
SELECT to_char(d, 'Mon') || ' ' || lpad(extract(day FROM d)::int::text, 2) || ' ' || to_char(d, 'YYYY') || ' '
       || lpad(to_char(d, 'FMHH12'), 2) || ':' || to_char(d, 'MI') || to_char(d, 'AM') $$;
CREATE FUNCTION "right"(d timestamp, n int) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT right(tsql_style0(d), n)';
CREATE FUNCTION "left"(d timestamp, n int) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT left(tsql_style0(d), n)';

-- SCOPE_IDENTITY(): the identity just generated in this session (NULL when none yet)
CREATE FUNCTION scope_identity() RETURNS bigint LANGUAGE plpgsql VOLATILE AS $$
BEGIN
  RETURN lastval();
EXCEPTION WHEN object_not_in_prerequisite_state THEN
  RETURN NULL;
END $$;

-- + on strings: concatenation, NULL when either side is NULL
CREATE FUNCTION tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 || $2';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);

-- datetime compared with a string expression (DateFrom BETWEEN '5 Mar 2024' + ' 12:00:00 AM' AND ...)
CREATE FUNCTION tsql_ts_cmp(timestamp, text) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS
  'SELECT CASE WHEN $1 < $2::timestamp THEN -1 WHEN $1 > $2::timestamp THEN 1 ELSE 0 END';
CREATE FUNCTION tsql_ts_lt(timestamp, text) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 < $2::timestamp';
CREATE FUNCTION tsql_ts_le(timestamp, text) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 <= $2::timestamp';
CREATE FUNCTION tsql_ts_gt(timestamp, text) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 > $2::timestamp';
CREATE FUNCTION tsql_ts_ge(timestamp, text) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 >= $2::timestamp';
CREATE FUNCTION tsql_ts_eq(timestamp, text) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 = $2::timestamp';
CREATE FUNCTION tsql_ts_ne(timestamp, text) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 <> $2::timestamp';
CREATE FUNCTION tsql_tx_lt(text, timestamp) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1::timestamp < $2';
CREATE FUNCTION tsql_tx_le(text, timestamp) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1::timestamp <= $2';
CREATE FUNCTION tsql_tx_gt(text, timestamp) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1::timestamp > $2';
CREATE FUNCTION tsql_tx_ge(text, timestamp) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1::timestamp >= $2';
CREATE FUNCTION tsql_tx_eq(text, timestamp) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1::timestamp = $2';
CREATE FUNCTION tsql_tx_ne(text, timestamp) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1::timestamp <> $2';
CREATE OPERATOR <  (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = tsql_ts_lt);
CREATE OPERATOR <= (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = tsql_ts_le);
CREATE OPERATOR >  (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = tsql_ts_gt);
CREATE OPERATOR >= (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = tsql_ts_ge);
CREATE OPERATOR =  (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = tsql_ts_eq);
CREATE OPERATOR <> (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = tsql_ts_ne);
CREATE OPERATOR <  (LEFTARG = text, RIGHTARG = timestamp, FUNCTION = tsql_tx_lt);
CREATE OPERATOR <= (LEFTARG = text, RIGHTARG = timestamp, FUNCTION = tsql_tx_le);
CREATE OPERATOR >  (LEFTARG = text, RIGHTARG = timestamp, FUNCTION = tsql_tx_gt);
CREATE OPERATOR >= (LEFTARG = text, RIGHTARG = timestamp, FUNCTION = tsql_tx_ge);
CREATE OPERATOR =  (LEFTARG = text, RIGHTARG = timestamp, FUNCTION = tsql_tx_eq);
CREATE OPERATOR <> (LEFTARG = text, RIGHTARG = timestamp, FUNCTION = tsql_tx_ne);
