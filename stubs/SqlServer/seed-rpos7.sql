-- Stand-in for the POS product's SQL Server database of an RPOS7 outlet and its procedure crosstab_view, written for VATGenerator's calls only.
-- Plain PostgreSQL, loaded by psql after bootstrap.sql and seed.sql. Schema rpos7db plays the POS database of an
-- RPOS7 outlet (command line `RPOS7 127.0.0.1,14330 rpos7db secret 1`). For RPOSTYPE 7 the program rebuilds its
-- purchase views on every report run (Functions.PurchaseTax.vb, Functions.PurchaseReturnTax.vb) from the base tables below, with
-- EXECUTE crosstab_view, DROP VIEW and CREATE VIEW; crosstab_view is at the end (schema public) and, like the
-- listener's DROP VIEW, keeps dependant views with bootstrap.sql's tds_mark_dependants / tds_recreate_pending.
-- Same conventions as seed.sql: character columns citext, amounts and rates float8, dates timestamp, ids int;
-- bit columns boolean (as the listener creates them).
--
-- Purchases: company 1, April 2024, one line per goods receipt (MED_MRC_HDR/DTL), bills as in seed.sql:
--   KPD10401 5% (discount 20), BDH10402 14.5% (Adnl.Tax 20), CMA10403 5% CST, KHS10404 14.5% CST,
--   URD10405 5% URD, KPD10406 0%, BDH10407 5% taxed on MRP, BDH10408 14.5% cancelled (paid flag 'C').
-- Every line has the deduction rows Tax (entered value = rate, calculated value = tax), Adnl.Tax, DEDUCTIONS ('-')
-- and CESS, so every pivot column the views name exists and no line drops out of an inner join or gets a NULL
-- rate. MMD_AMT_BEFOREVAT is the value before the Tax deduction and includes Adnl.Tax, as the views' arithmetic
-- takes it (PurchaseAmt = amt_beforevat + Tax; amount = PurchaseAmt - Tax - Surcharge).
-- Purchase returns (MED_PR_HDR/DTL): PR10401 5% against KPD10401, PR10402 14.5% CST against KHS10404,
-- PR10403 0% against KPD10406; MPRD_PR_AMOUNT includes tax; deduction captions equal the descriptions.
--
-- Expected figures for company 1, April 2024 (normal run, PDATE, VRINVBASED = 0), the same as seed.sql's RPOS6
-- company 1 April:
--   rate | GetTotalPurchaseTax: VAT_VALUES tag P (amt / tax)  | GetPrhsReturnTax: tag PRPC (amt / tax)
--   0    |  600 /   0                                          |   50 /   0
--   5    | 4300 / 215; discount 20, CST 1000 / 50, URD 500 / 25 |  300 /  15
--   14.5 | 6000 / 870; surcharge 20, CST 2000 / 290            |  200 /  29 (CST); the cancelled purchase is hidden (iHideCancel = 1)
--   GetTotalPurchaseTax = 740 (215 + 870 + 20 - 50 - 290 - 25).  MRP run: PMRP 5% 800 / 40; no PRPCMRP rows.
--   FreeTax is 'N' in the rebuilt views, so TOTPURTAXFREEAMT and TOTPURRETTAXFREEAMT are 0.
-- Sales, sales returns and the Karnataka sales/return tables are seed.sql's company 1 April rows (names without
-- special characters, so Proc_Karnataka_Vatvalidation answers SUCCESS): sales figures as in seed.sql.

DROP SCHEMA IF EXISTS rpos7db CASCADE;
CREATE SCHEMA rpos7db;
DELETE FROM public.tds_views WHERE sch = 'rpos7db';

-- Tables every path reads, as in seed.sql (company 1, April 2024 rows).
DO $$
DECLARE
    t text;
    filter text;
