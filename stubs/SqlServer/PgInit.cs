// Stand-in for Microsoft SQL Server: SQL Server's built-in functions, operators and system views,
// written in PostgreSQL, put into the template that every stand-in database is made from.
namespace SqlServerStandIn;

static class PgInit
{
    public const string Sql = """
CREATE EXTENSION IF NOT EXISTS citext;
-- bit columns are boolean: 0/1 compare and assign as SQL Server's bit does
UPDATE pg_cast SET castcontext = 'i' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;
-- text values convert to other types on their own, as SQL Server converts them
CREATE CAST (citext AS integer) WITH INOUT AS IMPLICIT;
CREATE CAST (citext AS numeric) WITH INOUT AS IMPLICIT;
CREATE CAST (citext AS double precision) WITH INOUT AS IMPLICIT;
CREATE CAST (citext AS timestamp) WITH INOUT AS IMPLICIT;
CREATE CAST (citext AS date) WITH INOUT AS ASSIGNMENT;
CREATE CAST (citext AS boolean) WITH INOUT AS IMPLICIT;
CREATE CAST (citext AS uuid) WITH INOUT AS IMPLICIT;
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
CREATE FUNCTION tsql_addtime(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'select $1 + make_interval(secs => ($2 * 86400)::double precision)';
CREATE OPERATOR + (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = tsql_addtime);

CREATE TABLE _procs (name citext PRIMARY KEY, kind text NOT NULL DEFAULT 'P', body text NOT NULL, created timestamp DEFAULT localtimestamp);
CREATE TABLE _cols (name citext PRIMARY KEY, orig text NOT NULL);
CREATE TABLE _users (name citext PRIMARY KEY, created timestamp DEFAULT localtimestamp);

CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'select localtimestamp(3)';
CREATE FUNCTION sysdatetime() RETURNS timestamp LANGUAGE sql AS 'select localtimestamp';
CREATE FUNCTION getutcdate() RETURNS timestamp LANGUAGE sql AS 'select (now() at time zone ''utc'')::timestamp(3)';
CREATE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'select length(rtrim($1))';
CREATE FUNCTION datalength(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'select octet_length($1)';
CREATE FUNCTION datalength(bytea) RETURNS integer LANGUAGE sql IMMUTABLE AS 'select octet_length($1)';
CREATE FUNCTION charindex(text, text, integer DEFAULT 1) RETURNS integer LANGUAGE sql IMMUTABLE AS
 'select case when strpos(lower(substr($2, greatest($3,1))), lower($1)) = 0 then 0 else strpos(lower(substr($2, greatest($3,1))), lower($1)) + greatest($3,1) - 1 end';
CREATE FUNCTION patindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'select coalesce((select min(i) from generate_series(1, length($2)) i where substr($2, i) ilike $1), 0)';
CREATE FUNCTION newid() RETURNS uuid LANGUAGE sql AS 'select gen_random_uuid()';
CREATE FUNCTION scope_identity() RETURNS numeric LANGUAGE plpgsql AS 'begin return lastval(); exception when others then return null; end';
CREATE FUNCTION ident_current(text) RETURNS numeric LANGUAGE plpgsql AS
 'declare s text; v numeric; begin s := pg_get_serial_sequence(lower(replace(replace(replace($1, ''['', ''''), '']'', ''''), ''dbo.'', '''')), (select attname from pg_attribute where attrelid = lower(replace(replace(replace($1, ''['', ''''), '']'', ''''), ''dbo.'', ''''))::regclass and attidentity <> '''' limit 1)); execute ''select last_value from '' || s into v; return v; exception when others then return null; end';
CREATE FUNCTION replicate(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'select repeat($1, $2)';
CREATE FUNCTION space(integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'select repeat('' '', $1)';
CREATE FUNCTION stuff(text, integer, integer, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'select overlay($1 placing $4 from $2 for $3)';
CREATE FUNCTION str(double precision, integer DEFAULT 10, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS 'select lpad(round($1::numeric, $3)::text, $2)';
CREATE FUNCTION round(double precision, integer) RETURNS double precision LANGUAGE sql IMMUTABLE AS 'select round($1::numeric, $2)::double precision';
CREATE FUNCTION square(double precision) RETURNS double precision LANGUAGE sql IMMUTABLE AS 'select $1 * $1';
CREATE FUNCTION isnumeric(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$select case when $1 ~ '^\s*[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?\s*$' then 1 else 0 end$$;
CREATE FUNCTION isdate(text) RETURNS integer LANGUAGE plpgsql AS 'begin perform $1::timestamp; return 1; exception when others then return 0; end';
CREATE FUNCTION user_name() RETURNS text LANGUAGE sql AS 'select ''dbo''';
CREATE FUNCTION suser_sname() RETURNS text LANGUAGE sql AS 'select ''sa''';
CREATE FUNCTION system_user() RETURNS text LANGUAGE sql AS 'select ''sa''';
CREATE FUNCTION db_name() RETURNS text LANGUAGE sql AS 'select current_database()::text';
CREATE FUNCTION host_name() RETURNS text LANGUAGE sql AS 'select ''localhost''';
CREATE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'select extract(year from $1)::int';
CREATE FUNCTION month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'select extract(month from $1)::int';
CREATE FUNCTION day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'select extract(day from $1)::int';
CREATE FUNCTION serverproperty(text) RETURNS text LANGUAGE sql AS
 'select case lower($1) when ''productversion'' then ''15.0.2000.5'' when ''productlevel'' then ''RTM'' when ''edition'' then ''Express Edition'' when ''engineedition'' then ''4'' when ''servername'' then ''localhost'' when ''machinename'' then ''localhost'' when ''collation'' then ''SQL_Latin1_General_CP1_CI_AS'' end';
CREATE FUNCTION dateadd(p text, n numeric, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
 select case lower(p)
  when 'year' then d + make_interval(years => n::int) when 'yy' then d + make_interval(years => n::int) when 'yyyy' then d + make_interval(years => n::int)
  when 'quarter' then d + make_interval(months => 3 * n::int) when 'qq' then d + make_interval(months => 3 * n::int) when 'q' then d + make_interval(months => 3 * n::int)
  when 'month' then d + make_interval(months => n::int) when 'mm' then d + make_interval(months => n::int) when 'm' then d + make_interval(months => n::int)
  when 'week' then d + make_interval(days => 7 * n::int) when 'wk' then d + make_interval(days => 7 * n::int) when 'ww' then d + make_interval(days => 7 * n::int)
  when 'hour' then d + make_interval(hours => n::int) when 'hh' then d + make_interval(hours => n::int)
  when 'minute' then d + make_interval(mins => n::int) when 'mi' then d + make_interval(mins => n::int) when 'n' then d + make_interval(mins => n::int)
  when 'second' then d + make_interval(secs => n::int) when 'ss' then d + make_interval(secs => n::int) when 's' then d + make_interval(secs => n::int)
  when 'millisecond' then d + make_interval(secs => n / 1000.0) when 'ms' then d + make_interval(secs => n / 1000.0)
  else d + make_interval(days => n::int) end $$;
CREATE FUNCTION datepart(p text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
 select case lower(p)
  when 'year' then extract(year from d) when 'yy' then extract(year from d) when 'yyyy' then extract(year from d)
  when 'quarter' then extract(quarter from d) when 'qq' then extract(quarter from d) when 'q' then extract(quarter from d)
  when 'month' then extract(month from d) when 'mm' then extract(month from d) when 'm' then extract(month from d)
  when 'dayofyear' then extract(doy from d) when 'dy' then extract(doy from d) when 'y' then extract(doy from d)
  when 'week' then ((extract(doy from d) + extract(dow from date_trunc('year', d)) - 1) / 7)::int + 1
  when 'wk' then ((extract(doy from d) + extract(dow from date_trunc('year', d)) - 1) / 7)::int + 1
  when 'ww' then ((extract(doy from d) + extract(dow from date_trunc('year', d)) - 1) / 7)::int + 1
  when 'weekday' then extract(dow from d) + 1 when 'dw' then extract(dow from d) + 1
  when 'hour' then extract(hour from d) when 'hh' then extract(hour from d)
  when 'minute' then extract(minute from d) when 'mi' then extract(minute from d) when 'n' then extract(minute from d)
  when 'second' then floor(extract(second from d)) when 'ss' then floor(extract(second from d)) when 's' then floor(extract(second from d))
  when 'millisecond' then floor(extract(milliseconds from d))::int % 1000 when 'ms' then floor(extract(milliseconds from d))::int % 1000
  else extract(day from d) end::int $$;
CREATE FUNCTION datename(p text, d timestamp) RETURNS text LANGUAGE sql IMMUTABLE AS $$
 select case when lower(p) in ('month', 'mm', 'm') then to_char(d, 'FMMonth') when lower(p) in ('weekday', 'dw') then to_char(d, 'FMDay') else datepart(p, d)::text end $$;
CREATE FUNCTION datediff(p text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
 select case
  when lower(p) in ('year', 'yy', 'yyyy') then extract(year from b) - extract(year from a)
  when lower(p) in ('quarter', 'qq', 'q') then (extract(year from b) - extract(year from a)) * 4 + extract(quarter from b) - extract(quarter from a)
  when lower(p) in ('month', 'mm', 'm') then (extract(year from b) - extract(year from a)) * 12 + extract(month from b) - extract(month from a)
  when lower(p) in ('week', 'wk', 'ww') then (b::date - extract(dow from b)::int - (a::date - extract(dow from a)::int)) / 7
  when lower(p) in ('hour', 'hh') then extract(epoch from date_trunc('hour', b) - date_trunc('hour', a)) / 3600
  when lower(p) in ('minute', 'mi', 'n') then extract(epoch from date_trunc('minute', b) - date_trunc('minute', a)) / 60
  when lower(p) in ('second', 'ss', 's') then extract(epoch from date_trunc('second', b) - date_trunc('second', a))
  when lower(p) in ('millisecond', 'ms') then extract(epoch from b - a) * 1000
  else b::date - a::date end::int $$;
CREATE FUNCTION tsql_datefmt(d timestamp, style integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$
 select to_char(d, case when style >= 100 and style % 100 in (1, 2, 3, 4, 5, 6, 7, 10, 11, 12) then replace(f, 'YY', 'YYYY') else f end) from (select case style % 100
  when 1 then 'MM/DD/YY' when 2 then 'YY.MM.DD' when 3 then 'DD/MM/YY' when 4 then 'DD.MM.YY'
  when 5 then 'DD-MM-YY' when 6 then 'DD Mon YY' when 7 then 'Mon DD, YY' when 8 then 'HH24:MI:SS'
  when 10 then 'MM-DD-YY' when 11 then 'YY/MM/DD' when 12 then 'YYMMDD' when 14 then 'HH24:MI:SS:MS'
  when 20 then 'YYYY-MM-DD HH24:MI:SS' when 21 then 'YYYY-MM-DD HH24:MI:SS.MS' when 23 then 'YYYY-MM-DD'
  when 26 then 'YYYY-MM-DD"T"HH24:MI:SS.MS' when 27 then 'YYYY-MM-DD"T"HH24:MI:SS.MS'
  else 'Mon DD YYYY FMHH12:MIAM' end as f) x $$;

CREATE SCHEMA sys;
CREATE VIEW sys.objects AS
 SELECT c.relname::citext AS name, c.oid::int AS object_id, (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::citext AS type,
        (CASE c.relkind WHEN 'v' THEN 'VIEW' ELSE 'USER_TABLE' END)::citext AS type_desc, 1 AS schema_id, NULL::int AS parent_object_id
 FROM pg_class c WHERE c.relnamespace = 'public'::regnamespace AND c.relkind IN ('r', 'v') AND c.relname NOT IN ('_procs', '_cols', '_users')
 UNION ALL SELECT p.name, ('x' || substr(md5(lower(p.name::text)), 1, 7))::bit(28)::int, p.kind::citext,
        (CASE p.kind WHEN 'P' THEN 'SQL_STORED_PROCEDURE' WHEN 'TR' THEN 'SQL_TRIGGER' ELSE 'SQL_SCALAR_FUNCTION' END)::citext, 1, NULL FROM _procs p;
CREATE VIEW sys.tables AS SELECT name, object_id, schema_id, type FROM sys.objects WHERE type = 'U';
CREATE VIEW sys.views AS SELECT name, object_id, schema_id, type FROM sys.objects WHERE type = 'V';
CREATE VIEW sys.procedures AS SELECT name, object_id, schema_id, type FROM sys.objects WHERE type = 'P';
CREATE VIEW sys.schemas AS SELECT 'dbo'::citext AS name, 1 AS schema_id;
CREATE VIEW sys.columns AS
 SELECT coalesce(k.orig, a.attname::text)::citext AS name, a.attrelid::int AS object_id, a.attnum::int AS column_id, (NOT a.attnotnull) AS is_nullable, (a.attidentity <> '') AS is_identity
 FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid LEFT JOIN _cols k ON k.name = a.attname::text
 WHERE c.relnamespace = 'public'::regnamespace AND a.attnum > 0 AND NOT a.attisdropped;
CREATE VIEW sys.indexes AS SELECT i.relname::citext AS name, x.indrelid::int AS object_id, x.indisunique AS is_unique, x.indisprimary AS is_primary_key
 FROM pg_index x JOIN pg_class i ON i.oid = x.indexrelid WHERE i.relnamespace = 'public'::regnamespace;
CREATE VIEW sys.databases AS SELECT datname::citext AS name, oid::int AS database_id, 'SQL_Latin1_General_CP1_CI_AS'::citext AS collation_name, 0 AS state, 'ONLINE'::citext AS state_desc
 FROM pg_database WHERE NOT datistemplate AND datname <> 'postgres';
CREATE VIEW sys.syslogins AS SELECT rolname::citext AS name, rolname::citext AS loginname, oid::int AS sid, 1 AS hasaccess, 0 AS isntname, 0 AS isntgroup, 0 AS isntuser,
 CASE WHEN rolsuper THEN 1 ELSE 0 END AS sysadmin, CASE WHEN rolsuper THEN 1 ELSE 0 END AS serveradmin, CASE WHEN rolsuper OR rolcreatedb THEN 1 ELSE 0 END AS dbcreator,
 CASE WHEN rolsuper THEN 1 ELSE 0 END AS securityadmin, 'master'::citext AS dbname, 'us_english'::citext AS language
 FROM pg_roles WHERE rolcanlogin;
CREATE VIEW sys.server_principals AS SELECT name, sid AS principal_id, 'S'::citext AS type, 'SQL_LOGIN'::citext AS type_desc, 0 AS is_disabled FROM sys.syslogins;
CREATE VIEW sysusers AS SELECT name, row_number() OVER (ORDER BY name)::int + 4 AS uid, 1 AS issqluser, 1 AS islogin, 1 AS hasdbaccess, 0 AS isntname FROM _users
 UNION ALL SELECT 'dbo'::citext, 1, 1, 1, 1, 0;
CREATE VIEW sys.sysusers AS SELECT * FROM sysusers;
CREATE VIEW sys.database_principals AS SELECT name, uid AS principal_id, 'S'::citext AS type, 'SQL_USER'::citext AS type_desc, 'dbo'::citext AS default_schema_name FROM sysusers;
CREATE VIEW syslogins AS SELECT * FROM sys.syslogins;
CREATE VIEW sysdatabases AS SELECT name, database_id AS dbid, NULL::text AS filename FROM sys.databases;
CREATE VIEW sys.sysdatabases AS SELECT * FROM sysdatabases;
CREATE VIEW sysobjects AS SELECT name, object_id AS id, type AS xtype, type, 0 AS uid, parent_object_id AS parent_obj FROM sys.objects;
CREATE VIEW sys.sysobjects AS SELECT * FROM sysobjects;
CREATE VIEW syscolumns AS SELECT name, object_id AS id, column_id AS colid FROM sys.columns;
CREATE FUNCTION object_id(n text, t text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS $$
 select object_id from sys.objects o where lower(o.name::text) = lower(regexp_replace(regexp_replace(n, '[\[\]"]', '', 'g'), '^.*\.', ''))
 and (t is null or o.type = upper(trim(t)) or (upper(trim(t)) = 'U' and o.type = 'U')) limit 1 $$;
CREATE FUNCTION object_name(integer) RETURNS text LANGUAGE sql STABLE AS 'select name::text from sys.objects where object_id = $1';
CREATE FUNCTION objectproperty(integer, text) RETURNS integer LANGUAGE sql STABLE AS $$
 select case lower($2) when 'isusertable' then (select count(*)::int from sys.objects where object_id = $1 and type = 'U')
  when 'isview' then (select count(*)::int from sys.objects where object_id = $1 and type = 'V')
  when 'isprocedure' then (select count(*)::int from sys.objects where object_id = $1 and type = 'P')
  else (select count(*)::int from sys.objects where object_id = $1) end $$;
CREATE FUNCTION col_length(text, text) RETURNS integer LANGUAGE sql STABLE AS $$
 select 1 from pg_attribute where attrelid = (select object_id(
 $1))::oid and lower(attname) = lower($2) and not attisdropped $$;
CREATE FUNCTION db_id(text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS 'select oid::int from pg_database where datname = lower(coalesce($1, current_database()))';
CREATE FUNCTION suser_id(text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS 'select 1';
CREATE FUNCTION is_srvrolemember(text, text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS 'select 1';
CREATE FUNCTION is_member(text) RETURNS integer LANGUAGE sql STABLE AS 'select 1';
CREATE SCHEMA info_schema;
CREATE VIEW info_schema.tables AS SELECT current_database()::citext AS table_catalog, 'dbo'::citext AS table_schema, name AS table_name,
 (CASE type WHEN 'V' THEN 'VIEW' ELSE 'BASE TABLE' END)::citext AS table_type FROM sys.objects WHERE type IN ('U', 'V');
CREATE VIEW info_schema.columns AS SELECT current_database()::citext AS table_catalog, 'dbo'::citext AS table_schema, t.name AS table_name, c.name AS column_name,
 c.column_id AS ordinal_position, (CASE WHEN c.is_nullable THEN 'YES' ELSE 'NO' END)::citext AS is_nullable, format_type(a.atttypid, a.atttypmod)::citext AS data_type,
 NULL::int AS character_maximum_length, NULL::text AS column_default
 FROM sys.columns c JOIN sys.objects t ON t.object_id = c.object_id JOIN pg_attribute a ON a.attrelid = c.object_id AND a.attnum = c.column_id;
CREATE VIEW info_schema.routines AS SELECT current_database()::citext AS routine_catalog, 'dbo'::citext AS routine_schema, name AS routine_name,
 (CASE type WHEN 'P' THEN 'PROCEDURE' ELSE 'FUNCTION' END)::citext AS routine_type, NULL::text AS routine_definition FROM sys.objects WHERE type IN ('P', 'FN');
CREATE VIEW info_schema.views AS SELECT table_catalog, table_schema, table_name FROM info_schema.tables WHERE table_type = 'VIEW';
""";

