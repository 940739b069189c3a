-- A company database's transaction procedures and reports (PostgreSQL, PL/pgSQL).
--
-- Stored with the other procedure scripts in the main database's OACS_PROCEDURE_SCRIPT_TABLE and
-- run by clsCreateCompany.CreateNewDB inside the new company's schema (search_path = <company>,
-- tsql), so every object here is created unqualified. The main database is reached as oacs.<table>.
-- The SQL Server stand-in calls a procedure @Name with @_Foo / @Bar as the function lower(name) with
-- the named arguments _foo / _bar, values as untyped literals: every parameter is text with
-- DEFAULT NULL, and numbers and dates are parsed by functions.sql (fn_num, fn_int, fn_date8).
--
-- Conventions shared by the procedures below
--   * Dates: pages send dd/mm/yyyy (reports YYYYMMDD); fn_date8 reads dd/mm/yyyy, d/m/yyyy,
--     dd-mm-yyyy, yyyy-mm-dd, YYYYMMDD and ddmmyyyy, and everything is stored as YYYYMMDD integers.
--   * A document is a DOCHDR row (dochdr_sDocSeries = its date as YYYYMMDD, dochdr_nDocNo = its
--     number within that series and type) and its POSTNG rows (one row per account and sign;
--     debits = credits). ACCBAL month rows (the ledger's whole financial year) are created when
--     missing and carry every posting's month totals. TRANSNOTES: one row per document and account.
--   * Document types: S sale invoice, P purchase invoice, MBP / MBR bank payment / receipt,
--     CP / CR cash payment / receipt, BT / CT bank / cash contra, JV journal.
--   * Voucher numbers (tx_voucher_no): an invoice is its invoice number (InvoiceSuffix || number);
--     a payment or receipt is its type || its document id (e.g. MBP15, CR16): this is also the
--     Asa_sDocSeries of its open item, and the @_DocSeriesId that spBankPmtAllocation takes;
--     a contra or journal is type || ddmmyyyy || '-' || number (e.g. JV05042026-1).
--   * Open items (AS_AllocateAmount): one row per invoice (status P, Asa_dAmtBase = invoice total,
--     Asa_dAmtAllocate = what has been allocated to it so far) and one row per payment to a
--     supplier / receipt from a customer (status U, doc type BP / BR, Asa_dAmtAllocate = the part
--     not yet allocated); status A once nothing remains.
--
-- Procedures (results)
--   InvoiceProductInsert, PurchaseItemInsert  -> new document id; 0 = refused (bad input)
--   BankCashPaymentReceipt                    -> new document id; 0 = refused
--   spBankPmtAllocation                       -> 1; 0 = refused (nothing to allocate)
--   BankCashJournal                           -> new document id; 0 = refused (e.g. unbalanced)
--   Reports: PeriodicAccountLedgerReport, PeriodicBankDetailReport, PeriodicVatReport,
--     ps_PENDING_INV_REP_PERIODIC (two cursors), ps_rptDrilDown, BankReport, SALEREPORT,
--     inventoryDetailReport, Stock_Available_Report (rows).
-- An unknown account or item met while posting raises an error (the whole call is rolled back).


-- ---------------------------------------------------------------------------------------------
-- Helpers (prefix tx_)
-- ---------------------------------------------------------------------------------------------

-- The financial year: the one sent when it is a positive number, else the FINYEAR row holding the
-- date, else 1.
CREATE OR REPLACE FUNCTION tx_fy(_fy text, _dt integer DEFAULT NULL) RETURNS integer
LANGUAGE plpgsql STABLE AS $$
DECLARE
    n integer := fn_int(_fy);
BEGIN
    IF n IS NOT NULL AND n > 0 THEN RETURN n; END IF;
    SELECT finyear_nFinYearNo INTO n FROM FINYEAR
     WHERE _dt BETWEEN finyear_lStartDt AND finyear_lEndDt
     ORDER BY finyear_nFinYearNo LIMIT 1;
    RETURN coalesce(n, 1);
END;
$$;

-- The start and end (YYYYMMDD) of a financial year; without a FINYEAR row, 1 Jan .. 31 Dec of
-- the given date's year.
CREATE OR REPLACE FUNCTION tx_fy_range(_fy integer, _dt integer DEFAULT NULL,
                                       OUT start_dt integer, OUT end_dt integer)
LANGUAGE plpgsql STABLE AS $$
BEGIN
    SELECT finyear_lStartDt, finyear_lEndDt INTO start_dt, end_dt FROM FINYEAR WHERE finyear_nFinYearNo = _fy;
    IF start_dt IS NULL THEN
        start_dt := coalesce(_dt / 10000, extract(year FROM current_date)::int) * 10000 + 101;
        end_dt := (start_dt / 10000) * 10000 + 1231;
    END IF;
END;
$$;

-- Posts an amount to a ledger within a document: one POSTNG row per (document, account, sign),
-- ACCBAL month totals kept. A negative amount posts the other side; 0 posts nothing.
CREATE OR REPLACE FUNCTION tx_post(_doc integer, _acc integer, _amt numeric, _sign char, _fy integer, _dt integer) RETURNS void
LANGUAGE plpgsql AS $$
DECLARE
    sgn char := upper(_sign);
    amt numeric := round(coalesce(_amt, 0), 2);
BEGIN
    IF amt = 0 THEN RETURN; END IF;
    IF amt < 0 THEN
        amt := -amt;
        sgn := CASE sgn WHEN 'D' THEN 'C' ELSE 'D' END;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM ACCMST WHERE accmst_nAccNo = _acc AND accmst_nFinYearNoFk = _fy
                                          AND accmst_cAccGrpFlg = 'A') THEN
        RAISE EXCEPTION 'ledger % does not exist in financial year %', _acc, _fy;
    END IF;
    UPDATE POSTNG SET postng_dAmtBase = postng_dAmtBase + amt
     WHERE postng_lDocId = _doc AND postng_nAccNo = _acc AND postng_cAmtSign = sgn;
    IF NOT FOUND THEN
        INSERT INTO POSTNG (postng_lDocId, postng_nAccNo, postng_dAmtBase, postng_cAmtSign, postng_nFinYearNoFk)
        VALUES (_doc, _acc, amt, sgn, _fy);
    END IF;
    PERFORM fn_accbal_post(_acc, _fy, _dt, amt, sgn);
END;
$$;

-- A document's narration for one account (one TRANSNOTES row per document and account; a second
-- narration for the same account is appended after '; ').
CREATE OR REPLACE FUNCTION tx_note(_doc integer, _acc integer, _narr text, _fy integer) RETURNS void
LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce(btrim(_narr), '') = '' THEN RETURN; END IF;
    UPDATE TRANSNOTES SET notes_sNarr_Desc = CASE WHEN coalesce(notes_sNarr_Desc, '') = '' THEN _narr
                                                  ELSE notes_sNarr_Desc || '; ' || _narr END
     WHERE notes_lDocId = _doc AND notes_lAcctId = _acc AND notes_nFinYearIdFk = _fy;
    IF NOT FOUND THEN
        INSERT INTO TRANSNOTES (notes_lDocId, notes_lAcctId, notes_sNarr_Desc, notes_nFinYearIdFk)
        VALUES (_doc, _acc, _narr, _fy);
    END IF;
END;
$$;

-- A new document header; its number counts within its series (date) and type.
CREATE OR REPLACE FUNCTION tx_new_doc(_type text, _dt integer, _fy integer, _ref text, _cheque text, _net numeric) RETURNS integer
LANGUAGE plpgsql AS $$
DECLARE
    n integer;
    id integer;
BEGIN
    PERFORM pg_advisory_xact_lock(hashtext('tx_new_doc.' || current_schema()));
    SELECT coalesce(max(dochdr_nDocNo), 0) + 1 INTO n FROM DOCHDR
     WHERE dochdr_sDocSeries = _dt::text AND dochdr_sDocType = _type AND dochdr_nFinYearNoFk = _fy;
    INSERT INTO DOCHDR (dochdr_sDocType, dochdr_sDocSeries, dochdr_nDocNo, dochdr_lDocDt, dochdr_sRefNo,
                        dochdr_sChequeNo, dochdr_dNetAmt, dochdr_nFinYearNoFk)
    VALUES (_type, _dt::text, n, _dt, nullif(_ref, ''), nullif(btrim(coalesce(_cheque, '')), ''), coalesce(_net, 0), _fy)
    RETURNING dochdr_lDocId INTO id;
    RETURN id;
END;
$$;