BEGIN
    FOREACH t IN ARRAY ARRAY['vat_forms', 'vat_register', 'med_seq_mast', 'med_shop_mast', 'qrytaxrates', 'qryvatsalesdtl',
                             'qryvatsalesretdtl', 'qryvatsalutra2', 'qryvatpragainstpur', 'qryvatsragainstsal'] LOOP
        filter := CASE t
            WHEN 'med_shop_mast' THEN 'msm_comp_id = 1'
            WHEN 'qryvatsalesdtl' THEN 'compid = 1 AND sdate < ''2024-05-01'''
            WHEN 'qryvatsalesretdtl' THEN 'compid = 1 AND srdate < ''2024-05-01'''
            WHEN 'qryvatsalutra2' THEN 'compid = 1 AND bill_date < ''2024-05-01'''
            WHEN 'qryvatpragainstpur' THEN 'compid = 1 AND pr_date < ''2024-05-01'''
            WHEN 'qryvatsragainstsal' THEN 'compid = 1 AND sr_date < ''2024-05-01'''
            ELSE 'true' END;
        EXECUTE format('CREATE TABLE rpos7db.%1$I (LIKE rpos6db.%1$I INCLUDING ALL)', t);
        EXECUTE format('INSERT INTO rpos7db.%1$I SELECT * FROM rpos6db.%1$I WHERE %2$s', t, filter);
    END LOOP;
END
$$;
UPDATE rpos7db.qryvatsalutra2 SET cust_name = regexp_replace(cust_name, '[^A-Za-z0-9 ]', '', 'g');

-- Header name for RPOSTYPE 7 (Functions.FormValues.vb: SELECT mc_name From MED_COMPANY where mc_id = '<n>').
CREATE TABLE rpos7db.med_company (mc_id int, mc_name citext);
INSERT INTO rpos7db.med_company VALUES (1, 'Sri Lakshmi Medicals');

-- The POS product keeps the procedure in every outlet database; dbname chooses the schema it checks.
CREATE FUNCTION rpos7db.proc_karnataka_vatvalidation(fromdate text, todate text, status int, is_check int, dbname text)
RETURNS text LANGUAGE sql AS $$ SELECT rpos6db.proc_karnataka_vatvalidation(fromdate, todate, status, is_check, dbname) $$;

-- Masters.
CREATE TABLE rpos7db.med_item_hdr (
    mih_item_code int, mih_item_name citext, mih_mitem_type citext, mih_inclusivetax int, mih_purtax_code int,
    retail_outlet_id int
);
INSERT INTO rpos7db.med_item_hdr VALUES
    (1, 'Paracetamol 500mg', 'M', 0, 1, 1),
    (2, 'Amoxicillin 250mg', 'M', 0, 2, 1),
    (3, 'Surgical Cotton',   'G', 0, 3, 1);

CREATE TABLE rpos7db.med_tax_mast (mtm_tax_code int, mtm_tngst_rate float8, mtm_cst_rate float8, mtm_cst_w_cform float8);
INSERT INTO rpos7db.med_tax_mast VALUES (1, 5, 5, 2), (2, 14.5, 14.5, 2), (3, 0, 0, 0);

-- mdm_loc_code: 1 local, 2 CST, 3 import, 4 URD; mdm_cform_config 1 = form C.
CREATE TABLE rpos7db.med_distributor_mast (
    mdm_dist_code int, mdm_dist_name citext, mdm_dist_addr1 citext, mdm_dist_addr3 citext, mdm_vat_tin citext,
    mdm_dist_tngst_no citext, mdm_loc_code int, mdm_state citext, mdm_cform_config int, retail_outlet_id int
);
INSERT INTO rpos7db.med_distributor_mast VALUES
    (1, 'Karnataka Pharma Distributors', 'Peenya, Bengaluru',   'KARNATAKA', '29200000001', '', 1, 'KARNATAKA', 0, 1),
    (2, 'Bangalore Drug House',          'Chickpet, Bengaluru', 'KARNATAKA', '29200000002', '', 1, 'KARNATAKA', 0, 1),
    (3, 'Chennai Medical Agencies',      'T Nagar, Chennai',    'TAMILNADU', '33300000003', '', 2, 'TAMILNADU', 1, 1),
    (4, 'Kerala Health Supplies',        'MG Road, Kochi',      'KERALA',    '32300000004', '', 2, 'KERALA',    1, 1),
    (5, 'Local Farmer',                  '',                    '',          NULL,          '', 4, 'KARNATAKA', 0, 1);

-- Purchase order of KPD10401.
CREATE TABLE rpos7db.med_po_hdr (mpoh_no int, mpoh_tag citext, mpoh_po_prefix citext, mpoh_po_no int, mpoh_po_dt timestamp);
INSERT INTO rpos7db.med_po_hdr VALUES (1, 'Y', 'PO', 10401, '2024-03-28');
CREATE TABLE rpos7db.po_mrc_dtl (pmd_mrc_no int, pmd_row_id int, pmd_item_code int, pmd_tag citext, pmd_po_no int);
INSERT INTO rpos7db.po_mrc_dtl VALUES (1, 1, 1, 'P', 1);

