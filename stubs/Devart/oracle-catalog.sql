-- Stand-in for the Oracle data dictionary (not the vendor's code): the Oracle names that OracleHelper
-- queries through the Devart.Data.Oracle stand-in, as views and a function over the real PostgreSQL
-- catalogue of the database they live in. An Oracle user is a login role that owns a schema of the
-- same (upper-case) name, so OWNER is the schema name. Names are reported exactly as stored, so the
-- helper's "OWNER"."NAME" quoting finds them. scripts/services.sh applies this file to every
-- non-template database on every run: each statement can run again.

CREATE OR REPLACE VIEW public.dual AS SELECT 'X'::varchar(1) AS dummy;

-- Tables and views the current user may use, as Oracle's ALL_TABLES and ALL_VIEWS list them.
CREATE OR REPLACE VIEW public.all_tables AS
SELECT n.nspname::text AS owner, c.relname::text AS table_name
FROM pg_catalog.pg_class c JOIN pg_catalog.pg_namespace n ON n.oid = c.relnamespace
WHERE c.relkind IN ('r', 'p') AND n.nspname NOT IN ('pg_catalog', 'information_schema') AND n.nspname NOT LIKE 'pg\_toast%'
  AND pg_catalog.has_table_privilege(c.oid, 'SELECT, INSERT, UPDATE, DELETE');

CREATE OR REPLACE VIEW public.all_views AS
SELECT n.nspname::text AS owner, c.relname::text AS view_name
FROM pg_catalog.pg_class c JOIN pg_catalog.pg_namespace n ON n.oid = c.relnamespace
WHERE c.relkind IN ('v', 'm') AND n.nspname NOT IN ('pg_catalog', 'information_schema')
  AND pg_catalog.has_table_privilege(c.oid, 'SELECT, INSERT, UPDATE, DELETE');

-- The services of the server are its databases. Like Oracle's DBA views it is readable only with
-- the dictionary privilege: here membership of pg_monitor (superusers read it anyway).
CREATE OR REPLACE VIEW public.dba_services AS
SELECT datname::text AS name FROM pg_catalog.pg_database WHERE NOT datistemplate AND datallowconn;

-- SYS_CONTEXT('USERENV', 'CURRENT_USER'): the user whose rights the statement runs with.
CREATE OR REPLACE FUNCTION public.sys_context(namespace text, parameter text) RETURNS text
LANGUAGE sql STABLE AS
$$ SELECT CASE WHEN upper(namespace) = 'USERENV' AND upper(parameter) = 'CURRENT_USER' THEN current_user::text END $$;

GRANT SELECT ON public.dual, public.all_tables, public.all_views TO PUBLIC;
REVOKE ALL ON public.dba_services FROM PUBLIC;
GRANT SELECT ON public.dba_services TO pg_monitor;
