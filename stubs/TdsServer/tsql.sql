-- Stand-in for SQL Server (a small TDS server on PostgreSQL), not the real thing:
-- schema tsql holds the SQL Server built-ins that the given SQL uses and PostgreSQL lacks.
-- Every session searches it after its database's schema (search_path = <db>, tsql).
CREATE SCHEMA IF NOT EXISTS tsql;

-- ISNULL(a, b): b when a is NULL, typed like a.
-- Same kinds (numeric with integer, text with text or ''): PostgreSQL finds the common type.
CREATE OR REPLACE FUNCTION tsql.isnull(a anycompatible, b anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, b)';
-- Text with text (also text with '': the string overload wins for an untyped literal).
CREATE OR REPLACE FUNCTION tsql.isnull(a text, b text) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, b)';
-- Text with a number, as in ISNULL(CmpDBName, 0).
CREATE OR REPLACE FUNCTION tsql.isnull(a text, b integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, b::text)';
-- A number with a string, as in ISNULL(x, '0') or ISNULL(x, ''): SQL Server reads '' as 0.
CREATE OR REPLACE FUNCTION tsql.isnull(a smallint, b text) RETURNS smallint
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, coalesce(nullif(trim(b), ''''), ''0'')::smallint)';
CREATE OR REPLACE FUNCTION tsql.isnull(a integer, b text) RETURNS integer
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, coalesce(nullif(trim(b), ''''), ''0'')::integer)';
CREATE OR REPLACE FUNCTION tsql.isnull(a bigint, b text) RETURNS bigint
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, coalesce(nullif(trim(b), ''''), ''0'')::bigint)';
CREATE OR REPLACE FUNCTION tsql.isnull(a numeric, b text) RETURNS numeric
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, coalesce(nullif(trim(b), ''''), ''0'')::numeric)';

-- RIGHT(n, k) and LEFT(n, k) on numbers (SQL Server converts the number to text first),
-- as in RIGHT(Asa_iDocDt, 2) with Asa_iDocDt an integer YYYYMMDD. Text uses pg_catalog's.
CREATE OR REPLACE FUNCTION tsql.right(a smallint, n integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.right(a::text, n)';
CREATE OR REPLACE FUNCTION tsql.right(a integer, n integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.right(a::text, n)';
CREATE OR REPLACE FUNCTION tsql.right(a bigint, n integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.right(a::text, n)';
CREATE OR REPLACE FUNCTION tsql.right(a numeric, n integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.right(a::text, n)';
CREATE OR REPLACE FUNCTION tsql.left(a smallint, n integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.left(a::text, n)';
CREATE OR REPLACE FUNCTION tsql.left(a integer, n integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.left(a::text, n)';
CREATE OR REPLACE FUNCTION tsql.left(a bigint, n integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.left(a::text, n)';
CREATE OR REPLACE FUNCTION tsql.left(a numeric, n integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.left(a::text, n)';

-- String concatenation with +: NULL when either side is NULL, as in SQL Server.
DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_operator o JOIN pg_namespace n ON n.oid = o.oprnamespace
                   WHERE n.nspname = 'tsql' AND o.oprname = '+') THEN
        CREATE OPERATOR tsql.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = pg_catalog.textcat);
    END IF;
END
$$;
