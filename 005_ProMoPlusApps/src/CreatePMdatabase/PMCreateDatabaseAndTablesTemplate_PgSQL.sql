-- PM database for PostgreSQL: database {0}, owner {1}, script made {3}.
-- Run it in the database {0} as {1} (createdb -O {1} {0}; psql -d {0} -f this file).
-- The program writes T-SQL; the functions below give PostgreSQL the T-SQL functions it calls.

CREATE SCHEMA IF NOT EXISTS dbo;

CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp';
CREATE OR REPLACE FUNCTION getutcdate() RETURNS timestamp LANGUAGE sql STABLE AS $$SELECT (now() AT TIME ZONE 'utc')$$;
CREATE OR REPLACE FUNCTION isnull(anyelement, anyelement) RETURNS anyelement LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$SELECT length(rtrim($1, ' '))$$;
CREATE OR REPLACE FUNCTION charindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT strpos($2, $1)';
CREATE OR REPLACE FUNCTION object_id(text) RETURNS oid LANGUAGE sql STABLE AS $$SELECT to_regclass(regexp_replace($1, '^dbo\.', ''))::oid$$;
-- DATEDIFF(part, a, b): the number of part boundaries crossed from a to b, as T-SQL counts them.
CREATE OR REPLACE FUNCTION datediff(part text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
SELECT CASE lower(part)
  WHEN 'year' THEN (extract(year FROM b) - extract(year FROM a))::integer
  WHEN 'month' THEN ((extract(year FROM b) - extract(year FROM a)) * 12 + extract(month FROM b) - extract(month FROM a))::integer
  WHEN 'day' THEN (b::date - a::date)
  WHEN 'hour' THEN (floor(extract(epoch FROM date_trunc('hour', b)) / 3600) - floor(extract(epoch FROM date_trunc('hour', a)) / 3600))::integer
  WHEN 'minute' THEN (floor(extract(epoch FROM date_trunc('minute', b)) / 60) - floor(extract(epoch FROM date_trunc('minute', a)) / 60))::integer
  ELSE (floor(extract(epoch FROM b)) - floor(extract(epoch FROM a)))::integer
END$$;
CREATE OR REPLACE FUNCTION dateadd(part text, n integer, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$SELECT d + (n || ' ' || lower(part))::interval$$;
-- string + string
CREATE OR REPLACE FUNCTION pm_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = pm_concat);
  END IF;
END $$;
-- LIKE (ILIKE here) on a column of any type compares the column's text as SQL Server converts it;
-- a datetime reads as "Jan  5 2024  9:07AM".
CREATE OR REPLACE FUNCTION pm_like(anynonarray, text) RETURNS boolean LANGUAGE sql STABLE AS 'SELECT $1::text ILIKE $2';
CREATE OR REPLACE FUNCTION pm_like(timestamp, text) RETURNS boolean LANGUAGE sql STABLE AS $$SELECT replace(to_char($1, 'Mon DD YYYY HH12:MIAM'), ' 0', '  ') ILIKE $2$$;
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '~~*' AND oprleft = 'timestamp'::regtype) THEN
    CREATE OPERATOR ~~* (LEFTARG = anynonarray, RIGHTARG = text, FUNCTION = pm_like);
    CREATE OPERATOR ~~* (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = pm_like);
  END IF;
