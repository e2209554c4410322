-- Stand-in for SQL Server (not the real product): what PostgreSQL lacks of T-SQL, installed into each
-- database the stand-in creates (run as it is, by PostgreSQL). Add a function, operator or view here
-- when a statement needs one; what cannot be done here is a rule in Rewrite.cs.
CREATE EXTENSION IF NOT EXISTS citext;

CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, $2)';
CREATE FUNCTION isnull(boolean, integer) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1::int, $2)';
CREATE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE FUNCTION datalength(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT octet_length($1)';
CREATE FUNCTION datalength(bytea) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length($1)';
CREATE FUNCTION replicate(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT repeat($1, $2)';
CREATE FUNCTION charindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT strpos(lower($2), lower($1))';
CREATE FUNCTION space(integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT repeat('' '', $1)';
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp(3)';
CREATE FUNCTION newid() RETURNS uuid LANGUAGE sql AS 'SELECT gen_random_uuid()';
CREATE FUNCTION scope_identity() RETURNS numeric LANGUAGE plpgsql AS
  'BEGIN RETURN lastval(); EXCEPTION WHEN object_not_in_prerequisite_state THEN RETURN NULL; END';
CREATE FUNCTION dateadd(text, integer, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS
  'SELECT $3 + make_interval(years => CASE WHEN lower($1) IN (''year'',''yy'',''yyyy'') THEN $2 ELSE 0 END,
     months => CASE WHEN lower($1) IN (''month'',''mm'',''m'') THEN $2 ELSE 0 END,
     days => CASE WHEN lower($1) IN (''day'',''dd'',''d'') THEN $2 ELSE 0 END,
     hours => CASE WHEN lower($1) IN (''hour'',''hh'') THEN $2 ELSE 0 END,
     mins => CASE WHEN lower($1) IN (''minute'',''mi'',''n'') THEN $2 ELSE 0 END)';
CREATE FUNCTION datediff(text, timestamp, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS
  'SELECT CASE WHEN lower($1) IN (''year'',''yy'',''yyyy'') THEN extract(year FROM $3)::int - extract(year FROM $2)::int
     WHEN lower($1) IN (''month'',''mm'',''m'') THEN (extract(year FROM $3)::int - extract(year FROM $2)::int) * 12 + extract(month FROM $3)::int - extract(month FROM $2)::int
     ELSE $3::date - $2::date END';
-- CONVERT(datetime, x, style) and CONVERT(varchar, date, style) (the rewrite calls these)
CREATE FUNCTION tsql_todate(text, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS
  'SELECT CASE $2 WHEN 104 THEN to_timestamp($1, ''DD.MM.YYYY'') WHEN 103 THEN to_timestamp($1, ''DD/MM/YYYY'')
     WHEN 112 THEN to_timestamp($1, ''YYYYMMDD'') ELSE $1::timestamp END::timestamp';
CREATE FUNCTION tsql_datestr(timestamp, integer) RETURNS text LANGUAGE sql IMMUTABLE AS
  'SELECT to_char($1, CASE $2 WHEN 104 THEN ''DD.MM.YYYY'' WHEN 103 THEN ''DD/MM/YYYY'' WHEN 112 THEN ''YYYYMMDD''
     WHEN 108 THEN ''HH24:MI:SS'' WHEN 120 THEN ''YYYY-MM-DD HH24:MI:SS'' ELSE ''YYYY-MM-DD HH24:MI:SS.MS'' END)';

-- string concatenation with +
CREATE FUNCTION tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
-- bit columns are boolean: compare them with 0/1, and take 0/1 on insert
CREATE FUNCTION tsql_booleq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::int = $2';
CREATE FUNCTION tsql_boolne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::int <> $2';
CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_booleq);
CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_boolne);
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;

-- catalog views: SysObjects / SysColumns, tempdb..sysobjects (## tables are _gtt_ tables, # tables _tt_ temp tables)
CREATE VIEW sysobjects AS
  SELECT c.oid::int AS id, c.relname::citext AS name, (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::citext AS xtype
  FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
  WHERE n.nspname = 'public' AND c.relkind IN ('r', 'v', 'p');
CREATE VIEW syscolumns AS
  SELECT a.attrelid::int AS id, a.attname::citext AS name, a.attnum::int AS colid
  FROM pg_attribute a JOIN sysobjects o ON o.id = a.attrelid::int WHERE a.attnum > 0 AND NOT a.attisdropped;
CREATE VIEW tempdb_sysobjects AS
  SELECT c.oid::int AS id, (CASE WHEN c.relname LIKE '\_gtt\_%' THEN '##' || substr(c.relname, 6) ELSE '#' || substr(c.relname, 5) END)::citext AS name,
    'U'::citext AS xtype
  FROM pg_class c WHERE c.relkind = 'r' AND (c.relname LIKE '\_gtt\_%' OR (c.relname LIKE '\_tt\_%' AND c.relnamespace = pg_my_temp_schema()));
