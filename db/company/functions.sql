-- Shared helpers of a company database (PostgreSQL). Kept in the main database's
-- OACS_FUNCTION_SCRIPT_TABALE and run by clsCreateCompany.CreateNewDB inside the new company's
-- schema (created unqualified). Tables are resolved through the caller's search_path, i.e. the
-- company schema when a page calls a company procedure.
-- Dates are YYYYMMDD integers; a ledger's balance is "debit positive".

-- fn_date8: a date as sent by pages or procedures - dd/mm/yyyy, d/m/yyyy, YYYYMMDD or
-- yyyy-mm-dd - as a YYYYMMDD integer; NULL when empty or not a date of those forms.
CREATE OR REPLACE FUNCTION fn_date8(_value text)
RETURNS integer LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    v text := trim(_value);
BEGIN
    IF v ~ '^[0-9]{8}$' THEN
        RETURN to_char(to_date(v, 'YYYYMMDD'), 'YYYYMMDD')::integer;
    ELSIF v ~ '^[0-9]{1,2}/[0-9]{1,2}/[0-9]{4}$' THEN
        RETURN to_char(to_date(v, 'DD/MM/YYYY'), 'YYYYMMDD')::integer;
    ELSIF v ~ '^[0-9]{4}-[0-9]{1,2}-[0-9]{1,2}' THEN
        RETURN to_char(to_date(left(v, 10), 'YYYY-MM-DD'), 'YYYYMMDD')::integer;
    END IF;
    RETURN NULL;
EXCEPTION WHEN others THEN
    RETURN NULL;
END $$;

-- fn_monthend8: the month end (YYYYMMDD) of a YYYYMMDD date, as ACCBAL rows carry it.
CREATE OR REPLACE FUNCTION fn_monthend8(_date8 integer)
RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT to_char(date_trunc('month', to_date(_date8::text, 'YYYYMMDD')) + interval '1 month - 1 day',
                   'YYYYMMDD')::integer;
$$;

-- fn_num: a number sent as text ('10', '12.50', '', NULL, '-1000') as numeric; '' or a value
-- that is not a number gives _default.
CREATE OR REPLACE FUNCTION fn_num(_value text, _default numeric DEFAULT 0)
RETURNS numeric LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN trim(_value) ~ '^[-+]?([0-9]+\.?[0-9]*|\.[0-9]+)$' THEN trim(_value)::numeric
                ELSE _default END;
$$;

-- fn_finyearid: the financial year id a caller means: _value when it is a number other than 0,
-- else the latest year in FINYEAR (1 when FINYEAR is empty).
CREATE OR REPLACE FUNCTION fn_finyearid(_value text)
RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN trim(_value) ~ '^[0-9]+$' AND trim(_value)::integer <> 0 THEN trim(_value)::integer
                ELSE coalesce((SELECT max(finyear_nFinYearNo) FROM FINYEAR), 1) END;
$$;

-- fn_monthends: the month ends (YYYYMMDD) of financial year _finyearid, from FINYEAR; when the
-- year is not in FINYEAR, from _start/_end (any form fn_date8 reads). Ascending.
CREATE OR REPLACE FUNCTION fn_monthends(_finyearid integer, _start text DEFAULT NULL, _end text DEFAULT NULL)
RETURNS SETOF integer LANGUAGE plpgsql STABLE AS $$
DECLARE
    d1 integer;
    d2 integer;
BEGIN
    SELECT finyear_lStartDt, finyear_lEndDt INTO d1, d2 FROM FINYEAR WHERE finyear_nFinYearNo = _finyearid;
    IF NOT FOUND THEN
        d1 := fn_date8(_start);
        d2 := fn_date8(_end);
    END IF;
    IF d1 IS NULL OR d2 IS NULL THEN
        RETURN;
    END IF;
    RETURN QUERY
        SELECT to_char(m + interval '1 month - 1 day', 'YYYYMMDD')::integer
        FROM generate_series(date_trunc('month', to_date(d1::text, 'YYYYMMDD')),
                             date_trunc('month', to_date(d2::text, 'YYYYMMDD')), interval '1 month') m;
END $$;