-- The voucher number shown for a document (see the header).
CREATE OR REPLACE FUNCTION tx_voucher_no(_type text, _series text, _no integer, _id integer, _ref text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE
        WHEN _type IN ('S', 'P') THEN coalesce(_ref, _id::text)
        WHEN _type IN ('MBP', 'MBR', 'CP', 'CR') THEN _type || _id
        ELSE _type || substr(_series, 7, 2) || substr(_series, 5, 2) || substr(_series, 1, 4) || '-' || _no
    END
$$;

-- This company's row of the main database's company information: InvoiceSuffix ('' when none)
-- and InvoiceStart (1 when none or not a number).
CREATE OR REPLACE FUNCTION tx_invoice_settings(OUT suffix text, OUT start_no integer)
LANGUAGE plpgsql STABLE AS $$
DECLARE
    st text;
BEGIN
    suffix := '';
    start_no := 1;
    IF to_regclass('oacs.oacs_companyinformation') IS NULL THEN RETURN; END IF;
    EXECUTE 'SELECT InvoiceSuffix::text, InvoiceStart::text FROM oacs.OACS_CompanyInformation
              WHERE lower(btrim(CmpDBName::text)) = lower($1) ORDER BY CompanyID LIMIT 1'
       INTO suffix, st USING current_schema();
    suffix := coalesce(btrim(suffix), '');
    start_no := coalesce(nullif(fn_int(st), 0), 1);
END;
$$;

-- The next invoice number of a series (SLR sale, PLR purchase): the NUMGEN row is created on first
-- use with the company's InvoiceStart; the number never falls below InvoiceStart.
CREATE OR REPLACE FUNCTION tx_next_invoice_no(_txn text, _fy integer) RETURNS text
LANGUAGE plpgsql AS $$
DECLARE
    cfg record;
    n integer;
BEGIN
    SELECT * INTO cfg FROM tx_invoice_settings();
    INSERT INTO NUMGEN AS g (numgen_sTxnTyp, numgen_nLastNo, numgen_nFinYearNoFk)
    VALUES (_txn, cfg.start_no, _fy)
    ON CONFLICT (numgen_sTxnTyp, numgen_nFinYearNoFk)
    DO UPDATE SET numgen_nLastNo = greatest(g.numgen_nLastNo + 1, cfg.start_no)
    RETURNING numgen_nLastNo INTO n;
    RETURN cfg.suffix || n;
END;
$$;

-- Number of elements of a delimited list ('' -> 0).
CREATE OR REPLACE FUNCTION tx_list_len(_s text, _delim text) RETURNS integer
LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN coalesce(_s, '') = '' THEN 0
                ELSE (length(_s) - length(replace(_s, _delim, ''))) / length(_delim) + 1 END
$$;

-- The open amount of an open item (see clsBankPopUp.ReturnInvoiceDetail): for an invoice (P)
-- its amount less everything allocated to its series; for a payment or receipt (U) its
-- unallocated amount.
CREATE OR REPLACE FUNCTION tx_open_amount(_acc integer, _series text, _fy integer) RETURNS numeric
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN bool_or(Asa_Status = 'U' OR Asa_sdoctype IN ('BP', 'BR'))
                THEN sum(Asa_dAmtAllocate) FILTER (WHERE Asa_nFinYearNoFk <= _fy)
                ELSE (array_agg(Asa_dAmtBase ORDER BY Asa_nFinYearNoFk, Asa_nId))[1]
                     - coalesce(sum(Asa_dAmtAllocate) FILTER (WHERE Asa_nFinYearNoFk <= _fy), 0) END
      FROM AS_AllocateAmount
     WHERE Asa_nAccNo = _acc AND Asa_sDocSeries = _series
$$;


-- ---------------------------------------------------------------------------------------------
-- Sale and purchase invoices
-- ---------------------------------------------------------------------------------------------

-- Shared by InvoiceProductInsert (_kind 'S') and PurchaseItemInsert (_kind 'P').
-- Lines: the item codes, rates, quantities, amounts and VAT amounts are _delim-joined lists read
-- position by position; an empty or '0' item is skipped; an empty amount is quantity * rate.
-- Extra lines: accounts, amounts and VAT amounts lists (an empty or '0' account is skipped).
-- Sale: customer D total; each item's sale account C its amount; each extra line's account C;
-- VAT ledger 82 C all VAT. Purchase: the same with the signs turned round (supplier C).
-- The invoice total (party amount) is computed from the lines, so the document always balances.
CREATE OR REPLACE FUNCTION tx_invoice(_kind char, _date text, _party text, _items text, _rates text,
                                      _qtys text, _amounts text, _vats text, _delim text, _refno text,
                                      _finyear text, _transferid text, _exp_acc text, _exp_amt text,
                                      _exp_vat text) RETURNS integer
LANGUAGE plpgsql AS $$
DECLARE
    delim text := coalesce(nullif(_delim, ''), '!!!');
    dt integer := fn_date8(_date);
    fy integer;
    party integer := fn_int(_party);
    ptype char;
    n integer;
    i integer;
    code_t text;
    code integer;
    qty numeric;
    rate numeric;
    amt numeric;
    vat numeric;
    acc integer;
    lines integer := 0;
    total numeric := 0;
    vat_total numeric := 0;
    net numeric;
    inv_no text;
    doc integer;
    item_sign char := CASE _kind WHEN 'S' THEN 'C' ELSE 'D' END;
    party_sign char := CASE _kind WHEN 'S' THEN 'D' ELSE 'C' END;
BEGIN
    IF dt IS NULL OR party IS NULL OR party = 0 THEN RETURN 0; END IF;
    fy := tx_fy(_finyear, dt);
    SELECT accmst_cLdgType INTO ptype FROM ACCMST
     WHERE accmst_nAccNo = party AND accmst_nFinYearNoFk = fy AND accmst_cAccGrpFlg = 'A';
    IF NOT FOUND THEN RETURN 0; END IF;

    -- first pass: the totals
    n := tx_list_len(_items, delim);
    FOR i IN 1 .. n LOOP
        code_t := btrim(split_part(_items, delim, i));
        CONTINUE WHEN code_t = '' OR code_t = '0';
        IF fn_int(code_t) IS NULL THEN RETURN 0; END IF;
        amt := fn_num(split_part(_amounts, delim, i));
        IF amt = 0 THEN
            amt := round(fn_num(split_part(_qtys, delim, i)) * fn_num(split_part(_rates, delim, i)), 2);
        END IF;
        total := total + amt;
        vat_total := vat_total + fn_num(split_part(_vats, delim, i));
        lines := lines + 1;
    END LOOP;
    n := tx_list_len(_exp_acc, delim);
    FOR i IN 1 .. n LOOP
        code_t := btrim(split_part(_exp_acc, delim, i));
        CONTINUE WHEN code_t = '' OR code_t = '0';
        IF fn_int(code_t) IS NULL THEN RETURN 0; END IF;
        total := total + fn_num(split_part(_exp_amt, delim, i));
        vat_total := vat_total + fn_num(split_part(_exp_vat, delim, i));
        lines := lines + 1;
    END LOOP;
    net := round(total + vat_total, 2);
    IF lines = 0 OR net <= 0 THEN RETURN 0; END IF;

    -- second pass: the document
    inv_no := tx_next_invoice_no(CASE _kind WHEN 'S' THEN 'SLR' ELSE 'PLR' END, fy);
    doc := tx_new_doc(_kind, dt, fy, inv_no, NULL, net);
    PERFORM tx_post(doc, party, net, party_sign, fy, dt);

    n := tx_list_len(_items, delim);
    FOR i IN 1 .. n LOOP
        code_t := btrim(split_part(_items, delim, i));
        CONTINUE WHEN code_t = '' OR code_t = '0';
        code := fn_int(code_t);
        qty := fn_num(split_part(_qtys, delim, i));
        rate := fn_num(split_part(_rates, delim, i));
        amt := fn_num(split_part(_amounts, delim, i));
        IF amt = 0 THEN amt := round(qty * rate, 2); END IF;
        vat := fn_num(split_part(_vats, delim, i));
        SELECT CASE _kind WHEN 'S' THEN itmmst_nSaleAccNo ELSE itmmst_nPurAccNo END INTO acc
          FROM ITMMST WHERE itmmst_nItemCode = code AND itmmst_nFinYearNoFk = fy;
        IF NOT FOUND THEN
            RAISE EXCEPTION 'item % does not exist in financial year %', code, fy;
        END IF;
        IF acc IS NULL OR acc = 0 THEN
            RAISE EXCEPTION 'item % has no % account', code, CASE _kind WHEN 'S' THEN 'sale' ELSE 'purchase' END;
        END IF;
        PERFORM tx_post(doc, acc, amt, item_sign, fy, dt);
        INSERT INTO INVDTL (invdtl_lDocId, invdtl_nItemCode, invdtl_dQty, invdtl_dRate, invdtl_dAmount,
                            invdtl_dVat, invdtl_nFinYearNoFk, invdtl_nAccNo)
        VALUES (doc, code, round(qty)::integer, rate, amt, vat, fy, acc);
        IF _kind = 'S' THEN
            UPDATE ITMMST SET itmmst_dTotSalesQty = itmmst_dTotSalesQty + round(qty)::integer
             WHERE itmmst_nItemCode = code AND itmmst_nFinYearNoFk = fy;
        ELSE
            UPDATE ITMMST SET itmmst_dTotPurQty = itmmst_dTotPurQty + round(qty)::integer
             WHERE itmmst_nItemCode = code AND itmmst_nFinYearNoFk = fy;
        END IF;
    END LOOP;

    n := tx_list_len(_exp_acc, delim);
    FOR i IN 1 .. n LOOP
        code_t := btrim(split_part(_exp_acc, delim, i));
        CONTINUE WHEN code_t = '' OR code_t = '0';
        acc := fn_int(code_t);
        amt := fn_num(split_part(_exp_amt, delim, i));
        vat := fn_num(split_part(_exp_vat, delim, i));
        CONTINUE WHEN amt = 0 AND vat = 0;
        PERFORM tx_post(doc, acc, amt, item_sign, fy, dt);
        INSERT INTO INVDTL (invdtl_lDocId, invdtl_nItemCode, invdtl_dQty, invdtl_dRate, invdtl_dAmount,
                            invdtl_dVat, invdtl_nFinYearNoFk, invdtl_nAccNo)
        VALUES (doc, 0, 0, 0, amt, vat, fy, acc);
    END LOOP;

    PERFORM tx_post(doc, 82, vat_total, item_sign, fy, dt);

    -- the open item: pending for a customer / supplier; a cash or bank party has paid already (A)
    INSERT INTO AS_AllocateAmount (Asa_nAccNo, Asa_lDocId, Asa_sDocSeries, Asa_sdoctype, Asa_iDocDt,
                                   Asa_dAmtBase, Asa_dAmtAllocate, Asa_cAmtSign, Asa_Status,
                                   Asa_sReferenceNo, Asa_nTransferId, Asa_nFinYearNoFk)
    VALUES (party, doc, inv_no, _kind, dt, net,
            CASE WHEN ptype IN ('B', 'M') THEN net ELSE 0 END,
            CASE _kind WHEN 'S' THEN 'D' ELSE 'C' END,
            CASE WHEN ptype IN ('B', 'M') THEN 'A' ELSE 'P' END,
            nullif(btrim(coalesce(_refno, '')), ''), fn_int(_transferid), fy);
    RETURN doc;
END;
$$;

-- cls_SaleAddInvoice.Return_Data. @_InvoiceNo (sent empty), @_TotalAmt, @_TotalVat and
-- @_NetAmount are not needed: the number comes from NUMGEN and the totals from the lines.
CREATE OR REPLACE FUNCTION InvoiceProductInsert(
    _transdate text DEFAULT NULL, _account text DEFAULT NULL, _invoiceno text DEFAULT NULL,
    _product_code text DEFAULT NULL, _rate text DEFAULT NULL, _quantity text DEFAULT NULL,
    _amount text DEFAULT NULL, _vat text DEFAULT NULL, _totalamt text DEFAULT NULL,
    _totalvat text DEFAULT NULL, _netamount text DEFAULT NULL, _delimiter text DEFAULT NULL,
    _finyearid text DEFAULT NULL, _asa_ntransferid text DEFAULT NULL, _exp_acc text DEFAULT NULL,
    _exp_total text DEFAULT NULL, _exp_total_strbamnt text DEFAULT NULL, _arr_expvatamt text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
BEGIN
    RETURN tx_invoice('S', _transdate, _account, _product_code, _rate, _quantity, _amount, _vat,
                      _delimiter, NULL, _finyearid, _asa_ntransferid, _exp_acc, _exp_total_strbamnt,
                      _arr_expvatamt);
END;
$$;

-- clsPurchaseInvoice.Return_Data. @ReferenceNo (the supplier's invoice reference) is kept as the
-- open item's Asa_sReferenceNo; @_DiffVat, @_TotalAnt, @_NetAmt, @exp_Total are not needed.
CREATE OR REPLACE FUNCTION PurchaseItemInsert(
    _trdate text DEFAULT NULL, _clientid text DEFAULT NULL, _item_code text DEFAULT NULL,
    _quantity text DEFAULT NULL, _rate text DEFAULT NULL, _amount text DEFAULT NULL,
    _vatamt text DEFAULT NULL, _diffvat text DEFAULT NULL, _totalant text DEFAULT NULL,
    _netamt text DEFAULT NULL, _delimiter text DEFAULT NULL, _referenceno text DEFAULT NULL,
    _finyearid text DEFAULT NULL, _exp_acc text DEFAULT NULL, _exp_total_strbamnt text DEFAULT NULL,
    _exp_total text DEFAULT NULL, _arr_expvatamt text DEFAULT NULL, _asa_ntransferid text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
BEGIN
    RETURN tx_invoice('P', _trdate, _clientid, _item_code, _rate, _quantity, _amount, _vatamt,
                      _delimiter, _referenceno, _finyearid, _asa_ntransferid, _exp_acc, _exp_total_strbamnt,
                      _arr_expvatamt);
END;
$$;


-- ---------------------------------------------------------------------------------------------
-- Bank and cash payments and receipts, allocation
-- ---------------------------------------------------------------------------------------------

-- clsBankCashPaymentReciept.returnResultSavePayment / clsBankPopUp.RetunIntSaveData.
-- @_trType: MBP bank payment, MBR bank receipt, CP cash payment, CR cash receipt (BP / BR are read
-- as MBP / MBR). @_BankAcc the bank or cash ledger, @_ReceiptAcc the other ledger, @_Amount > 0,
-- @_Date the voucher date dd/mm/yyyy (@_curDate when @_Date is empty), @_ChequeNo, @_Narrative
-- (the narration of both accounts).
-- Payment: other ledger D, bank/cash C; receipt: bank/cash D, other ledger C.
-- A payment (MBP, CP) to a supplier (ledger type S) / a receipt (MBR, CR) from a customer (C) is
-- opened as an unallocated item: doc type BP / BR, sign B, status U, Asa_dAmtAllocate = amount,
-- Asa_sDocSeries = the voucher number @_trType || doc id (e.g. 'MBP15'): pass that voucher number
-- (or just the doc id) to spBankPmtAllocation as @_DocSeriesId.
-- Returns the new document id; 0 when refused (bad type, account, amount or date).
CREATE OR REPLACE FUNCTION BankCashPaymentReceipt(
    _bankacc text DEFAULT NULL, _trtype text DEFAULT NULL, _receiptacc text DEFAULT NULL,
    _narrative text DEFAULT NULL, _date text DEFAULT NULL, _amount text DEFAULT NULL,
    _chequeno text DEFAULT NULL, _curdate text DEFAULT NULL, _finyearid text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    typ text := upper(btrim(coalesce(_trtype, '')));
    bank integer := fn_int(_bankacc);
    other integer := fn_int(_receiptacc);
    amt numeric := round(fn_num(_amount), 2);
    dt integer := coalesce(fn_date8(_date), fn_date8(_curdate));
    fy integer;
    otype char;
    doc integer;
    is_payment boolean;
BEGIN
    IF typ = 'BP' THEN typ := 'MBP'; ELSIF typ = 'BR' THEN typ := 'MBR'; END IF;
    IF typ NOT IN ('MBP', 'MBR', 'CP', 'CR') OR bank IS NULL OR other IS NULL OR bank = other
       OR amt <= 0 OR dt IS NULL THEN
        RETURN 0;
    END IF;
    fy := tx_fy(_finyearid, dt);
    SELECT accmst_cLdgType INTO otype FROM ACCMST
     WHERE accmst_nAccNo = other AND accmst_nFinYearNoFk = fy AND accmst_cAccGrpFlg = 'A';
    IF NOT FOUND THEN RETURN 0; END IF;
    IF NOT EXISTS (SELECT 1 FROM ACCMST WHERE accmst_nAccNo = bank AND accmst_nFinYearNoFk = fy
                                          AND accmst_cAccGrpFlg = 'A') THEN
        RETURN 0;
    END IF;
    is_payment := typ IN ('MBP', 'CP');

    doc := tx_new_doc(typ, dt, fy, NULL, _chequeno, amt);
    PERFORM tx_post(doc, other, amt, CASE WHEN is_payment THEN 'D' ELSE 'C' END, fy, dt);
    PERFORM tx_post(doc, bank, amt, CASE WHEN is_payment THEN 'C' ELSE 'D' END, fy, dt);
    PERFORM tx_note(doc, bank, _narrative, fy);
    PERFORM tx_note(doc, other, _narrative, fy);

    IF (is_payment AND otype = 'S') OR (NOT is_payment AND otype = 'C') THEN
        INSERT INTO AS_AllocateAmount (Asa_nAccNo, Asa_lDocId, Asa_sDocSeries, Asa_sdoctype, Asa_iDocDt,
                                       Asa_dAmtBase, Asa_dAmtAllocate, Asa_cAmtSign, Asa_Status,
                                       Asa_sReferenceNo, Asa_nTransferId, Asa_nFinYearNoFk)
        VALUES (other, doc, tx_voucher_no(typ, NULL, NULL, doc, NULL),
                CASE WHEN is_payment THEN 'BP' ELSE 'BR' END, dt, amt, amt, 'B', 'U',
                nullif(btrim(coalesce(_chequeno, '')), ''), fy, fy);
    END IF;
    RETURN doc;
END;
$$;

-- clsBankPopUp.ReturnIntSaveAllocationDetails.
-- @_Arr_DocSeries / @_Arr_AllocAmt: _delim-joined open items (Asa_sDocSeries) and the amounts
-- allocated to them (the first @_Rcnt of them when @_Rcnt is a number; empty or 0 amounts are
-- skipped); @_AccId their account (when no open item of that series belongs to it, the payment's
-- own account is used); @_DocSeriesId the payment or receipt: its voucher number (e.g. 'MBP15',
-- see BankCashPaymentReceipt) or its document id; @_RemainAmt what stays unallocated of it
-- (computed when empty). An invoice's allocations accumulate in its Asa_dAmtAllocate (an amount
-- above what is pending is cut to the pending amount); it becomes A when nothing stays pending. An unallocated item (U) allocated in the list is reduced. The
-- payment's row keeps @_RemainAmt and becomes A at 0. @_TrDate, @_TotAllocAmt, @_DocType1,
-- @_TransferId are accepted but not needed. Returns 1; 0 when nothing could be allocated.
CREATE OR REPLACE FUNCTION spBankPmtAllocation(
    _arr_docseries text DEFAULT NULL, _arr_allocamt text DEFAULT NULL, _delimiter text DEFAULT NULL,
    _rcnt text DEFAULT NULL, _accid text DEFAULT NULL, _docseriesid text DEFAULT NULL,
    _trdate text DEFAULT NULL, _remainamt text DEFAULT NULL, _totallocamt text DEFAULT NULL,
    _doctype1 text DEFAULT NULL, _finyearid text DEFAULT NULL, _transferid text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    delim text := coalesce(nullif(_delimiter, ''), '!!!');
    fy integer := tx_fy(_finyearid, fn_date8(_trdate));
    acc integer := fn_int(_accid);
    pay record;
    itm record;
    n integer;
    i integer;
    series text;
    amt numeric;
    allocated numeric := 0;
    done integer := 0;
    item_acc integer;
    left_amt numeric;
BEGIN
    -- the payment or receipt being allocated
    SELECT * INTO pay FROM AS_AllocateAmount
     WHERE Asa_sdoctype IN ('BP', 'BR')
       AND (Asa_sDocSeries = btrim(coalesce(_docseriesid, ''))
            OR (fn_int(_docseriesid) IS NOT NULL AND Asa_lDocId = fn_int(_docseriesid)))
     ORDER BY (Asa_sDocSeries = btrim(coalesce(_docseriesid, ''))) DESC, Asa_nFinYearNoFk DESC, Asa_nId DESC
     LIMIT 1;

    n := tx_list_len(_arr_docseries, delim);
    IF fn_int(_rcnt) IS NOT NULL AND fn_int(_rcnt) >= 0 AND fn_int(_rcnt) < n THEN
        n := fn_int(_rcnt);
    END IF;
    FOR i IN 1 .. n LOOP
        series := btrim(split_part(_arr_docseries, delim, i));
        amt := round(fn_num(split_part(_arr_allocamt, delim, i)), 2);
        CONTINUE WHEN series = '' OR amt = 0;
        item_acc := NULL;
        IF acc IS NOT NULL AND EXISTS (SELECT 1 FROM AS_AllocateAmount WHERE Asa_nAccNo = acc AND Asa_sDocSeries = series) THEN
            item_acc := acc;
        ELSIF pay.Asa_nAccNo IS NOT NULL AND EXISTS (SELECT 1 FROM AS_AllocateAmount WHERE Asa_nAccNo = pay.Asa_nAccNo AND Asa_sDocSeries = series) THEN
            item_acc := pay.Asa_nAccNo;
        END IF;
        CONTINUE WHEN item_acc IS NULL;
        SELECT * INTO itm FROM AS_AllocateAmount
         WHERE Asa_nAccNo = item_acc AND Asa_sDocSeries = series
         ORDER BY (Asa_nFinYearNoFk = fy) DESC, Asa_nFinYearNoFk DESC, Asa_nId
         LIMIT 1;
        IF itm.Asa_sdoctype IN ('BP', 'BR') THEN
            -- an unallocated payment / receipt used against this one
            UPDATE AS_AllocateAmount SET Asa_dAmtAllocate = greatest(Asa_dAmtAllocate - amt, 0),
                                         Asa_Status = CASE WHEN Asa_dAmtAllocate - amt <= 0 THEN 'A' ELSE 'U' END
             WHERE Asa_nId = itm.Asa_nId;
        ELSE
            -- never more than what is still pending on the invoice
            amt := least(amt, coalesce(tx_open_amount(item_acc, series, fy), 0));
            CONTINUE WHEN amt <= 0;
            UPDATE AS_AllocateAmount SET Asa_dAmtAllocate = Asa_dAmtAllocate + amt WHERE Asa_nId = itm.Asa_nId;
            left_amt := tx_open_amount(item_acc, series, fy);
            UPDATE AS_AllocateAmount SET Asa_Status = CASE WHEN left_amt <= 0 THEN 'A' ELSE 'P' END
             WHERE Asa_nAccNo = item_acc AND Asa_sDocSeries = series AND Asa_sdoctype NOT IN ('BP', 'BR');
        END IF;
        allocated := allocated + amt;
        done := done + 1;
    END LOOP;

    IF pay.Asa_nId IS NOT NULL THEN
        IF btrim(coalesce(_remainamt, '')) <> '' THEN
            left_amt := round(fn_num(_remainamt), 2);
        ELSE
            left_amt := pay.Asa_dAmtAllocate - allocated;
        END IF;
        IF left_amt < 0 THEN left_amt := 0; END IF;
        UPDATE AS_AllocateAmount SET Asa_dAmtAllocate = left_amt,
                                     Asa_Status = CASE WHEN left_amt = 0 THEN 'A' ELSE 'U' END
         WHERE Asa_nId = pay.Asa_nId;
    END IF;

    IF done = 0 AND pay.Asa_nId IS NULL THEN RETURN 0; END IF;
    RETURN 1;
END;
$$;


-- ---------------------------------------------------------------------------------------------
-- Contra and journal vouchers
-- ---------------------------------------------------------------------------------------------

-- clsBankCashJournal.returnResultSaveTranscation.
-- @Sql_String layout:
--     <type>|||<line>|||<line>|||...
--   <type> is BT (bank contra), CT (cash contra) or JV (journal); each <line> is
--     <account no>!!!<D or C>!!!<amount>!!!<narration>
--   The narration is everything after the third '!!!' (it may be empty or left out); an account
--   given as the dropdown value 'accno#balance' counts as accno; empty lines are skipped. The
--   narration goes to TRANSNOTES for that account. Example:
--     JV|||10!!!D!!!500.00!!!Transfer to bank|||11!!!C!!!500.00!!!Transfer to bank
-- @CurrDate the voucher date dd/mm/yyyy; @NetAmt the voucher total (when a positive number it must
-- equal the debit total).
-- Returns the new document id; 0 when refused: unknown type, no debit or no credit line, a bad
-- account, sign or amount, debits <> credits, or @NetAmt differing.
CREATE OR REPLACE FUNCTION BankCashJournal(
    _sql_string text DEFAULT NULL, _currdate text DEFAULT NULL, _netamt text DEFAULT NULL,
    _finyearid text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    s text := coalesce(_sql_string, '');
    typ text := upper(btrim(split_part(coalesce(_sql_string, ''), '|||', 1)));
    dt integer := fn_date8(_currdate);
    fy integer;
    n integer;
    i integer;
    line text;
    acc integer;
    sgn text;
    amt numeric;
    dr numeric := 0;
    cr numeric := 0;
    net numeric := round(fn_num(_netamt), 2);
    doc integer;
BEGIN
    IF typ NOT IN ('BT', 'CT', 'JV') OR dt IS NULL THEN RETURN 0; END IF;
    fy := tx_fy(_finyearid, dt);
    n := tx_list_len(s, '|||');
    -- first pass: check
    FOR i IN 2 .. n LOOP
        line := split_part(s, '|||', i);
        CONTINUE WHEN btrim(line) = '';
        acc := fn_int(split_part(btrim(split_part(line, '!!!', 1)), '#', 1));
        sgn := upper(btrim(split_part(line, '!!!', 2)));
        amt := round(fn_num(split_part(line, '!!!', 3)), 2);
        IF acc IS NULL OR sgn NOT IN ('D', 'C') OR amt <= 0 THEN RETURN 0; END IF;
        IF NOT EXISTS (SELECT 1 FROM ACCMST WHERE accmst_nAccNo = acc AND accmst_nFinYearNoFk = fy
                                              AND accmst_cAccGrpFlg = 'A') THEN
            RETURN 0;
        END IF;
        IF sgn = 'D' THEN dr := dr + amt; ELSE cr := cr + amt; END IF;
    END LOOP;
    IF dr = 0 OR cr = 0 OR dr <> cr OR (net > 0 AND net <> dr) THEN RETURN 0; END IF;

    -- second pass: post
    doc := tx_new_doc(typ, dt, fy, NULL, NULL, dr);
    FOR i IN 2 .. n LOOP
        line := split_part(s, '|||', i);
        CONTINUE WHEN btrim(line) = '';
        acc := fn_int(split_part(btrim(split_part(line, '!!!', 1)), '#', 1));
        sgn := upper(btrim(split_part(line, '!!!', 2)));
        amt := round(fn_num(split_part(line, '!!!', 3)), 2);
        PERFORM tx_post(doc, acc, amt, sgn, fy, dt);
        PERFORM tx_note(doc, acc, btrim(array_to_string((string_to_array(line, '!!!'))[4:], '!!!')), fy);
    END LOOP;
    RETURN doc;
END;
$$;


-- ---------------------------------------------------------------------------------------------
-- Reports
-- ---------------------------------------------------------------------------------------------

-- An account's statement for a period: first row its opening balance at the period's start
-- (signed opening balance + the year's postings before the period; shown in debit when it is a
-- debit balance, in credit when a credit one), then each of its postings in date order.
-- Columns:
--   t_srno         1, 2, ... (1 = the opening row)
--   doc_id         the document (0 on the opening row)
--   doc_date       YYYYMMDD;  doc_date_text dd/mm/yyyy
--   doc_type       S, P, MBP, MBR, CP, CR, BT, CT, JV ('OB' on the opening row)
--   voucher_no     see tx_voucher_no
--   cheque_no
--   particulars    the other side's account name(s) ('Opening Balance' on the opening row)
--   narration      the document's narration for this account (else for any of its accounts)
--   debit, credit  the posting
--   balance        the running balance, signed (positive = debit)
--   balance_side   'Dr' or 'Cr';  balance_abs  its absolute value
CREATE TYPE tx_ledger_row AS (t_srno integer, doc_id integer, doc_date integer, doc_date_text text,
    doc_type text, voucher_no text, cheque_no text, particulars text, narration text, debit numeric,
    credit numeric, balance numeric, balance_side text, balance_abs numeric);
CREATE OR REPLACE FUNCTION tx_ledger(_acc integer, _from integer, _to integer, _fy integer)
RETURNS SETOF tx_ledger_row
LANGUAGE plpgsql STABLE AS $$
DECLARE
    opening numeric;
BEGIN
    SELECT CASE accmst_cCurrBalSign WHEN 'C' THEN -accmst_dCurrOpnBal ELSE accmst_dCurrOpnBal END
      INTO opening FROM ACCMST WHERE accmst_nAccNo = _acc AND accmst_nFinYearNoFk = _fy;
    opening := coalesce(opening, 0)
        + coalesce((SELECT sum(CASE p.postng_cAmtSign WHEN 'D' THEN p.postng_dAmtBase ELSE -p.postng_dAmtBase END)
                      FROM POSTNG p JOIN DOCHDR h ON h.dochdr_lDocId = p.postng_lDocId
                     WHERE p.postng_nAccNo = _acc AND p.postng_nFinYearNoFk = _fy
                       AND h.dochdr_lDocDt < _from), 0);
    RETURN QUERY SELECT 1, 0, _from, fn_date_text(_from), 'OB'::text, NULL::text, NULL::text,
                        'Opening Balance'::text, NULL::text,
                        CASE WHEN opening > 0 THEN opening ELSE 0 END,
                        CASE WHEN opening < 0 THEN -opening ELSE 0 END,
                        opening, CASE WHEN opening < 0 THEN 'Cr' ELSE 'Dr' END, abs(opening);
    RETURN QUERY
    SELECT (1 + row_number() OVER w)::integer,
           h.dochdr_lDocId, h.dochdr_lDocDt, fn_date_text(h.dochdr_lDocDt), h.dochdr_sDocType::text,
           tx_voucher_no(h.dochdr_sDocType, h.dochdr_sDocSeries, h.dochdr_nDocNo, h.dochdr_lDocId, h.dochdr_sRefNo),
           h.dochdr_sChequeNo::text,
           coalesce((SELECT string_agg(DISTINCT a.accmst_sAccName, ', ')
                       FROM POSTNG o JOIN ACCMST a ON a.accmst_nAccNo = o.postng_nAccNo AND a.accmst_nFinYearNoFk = o.postng_nFinYearNoFk
                      WHERE o.postng_lDocId = p.postng_lDocId AND o.postng_nAccNo <> _acc
                        AND o.postng_cAmtSign <> p.postng_cAmtSign), ''),
           coalesce((SELECT t.notes_sNarr_Desc FROM TRANSNOTES t
                      WHERE t.notes_lDocId = p.postng_lDocId AND t.notes_nFinYearIdFk = _fy
                      ORDER BY (t.notes_lAcctId = _acc) DESC LIMIT 1), ''),
           CASE p.postng_cAmtSign WHEN 'D' THEN p.postng_dAmtBase ELSE 0 END,
           CASE p.postng_cAmtSign WHEN 'C' THEN p.postng_dAmtBase ELSE 0 END,
           opening + sum(CASE p.postng_cAmtSign WHEN 'D' THEN p.postng_dAmtBase ELSE -p.postng_dAmtBase END) OVER w,
           CASE WHEN opening + sum(CASE p.postng_cAmtSign WHEN 'D' THEN p.postng_dAmtBase ELSE -p.postng_dAmtBase END) OVER w < 0
                THEN 'Cr' ELSE 'Dr' END,
           abs(opening + sum(CASE p.postng_cAmtSign WHEN 'D' THEN p.postng_dAmtBase ELSE -p.postng_dAmtBase END) OVER w)
      FROM POSTNG p JOIN DOCHDR h ON h.dochdr_lDocId = p.postng_lDocId
     WHERE p.postng_nAccNo = _acc AND p.postng_nFinYearNoFk = _fy
       AND h.dochdr_lDocDt BETWEEN _from AND _to
    WINDOW w AS (ORDER BY h.dochdr_lDocDt, h.dochdr_lDocId, p.postng_lPostId ROWS UNBOUNDED PRECEDING)
     ORDER BY h.dochdr_lDocDt, h.dochdr_lDocId, p.postng_lPostId;
END;
$$;

-- The period of a report: the dates sent, else the financial year's start / end.
CREATE OR REPLACE FUNCTION tx_period(_from text, _to text, _fy integer, OUT from_dt integer, OUT to_dt integer)
LANGUAGE plpgsql STABLE AS $$
DECLARE
    r record;
BEGIN
    SELECT * INTO r FROM tx_fy_range(_fy, coalesce(fn_date8(_from), fn_date8(_to)));
    from_dt := coalesce(fn_date8(_from), r.start_dt);
    to_dt := coalesce(fn_date8(_to), r.end_dt);
END;
$$;

-- clsLedgerDetails: @_FromDate / @_ToDate YYYYMMDD, @AccId, @_FinStartDate (not needed: the
-- opening comes from the year's opening balance and postings), @_FinYearId. Columns: tx_ledger.
CREATE OR REPLACE FUNCTION PeriodicAccountLedgerReport(
    _fromdate text DEFAULT NULL, _todate text DEFAULT NULL, _accid text DEFAULT NULL,
    _finstartdate text DEFAULT NULL, _finyearid text DEFAULT NULL)
RETURNS SETOF tx_ledger_row
LANGUAGE plpgsql STABLE AS $$
DECLARE
    fy integer := tx_fy(_finyearid, fn_date8(_fromdate));
    p record;
BEGIN
    SELECT * INTO p FROM tx_period(_fromdate, _todate, fy);
    RETURN QUERY SELECT * FROM tx_ledger(coalesce(fn_int(_accid), 0), p.from_dt, p.to_dt, fy);
END;
$$;

-- clsBankDetails, clsCashStatement: the ledger report of a bank or cash ledger.
CREATE OR REPLACE FUNCTION PeriodicBankDetailReport(
    _fromdate text DEFAULT NULL, _todate text DEFAULT NULL, _accid text DEFAULT NULL,
    _finstartdate text DEFAULT NULL, _finyearid text DEFAULT NULL)
RETURNS SETOF tx_ledger_row LANGUAGE sql STABLE AS $$
    SELECT * FROM PeriodicAccountLedgerReport(_fromdate, _todate, _accid, _finstartdate, _finyearid);
$$;

-- clsVatDetails: the ledger report of @AccId, the VAT ledger 82 (the caller sorts by t_srno);
-- @_FinStDate not needed.
CREATE OR REPLACE FUNCTION PeriodicVatReport(
    _fromdate text DEFAULT NULL, _todate text DEFAULT NULL, _accid text DEFAULT NULL,
    _finstdate text DEFAULT NULL, _finyearid text DEFAULT NULL)
RETURNS SETOF tx_ledger_row LANGUAGE sql STABLE AS $$
    SELECT * FROM PeriodicAccountLedgerReport(_fromdate, _todate, coalesce(_accid, '82'), _finstdate, _finyearid);
$$;

-- ClsPending_Invoice_Report: two result sets (two cursors, in this order).
-- @FromDate / @ToDate the period (dd/mm/yyyy or YYYYMMDD; empty = the financial year), @DocType the
-- invoices' type ('S' sale, 'P' purchase), @_FinStDate not needed, @FinYearId, @accmst_nAccNo one
-- party, or '0' / '' for all.
-- First cursor, columns (party, invoice_no, invoice_date, amount, pending_amount), per party:
--   heading row:   party = the party's name, the other columns NULL
--   invoice rows:  party = its account no, invoice_no, invoice_date dd/mm/yyyy, amount (invoice
--                  total), pending_amount (what is still open), for its invoices of the period
--                  with something pending
--   total row:     party = its account no, invoice_no '', invoice_date 'Total Amount', the sums
-- Second cursor: one row (grand_total_amount, grand_total_pending).
CREATE OR REPLACE FUNCTION ps_PENDING_INV_REP_PERIODIC(
    _fromdate text DEFAULT NULL, _todate text DEFAULT NULL, _doctype text DEFAULT NULL,
    _finstdate text DEFAULT NULL, _finyearid text DEFAULT NULL, _accmst_naccno text DEFAULT NULL)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE
    fy integer := tx_fy(_finyearid, fn_date8(_fromdate));
    typ text := upper(coalesce(nullif(btrim(_doctype), ''), 'S'));
    acc integer := nullif(fn_int(_accmst_naccno), 0);
    p record;
    c1 refcursor;
    c2 refcursor;
BEGIN
    SELECT * INTO p FROM tx_period(_fromdate, _todate, fy);
    OPEN c1 FOR
    WITH inv AS (
        SELECT a.Asa_nAccNo AS acc_no, m.accmst_sAccName AS acc_name, a.Asa_sDocSeries AS inv_no,
               a.Asa_iDocDt AS inv_dt, a.Asa_lDocId AS doc_id, a.Asa_dAmtBase AS amount,
               tx_open_amount(a.Asa_nAccNo, a.Asa_sDocSeries, fy) AS pending
          FROM AS_AllocateAmount a
          JOIN ACCMST m ON m.accmst_nAccNo = a.Asa_nAccNo AND m.accmst_nFinYearNoFk = fy
         WHERE a.Asa_sdoctype = typ AND a.Asa_Status = 'P' AND a.Asa_nFinYearNoFk = fy
           AND a.Asa_iDocDt BETWEEN p.from_dt AND p.to_dt
           AND (acc IS NULL OR a.Asa_nAccNo = acc)),
    open_inv AS (SELECT * FROM inv WHERE pending <> 0),
    lst AS (
        SELECT DISTINCT acc_name AS k1, acc_no AS k2, 0 AS k3, 0 AS k4, 0 AS k5,
               acc_name::text AS x0, NULL::text AS x1, NULL::text AS x2, NULL::numeric AS x3, NULL::numeric AS x4
          FROM open_inv
        UNION ALL
        SELECT acc_name, acc_no, 1, inv_dt, doc_id,
               acc_no::text, inv_no::text, fn_date_text(inv_dt), amount, pending
          FROM open_inv
        UNION ALL
        SELECT acc_name, acc_no, 2, 0, 0,
               acc_no::text, ''::text, 'Total Amount'::text, sum(amount), sum(pending)
          FROM open_inv GROUP BY acc_name, acc_no)
    SELECT x0 AS party, x1 AS invoice_no, x2 AS invoice_date, x3 AS amount, x4 AS pending_amount
      FROM lst ORDER BY k1, k2, k3, k4, k5;
    RETURN NEXT c1;

    OPEN c2 FOR
    SELECT coalesce(sum(amount), 0) AS grand_total_amount, coalesce(sum(pending), 0) AS grand_total_pending
      FROM (SELECT a.Asa_dAmtBase AS amount, tx_open_amount(a.Asa_nAccNo, a.Asa_sDocSeries, fy) AS pending
              FROM AS_AllocateAmount a
              JOIN ACCMST m ON m.accmst_nAccNo = a.Asa_nAccNo AND m.accmst_nFinYearNoFk = fy
             WHERE a.Asa_sdoctype = typ AND a.Asa_Status = 'P' AND a.Asa_nFinYearNoFk = fy
               AND a.Asa_iDocDt BETWEEN p.from_dt AND p.to_dt
               AND (acc IS NULL OR a.Asa_nAccNo = acc)) x
     WHERE pending <> 0;
    RETURN NEXT c2;
END;
$$;

-- GetRunningTotal.bindReapeater. @Call_Type:
--   1 = the account's month totals (ACCBAL) for the months from @startDate to @endDate
--   2 = the account's postings from @docDate to @docDateEnd
-- Dates YYYYMMDD (dd/mm/yyyy also read); empty = the financial year's start / end.
-- @IdFinYearID the financial year, @accmst_nAccNo the account. Any other call type: no rows.
-- Columns (both calls; the first row is the opening balance at the start, in debit or credit):
--   t_srno, acc_no, acc_name,
--   row_date       call 1: the month end (YYYYMMDD); call 2: the document date
--   row_date_text  call 1: e.g. 'April 2026'; call 2: dd/mm/yyyy
--   doc_id, doc_type, voucher_no (call 2 only; NULL for months)
--   particulars    call 1: the month; call 2: the other side's account name(s)
--   narration (call 2), debit, credit, balance (running, signed: + debit), balance_side 'Dr'/'Cr'
CREATE OR REPLACE FUNCTION ps_rptDrilDown(
    _call_type text DEFAULT NULL, _idfinyearid text DEFAULT NULL, _accmst_naccno text DEFAULT NULL,
    _startdate text DEFAULT NULL, _enddate text DEFAULT NULL, _docdate text DEFAULT NULL,
    _docdateend text DEFAULT NULL)
RETURNS TABLE (t_srno integer, acc_no integer, acc_name text, row_date integer, row_date_text text,
               doc_id integer, doc_type text, voucher_no text, particulars text, narration text,
               debit numeric, credit numeric, balance numeric, balance_side text)
LANGUAGE plpgsql STABLE AS $$
#variable_conflict use_column
DECLARE
    fy integer := tx_fy(_idfinyearid, coalesce(fn_date8(_startdate), fn_date8(_docdate)));
    acc integer := coalesce(fn_int(_accmst_naccno), 0);
    nm text;
    p record;
    opening numeric;
    m_from integer;
    m_to integer;
BEGIN
    SELECT accmst_sAccName,
           CASE accmst_cCurrBalSign WHEN 'C' THEN -accmst_dCurrOpnBal ELSE accmst_dCurrOpnBal END
      INTO nm, opening FROM ACCMST WHERE accmst_nAccNo = acc AND accmst_nFinYearNoFk = fy;
    opening := coalesce(opening, 0);
    IF fn_int(_call_type) = 1 THEN
        SELECT * INTO p FROM tx_period(_startdate, _enddate, fy);
        m_from := fn_monthend8(p.from_dt);
        m_to := fn_monthend8(p.to_dt);
        opening := opening + coalesce((SELECT sum(accbal_dTotMonthDr - accbal_dTotMonthCr) FROM ACCBAL
                                        WHERE accbal_nAccNo = acc AND accbal_nFinYearNoFk = fy
                                          AND accbal_lMonthEndDt < m_from), 0);
        RETURN QUERY SELECT 1, acc, nm, p.from_dt, fn_date_text(p.from_dt), NULL::integer, 'OB'::text,
                            NULL::text, 'Opening Balance'::text, NULL::text,
                            CASE WHEN opening > 0 THEN opening ELSE 0 END,
                            CASE WHEN opening < 0 THEN -opening ELSE 0 END,
                            opening, CASE WHEN opening < 0 THEN 'Cr' ELSE 'Dr' END;
        RETURN QUERY
        SELECT (1 + row_number() OVER w)::integer, acc, nm, b.accbal_lMonthEndDt,
               to_char(to_date(b.accbal_lMonthEndDt::text, 'YYYYMMDD'), 'FMMonth YYYY'),
               NULL::integer, NULL::text, NULL::text,
               to_char(to_date(b.accbal_lMonthEndDt::text, 'YYYYMMDD'), 'FMMonth YYYY'), NULL::text,
               b.accbal_dTotMonthDr, b.accbal_dTotMonthCr,
               opening + sum(b.accbal_dTotMonthDr - b.accbal_dTotMonthCr) OVER w,
               CASE WHEN opening + sum(b.accbal_dTotMonthDr - b.accbal_dTotMonthCr) OVER w < 0 THEN 'Cr' ELSE 'Dr' END
          FROM ACCBAL b
         WHERE b.accbal_nAccNo = acc AND b.accbal_nFinYearNoFk = fy
           AND b.accbal_lMonthEndDt BETWEEN m_from AND m_to
        WINDOW w AS (ORDER BY b.accbal_lMonthEndDt ROWS UNBOUNDED PRECEDING)
         ORDER BY b.accbal_lMonthEndDt;
    ELSIF fn_int(_call_type) = 2 THEN
        SELECT * INTO p FROM tx_period(_docdate, coalesce(nullif(btrim(_docdateend), ''), _docdate), fy);
        RETURN QUERY
        SELECT l.t_srno, acc, nm, l.doc_date, l.doc_date_text,
               CASE WHEN l.doc_id = 0 THEN NULL ELSE l.doc_id END, l.doc_type, l.voucher_no,
               l.particulars, l.narration, l.debit, l.credit, l.balance, l.balance_side
          FROM tx_ledger(acc, p.from_dt, p.to_dt, fy) l ORDER BY l.t_srno;
    END IF;
END;
$$;

-- clsBankCashJournal.returnDSViewVoucher: one saved voucher with its postings.
-- The document is found by @PassInvoiceNo (its document id) when that is a document (of type
-- @DocType when @DocType is given and not '0'); else by @_DocSeries: its voucher number
-- ('MBP15', 'JV05042026-1', an invoice number) or a series YYYYMMDD together with @PassInvoiceNo
-- as the number in it. @_finYearId the financial year.
-- Columns: t_srno, doc_id, doc_type, doc_type_name, voucher_no, doc_date (YYYYMMDD),
--   doc_date_text, cheque_no, net_amount, acc_no, acc_name, amt_sign (D/C), debit, credit,
--   narration (the account's narration in the voucher); debit rows first.
CREATE OR REPLACE FUNCTION BankReport(
    _docseries text DEFAULT NULL, _passinvoiceno text DEFAULT NULL, _doctype text DEFAULT NULL,
    _finyearid text DEFAULT NULL)
RETURNS TABLE (t_srno integer, doc_id integer, doc_type text, doc_type_name text, voucher_no text,
               doc_date integer, doc_date_text text, cheque_no text, net_amount numeric, acc_no integer,
               acc_name text, amt_sign text, debit numeric, credit numeric, narration text)
LANGUAGE plpgsql STABLE AS $$
#variable_conflict use_column
DECLARE
    typ text := upper(btrim(coalesce(_doctype, '')));
    ser text := upper(btrim(coalesce(_docseries, '')));
    id integer := fn_int(_passinvoiceno);
    doc integer;
    fy integer := fn_int(_finyearid);
BEGIN
    IF typ IN ('', '0') THEN typ := NULL; END IF;
    IF fy IS NOT NULL AND fy <= 0 THEN fy := NULL; END IF;
    SELECT h.dochdr_lDocId INTO doc FROM DOCHDR h
     WHERE h.dochdr_lDocId = id AND (typ IS NULL OR h.dochdr_sDocType = typ);
    IF doc IS NULL AND ser <> '' THEN
        SELECT h.dochdr_lDocId INTO doc FROM DOCHDR h
         WHERE (fy IS NULL OR h.dochdr_nFinYearNoFk = fy) AND (typ IS NULL OR h.dochdr_sDocType = typ)
           AND (upper(tx_voucher_no(h.dochdr_sDocType, h.dochdr_sDocSeries, h.dochdr_nDocNo, h.dochdr_lDocId, h.dochdr_sRefNo)) = ser
                OR (h.dochdr_sDocSeries = ser AND h.dochdr_nDocNo = id))
         ORDER BY h.dochdr_lDocId DESC LIMIT 1;
    END IF;
    IF doc IS NULL THEN RETURN; END IF;
    RETURN QUERY
    SELECT (row_number() OVER (ORDER BY p.postng_cAmtSign DESC, p.postng_lPostId))::integer,
           h.dochdr_lDocId, h.dochdr_sDocType::text,
           CASE h.dochdr_sDocType WHEN 'S' THEN 'Sale Invoice' WHEN 'P' THEN 'Purchase Invoice'
                WHEN 'MBP' THEN 'Bank Payment' WHEN 'MBR' THEN 'Bank Receipt' WHEN 'CP' THEN 'Cash Payment'
                WHEN 'CR' THEN 'Cash Receipt' WHEN 'BT' THEN 'Bank Contra' WHEN 'CT' THEN 'Cash Contra'
                WHEN 'JV' THEN 'Journal Voucher' ELSE h.dochdr_sDocType::text END,
           tx_voucher_no(h.dochdr_sDocType, h.dochdr_sDocSeries, h.dochdr_nDocNo, h.dochdr_lDocId, h.dochdr_sRefNo),
           h.dochdr_lDocDt, fn_date_text(h.dochdr_lDocDt), h.dochdr_sChequeNo::text, h.dochdr_dNetAmt,
           p.postng_nAccNo, a.accmst_sAccName::text, p.postng_cAmtSign::text,
           CASE p.postng_cAmtSign WHEN 'D' THEN p.postng_dAmtBase ELSE 0 END,
           CASE p.postng_cAmtSign WHEN 'C' THEN p.postng_dAmtBase ELSE 0 END,
           coalesce((SELECT t.notes_sNarr_Desc FROM TRANSNOTES t
                      WHERE t.notes_lDocId = h.dochdr_lDocId AND t.notes_lAcctId = p.postng_nAccNo LIMIT 1), '')::text
      FROM DOCHDR h
      JOIN POSTNG p ON p.postng_lDocId = h.dochdr_lDocId
      LEFT JOIN ACCMST a ON a.accmst_nAccNo = p.postng_nAccNo AND a.accmst_nFinYearNoFk = p.postng_nFinYearNoFk
     WHERE h.dochdr_lDocId = doc
     ORDER BY p.postng_cAmtSign DESC, p.postng_lPostId;
END;
$$;

-- clsBuildSearchToViewRecords.DisplayInvoice: one sale invoice, one row per line (header fields
-- repeated on every row). @choice (2) and @DocType ('0') are accepted; @PassInvoiceNo the invoice
-- number (Asa_sDocSeries; a document id is also accepted); @_CompanyName used when the company row
-- is missing; @_finYearId; @_Cmp_Id the company (oacs.OACS_CompanyInformation.CompanyID).
-- Columns: company_id, company_name, company_address, company_city, company_postal_code,
--   company_vat_no, doc_id, invoice_no, invoice_date (YYYYMMDD), invoice_date_text,
--   customer_acc_no, customer_name, customer_address1, customer_address2, customer_city,
--   customer_postal_code, customer_country, line_no, item_code (0 on an extra income line),
--   item_name (the item's name; the account's name on an extra line), quantity, rate, amount, vat,
--   line_total (amount + vat), total_amount, total_vat, net_amount (the invoice's sums).
CREATE OR REPLACE FUNCTION SALEREPORT(
    _choice text DEFAULT NULL, _companyname text DEFAULT NULL, _passinvoiceno text DEFAULT NULL,
    _doctype text DEFAULT NULL, _finyearid text DEFAULT NULL, _cmp_id text DEFAULT NULL)
RETURNS TABLE (company_id integer, company_name text, company_address text, company_city text,
               company_postal_code text, company_vat_no text, doc_id integer, invoice_no text,
               invoice_date integer, invoice_date_text text, customer_acc_no integer, customer_name text,
               customer_address1 text, customer_address2 text, customer_city text,
               customer_postal_code text, customer_country text, line_no integer, item_code integer,
               item_name text, quantity integer, rate numeric, amount numeric, vat numeric,
               line_total numeric, total_amount numeric, total_vat numeric, net_amount numeric)
LANGUAGE plpgsql STABLE AS $$
#variable_conflict use_column
DECLARE
    inv text := btrim(coalesce(_passinvoiceno, ''));
    fy integer := fn_int(_finyearid);
    cid integer := fn_int(_cmp_id);
    doc integer;
    h record;
    cmp record;
    party integer;
BEGIN
    IF fy IS NOT NULL AND fy <= 0 THEN fy := NULL; END IF;
    SELECT d.dochdr_lDocId INTO doc FROM DOCHDR d
     WHERE d.dochdr_sDocType = 'S' AND d.dochdr_sRefNo = inv AND (fy IS NULL OR d.dochdr_nFinYearNoFk = fy)
     ORDER BY d.dochdr_lDocId DESC LIMIT 1;
    IF doc IS NULL THEN
        SELECT a.Asa_lDocId INTO doc FROM AS_AllocateAmount a
         WHERE a.Asa_sdoctype = 'S' AND a.Asa_sDocSeries = inv AND (fy IS NULL OR a.Asa_nFinYearNoFk = fy)
         ORDER BY a.Asa_nId DESC LIMIT 1;
    END IF;
    IF doc IS NULL AND fn_int(inv) IS NOT NULL THEN
        SELECT d.dochdr_lDocId INTO doc FROM DOCHDR d WHERE d.dochdr_sDocType = 'S' AND d.dochdr_lDocId = fn_int(inv);
    END IF;
    IF doc IS NULL THEN RETURN; END IF;
    SELECT * INTO h FROM DOCHDR d WHERE d.dochdr_lDocId = doc;
    SELECT p.postng_nAccNo INTO party FROM POSTNG p
     WHERE p.postng_lDocId = doc AND p.postng_cAmtSign = 'D' ORDER BY p.postng_dAmtBase DESC, p.postng_lPostId LIMIT 1;

    SELECT NULL::integer AS id, NULL::text AS name, NULL::text AS address, NULL::text AS city,
           NULL::text AS postal, NULL::text AS vat INTO cmp;
    IF to_regclass('oacs.oacs_companyinformation') IS NOT NULL THEN
        EXECUTE 'SELECT CompanyID::integer AS id, CompanyName::text AS name, RegisteredAddress::text AS address,
                        City::text AS city, PostalCode::text AS postal, VATRegistrationNo::text AS vat
                   FROM oacs.OACS_CompanyInformation
                  WHERE CompanyID = $1 OR ($1 IS NULL AND lower(btrim(CmpDBName::text)) = lower($2))
                  ORDER BY CompanyID LIMIT 1'
           INTO cmp USING cid, current_schema();
    END IF;

    RETURN QUERY
    WITH lines AS (
        SELECT l.*, row_number() OVER (ORDER BY (l.invdtl_nItemCode = 0), l.ctid) AS ln
          FROM INVDTL l WHERE l.invdtl_lDocId = doc)
    SELECT coalesce(cmp.id, cid), coalesce(cmp.name, _companyname), cmp.address, cmp.city, cmp.postal, cmp.vat,
           doc, h.dochdr_sRefNo::text, h.dochdr_lDocDt, fn_date_text(h.dochdr_lDocDt),
           party, c.accmst_sAccName::text,
           ci.CustomerAddress1::text, ci.CustomerAddress2::text, ci.CustomerCity::text,
           ci.CustomerPostalCode::text, ci.CustomerCountry::text,
           l.ln::integer, l.invdtl_nItemCode,
           coalesce(n.narmst_sItemName, la.accmst_sAccName)::text,
           l.invdtl_dQty, l.invdtl_dRate, l.invdtl_dAmount, l.invdtl_dVat, l.invdtl_dAmount + l.invdtl_dVat,
           sum(l.invdtl_dAmount) OVER (), sum(l.invdtl_dVat) OVER (), h.dochdr_dNetAmt
      FROM lines l
      LEFT JOIN NARMST n ON n.narmst_sItemCode = l.invdtl_nItemCode AND n.narmst_nFinYearNoFk = l.invdtl_nFinYearNoFk
      LEFT JOIN ACCMST la ON la.accmst_nAccNo = l.invdtl_nAccNo AND la.accmst_nFinYearNoFk = l.invdtl_nFinYearNoFk
      LEFT JOIN ACCMST c ON c.accmst_nAccNo = party AND c.accmst_nFinYearNoFk = h.dochdr_nFinYearNoFk
      LEFT JOIN OACS_SupplierCustomerInfo ci ON ci.CustomerAccId = party AND ci.Customer_nFinYearFk = h.dochdr_nFinYearNoFk
     ORDER BY l.ln;
END;
$$;

-- An item's purchases (in) and sales (out) as INVDTL lines of P and S documents.
CREATE OR REPLACE FUNCTION tx_item_moves(_item integer, _fy integer)
RETURNS TABLE (doc_id integer, doc_date integer, doc_type text, invoice_no text, party_acc integer,
               qty_in integer, qty_out integer, rate numeric, amount numeric, line_key tid)
LANGUAGE sql STABLE AS $$
    SELECT h.dochdr_lDocId, h.dochdr_lDocDt, h.dochdr_sDocType::text, h.dochdr_sRefNo::text,
           (SELECT p.postng_nAccNo FROM POSTNG p
             WHERE p.postng_lDocId = h.dochdr_lDocId
               AND p.postng_cAmtSign = CASE h.dochdr_sDocType WHEN 'S' THEN 'D' ELSE 'C' END
             ORDER BY p.postng_dAmtBase DESC, p.postng_lPostId LIMIT 1),
           CASE h.dochdr_sDocType WHEN 'P' THEN l.invdtl_dQty ELSE 0 END,
           CASE h.dochdr_sDocType WHEN 'S' THEN l.invdtl_dQty ELSE 0 END,
           l.invdtl_dRate, l.invdtl_dAmount, l.ctid
      FROM INVDTL l JOIN DOCHDR h ON h.dochdr_lDocId = l.invdtl_lDocId
     WHERE l.invdtl_nItemCode = _item AND l.invdtl_nFinYearNoFk = _fy AND h.dochdr_sDocType IN ('S', 'P')
$$;

-- clsItemSetup_Add.generateDetailedReport: an item's movements in the period with a running stock.
-- @_FromDate / @_ToDate (dd/mm/yyyy or YYYYMMDD; empty = the financial year), @_ItemId, @_OPSTOCK
-- the item's opening stock of the year (ITMMST's when empty), @_FinyearId.
-- First row: the stock at the period's start (@_OPSTOCK + purchases - sales before the period).
-- Columns: t_srno, doc_id, doc_date (YYYYMMDD), doc_date_text, movement ('Opening Stock',
--   'Purchase', 'Sale'), invoice_no, party_name, qty_in, qty_out, rate, amount, stock_balance.
CREATE OR REPLACE FUNCTION inventoryDetailReport(
    _fromdate text DEFAULT NULL, _todate text DEFAULT NULL, _itemid text DEFAULT NULL,
    _opstock text DEFAULT NULL, _finyearid text DEFAULT NULL)
RETURNS TABLE (t_srno integer, doc_id integer, doc_date integer, doc_date_text text, movement text,
               invoice_no text, party_name text, qty_in integer, qty_out integer, rate numeric,
               amount numeric, stock_balance integer)
LANGUAGE plpgsql STABLE AS $$
#variable_conflict use_column
DECLARE
    fy integer := tx_fy(_finyearid, fn_date8(_fromdate));
    item integer := coalesce(fn_int(_itemid), 0);
    p record;
    opening integer;
BEGIN
    SELECT * INTO p FROM tx_period(_fromdate, _todate, fy);
    IF btrim(coalesce(_opstock, '')) <> '' THEN
        opening := round(fn_num(_opstock))::integer;
    ELSE
        SELECT itmmst_dOpnBalQty INTO opening FROM ITMMST WHERE itmmst_nItemCode = item AND itmmst_nFinYearNoFk = fy;
    END IF;
    opening := coalesce(opening, 0)
        + coalesce((SELECT sum(m.qty_in - m.qty_out) FROM tx_item_moves(item, fy) m WHERE m.doc_date < p.from_dt), 0)::integer;
    RETURN QUERY SELECT 1, 0, p.from_dt, fn_date_text(p.from_dt), 'Opening Stock'::text, NULL::text, NULL::text,
                        0, 0, NULL::numeric, NULL::numeric, opening;
    RETURN QUERY
    SELECT (1 + row_number() OVER w)::integer, m.doc_id, m.doc_date, fn_date_text(m.doc_date),
           CASE m.doc_type WHEN 'P' THEN 'Purchase' ELSE 'Sale' END, m.invoice_no,
           a.accmst_sAccName::text, m.qty_in, m.qty_out, m.rate, m.amount,
           (opening + sum(m.qty_in - m.qty_out) OVER w)::integer
      FROM tx_item_moves(item, fy) m
      LEFT JOIN ACCMST a ON a.accmst_nAccNo = m.party_acc AND a.accmst_nFinYearNoFk = fy
     WHERE m.doc_date BETWEEN p.from_dt AND p.to_dt
    WINDOW w AS (ORDER BY m.doc_date, m.doc_id, m.line_key ROWS UNBOUNDED PRECEDING)
     ORDER BY m.doc_date, m.doc_id, m.line_key;
END;
$$;

-- clsItemSetup_Add.BuildGrid_ClosingStock: the items' stock over a period.
-- @StartDate / @EndDate (dd/mm/yyyy or YYYYMMDD; both empty = the whole year, from ITMMST's
-- figures), @finYearId, @ProdName part of the item name (NULL / '' = all), @strInventoryStatus the
-- caller's condition fragment (e.g. " AND (itmmst_dOpnBalQty + itmmst_dTotPurQty -
-- itmmst_dTotSalesQty) >= 10 "): it is given code and is appended to the query's WHERE clause as
-- it comes. In the query the fragment's column names mean the
-- period's figures: itmmst_dOpnBalQty the stock at the period's start, itmmst_dTotPurQty /
-- itmmst_dTotSalesQty the quantities purchased / sold in the period, so their sum is the closing
-- stock.
-- Columns: itmmst_nItemCode, narmst_sItemName, unitname (sale unit), itmmst_dOpnBalQty,
--   itmmst_dTotPurQty, itmmst_dTotSalesQty, closing_stock, itmmst_dMinQty, itmmst_dPurRate,
--   itmmst_dSaleRate, closing_value (closing stock * purchase rate); ordered by the item name.
CREATE OR REPLACE FUNCTION Stock_Available_Report(
    _startdate text DEFAULT NULL, _enddate text DEFAULT NULL, _finyearid text DEFAULT NULL,
    _prodname text DEFAULT NULL, _strinventorystatus text DEFAULT NULL)
RETURNS TABLE (itmmst_nItemCode integer, narmst_sItemName text, unitname text, itmmst_dOpnBalQty integer,
               itmmst_dTotPurQty integer, itmmst_dTotSalesQty integer, closing_stock integer,
               itmmst_dMinQty integer, itmmst_dPurRate numeric, itmmst_dSaleRate numeric,
               closing_value numeric)
LANGUAGE plpgsql STABLE AS $$
DECLARE
    fy integer := tx_fy(_finyearid, coalesce(fn_date8(_startdate), fn_date8(_enddate)));
    whole_year boolean := fn_date8(_startdate) IS NULL AND fn_date8(_enddate) IS NULL;
    p record;
    cond text := coalesce(_strinventorystatus, '');
    name_pat text := NULL;
BEGIN
    SELECT * INTO p FROM tx_period(_startdate, _enddate, fy);
    IF btrim(coalesce(_prodname, '')) <> '' THEN
        name_pat := '%' || btrim(_prodname) || '%';
    END IF;
    RETURN QUERY EXECUTE
       'SELECT s.itmmst_nItemCode, s.narmst_sItemName, s.unitname, s.itmmst_dOpnBalQty, s.itmmst_dTotPurQty,
               s.itmmst_dTotSalesQty, s.itmmst_dOpnBalQty + s.itmmst_dTotPurQty - s.itmmst_dTotSalesQty,
               s.itmmst_dMinQty, s.itmmst_dPurRate, s.itmmst_dSaleRate,
               (s.itmmst_dOpnBalQty + s.itmmst_dTotPurQty - s.itmmst_dTotSalesQty) * s.itmmst_dPurRate
          FROM (SELECT i.itmmst_nItemCode, n.narmst_sItemName::text AS narmst_sItemName, u.UnitName::text AS unitname,
                       CASE WHEN $4 THEN i.itmmst_dOpnBalQty
                            ELSE i.itmmst_dOpnBalQty + coalesce(mv.before_qty, 0) END AS itmmst_dOpnBalQty,
                       CASE WHEN $4 THEN i.itmmst_dTotPurQty ELSE coalesce(mv.pur_qty, 0) END AS itmmst_dTotPurQty,
                       CASE WHEN $4 THEN i.itmmst_dTotSalesQty ELSE coalesce(mv.sale_qty, 0) END AS itmmst_dTotSalesQty,
                       i.itmmst_dMinQty, i.itmmst_dPurRate, i.itmmst_dSaleRate
                  FROM ITMMST i
                  JOIN NARMST n ON n.narmst_sItemCode = i.itmmst_nItemCode AND n.narmst_nFinYearNoFk = i.itmmst_nFinYearNoFk
                  LEFT JOIN UNITMASTER u ON u.UnitId = i.itmmst_sSaleUnit
                  LEFT JOIN (SELECT l.invdtl_nItemCode AS code,
                                    sum(CASE WHEN h.dochdr_lDocDt < $2 THEN
                                             CASE h.dochdr_sDocType WHEN ''P'' THEN l.invdtl_dQty ELSE -l.invdtl_dQty END
                                             ELSE 0 END)::integer AS before_qty,
                                    sum(CASE WHEN h.dochdr_sDocType = ''P'' AND h.dochdr_lDocDt BETWEEN $2 AND $3
                                             THEN l.invdtl_dQty ELSE 0 END)::integer AS pur_qty,
                                    sum(CASE WHEN h.dochdr_sDocType = ''S'' AND h.dochdr_lDocDt BETWEEN $2 AND $3
                                             THEN l.invdtl_dQty ELSE 0 END)::integer AS sale_qty
                               FROM INVDTL l JOIN DOCHDR h ON h.dochdr_lDocId = l.invdtl_lDocId
                              WHERE l.invdtl_nFinYearNoFk = $1 AND h.dochdr_sDocType IN (''S'', ''P'')
                              GROUP BY l.invdtl_nItemCode) mv ON mv.code = i.itmmst_nItemCode
                 WHERE i.itmmst_nFinYearNoFk = $1) s
         WHERE ($5::text IS NULL OR s.narmst_sItemName ILIKE $5) ' || cond || '
         ORDER BY s.narmst_sItemName, s.itmmst_nItemCode'
    USING fy, p.from_dt, p.to_dt, whole_year, name_pat;
END;
$$;
