-- Sample M3 data for the README's start command and the end-to-end test, loaded after m3.sql. Its
-- dates follow today's date as the program's period end does: Dec 31 of this year in December,
-- else of last year. CO100 (child CO101) and CO200 are due; CO300 was calculated before its last export.
CREATE TEMP TABLE sample AS SELECT
  make_timestamp(extract(year FROM now())::int - CASE WHEN extract(month FROM now()) = 12 THEN 0 ELSE 1 END, 12, 31, 0, 0, 0) AS periodEnd,
  date_trunc('minute', localtimestamp) - interval '1 hour' AS calculated;

INSERT INTO STaxPrepInfo VALUES ('TP01', '99-9999999', 'Sample Payroll', '1 Main St', 'Albany', 'NY', '12207', 'Pat Smith', '5185550100', 'R1');
INSERT INTO SSpec SELECT 'SPEC-W2-1', 'W2', 'W2MMREF', periodEnd - interval '1 year', periodEnd + interval '1 year' FROM sample;
INSERT INTO staxw2fields VALUES ('12D', 'Def401k'), ('12DD', 'EmpHealth'), ('1', 'FedWages');

INSERT INTO CInfo VALUES ('CO100', 'CO100', 'Parent One', '11-1111111'), ('CO101', 'CO100', 'Child One', '11-1111112'),
  ('CO200', 'CO200', 'Parent Two', '22-2222222'), ('CO300', 'CO300', 'Parent Three', '33-3333333');
INSERT INTO CService SELECT co, 'W2Export', localtimestamp - interval '1 year', localtimestamp + interval '1 year',
  (calculated - days * interval '1 day')::text FROM sample, (VALUES ('CO100', 30), ('CO101', NULL), ('CO200', NULL), ('CO300', 1)) AS s(co, days);
INSERT INTO STaxFormProcess (co, periodEnd, taxForm, calculationDate, dataField)
  SELECT co, periodEnd, 'W2', calculated - days * interval '1 day', 'MMREF' FROM sample,
  (VALUES ('CO100', 0), ('CO101', 0), ('CO200', 0), ('CO300', 2)) AS s(co, days);

INSERT INTO EInfo VALUES ('CO100', 'E1', '111-11-1111'), ('CO100', 'E2', '222-22-2222'), ('CO101', 'E1', '333-33-3333');
INSERT INTO CTaxForm SELECT co, id, periodEnd, 'W2', calculated - interval '30 minutes', dataField, box14, state, local FROM sample, (VALUES
  ('CO100', 'E1', 'FedWages=50000.00&MedWages=50000.00&SSWages=50000.00&Def401k=2500.00&EmpHealth=6000.00', 'code1=SDI&SDI=123.45',
   'State1=NY&NYWages=50000.00&NYEIN=123456789&NYWithheld=2500.00', 'Local1=NYC0001&NYC0001Wages=50000.00&NYC0001Withheld=1000.00&Local1Description=New  York   City&'),
  ('CO100', 'E2', 'FedWages=30000.00&MedWages=30000.00', NULL, 'State1=NJ&NJWages=30000.00&NJEIN=987654321&NJWithheld=900.00', NULL),
  ('CO101', 'E1', 'FedWages=20000.00&Def401k=1000.00', NULL, 'State1=NY&NYWages=20000.00&NYEIN=123456789&NYWithheld=800.00', NULL)) AS w(co, id, dataField, box14, state, local);
