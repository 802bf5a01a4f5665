-- Stand-in for the M3 SQL Server database: the tables that the program and stubs/M3 read, and the
-- SQL Server functions and conversion that their SQL uses. Loading it again starts afresh.
DROP TABLE IF EXISTS CInfo, EInfo, CService, CTaxForm, STaxFormProcess, STaxPrepInfo, SSpec, staxw2fields;
CREATE TABLE CInfo (co varchar(10) PRIMARY KEY, parentCompany varchar(10), name text, ein text);
CREATE TABLE EInfo (co varchar(10), id text, ssn text, PRIMARY KEY (co, id));
CREATE TABLE CService (co varchar(10), service text, startDate timestamp, endDate timestamp, options text);
CREATE TABLE CTaxForm (co varchar(10), id text, periodEnd timestamp, taxForm text, calculationDate timestamp,
  DataField text, W2_Box14 text, Tax_State text, Tax_Local text);
CREATE TABLE STaxFormProcess (co varchar(10), periodEnd timestamp, taxForm text, calculationDate timestamp,
  dataField text, guidColumn text PRIMARY KEY DEFAULT gen_random_uuid());
CREATE TABLE STaxPrepInfo (taxPrepCode text, transmitterEIN text, transmitterName text, transmitterAddress text,
  transmitterCity text, transmitterState text, transmitterZip text, transmitterContact text, transmitterPhone text, reserved1 text);
CREATE TABLE SSpec (specId text PRIMARY KEY, label text, category text, startDate timestamp, endDate timestamp);
CREATE TABLE staxw2fields (w2BoxCode text, dataType text);

CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp';
CREATE OR REPLACE FUNCTION charindex(a text, b text) RETURNS integer LANGUAGE sql AS 'SELECT strpos(b, a)';
CREATE OR REPLACE FUNCTION isdate(value text) RETURNS integer LANGUAGE plpgsql AS $$
BEGIN
  IF value IS NULL THEN RETURN 0; END IF;
  PERFORM value::timestamp;
  RETURN 1;
EXCEPTION WHEN others THEN RETURN 0;
END $$;
DO $$ BEGIN
  CREATE CAST (varchar AS timestamp) WITH INOUT AS IMPLICIT;
EXCEPTION WHEN duplicate_object THEN NULL;
END $$;
