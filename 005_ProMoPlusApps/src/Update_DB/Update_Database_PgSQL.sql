-- Brings a PM database made by an earlier version to this one (PostgreSQL). The program puts a
-- "Use <database>" line before it; with psql, leave that line out and connect to the database.
ALTER TABLE projects ADD COLUMN IF NOT EXISTS project_creationdate timestamp NOT NULL DEFAULT getdate();
ALTER TABLE projects ADD COLUMN IF NOT EXISTS being_edited_by varchar(50) NOT NULL DEFAULT '';
ALTER TABLE projects ADD COLUMN IF NOT EXISTS editing_date_time timestamp NOT NULL DEFAULT '1900-01-01';
ALTER TABLE projects ADD COLUMN IF NOT EXISTS ewf_parent_projectid uuid NULL;
ALTER TABLE users ADD COLUMN IF NOT EXISTS sid varchar(250) NOT NULL DEFAULT '';
ALTER TABLE users ADD COLUMN IF NOT EXISTS email varchar(255) NOT NULL DEFAULT '';
ALTER TABLE users ADD COLUMN IF NOT EXISTS telephone varchar(50) NOT NULL DEFAULT '';
ALTER TABLE users ADD COLUMN IF NOT EXISTS comment varchar(1000) NOT NULL DEFAULT '';
ALTER TABLE users ADD COLUMN IF NOT EXISTS last_batch timestamp NULL;
ALTER TABLE users_branch_access ADD COLUMN IF NOT EXISTS bu_id integer NULL;
ALTER TABLE eucc_projects_bu ADD COLUMN IF NOT EXISTS all_bu_users_access smallint NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS eucc_projects_bu_access (
  id serial PRIMARY KEY,
  bu_id integer NOT NULL,
  pid integer NOT NULL,
  uid integer NOT NULL,
  settings integer NOT NULL DEFAULT 0
);
UPDATE settings SET variablevalue = 3.55 WHERE variablename = 'PROMOPLUS_VERSION';
INSERT INTO settings (variablename, variablevalue, variabletext)
  SELECT 'PROMOPLUS_VERSION', 3.55, '' WHERE NOT EXISTS (SELECT 1 FROM settings WHERE variablename = 'PROMOPLUS_VERSION');