-- Goods receipts (purchases).
CREATE TABLE rpos7db.med_mrc_hdr (
    mmh_no int, mmh_mrc_no int, mmh_mrc_dt timestamp, mmh_dist_code int, mmh_dist_bill_no citext,
    mmh_dist_bill_dt timestamp, mmh_paid_flag citext, mmh_loc_code int, mmh_compid int, mmh_mrc_type citext,
    mmh_invtype int, mmh_cform_enabled boolean, mmh_transport_no citext, mmh_transport_dt timestamp, retail_outlet_id int
);
INSERT INTO rpos7db.med_mrc_hdr VALUES
    (1, 10401, '2024-04-03', 1, 'KPD10401', '2024-04-01', 'A', 1, 1, 'CR', 1, false, 'LR101', '2024-04-02', 1),
    (2, 10402, '2024-04-06', 2, 'BDH10402', '2024-04-04', 'A', 1, 1, 'CR', 1, false, NULL,    NULL,         1),
    (3, 10403, '2024-04-08', 3, 'CMA10403', '2024-04-05', 'A', 2, 1, 'CR', 1, true,  'LR103', '2024-04-06', 1),
    (4, 10404, '2024-04-09', 4, 'KHS10404', '2024-04-06', 'A', 2, 1, 'CR', 1, true,  'LR104', '2024-04-07', 1),
    (5, 10405, '2024-04-11', 5, 'URD10405', '2024-04-11', 'A', 4, 1, 'CR', 1, false, NULL,    NULL,         1),
    (6, 10406, '2024-04-14', 1, 'KPD10406', '2024-04-12', 'A', 1, 1, 'CR', 1, false, NULL,    NULL,         1),
    (7, 10407, '2024-04-16', 2, 'BDH10407', '2024-04-15', 'A', 1, 1, 'CR', 1, false, NULL,    NULL,         1),
    (8, 10408, '2024-04-19', 2, 'BDH10408', '2024-04-17', 'C', 1, 1, 'CR', 1, false, NULL,    NULL,         1);

CREATE TABLE rpos7db.med_mrc_dtl (
    mmd_no int, mmd_mrc_sl_no int, mmd_item_code int, mmd_basic_amt float8, mmd_amt_beforevat float8,
    mmd_pur_amount float8, mmd_fqty_tax_amt float8, mmd_compid int, mmd_taxonmrp_tag citext, mmd_commodity_code int,
    mmd_recd_qty float8, mmd_mid_row_id int, retail_outlet_id int
);
INSERT INTO rpos7db.med_mrc_dtl VALUES
    (1, 1, 1, 2020, 2000, 2100, 0, 1, 'N', 3004, 200, 1, 1),
    (2, 1, 2, 4000, 4020, 4600, 0, 1, 'N', 3004, 400, 1, 1),
    (3, 1, 1, 1000, 1000, 1050, 0, 1, 'N', 3004, 100, 1, 1),
    (4, 1, 2, 2000, 2000, 2290, 0, 1, 'N', 3004, 200, 1, 1),
    (5, 1, 1, 500,  500,  525,  0, 1, 'N', 3004, 50,  1, 1),
    (6, 1, 3, 600,  600,  600,  0, 1, 'N', 3004, 60,  1, 1),
    (7, 1, 1, 800,  800,  840,  0, 1, 'Y', 3004, 80,  1, 1),
    (8, 1, 2, 1000, 1000, 1145, 0, 1, 'N', 3004, 100, 1, 1);