-- fn_create_accbal: gives ledger _accno its ACCBAL rows (zero totals) for every month end of year
-- _finyearid (see fn_monthends for _start/_end); rows that exist are kept. Returns rows added.
CREATE OR REPLACE FUNCTION fn_create_accbal(_accno integer, _finyearid integer,
                                            _start text DEFAULT NULL, _end text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    n integer;
BEGIN
    INSERT INTO ACCBAL (accbal_nAccNo, accbal_lMonthEndDt, accbal_dTotMonthDr, accbal_dTotMonthCr, accbal_nFinYearNoFk)
    SELECT _accno, m, 0, 0, _finyearid FROM fn_monthends(_finyearid, _start, _end) m
    ON CONFLICT DO NOTHING;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN n;
END $$;

-- fn_accbal_post: adds _amount to ledger _accno's debit (_sign 'D') or credit ('C') total of the
-- month of _date8 (YYYYMMDD) in year _finyearid, creating that month's row when missing.
-- A negative _amount takes a posting back. Returns the month end it touched.
CREATE OR REPLACE FUNCTION fn_accbal_post(_accno integer, _finyearid integer, _date8 integer,
                                          _amount numeric, _sign text)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    me integer := fn_monthend8(_date8);
    dr numeric := CASE WHEN upper(_sign) = 'D' THEN coalesce(_amount, 0) ELSE 0 END;
    cr numeric := CASE WHEN upper(_sign) = 'C' THEN coalesce(_amount, 0) ELSE 0 END;
BEGIN
    IF upper(coalesce(_sign, '')) NOT IN ('D', 'C') THEN
        RAISE EXCEPTION 'fn_accbal_post: sign must be D or C, got %', _sign;
    END IF;
    INSERT INTO ACCBAL (accbal_nAccNo, accbal_lMonthEndDt, accbal_dTotMonthDr, accbal_dTotMonthCr, accbal_nFinYearNoFk)
    VALUES (_accno, me, dr, cr, _finyearid)
    ON CONFLICT (accbal_nAccNo, accbal_lMonthEndDt, accbal_nFinYearNoFk) DO UPDATE
    SET accbal_dTotMonthDr = ACCBAL.accbal_dTotMonthDr + EXCLUDED.accbal_dTotMonthDr,
        accbal_dTotMonthCr = ACCBAL.accbal_dTotMonthCr + EXCLUDED.accbal_dTotMonthCr;
    RETURN me;
END $$;

-- fn_ledger_balance: ledger _accno's balance in year _finyearid (debit positive): its signed
-- opening balance plus debits less credits of the months up to the month of _todate8
-- (YYYYMMDD; NULL: the whole year).
CREATE OR REPLACE FUNCTION fn_ledger_balance(_accno integer, _finyearid integer, _todate8 integer DEFAULT NULL)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT CASE a.accmst_cCurrBalSign WHEN 'C' THEN -a.accmst_dCurrOpnBal ELSE a.accmst_dCurrOpnBal END
                     FROM ACCMST a WHERE a.accmst_nAccNo = _accno AND a.accmst_nFinYearNoFk = _finyearid), 0)
         + coalesce((SELECT sum(b.accbal_dTotMonthDr - b.accbal_dTotMonthCr) FROM ACCBAL b
                     WHERE b.accbal_nAccNo = _accno AND b.accbal_nFinYearNoFk = _finyearid
                       AND (_todate8 IS NULL OR b.accbal_lMonthEndDt <= fn_monthend8(_todate8))), 0);
$$;

-- fn_level: the level a new account under parent _grpno gets (parent's level + 1; 1 at the root).
CREATE OR REPLACE FUNCTION fn_level(_grpno integer, _finyearid integer)
RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT accmst_nLevelNo FROM ACCMST
                     WHERE accmst_nAccNo = _grpno AND accmst_nFinYearNoFk = _finyearid), 0) + 1;
$$;

-- fn_ledger_type: the ledger type letter (B, M, C, S, D) for what a page sends: a LadgerID of
-- LedgerTypeMaster ('1'..'5') or the letter itself. NULL when empty.
CREATE OR REPLACE FUNCTION fn_ledger_type(_value text)
RETURNS char(1) LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT LadgerType FROM LedgerTypeMaster WHERE LadgerID = trim(_value)),
                    nullif(upper(left(trim(_value), 1)), ''))::char(1);
$$;

-- fn_unescape: undoes the quote doubling that pages apply (MasterPopulate.SQLEscape) to a value
-- that travels as a parameter.
CREATE OR REPLACE FUNCTION fn_unescape(_value text)
RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT replace(_value, '''''', '''');
$$;
