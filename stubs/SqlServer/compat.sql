-- Stand-in for SQL Server (not the real product): what PostgreSQL lacks of T-SQL, installed into each
-- database the stand-in creates (run as it is, by PostgreSQL). Add a function, operator or view here
-- when a statement needs one; what cannot be done here is a rule in Rewrite.cs.
CREATE EXTENSION IF NOT EXISTS citext;

CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, $2)';
CREATE FUNCTION isnull(boolean, integer) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1::int, $2)';
CREATE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE FUNCTION replicate(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT repeat($1, $2)';
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp(3)';
-- SCOPE_IDENTITY(): NULL until the batch inserts a row (each batch first draws from this descending sequence)
CREATE SEQUENCE tsql_batch_start INCREMENT -1;
CREATE FUNCTION scope_identity() RETURNS numeric LANGUAGE plpgsql AS
  'BEGIN RETURN NULLIF(GREATEST(lastval(), 0), 0); EXCEPTION WHEN object_not_in_prerequisite_state THEN RETURN NULL; END';
-- CONVERT(datetime, x, style) (the rewrite calls this)
CREATE FUNCTION tsql_todate(text, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS
  'SELECT CASE $2 WHEN 104 THEN to_timestamp($1, ''DD.MM.YYYY'') WHEN 103 THEN to_timestamp($1, ''DD/MM/YYYY'')
     WHEN 112 THEN to_timestamp($1, ''YYYYMMDD'') ELSE $1::timestamp END::timestamp';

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