-- Line deductions: entered value (rate or percentage) and calculated amount per description.
CREATE TABLE rpos7db.med_mrc_ded_dtl (
    mmdd_mrc_no int, mmdd_mrc_sl_no int, mmdd_item_code int, mmdd_desc citext, mmdd_valueenter float8,
    mmdd_valuecalculate float8, mmdd_addsub citext, mmdd_landingcost boolean, mmdd_partofrate boolean, retail_outlet_id int
);
INSERT INTO rpos7db.med_mrc_ded_dtl
SELECT l.no, 1, l.item, d.descr,
       CASE d.descr WHEN 'Tax' THEN l.rate WHEN 'Adnl.Tax' THEN l.arate WHEN 'DEDUCTIONS' THEN l.drate ELSE 0 END,
       CASE d.descr WHEN 'Tax' THEN l.tax WHEN 'Adnl.Tax' THEN l.adnl WHEN 'DEDUCTIONS' THEN l.ded ELSE 0 END,
       CASE d.descr WHEN 'DEDUCTIONS' THEN '-' ELSE '+' END, false, false, 1
  FROM (VALUES (1, 1, 5, 100, 0, 0, 1, 20), (2, 2, 14.5, 580, 0.5, 20, 0, 0), (3, 1, 5, 50, 0, 0, 0, 0),
               (4, 2, 14.5, 290, 0, 0, 0, 0), (5, 1, 5, 25, 0, 0, 0, 0), (6, 3, 0, 0, 0, 0, 0, 0),
               (7, 1, 5, 40, 0, 0, 0, 0), (8, 2, 14.5, 145, 0, 0, 0, 0)) AS l(no, item, rate, tax, arate, adnl, drate, ded),
       (VALUES ('Tax'), ('Adnl.Tax'), ('DEDUCTIONS'), ('CESS')) AS d(descr);

-- Bill-level deductions.
CREATE TABLE rpos7db.med_mrc_ded_hdr (mmdh_mrc_no int, mmdh_caption citext, mmdh_amount float8);
INSERT INTO rpos7db.med_mrc_ded_hdr SELECT n, 'Rounded Off', 0 FROM generate_series(1, 8) AS n;

-- Purchase returns.
CREATE TABLE rpos7db.med_pr_hdr (
    mprh_no int, mprh_pr_no int, mprh_pr_dt timestamp, mprh_pr_prefix citext, mprh_dist_code int, mprh_compid int,
    mprh_inv_type int, mprh_tag citext, mprh_pr_amt float8, retail_outlet_id int
);
INSERT INTO rpos7db.med_pr_hdr VALUES
    (1, 10401, '2024-04-20', 'PR', 1, 1, 1, 'A', 315, 1),
    (2, 10402, '2024-04-21', 'PR', 4, 1, 1, 'A', 229, 1),
    (3, 10403, '2024-04-23', 'PR', 1, 1, 1, 'A', 50,  1);

CREATE TABLE rpos7db.med_pr_dtl (
    mprd_no int, mprd_slno int, mprd_item_code int, mprd_pr_amount float8, mprd_amt_beforevat float8,
    mprd_adj_dt timestamp, mprd_adj_amt float8, mprd_taxonmrp_tag citext, mprd_item_qty float8, mprd_mrc_no int,
    mprd_bill_date timestamp, mprd_commodity_code int, retail_outlet_id int
);
INSERT INTO rpos7db.med_pr_dtl VALUES
    (1, 1, 1, 315, 300, '2024-04-21', 315, 'N', 30, 1, '2024-04-01', 3004, 1),
    (2, 1, 2, 229, 200, '2024-04-22', 229, 'N', 20, 4, '2024-04-06', 3004, 1),
    (3, 1, 3, 50,  50,  '2024-04-24', 50,  'N', 5,  6, '2024-04-12', 3004, 1);

CREATE TABLE rpos7db.med_pr_ded_dtl (
    mprdd_pr_no int, mprdd_pr_sl_no int, mprdd_item_code int, mprdd_desc citext, mprdd_caption citext,
    mprdd_valueenter float8, mprdd_valuecalculate float8, mprdd_addsub citext, mprdd_landingcost boolean, retail_outlet_id int
);
INSERT INTO rpos7db.med_pr_ded_dtl
SELECT l.no, 1, l.item, d.descr, d.descr,
       CASE d.descr WHEN 'Tax' THEN l.rate ELSE 0 END, CASE d.descr WHEN 'Tax' THEN l.tax ELSE 0 END,
       CASE d.descr WHEN 'DEDUCTIONS' THEN '-' ELSE '+' END, false, 1
  FROM (VALUES (1, 1, 5, 15), (2, 2, 14.5, 29), (3, 3, 0, 0)) AS l(no, item, rate, tax),
       (VALUES ('Tax'), ('Adnl.Tax'), ('DEDUCTIONS'), ('CESS')) AS d(descr);