    /// <summary>Idempotent additions, run once per database and server start (databases made from an older template get them too).</summary>
    public const string Patches = """
DO $$ BEGIN
  -- integer = text resolves to integer comparison only when no other integer type takes text implicitly
  IF EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'citext'::regtype AND casttarget = 'bigint'::regtype AND castcontext = 'i') THEN DROP CAST (citext AS bigint); END IF;
  IF EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'citext'::regtype AND casttarget = 'smallint'::regtype AND castcontext = 'i') THEN DROP CAST (citext AS smallint); END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'citext'::regtype AND casttarget = 'bigint'::regtype) THEN CREATE CAST (citext AS bigint) WITH INOUT AS ASSIGNMENT; END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'citext'::regtype AND casttarget = 'smallint'::regtype) THEN CREATE CAST (citext AS smallint) WITH INOUT AS ASSIGNMENT; END IF;
END $$;
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_proc WHERE proname = 'tsql_sum') THEN
    CREATE AGGREGATE tsql_sum(integer) (sfunc = int4pl, stype = integer);
    CREATE AGGREGATE tsql_sum(bigint) (sfunc = int8pl, stype = bigint);
    CREATE AGGREGATE tsql_sum(numeric) (sfunc = numeric_add, stype = numeric);
    CREATE AGGREGATE tsql_sum(double precision) (sfunc = float8pl, stype = double precision);
    CREATE AGGREGATE tsql_sum(real) (sfunc = float4pl, stype = real);
    CREATE FUNCTION tsql_avg_int(bigint[]) RETURNS integer LANGUAGE sql IMMUTABLE AS 'select case when $1[1] = 0 then null else ($1[2] / $1[1])::int end';
    CREATE FUNCTION tsql_avg_bigint(numeric[]) RETURNS bigint LANGUAGE sql IMMUTABLE AS 'select case when $1[1] = 0 then null else trunc($1[2] / $1[1])::bigint end';
    CREATE FUNCTION tsql_avg_acc(a numeric[], v bigint) RETURNS numeric[] LANGUAGE plpgsql IMMUTABLE AS 'begin if v is null then return a; end if; return array[a[1] + 1, a[2] + v]; end';
    CREATE AGGREGATE tsql_avg(integer) (sfunc = int4_avg_accum, stype = bigint[], finalfunc = tsql_avg_int, initcond = '{0,0}');
    CREATE AGGREGATE tsql_avg(bigint) (sfunc = tsql_avg_acc, stype = numeric[], finalfunc = tsql_avg_bigint, initcond = '{0,0}');
    CREATE AGGREGATE tsql_avg(numeric) (sfunc = numeric_avg_accum, stype = internal, finalfunc = numeric_avg);
    CREATE AGGREGATE tsql_avg(double precision) (sfunc = float8_accum, stype = double precision[], finalfunc = float8_avg, initcond = '{0,0,0}');
  END IF;
END $$;
CREATE OR REPLACE VIEW sys.objects AS
 SELECT coalesce(k.orig, c.relname::text)::citext AS name, c.oid::int AS object_id, (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::citext AS type,
        (CASE c.relkind WHEN 'v' THEN 'VIEW' ELSE 'USER_TABLE' END)::citext AS type_desc, 1 AS schema_id, NULL::int AS parent_object_id
 FROM pg_class c LEFT JOIN _cols k ON k.name = c.relname::text
 WHERE c.relnamespace = 'public'::regnamespace AND c.relkind IN ('r', 'v')
   AND c.relname NOT IN ('_procs', '_cols', '_users', 'sysusers', 'syslogins', 'sysdatabases', 'sysobjects', 'syscolumns')
 UNION ALL SELECT p.name, ('x' || substr(md5(lower(p.name::text)), 1, 7))::bit(28)::int, p.kind::citext,
        (CASE p.kind WHEN 'P' THEN 'SQL_STORED_PROCEDURE' WHEN 'TR' THEN 'SQL_TRIGGER' ELSE 'SQL_SCALAR_FUNCTION' END)::citext, 1, NULL FROM _procs p;
CREATE OR REPLACE FUNCTION db_name() RETURNS text LANGUAGE sql STABLE AS $q$select coalesce(nullif(current_setting('sqlstandin.db', true), ''), current_database()::text)$q$;
-- as SQL Server writes them: GUIDs in capitals, bits as 1/0
CREATE OR REPLACE FUNCTION tsql_uuid_text(uuid) RETURNS citext LANGUAGE sql IMMUTABLE AS 'select upper($1::text)::citext';
CREATE OR REPLACE FUNCTION tsql_bool_text(boolean) RETURNS citext LANGUAGE sql IMMUTABLE AS 'select (case when $1 then ''1'' else ''0'' end)::citext';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'uuid'::regtype AND casttarget = 'citext'::regtype) THEN CREATE CAST (uuid AS citext) WITH FUNCTION tsql_uuid_text(uuid); END IF;
  UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'citext'::regtype AND casttarget = 'date'::regtype; -- else integer + text is ambiguous (integer + date)
  UPDATE pg_cast SET castfunc = 'tsql_bool_text'::regproc, castmethod = 'f' WHERE castsource = 'boolean'::regtype AND casttarget = 'citext'::regtype;
  -- text met with citext compares without regard to case, as SQL Server's default collation does
  IF NOT EXISTS (SELECT 1 FROM pg_proc WHERE proname = 'tsql_ci_eq') THEN
    CREATE FUNCTION tsql_ci_eq(citext, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'select $1 = $2::citext';
    CREATE FUNCTION tsql_ci_eq(text, citext) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'select $1::citext = $2';
    CREATE FUNCTION tsql_ci_ne(citext, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'select $1 <> $2::citext';
    CREATE FUNCTION tsql_ci_ne(text, citext) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'select $1::citext <> $2';
    CREATE OPERATOR = (LEFTARG = citext, RIGHTARG = text, FUNCTION = tsql_ci_eq, NEGATOR = <>);
    CREATE OPERATOR = (LEFTARG = text, RIGHTARG = citext, FUNCTION = tsql_ci_eq, NEGATOR = <>);
    CREATE OPERATOR <> (LEFTARG = citext, RIGHTARG = text, FUNCTION = tsql_ci_ne);
    CREATE OPERATOR <> (LEFTARG = text, RIGHTARG = citext, FUNCTION = tsql_ci_ne);
  END IF;
END $$;
CREATE OR REPLACE FUNCTION tsql_isnull_int(v anyelement, d integer) RETURNS anyelement LANGUAGE plpgsql IMMUTABLE AS
 'begin if v is not null then return v; end if; if d is null then return null; end if; return d::text; end';
-- LIKE on a number, GUID or date compares its text, as SQL Server converts it
DO $$ DECLARE t text; BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_proc WHERE proname = 'tsql_like') THEN
    FOREACH t IN ARRAY ARRAY['integer', 'bigint', 'smallint', 'numeric', 'double precision', 'uuid', 'timestamp'] LOOP
      EXECUTE format('CREATE FUNCTION tsql_like(%s, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS %L', t, 'select $1::text ilike $2');
      EXECUTE format('CREATE FUNCTION tsql_notlike(%s, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS %L', t, 'select $1::text not ilike $2');
      EXECUTE format('CREATE OPERATOR ~~ (LEFTARG = %s, RIGHTARG = text, FUNCTION = tsql_like, NEGATOR = !~~)', t);
      EXECUTE format('CREATE OPERATOR !~~ (LEFTARG = %s, RIGHTARG = text, FUNCTION = tsql_notlike, NEGATOR = ~~)', t);
    END LOOP;
  END IF;
END $$;
CREATE OR REPLACE FUNCTION object_id(n text, t text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS $$
 select coalesce(
  (select object_id from sys.objects o where lower(o.name::text) = lower(regexp_replace(regexp_replace(n, '[\[\]"]', '', 'g'), '^.*\.', ''))
    and (t is null or o.type = upper(trim(t))) limit 1),
  (select c.oid::int from pg_class c where c.relnamespace = pg_my_temp_schema()
    and c.relname = lower(regexp_replace(regexp_replace(n, '[\[\]"]', '', 'g'), '^.*\.', '')))) $$;
-- a blank string converts to 0 (and a blank date to 1900-01-01), as SQL Server converts it; a blank GUID is taken as NULL
CREATE OR REPLACE FUNCTION tsql_to_int(citext) RETURNS integer LANGUAGE sql IMMUTABLE STRICT AS $q$select case when btrim($1::text) = '' then 0 else btrim($1::text)::integer end$q$;
CREATE OR REPLACE FUNCTION tsql_to_bigint(citext) RETURNS bigint LANGUAGE sql IMMUTABLE STRICT AS $q$select case when btrim($1::text) = '' then 0 else btrim($1::text)::bigint end$q$;
CREATE OR REPLACE FUNCTION tsql_to_smallint(citext) RETURNS smallint LANGUAGE sql IMMUTABLE STRICT AS $q$select case when btrim($1::text) = '' then 0 else btrim($1::text)::smallint end$q$;
CREATE OR REPLACE FUNCTION tsql_to_float(citext) RETURNS double precision LANGUAGE sql IMMUTABLE STRICT AS $q$select case when btrim($1::text) = '' then 0 else btrim($1::text)::double precision end$q$;
CREATE OR REPLACE FUNCTION tsql_to_bool(citext) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS $q$select case when btrim($1::text) = '' then false else btrim($1::text)::boolean end$q$;
CREATE OR REPLACE FUNCTION tsql_to_uuid(citext) RETURNS uuid LANGUAGE sql IMMUTABLE STRICT AS $q$select case when btrim($1::text) = '' then null else btrim($1::text)::uuid end$q$;
CREATE OR REPLACE FUNCTION tsql_to_ts(citext) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS $q$select case when btrim($1::text) = '' then '1900-01-01'::timestamp else btrim($1::text)::timestamp end$q$;
DO $$ DECLARE r record; BEGIN
  FOR r IN SELECT * FROM (VALUES ('integer', 'tsql_to_int', 'IMPLICIT'), ('bigint', 'tsql_to_bigint', 'ASSIGNMENT'), ('smallint', 'tsql_to_smallint', 'ASSIGNMENT'),
      ('double precision', 'tsql_to_float', 'IMPLICIT'), ('boolean', 'tsql_to_bool', 'IMPLICIT'), ('timestamp', 'tsql_to_ts', 'IMPLICIT'),
      ('uuid', 'tsql_to_uuid', 'IMPLICIT')) v(ty, fn, ctx) LOOP
    IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'citext'::regtype AND casttarget = r.ty::regtype AND castfunc = r.fn::regproc) THEN
      EXECUTE format('DROP CAST IF EXISTS (citext AS %s)', r.ty);
      EXECUTE format('CREATE CAST (citext AS %s) WITH FUNCTION %s(citext) AS %s', r.ty, r.fn, r.ctx);
    END IF;
  END LOOP;
END $$;
CREATE OR REPLACE VIEW info_schema.tables AS SELECT current_database()::citext AS table_catalog, 'dbo'::citext AS table_schema, name AS table_name,
 (CASE type WHEN 'V' THEN 'VIEW' ELSE 'BASE TABLE' END)::citext AS table_type FROM sys.objects WHERE type IN ('U', 'V');
CREATE OR REPLACE VIEW info_schema.columns AS SELECT current_database()::citext AS table_catalog, 'dbo'::citext AS table_schema, t.name AS table_name, c.name AS column_name,
 c.column_id AS ordinal_position, (CASE WHEN c.is_nullable THEN 'YES' ELSE 'NO' END)::citext AS is_nullable, format_type(a.atttypid, a.atttypmod)::citext AS data_type,
 NULL::int AS character_maximum_length, NULL::text AS column_default
 FROM sys.columns c JOIN sys.objects t ON t.object_id = c.object_id JOIN pg_attribute a ON a.attrelid = c.object_id AND a.attnum = c.column_id;
CREATE OR REPLACE FUNCTION left(bytea, integer) RETURNS bytea LANGUAGE sql IMMUTABLE AS 'select substring($1 from 1 for $2)';
CREATE OR REPLACE FUNCTION right(bytea, integer) RETURNS bytea LANGUAGE sql IMMUTABLE AS 'select substring($1 from greatest(length($1) - $2 + 1, 1))';
""";
}
