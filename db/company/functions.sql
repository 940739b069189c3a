-- Shared helpers of a company database (PostgreSQL). Kept in the main database's
-- OACS_FUNCTION_SCRIPT_TABALE and run by clsCreateCompany.CreateNewDB inside the new company's
-- schema (created unqualified). Tables are resolved through the caller's search_path, i.e. the
-- company schema when a page calls a company procedure.
-- Dates are YYYYMMDD integers; a ledger's balance is "debit positive".

-- fn_num: a number sent as text; '' / NULL / not a number -> _default; '1050,5' (comma decimal)
-- -> 1050.5; '1,050.50' (thousands separators) -> 1050.50.
CREATE OR REPLACE FUNCTION fn_num(_s text, _default numeric DEFAULT 0) RETURNS numeric
LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    s text := replace(btrim(coalesce(_s, '')), ' ', '');
BEGIN
    IF s = '' THEN RETURN _default; END IF;
    IF position(',' in s) > 0 THEN
        IF position('.' in s) > 0 THEN
            s := replace(s, ',', '');
        ELSE
            s := replace(s, ',', '.');
        END IF;
    END IF;
    IF s !~ '^[+-]?([0-9]+([.][0-9]*)?|[.][0-9]+)([eE][+-]?[0-9]+)?$' THEN
        RETURN _default;
    END IF;
    RETURN s::numeric;
END;
$$;

-- fn_int: an integer sent as text; NULL when it is empty or not a number.
CREATE OR REPLACE FUNCTION fn_int(_s text) RETURNS integer
LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    s text := btrim(coalesce(_s, ''));
BEGIN
    IF s ~ '^[+-]?[0-9]+$' THEN
        RETURN s::integer;
    ELSIF s ~ '^[+-]?[0-9]+[.,]0*$' THEN
        RETURN round(fn_num(s))::integer;
    END IF;
    RETURN NULL;
END;
$$;

-- fn_date8: a date sent as text -> YYYYMMDD integer, NULL when it is empty or not a date.
CREATE OR REPLACE FUNCTION fn_date8(_s text) RETURNS integer
LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    s text := btrim(coalesce(_s, ''));
    d date;
BEGIN
    s := split_part(s, ' ', 1);
    IF s = '' THEN RETURN NULL; END IF;
    BEGIN
        IF s ~ '^[0-9]{1,2}[/.-][0-9]{1,2}[/.-][0-9]{4}$' THEN
            s := translate(s, '.-', '//');
            d := make_date(split_part(s, '/', 3)::int, split_part(s, '/', 2)::int, split_part(s, '/', 1)::int);
        ELSIF s ~ '^[0-9]{4}[/-][0-9]{1,2}[/-][0-9]{1,2}' THEN
            s := translate(s, '-', '/');
            d := make_date(split_part(s, '/', 1)::int, split_part(s, '/', 2)::int,
                           substring(split_part(s, '/', 3) from '^[0-9]+')::int);
        ELSIF s ~ '^[0-9]{8}$' THEN
            IF substr(s, 1, 4)::int BETWEEN 1900 AND 2999 AND substr(s, 5, 2)::int BETWEEN 1 AND 12
               AND substr(s, 7, 2)::int BETWEEN 1 AND 31 THEN
                d := make_date(substr(s, 1, 4)::int, substr(s, 5, 2)::int, substr(s, 7, 2)::int);
            ELSE
                d := make_date(substr(s, 5, 4)::int, substr(s, 3, 2)::int, substr(s, 1, 2)::int);
            END IF;
        ELSE
            RETURN NULL;
        END IF;
    EXCEPTION WHEN others THEN
        RETURN NULL;
    END;
    RETURN to_char(d, 'YYYYMMDD')::integer;
END;
$$;

-- fn_date_text: YYYYMMDD -> dd/mm/yyyy
CREATE OR REPLACE FUNCTION fn_date_text(_d integer) RETURNS text
LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN _d IS NULL OR _d = 0 THEN NULL
                ELSE substr(_d::text, 7, 2) || '/' || substr(_d::text, 5, 2) || '/' || substr(_d::text, 1, 4) END
$$;

-- fn_monthend8: YYYYMMDD -> the YYYYMMDD of its month's last day
CREATE OR REPLACE FUNCTION fn_monthend8(_d integer) RETURNS integer
LANGUAGE sql IMMUTABLE AS $$
    SELECT to_char(date_trunc('month', to_date(_d::text, 'YYYYMMDD')) + interval '1 month - 1 day', 'YYYYMMDD')::integer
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