CREATE TABLE rpos7db.med_pr_ded_hdr (mprdh_pr_no int);
INSERT INTO rpos7db.med_pr_ded_hdr VALUES (1), (2), (3);

-- crosstab_view, shared by every database (schema public).
-- T-SQL in crosstab_view's arguments: [names] become lower-case quoted names, convert(type, x) becomes CAST.
CREATE OR REPLACE FUNCTION public.tsql_crosstab_expr(s text) RETURNS text LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    n text;
BEGIN
    LOOP
        n := substring(s FROM '\[([^]]*)\]');
        EXIT WHEN n IS NULL;
        s := replace(s, '[' || n || ']', quote_ident(lower(n)));
    END LOOP;
    RETURN regexp_replace(s, 'convert\s*\(\s*(\w+)\s*,\s*([^()]+?)\s*\)', 'CAST(\2 AS \1)', 'gi');
END
$$;

-- EXECUTE crosstab_view '<select ... FROM ... GROUP BY ...>', '<aggregate(expr)>', '<pivot column>', '<source table>',
-- '<view name>': (re)creates the view in the current schema as the select with, spliced in before its FROM, one
-- column per distinct non-empty value of the pivot column in the source table (values equal but for case count
-- once), named after the value in lower case (so [Adnl.Tax] and TAX find it), holding the aggregate over the
-- group's rows with that value.
CREATE OR REPLACE FUNCTION public.crosstab_view(sel text, agg text, pivotcol text, srctable text, viewname text)
RETURNS void LANGUAGE plpgsql AS $$
DECLARE
    pcol text := public.tsql_crosstab_expr(pivotcol);
    vname text := lower(regexp_replace(translate(viewname, '[]"', ''), '^.*\.', ''));
    fn text;
    arg text;
    cols text := '';
    v text;
    pos int;
BEGIN
    sel := public.tsql_crosstab_expr(sel);
    agg := btrim(public.tsql_crosstab_expr(agg));
    fn := substring(agg FROM '^([^(]*)\(');
    arg := substring(agg FROM '^[^(]*\((.*)\)$');
    FOR v IN EXECUTE format('SELECT min(%1$s::text) FROM %2$s WHERE %1$s::text <> '''' GROUP BY lower(%1$s::text) ORDER BY 1',
                            pcol, public.tsql_crosstab_expr(srctable)) LOOP
        cols := cols || format(', %s(CASE WHEN lower(%s::text) = %L THEN %s END) AS %I', fn, pcol, lower(v), arg, lower(v));
    END LOOP;
    pos := regexp_instr(sel, '\mFROM\M', 1, 1, 0, 'i');
    PERFORM public.tds_mark_dependants(quote_ident(vname));
    EXECUTE format('DROP VIEW IF EXISTS %I CASCADE', vname);
    EXECUTE format('CREATE VIEW %I AS %s', vname, left(sel, pos - 1) || cols || ' ' || substr(sel, pos));
    PERFORM public.tds_recreate_pending();
END
$$;

-- The purchase pivots as an outlet database already holds them (QryVATPURTNA1 reads them before GetPrhsReturnTax
-- rebuilds them, e.g. when the VAT summary runs first), made by GetTotalPurchaseTax's calls.
SET search_path = rpos7db, public;
DO $$
BEGIN
    PERFORM crosstab_view('SELECT MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code,sum(MMdd_valuecalculate * case when MMdd_addsub=''-'' then -1 else 1 end) as Total ,max(convert(int, mmdd_partofrate)) mmdd_partofrate FROM med_mrc_ded_dtl WHERE MMdd_landingcost <> 1  GROUP BY MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code',
                          'sum(MMdd_valuecalculate * case when MMdd_addsub=''-'' then -1 else 1 end)', 'MMdd_desc', 'med_mrc_ded_dtl', 'VMrcDedDtlVat');
    PERFORM crosstab_view('SELECT MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code,sum(MMdd_valueenter * case when MMdd_addsub=''-'' then -1 else 1 end) as Total  FROM med_mrc_ded_dtl where MMdd_landingcost <> 1  GROUP BY MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code ',
                          'sum(MMdd_valueenter)', 'MMdd_desc', 'med_mrc_ded_dtl', 'VMrcDedDtlVatPerc');
END
$$;
RESET search_path;
