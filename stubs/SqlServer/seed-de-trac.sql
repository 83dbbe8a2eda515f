-- Stand-in for the POS product's SQL Server databases of a DE outlet and a TRAC outlet, written for VATGenerator's calls only.
-- Plain PostgreSQL, loaded by psql after bootstrap.sql and seed.sql; same conventions as seed.sql.
--   dedbase1    DE outlet   (`DE 127.0.0.1,14330 dedbase1 secret 1`): setProperties takes DECompany from the eighth
--               character of the name (1), so the header is COMPANYMAST's row 'C1'.
--   rpostracdb  TRAC outlet (`TRAC 127.0.0.1,14330 rpostracdb secret 1`): the prefix gives RPOS6's properties with
--               PRODUCTCODE 6, so the header is acccompanymaster's company 1 and the validation procedure is not run.
-- Both hold seed.sql's company 1 April 2024 rows (rates 0, 5 and 14.5), amounts x4 in dedbase1 and x5 in rpostracdb,
-- so every figure of seed.sql's table for f = 1 is multiplied by that factor (e.g. D5PURAMT 17200 / 21500, D5SLSTAX
-- 480 / 600). vat_register starts empty: frmMain_Load's LoadTax fills it from TAX (DE) or QryTaxRates (TRAC).
-- The DE copies of the Karnataka tables keep seed.sql's special characters (A&B Stores, BDH/10402), so Generate there
-- asks the special-character question.

DROP SCHEMA IF EXISTS dedbase1 CASCADE;
DROP SCHEMA IF EXISTS rpostracdb CASCADE;
CREATE SCHEMA dedbase1;
CREATE SCHEMA rpostracdb;
DELETE FROM public.tds_views WHERE sch IN ('dedbase1', 'rpostracdb');

-- Copies of rpos6db's tables, company 1 April 2024; float8 columns other than rates are multiplied by the factor.
DO $$
DECLARE
    target record;
    t text;
    vals text;
BEGIN
    FOR target IN SELECT * FROM (VALUES
            ('dedbase1', 4, ARRAY['vat_forms', 'vat_register', 'med_seq_mast', 'qryvatsalesdtl', 'qryvatsalesretdtl',
                                  'qryvatpurchasedtl', 'qryvatpurchaseretdtl', 'qryvatsalutra2', 'qryvatsragainstsal',
                                  'qryvatpurutra1', 'qryvatpragainstpur']),
            ('rpostracdb', 5, ARRAY['vat_forms', 'vat_register', 'med_seq_mast', 'qrytaxrates', 'qryvatsalesdtl',
                                    'qryvatsalesretdtl', 'qryvatpurchasedtl', 'qryvatpurchaseretdtl'])
        ) AS x(sch, factor, tables) LOOP
        FOREACH t IN ARRAY target.tables LOOP
            EXECUTE format('CREATE TABLE %I.%I (LIKE rpos6db.%I INCLUDING ALL)', target.sch, t, t);
            CONTINUE WHEN t = 'vat_register';
            SELECT string_agg(CASE WHEN udt_name = 'float8' AND column_name !~ 'taxperc'
                                   THEN column_name || ' * ' || target.factor ELSE column_name::text END,
                              ', ' ORDER BY ordinal_position)
              INTO vals
              FROM information_schema.columns
             WHERE table_schema = 'rpos6db' AND table_name = t;
            EXECUTE format('INSERT INTO %I.%I SELECT %s FROM rpos6db.%I WHERE %s', target.sch, t, vals, t,
                           CASE WHEN t LIKE 'qry%' AND t <> 'qrytaxrates'
                                THEN format('compid = 1 AND %I < ''2024-05-01''', (
                                    SELECT column_name FROM information_schema.columns
                                     WHERE table_schema = 'rpos6db' AND table_name = t AND udt_name = 'timestamp'
                                     ORDER BY ordinal_position LIMIT 1))
                                ELSE 'true' END);
        END LOOP;
    END LOOP;
END
$$;

-- DE: company master (GIRNO with the slash the program strips), tax rates (two tax codes at 5%), and the
-- interstate purchase base: INTERSTATPUR for April 2024 is 1500 (area '1' rows of the period only).
CREATE TABLE dedbase1.companymast (
    cmpcode citext, cname citext, street citext, address citext, place citext, phone citext, pin citext,
    email citext, girno citext
);
INSERT INTO dedbase1.companymast VALUES
    ('C1', 'Cauvery Distributors', '45 Market Road', 'Chamrajpet', 'Bengaluru', '080-26704455', '560018',
     'accounts@cauvery.example', '29/556677889');

CREATE TABLE dedbase1.tax (taxcode int, st float8);
INSERT INTO dedbase1.tax VALUES (1, 0), (2, 5), (3, 5), (4, 14.5);

CREATE TABLE dedbase1.qryvatpurbase (pdate timestamp, area citext, excemptinterst float8, taxbleinterst float8);
INSERT INTO dedbase1.qryvatpurbase VALUES
    ('2024-04-01', '1', 100, 900),
    ('2024-04-30', '1', 0,   500),
    ('2024-04-15', '2', 300, 700),
    ('2024-05-02', '1', 50,  50);

-- The POS product keeps the procedure in every outlet database; dbname chooses the schema it checks.
CREATE FUNCTION dedbase1.proc_karnataka_vatvalidation(fromdate text, todate text, status int, is_check int, dbname text)
RETURNS text LANGUAGE sql AS $$ SELECT rpos6db.proc_karnataka_vatvalidation(fromdate, todate, status, is_check, dbname) $$;

-- TRAC: the accounts company master; the company has no fax number (NULL).
CREATE TABLE rpostracdb.acccompanymaster (
    companycode int, companyname citext, address1 citext, address2 citext, city citext, vattinno citext,
    telephone citext, faxno citext, pincode citext
);
INSERT INTO rpostracdb.acccompanymaster VALUES
    (1, 'Nandi Hills Traders', '7 Station Road', 'Yelahanka', 'Bengaluru', '29\334455667', '080-28561234',
     NULL, '560064');