END $$;
-- Values that the program passes as text (or Boolean) into number and date columns are taken as
-- SQL Server takes them: '' gives 0 or 1900-01-01 (assignment casts; needs a superuser).
CREATE OR REPLACE FUNCTION pm_text_int(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$SELECT coalesce(nullif(btrim($1), '')::numeric::integer, 0)$$;
CREATE OR REPLACE FUNCTION pm_text_smallint(text) RETURNS smallint LANGUAGE sql IMMUTABLE AS $$SELECT CASE lower(btrim($1)) WHEN 'true' THEN 1 WHEN 'false' THEN 0 ELSE coalesce(nullif(btrim($1), '')::numeric::smallint, 0) END$$;
CREATE OR REPLACE FUNCTION pm_text_float(text) RETURNS double precision LANGUAGE sql IMMUTABLE AS $$SELECT coalesce(nullif(btrim($1), '')::double precision, 0)$$;
CREATE OR REPLACE FUNCTION pm_text_timestamp(text) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$SELECT coalesce(nullif(btrim($1), '')::timestamp, '1900-01-01')$$;
CREATE OR REPLACE FUNCTION pm_bool_smallint(boolean) RETURNS smallint LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer::smallint';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'text'::regtype AND casttarget = 'integer'::regtype) THEN
    CREATE CAST (text AS integer) WITH FUNCTION pm_text_int(text) AS ASSIGNMENT;
    CREATE CAST (text AS smallint) WITH FUNCTION pm_text_smallint(text) AS ASSIGNMENT;
    CREATE CAST (text AS double precision) WITH FUNCTION pm_text_float(text) AS ASSIGNMENT;
    CREATE CAST (text AS timestamp) WITH FUNCTION pm_text_timestamp(text) AS ASSIGNMENT;
    CREATE CAST (boolean AS smallint) WITH FUNCTION pm_bool_smallint(boolean) AS ASSIGNMENT;
  END IF;
END $$;

-- Built-in tables
CREATE TABLE settings (
  id serial PRIMARY KEY,
  variablename varchar(50) NOT NULL,
  variablevalue double precision NULL DEFAULT 0,
  variabletext varchar(255) NULL DEFAULT ''
);

CREATE TABLE users (
  id serial PRIMARY KEY,
  whoown varchar(50) NOT NULL DEFAULT '',
  number varchar(25) NOT NULL DEFAULT '',
  username varchar(50) NOT NULL DEFAULT '',
  password varchar(255) NOT NULL DEFAULT '',
  administrator varchar(10) NOT NULL DEFAULT '',
  location varchar(50) NOT NULL DEFAULT '',
  settings integer NOT NULL DEFAULT 0,
  authlevel integer NOT NULL DEFAULT 0,
  login varchar(50) NOT NULL DEFAULT '',
  user_type smallint NOT NULL DEFAULT 1,
  sid varchar(250) NOT NULL DEFAULT '',
  email varchar(255) NOT NULL DEFAULT '',
  telephone varchar(50) NOT NULL DEFAULT '',
  comment varchar(1000) NOT NULL DEFAULT '',
  last_batch timestamp NULL,
  creationdate timestamp NOT NULL DEFAULT getdate(),
  lastchguser varchar(50) NOT NULL DEFAULT '',
  lastchgdate timestamp NOT NULL DEFAULT getdate()
);

CREATE TABLE list_tree (
  id varchar(100) NOT NULL,
  source varchar(50) NOT NULL,
  label varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (source, id)
);

CREATE TABLE list_permissions (
  uid integer NOT NULL,
  source varchar(50) NOT NULL,
  settings integer NOT NULL DEFAULT 0,
  PRIMARY KEY (uid, source)
);

CREATE TABLE users_branch_access (
  id serial PRIMARY KEY,
  uid integer NOT NULL,
  bid varchar(50) NOT NULL DEFAULT '',
  source varchar(50) NOT NULL DEFAULT 'users',
  settings smallint NOT NULL DEFAULT 0,
  bu_id integer NULL
);

CREATE TABLE list_relations (
  source varchar(50) NOT NULL,
  pid integer NOT NULL,
  lid integer NOT NULL,
  parentid integer NULL
);
CREATE INDEX ix_list_relations_pid ON list_relations (pid);

CREATE TABLE list_values (
  id serial PRIMARY KEY,
  pid integer NOT NULL,
  source varchar(50) NOT NULL,
  number varchar(50) NOT NULL DEFAULT '',
  value varchar(1000) NULL
);
CREATE INDEX ix_list_values_pid ON list_values (pid);

CREATE TABLE document_type (
  id integer PRIMARY KEY,
  name varchar(50) NOT NULL
);
INSERT INTO document_type (id, name) VALUES (1, 'Native report'), (2, 'Shared report'), (3, 'Personal report'), (4, 'Document'), (5, 'Link'), (6, 'Directory link');

CREATE TABLE embededdocuments (
  id serial PRIMARY KEY,
  number varchar(25) NOT NULL DEFAULT '',
  whoown varchar(50) NOT NULL DEFAULT '',
  estimatenumber integer NOT NULL DEFAULT 0,
  filename varchar(255) NOT NULL DEFAULT '',
  filepath varchar(255) NOT NULL DEFAULT '',
  reportchunk integer NOT NULL DEFAULT 1,
  size integer NOT NULL DEFAULT 0,
  iszipped varchar(10) NOT NULL DEFAULT 'no',
  username varchar(50) NOT NULL DEFAULT '',
  date timestamp NOT NULL DEFAULT getdate(),
  document_type integer NOT NULL DEFAULT 4,
  datareport bytea NULL,
  creationdate timestamp NOT NULL DEFAULT getdate(),
  lastchguser varchar(50) NOT NULL DEFAULT '',
  lastchgdate timestamp NOT NULL DEFAULT getdate()
);
CREATE INDEX ix_embededdocuments_estimatenumber ON embededdocuments (estimatenumber);

CREATE TABLE xlreports (
  id serial PRIMARY KEY,
  number varchar(25) NOT NULL DEFAULT '',
  whoown varchar(50) NOT NULL DEFAULT '',
  reportname varchar(255) NOT NULL DEFAULT '',
  reportchunk integer NOT NULL DEFAULT 1,
  datareport bytea NULL,
  document_type integer NOT NULL DEFAULT 2,
  creationdate timestamp NOT NULL DEFAULT getdate(),
  lastchguser varchar(50) NOT NULL DEFAULT '',
  lastchgdate timestamp NOT NULL DEFAULT getdate()
);

CREATE TABLE upgrade (
  id integer PRIMARY KEY,
  version varchar(50) NOT NULL DEFAULT '',
  remotelink varchar(255) NULL DEFAULT '',
  application bytea NULL
);

CREATE TABLE rules (
  internalindex integer PRIMARY KEY,
  prefix varchar(50) NOT NULL DEFAULT 'None',
  firstnext varchar(50) NOT NULL DEFAULT 'None',
  secondnext varchar(50) NOT NULL DEFAULT 'None',
  suffix varchar(50) NOT NULL DEFAULT 'None',
  number varchar(50) NOT NULL DEFAULT 'Number_Absolute',
  longprefix integer NOT NULL DEFAULT 0,
  longfirstnext integer NOT NULL DEFAULT 0,
  longsecondnext integer NOT NULL DEFAULT 0,
  longsuffix integer NOT NULL DEFAULT 0,
  longnumber integer NOT NULL DEFAULT 4,
  fixedtext varchar(255) NOT NULL DEFAULT ''
);
INSERT INTO rules (internalindex) VALUES (1);

CREATE TABLE PMNumberSeq (
  id serial PRIMARY KEY
);

CREATE TABLE eucc_bu (
  id serial PRIMARY KEY,
  bu_code varchar(50) NOT NULL DEFAULT '',
  bu_name varchar(255) NOT NULL DEFAULT '',
  tfcu smallint NOT NULL DEFAULT 0,
  cur_code varchar(10) NOT NULL DEFAULT 'EUR',
  a_factor double precision NOT NULL DEFAULT 1,
  s_factor double precision NOT NULL DEFAULT 1,
  whoown varchar(50) NOT NULL DEFAULT '',
  number varchar(25) NOT NULL DEFAULT '',
  creationdate timestamp NOT NULL DEFAULT getdate(),
  lastchguser varchar(50) NOT NULL DEFAULT '',
  lastchgdate timestamp NOT NULL DEFAULT getdate()
);

CREATE TABLE eucc_currencies (
  id serial PRIMARY KEY,
  number varchar(10) NOT NULL,
  description varchar(255) NOT NULL DEFAULT '',
  rate_vs_euro double precision NOT NULL DEFAULT 1,
  positive_cash_flow double precision NOT NULL DEFAULT 0,
  negative_cash_flow double precision NOT NULL DEFAULT 0,
  whoown varchar(50) NOT NULL DEFAULT '',
  creationdate timestamp NOT NULL DEFAULT getdate(),
  lastchguser varchar(50) NOT NULL DEFAULT '',
  lastchgdate timestamp NOT NULL DEFAULT getdate()
);

CREATE TABLE eucc_projects (
  id serial PRIMARY KEY,
  pid integer NOT NULL,
  calculationworkbook bytea NOT NULL DEFAULT ''::bytea,
  filechecksum varchar(100) NOT NULL DEFAULT '',
  status smallint NOT NULL DEFAULT 0,
  being_edited_by varchar(50) NOT NULL DEFAULT '',
  editing_date_time timestamp NOT NULL DEFAULT '1900-01-01'
);
CREATE INDEX ix_eucc_projects_pid ON eucc_projects (pid);

CREATE TABLE eucc_projects_bu (
  id serial PRIMARY KEY,
  bu_id integer NOT NULL,
  pid integer NOT NULL,
  inputworkbook bytea NOT NULL DEFAULT ''::bytea,
  filechecksum varchar(100) NOT NULL DEFAULT '',
  status smallint NOT NULL DEFAULT 0,
  being_edited_by varchar(50) NOT NULL DEFAULT '',
  editing_date_time timestamp NOT NULL DEFAULT '1900-01-01',
  all_bu_users_access smallint NOT NULL DEFAULT 0
);
CREATE INDEX ix_eucc_projects_bu_pid ON eucc_projects_bu (pid);

CREATE TABLE eucc_projects_bu_access (
  id serial PRIMARY KEY,
  bu_id integer NOT NULL,
  pid integer NOT NULL,
  uid integer NOT NULL,
  settings integer NOT NULL DEFAULT 0
);

-- Settings read at the start; PROMOPLUS_VERSION is the version that the logon checks.
INSERT INTO settings (variablename, variablevalue, variabletext) VALUES
  ('PROMOPLUS_VERSION', 3.55, ''),
  ('USE_UTC_TIMES', @USE_UTC_TIMES, ''),
  ('UCC_ENABLED', @UCC_ENABLED, ''),
  ('UCC_PSW', 0, @UCC_PSW),
  ('CHANGE_TRACKING_ENABLED', @CHANGE_TRACKING_ENABLED, ''),
  ('HIDEQDVESTIMATEBUTTONS', @HideQDVEstimateButtons, ''),
  ('STATUSMODIFY', 0, ''),
  ('DOCSORLINKS', 0, ''),
  ('DOC_ALLOWED_EXTENSIONS', 0, 'xls*;doc*;pdf;txt'),
  ('DOC_MAX_ZIP_FILESIZE', 10, '');

-- The first administrator (password user, empty password stored encrypted as the password form
-- stores them: set one with the password form).
INSERT INTO users (username, login, password, administrator, settings, authlevel, user_type) VALUES ('Administrator', 'admin', @ADMIN_PSW, 'TRUE', 15, 1, 1);

-- The root category of the users (id '', the whole database), on which branch access starts.
INSERT INTO list_tree (id, source, label) VALUES ('', 'users', 'All');

-- The built-in native reports: 1 the grid as displayed, and the project detail (id 2 is the
-- place of the sample "Excel Sample 1.xls", which is not shipped).
INSERT INTO xlreports (id, number, reportname, document_type) VALUES (1, '', 'PMREPORT_STANDARD', 1), (3, 'ReportProjectDetail', 'PMREPORT_ProjectDetail', 1);
SELECT setval('xlreports_id_seq', 3);

-- The list tables and the projects table of the template: pm_create_table and
-- pm_create_project_table take the column lines that the program writes and make them
-- PostgreSQL (nvarchar, datetime, varbinary(max), bit).
CREATE OR REPLACE FUNCTION pm_columns(cols text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
SELECT regexp_replace(regexp_replace(regexp_replace(regexp_replace(regexp_replace(cols,
  '\mnvarchar\s*\(', 'varchar(', 'gi'),
  '\mvarbinary\s*\(\s*max\s*\)', 'bytea', 'gi'),
  '\mdatetime\M', 'timestamp', 'gi'),
  '\mbit\M', 'smallint', 'gi'),
  '\m(\w+)\s+as\s+\((.*)\)\s*,?\s*$', '\1 text GENERATED ALWAYS AS (\2) STORED', 'gin')
$$;

CREATE OR REPLACE FUNCTION pm_create_table(tbl text, cols text, idx text) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
  EXECUTE format('CREATE TABLE %I (id serial PRIMARY KEY, whoown varchar(50) NOT NULL DEFAULT '''', number varchar(25) NOT NULL DEFAULT '''', '
    'creationdate timestamp NOT NULL DEFAULT getdate(), lastchguser varchar(50) NOT NULL DEFAULT '''', lastchgdate timestamp NOT NULL DEFAULT getdate()%s)',
    tbl, CASE WHEN btrim(cols, E' \r\n') = '' THEN '' ELSE ', ' || pm_columns(cols) END);
  IF btrim(idx, E' \r\n') <> '' THEN
    EXECUTE idx;
  END IF;
END $$;

-- projects and projects_history; with change tracking, a trigger keeps in projects_history each
-- version of a project row with the columns that changed (hcols: "col, col_ischanged, ...").
CREATE OR REPLACE FUNCTION pm_create_project_table(tbl text, cols text, idx text, hdefs text, hcols text, tracking integer) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
  names text[];
  ins text := '';
  vals text := '';
  i integer;
BEGIN
  EXECUTE format('CREATE TABLE %I (id serial PRIMARY KEY, number varchar(50) NOT NULL DEFAULT '''', whoown varchar(50) NOT NULL DEFAULT '''', '
    'creationdate timestamp NOT NULL DEFAULT getdate(), project_creationdate timestamp NOT NULL DEFAULT getdate(), lastchgdate timestamp NOT NULL DEFAULT getdate(), '
    'lastqdvpath varchar(255) NOT NULL DEFAULT '''', lastchguser varchar(50) NOT NULL DEFAULT '''', projectid uuid NOT NULL DEFAULT gen_random_uuid(), '
    'projectver integer NOT NULL DEFAULT 0, isactive smallint NOT NULL DEFAULT 1, being_edited_by varchar(50) NOT NULL DEFAULT '''', '
    'editing_date_time timestamp NOT NULL DEFAULT ''1900-01-01'', ewf_parent_projectid uuid NULL%s)',
    tbl, CASE WHEN btrim(cols, E' \r\n') = '' THEN '' ELSE ', ' || pm_columns(cols) END);
  IF btrim(idx, E' \r\n') <> '' THEN
    EXECUTE idx;
  END IF;
  EXECUTE format('CREATE TABLE %I (history_id serial PRIMARY KEY, id integer NOT NULL, number varchar(50) NOT NULL DEFAULT '''', '
    'lastchguser varchar(50) NOT NULL DEFAULT '''', lastchgdate timestamp NOT NULL DEFAULT getdate(), projectid uuid NULL, projectver integer NOT NULL DEFAULT 0, '
    'isactive smallint NOT NULL DEFAULT 1, isdeleted smallint NOT NULL DEFAULT 0, %s)', tbl || '_history', pm_columns(hdefs));
  names := regexp_split_to_array(btrim(hcols, E' \r\n'), '\s*,\s*');
  FOR i IN 1 .. coalesce(array_length(names, 1), 0) BY 2 LOOP
    ins := ins || format(', %I, %I', names[i], names[i + 1]);
    vals := vals || format(', n.%1$I, CASE WHEN TG_OP = ''UPDATE'' AND n.%1$I IS NOT DISTINCT FROM OLD.%1$I THEN 0 ELSE 1 END', names[i]);
  END LOOP;
  EXECUTE format('CREATE OR REPLACE FUNCTION %I() RETURNS trigger LANGUAGE plpgsql AS $f$ DECLARE n %I%%ROWTYPE; BEGIN '
    'IF TG_OP = ''DELETE'' THEN n := OLD; ELSE n := NEW; END IF; '
    'INSERT INTO %I (id, number, lastchguser, lastchgdate, projectid, projectver, isactive, isdeleted%s) '
    'VALUES (n.id, n.number, n.lastchguser, n.lastchgdate, n.projectid, n.projectver, n.isactive, CASE WHEN TG_OP = ''DELETE'' THEN 1 ELSE 0 END%s); '
    'RETURN NULL; END $f$', tbl || '_history_trg', tbl, tbl || '_history', ins, vals);
  IF tracking = 1 THEN
    EXECUTE format('CREATE TRIGGER %I AFTER INSERT OR UPDATE OR DELETE ON %I FOR EACH ROW EXECUTE FUNCTION %I()', tbl || '_history', tbl, tbl || '_history_trg');
  END IF;
END $$;

{4}
{5}

-- PM_AddUser: adds a Windows user (login, SID) in the BU of code BUcode; returns 0 when added,
-- 1 when a user with this SID or login already exists. The parameter names are the program's.
CREATE OR REPLACE FUNCTION PM_AddUser("userName" varchar, "login" varchar, "user_type" integer, "sid" varchar, "BUcode" varchar) RETURNS integer LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
  bu_whoown varchar(50) := '';
BEGIN
  IF EXISTS (SELECT 1 FROM users u WHERE (u.sid = pm_adduser.sid AND pm_adduser.sid <> '') OR (u.login = pm_adduser.login AND u.user_type = pm_adduser.user_type)) THEN
    RETURN 1;
  END IF;
  IF coalesce("BUcode", '') <> '' THEN
    SELECT coalesce((SELECT b.whoown FROM eucc_bu b WHERE b.bu_code = "BUcode" LIMIT 1), '') INTO bu_whoown;
  END IF;
  INSERT INTO users (username, login, user_type, sid, whoown, administrator, settings, authlevel, lastchguser)
    VALUES ("userName", pm_adduser.login, pm_adduser.user_type, pm_adduser.sid, bu_whoown, '', 0, 0, 'PM_AddUser');
  RETURN 0;
END $$;

-- InsertNewProjectVersion: the active version of the project becomes inactive and a copy of it
-- becomes the active version projectVer (-1: the next one), with its list values and relations.
CREATE OR REPLACE FUNCTION dbo.InsertNewProjectVersion("projectID" uuid, "projectVer" integer) RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
  old_id integer;
  new_id integer;
  new_ver integer := "projectVer";
BEGIN
  SELECT p.id INTO old_id FROM projects p WHERE p.projectid = "projectID" AND p.isactive = 1 ORDER BY p.projectver DESC LIMIT 1;
  IF old_id IS NULL THEN
    RETURN -1;
  END IF;
  IF new_ver < 0 THEN
    SELECT max(p.projectver) + 1 INTO new_ver FROM projects p WHERE p.projectid = "projectID";
  END IF;
  UPDATE projects SET isactive = 0 WHERE projectid = "projectID";
  INSERT INTO projects
    SELECT (jsonb_populate_record(p, jsonb_build_object('id', nextval(pg_get_serial_sequence('projects', 'id')), 'projectver', new_ver, 'isactive', 1,
      'being_edited_by', '', 'editing_date_time', '1900-01-01T00:00:00', 'lastchgdate', localtimestamp))).*
    FROM projects p WHERE p.id = old_id
    RETURNING id INTO new_id;
  INSERT INTO list_relations (source, pid, lid, parentid) SELECT r.source, new_id, r.lid, r.parentid FROM list_relations r WHERE r.pid = old_id;
  INSERT INTO list_values (pid, source, number, value) SELECT new_id, v.source, v.number, v.value FROM list_values v WHERE v.pid = old_id;
  RETURN new_id;
END $$;
