-- SQL Server stand-in (not SQL Server): the T-SQL built-in functions and the string "+" that the
-- code's inline SQL uses, written for PostgreSQL. Loaded by start.sh before db/*.sql.
-- DATEDIFF and DATEPART take the date part as text: the stand-in quotes it.
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql VOLATILE AS 'SELECT clock_timestamp()::timestamp';
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE OR REPLACE FUNCTION charindex(text, text, integer DEFAULT 1) RETURNS integer LANGUAGE sql IMMUTABLE
    AS 'SELECT CASE WHEN position($1 IN substr($2, $3)) = 0 THEN 0 ELSE position($1 IN substr($2, $3)) + greatest($3, 1) - 1 END';
CREATE OR REPLACE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::int';
CREATE OR REPLACE FUNCTION month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM $1)::int';
CREATE OR REPLACE FUNCTION day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(day FROM $1)::int';
-- FORMAT(date, '.NET pattern'), as the stand-in names it: the pattern letters the code's SQL uses (yyyy, MM, dd).
CREATE OR REPLACE FUNCTION tsql_format(timestamp, text) RETURNS text LANGUAGE sql STABLE
    AS 'SELECT to_char($1, replace(replace($2, ''yyyy'', ''YYYY''), ''dd'', ''DD''))';

CREATE OR REPLACE FUNCTION datediff(part text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
SELECT CASE part
    WHEN 'year' THEN extract(year FROM b) - extract(year FROM a)
    WHEN 'quarter' THEN (extract(year FROM b) * 4 + extract(quarter FROM b)) - (extract(year FROM a) * 4 + extract(quarter FROM a))
    WHEN 'month' THEN (extract(year FROM b) * 12 + extract(month FROM b)) - (extract(year FROM a) * 12 + extract(month FROM a))
    WHEN 'week' THEN ((b::date - extract(dow FROM b)::int) - (a::date - extract(dow FROM a)::int)) / 7
    WHEN 'hour' THEN floor(extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)
    WHEN 'minute' THEN floor(extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)
    WHEN 'second' THEN floor(extract(epoch FROM date_trunc('second', b) - date_trunc('second', a)))
    WHEN 'millisecond' THEN floor(extract(epoch FROM date_trunc('milliseconds', b) - date_trunc('milliseconds', a)) * 1000)
    ELSE b::date - a::date END::int $$;

CREATE OR REPLACE FUNCTION datepart(part text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
SELECT CASE part
    WHEN 'weekday' THEN extract(dow FROM d) + 1
    WHEN 'dayofyear' THEN extract(doy FROM d)
    WHEN 'millisecond' THEN extract(milliseconds FROM d)::int % 1000
    ELSE date_part(part, d) END::int $$;

-- String concatenation with "+", as T-SQL writes it (NULL + text is NULL, as in SQL Server), and its
-- unary "+" on text, which leaves the string as it is (RenveRex's Globales writes "+ + rtrim(subcuenta)").
CREATE OR REPLACE FUNCTION textpos(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
DO $$ BEGIN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;
DO $$ BEGIN
    CREATE OPERATOR + (RIGHTARG = text, FUNCTION = textpos);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;

-- One row of a FOR XML RAW, AUTO or PATH subquery (Translator.cs): an element with the row's non-null
-- columns as attributes, in their order (a PATH column names its attribute @Name).
CREATE OR REPLACE FUNCTION "ForXmlFila"(n text, r json) RETURNS xml LANGUAGE sql IMMUTABLE AS $$
SELECT ('<' || n || coalesce((SELECT string_agg(' ' || ltrim(k, '@') || '="' || replace(replace(replace(replace(v, '&', '&amp;'), '<', '&lt;'), '>', '&gt;'), '"', '&quot;') || '"', '' ORDER BY o)
    FROM json_each_text(r) WITH ORDINALITY e(k, v, o) WHERE v IS NOT NULL), '') || '/>')::xml $$;

-- LIKE on a number matches its text, as SQL Server converts it (M3's CRUD filters any column with LIKE);
-- the stand-in writes LIKE as ILIKE.
CREATE OR REPLACE FUNCTION numlike(numeric, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text ILIKE $2';
CREATE OR REPLACE FUNCTION numnotlike(numeric, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text NOT ILIKE $2';
DO $$ BEGIN
    CREATE OPERATOR ~~* (LEFTARG = numeric, RIGHTARG = text, FUNCTION = numlike);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;
DO $$ BEGIN
    CREATE OPERATOR !~~* (LEFTARG = numeric, RIGHTARG = text, FUNCTION = numnotlike);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;

-- JSON_QUERY(x) gives x as JSON, so that the FOR JSON around it nests it unquoted (Websites' catalogue of
-- the marked products): a FOR JSON subquery is json here already (Translator.cs).
CREATE OR REPLACE FUNCTION json_query(json) RETURNS json LANGUAGE sql IMMUTABLE AS 'SELECT $1';

-- T-SQL compares and sets bit columns with 1 and 0 (WHERE Activo = 1, ISNULL(Activo, 0)):
-- integer to boolean becomes an implicit cast, as int to bit is in SQL Server.
UPDATE pg_cast SET castcontext = 'i' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;

-- master.dbo.sysdatabases (the schema prefix is dropped): the databases that PostgreSQL holds.
CREATE OR REPLACE VIEW sysdatabases AS SELECT datname::varchar AS name FROM pg_database;
