-- Company database procedures for the master data (PostgreSQL): chart of accounts, items,
-- narrations, bank instructions, users and employees. Kept (with procedures-transactions.sql) in
-- the main database's OACS_PROCEDURE_SCRIPT_TABLE and run by clsCreateCompany.CreateNewDB inside
-- the new company's schema; they use the helpers of functions.sql. Parameter names follow the
-- stand-in's rule (@accName -> _accname); values arrive as untyped literals, so parameters that a
-- page may send as '' are text.

-- acc_party_save (internal): stores the supplier/customer details of account _accno.
CREATE OR REPLACE FUNCTION acc_party_save(_accno integer, _finyearid integer, _intialname text,
    _address1 text, _address2 text, _city text, _postalcode text, _country text, _email text,
    _phone text, _fax text, _contactname text, _ischildparent integer, _parentid text)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO OACS_SupplierCustomerInfo (CustomerAccId, Customer_nFinYearFk, Customer_Intial_Name,
        CustomerAddress1, CustomerAddress2, CustomerCity, CustomerPostalCode, CustomerCountry,
        CustomerEmail, CustomerPhone, CustomerFax, Customer_Contact_Name, Customer_Is_Child_Parent,
        Customer_Parrent_Id)
    VALUES (_accno, _finyearid, _intialname, _address1, _address2, _city, _postalcode, _country,
        _email, _phone, _fax, _contactname, coalesce(_ischildparent, 0), fn_num(_parentid)::integer)
    ON CONFLICT (CustomerAccId, Customer_nFinYearFk) DO UPDATE SET
        Customer_Intial_Name = EXCLUDED.Customer_Intial_Name, CustomerAddress1 = EXCLUDED.CustomerAddress1,
        CustomerAddress2 = EXCLUDED.CustomerAddress2, CustomerCity = EXCLUDED.CustomerCity,
        CustomerPostalCode = EXCLUDED.CustomerPostalCode, CustomerCountry = EXCLUDED.CustomerCountry,
        CustomerEmail = EXCLUDED.CustomerEmail, CustomerPhone = EXCLUDED.CustomerPhone,
        CustomerFax = EXCLUDED.CustomerFax, Customer_Contact_Name = EXCLUDED.Customer_Contact_Name,
        Customer_Is_Child_Parent = EXCLUDED.Customer_Is_Child_Parent,
        Customer_Parrent_Id = EXCLUDED.Customer_Parrent_Id;
$$;

-- acc_note_save (internal): replaces the ledger's own note (TRANSNOTES document 0).
CREATE OR REPLACE FUNCTION acc_note_save(_accno integer, _finyearid integer, _note text)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM TRANSNOTES WHERE notes_lDocId = 0 AND notes_lAcctId = _accno AND notes_nFinYearIdFk = _finyearid;
    INSERT INTO TRANSNOTES (notes_lDocId, notes_lAcctId, notes_sNarr_Desc, notes_nFinYearIdFk)
    SELECT 0, _accno, _note, _finyearid WHERE coalesce(trim(_note), '') <> '';
$$;

-- AccountSave (clsCOA.saveAccountInfo): a new group (_caseflag 'G') or ledger ('A') under group
-- _grpid (0: a root group). Level = parent's level + 1; group type _grptype (else the parent's);
-- ledger type _accldrtype (a LedgerTypeMaster id or letter; D when empty); a ledger's opening
-- balance _accopbal with sign _crdrsingh (groups: 0). A ledger gets its ACCBAL month rows for
-- year _finyearid ('0'/'' = the latest year; FINYEAR, else _finyear/_finenddate, gives the
-- months), its note (_notes_snarr_desc) in TRANSNOTES document 0, and with _moredetailflag 'Y'
-- its supplier/customer details in OACS_SupplierCustomerInfo.
-- _tempid other than 0: the account goes into template _tempid of the main database
-- (oacs.OACS_ACCMST, year _finyearid or 1) instead; no balances, notes or details.
-- Returns the new account number (max + 1 within the year / template); 0 when the name is
-- empty or already used in that year, the flag is not G/A, or the parent is not a group
-- (a ledger needs a parent group).
CREATE OR REPLACE FUNCTION AccountSave(
    _accname text DEFAULT NULL, _accuprname text DEFAULT NULL, _accldrtype text DEFAULT NULL,
    _grptype text DEFAULT NULL, _grpid integer DEFAULT NULL, _accopbal numeric DEFAULT NULL,
    _crdrsingh text DEFAULT NULL, _finyear text DEFAULT NULL, _finenddate text DEFAULT NULL,
    _caseflag text DEFAULT NULL, _finyearid text DEFAULT NULL, _moredetailflag text DEFAULT NULL,
    _intialname text DEFAULT NULL, _customeraddress1 text DEFAULT NULL,
    _customeraddress2 text DEFAULT NULL, _customercity text DEFAULT NULL,
    _customerpostalcode text DEFAULT NULL, _customercountry text DEFAULT NULL,
    _customeremail text DEFAULT NULL, _customerphone text DEFAULT NULL,
    _customerfax text DEFAULT NULL, _tempid text DEFAULT NULL,
    _customer_contact_name text DEFAULT NULL, _customer_is_child_parent integer DEFAULT NULL,
    _customer_parrent_id text DEFAULT NULL, _notes_snarr_desc text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    flg   text := upper(trim(_caseflag));
    nm    text := trim(_accname);
    tid   integer := fn_num(_tempid)::integer;
    grp   integer := coalesce(_grpid, 0);
    short text := coalesce(nullif(trim(_accuprname), ''), left(upper(replace(trim(_accname), ' ', '')), 10));
    fy    integer;
    par   record;
    gtype text;
    sgn   text;
    bal   numeric := CASE WHEN upper(trim(_caseflag)) = 'A' THEN coalesce(_accopbal, 0) ELSE 0 END;
    no    integer;
BEGIN
    IF coalesce(nm, '') = '' OR flg IS NULL OR flg NOT IN ('G', 'A') OR (flg = 'A' AND grp = 0) THEN
        RETURN 0;
    END IF;
    sgn := upper(left(trim(_crdrsingh), 1));
    IF bal < 0 THEN
        bal := -bal;
        sgn := CASE sgn WHEN 'C' THEN 'D' ELSE 'C' END;
    END IF;

    IF tid <> 0 THEN
        -- template account in the main database
        fy := CASE WHEN fn_num(_finyearid) > 0 THEN fn_num(_finyearid)::integer ELSE 1 END;
        PERFORM pg_advisory_xact_lock(hashtext('oacs.oacs_accmst'));
        SELECT accmst_nLevelNo AS lvl, accmst_cGrpType AS gtype INTO par FROM oacs.OACS_ACCMST
        WHERE accmst_nTemplateId = tid AND accmst_nAccNo = grp AND accmst_nFinYearNoFk = fy AND accmst_cAccGrpFlg = 'G';
        IF (grp <> 0 AND par IS NULL)
           OR EXISTS (SELECT 1 FROM oacs.OACS_ACCMST WHERE accmst_nTemplateId = tid
                      AND accmst_nFinYearNoFk = fy AND lower(accmst_sAccName) = lower(nm)) THEN
            RETURN 0;
        END IF;
        gtype := coalesce(nullif(upper(trim(_grptype)), ''), par.gtype);
        sgn := coalesce(nullif(sgn, ''), CASE WHEN gtype IN ('L', 'I') THEN 'C' ELSE 'D' END);
        SELECT coalesce(max(accmst_nAccNo), 0) + 1 INTO no FROM oacs.OACS_ACCMST
        WHERE accmst_nTemplateId = tid AND accmst_nFinYearNoFk = fy;
        INSERT INTO oacs.OACS_ACCMST (accmst_nTemplateId, accmst_nAccNo, accmst_sAccName, accmst_sAccShortName,
            accmst_nLevelNo, accmst_dCurrOpnBal, accmst_cCurrBalSign, accmst_nGrpNo, accmst_cAccGrpFlg,
            accmst_cGrpType, accmst_cLdgType, accmst_nTransfer, accmst_nFinYearNoFk)
        VALUES (tid, no, nm, short, coalesce(par.lvl, 0) + 1, bal, sgn, grp, flg, gtype,
            CASE WHEN flg = 'A' THEN coalesce(fn_ledger_type(_accldrtype), 'D') END, 0, fy);
        RETURN no;
    END IF;

    fy := fn_finyearid(_finyearid);
    PERFORM pg_advisory_xact_lock(hashtext(current_schema() || '.accmst'));
    SELECT accmst_nLevelNo AS lvl, accmst_cGrpType AS gtype INTO par FROM ACCMST
    WHERE accmst_nAccNo = grp AND accmst_nFinYearNoFk = fy AND accmst_cAccGrpFlg = 'G';
    IF (grp <> 0 AND par IS NULL)
       OR EXISTS (SELECT 1 FROM ACCMST WHERE accmst_nFinYearNoFk = fy AND lower(accmst_sAccName) = lower(nm)) THEN
        RETURN 0;
    END IF;
    gtype := coalesce(nullif(upper(trim(_grptype)), ''), par.gtype);
    sgn := coalesce(nullif(sgn, ''), CASE WHEN gtype IN ('L', 'I') THEN 'C' ELSE 'D' END);
    SELECT coalesce(max(accmst_nAccNo), 0) + 1 INTO no FROM ACCMST WHERE accmst_nFinYearNoFk = fy;
    INSERT INTO ACCMST (accmst_nAccNo, accmst_sAccName, accmst_sAccShortName, accmst_nLevelNo,
        accmst_dCurrOpnBal, accmst_cCurrBalSign, accmst_nGrpNo, accmst_cAccGrpFlg, accmst_cGrpType,
        accmst_cLdgType, accmst_nTransfer, accmst_nFinYearNoFk)
    VALUES (no, nm, short, coalesce(par.lvl, 0) + 1, bal, sgn, grp, flg, gtype,
        CASE WHEN flg = 'A' THEN coalesce(fn_ledger_type(_accldrtype), 'D') END, 0, fy);
    IF flg = 'A' THEN
        PERFORM fn_create_accbal(no, fy, _finyear, _finenddate);
    END IF;
    IF upper(trim(_moredetailflag)) = 'Y' THEN
        PERFORM acc_party_save(no, fy, _intialname, _customeraddress1, _customeraddress2, _customercity,
            _customerpostalcode, _customercountry, _customeremail, _customerphone, _customerfax,
            _customer_contact_name, _customer_is_child_parent, _customer_parrent_id);
    END IF;
    PERFORM acc_note_save(no, fy, _notes_snarr_desc);
    RETURN no;
END $$;

-- AccountEdit (clsCOA.returnResultEditAcct): changes account _accid of year _finyearid: name,
-- short name, parent _grpid (empty: unchanged; it must be a group, not the account itself or one
-- of its sub-accounts; 0 only for a group), ledger type _accldrtype (ledgers), opening balance
-- and sign (ledgers; groups keep 0). A new parent gives the account and its sub-accounts new
-- levels and the parent's group type. _moredetailflag 'Y' saves the supplier/customer details;
-- the note is replaced when _notes_snarr_desc is given. The G/A flag of the account is kept.
-- Returns the account number; 0 when it does not exist, the name is empty or used by another
-- account of that year, or the parent is not allowed.
CREATE OR REPLACE FUNCTION AccountEdit(
    _accid text DEFAULT NULL, _accname text DEFAULT NULL, _accuprname text DEFAULT NULL,
    _grpid text DEFAULT NULL, _accldrtype text DEFAULT NULL, _accopbal numeric DEFAULT NULL,
    _crdrsingh text DEFAULT NULL, _caseflag text DEFAULT NULL, _finyearid text DEFAULT NULL,
    _moredetailflag text DEFAULT NULL, _intialname text DEFAULT NULL,
    _customeraddress1 text DEFAULT NULL, _customeraddress2 text DEFAULT NULL,
    _customercity text DEFAULT NULL, _customerpostalcode text DEFAULT NULL,
    _customercountry text DEFAULT NULL, _customeremail text DEFAULT NULL,
    _customerphone text DEFAULT NULL, _customerfax text DEFAULT NULL,
    _customer_contact_name text DEFAULT NULL, _customer_is_child_parent integer DEFAULT NULL,
    _customer_parrent_id text DEFAULT NULL, _notes_snarr_desc text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    acc  integer := fn_num(_accid, -1)::integer;
    fy   integer := fn_finyearid(_finyearid);
    nm   text := trim(_accname);
    cur  ACCMST%ROWTYPE;
    grp  integer;
    par  record;
    bal  numeric := coalesce(_accopbal, 0);
    sgn  text := upper(left(trim(_crdrsingh), 1));
BEGIN
    SELECT * INTO cur FROM ACCMST WHERE accmst_nAccNo = acc AND accmst_nFinYearNoFk = fy;
    IF NOT FOUND OR coalesce(nm, '') = ''
       OR EXISTS (SELECT 1 FROM ACCMST WHERE accmst_nFinYearNoFk = fy AND accmst_nAccNo <> acc
                  AND lower(accmst_sAccName) = lower(nm)) THEN
        RETURN 0;
    END IF;
    grp := CASE WHEN coalesce(trim(_grpid), '') = '' THEN cur.accmst_nGrpNo ELSE fn_num(_grpid, -1)::integer END;
    IF grp <> cur.accmst_nGrpNo THEN
        SELECT accmst_nLevelNo AS lvl, accmst_cGrpType AS gtype INTO par FROM ACCMST
        WHERE accmst_nAccNo = grp AND accmst_nFinYearNoFk = fy AND accmst_cAccGrpFlg = 'G';
        IF (grp = 0 AND cur.accmst_cAccGrpFlg = 'A') OR (grp <> 0 AND par IS NULL)
           OR grp IN (WITH RECURSIVE sub(no) AS (
                          SELECT acc
                          UNION
                          SELECT a.accmst_nAccNo FROM ACCMST a JOIN sub ON a.accmst_nGrpNo = sub.no
                          WHERE a.accmst_nFinYearNoFk = fy)
                      SELECT no FROM sub) THEN
            RETURN 0;
        END IF;
    END IF;
    IF bal < 0 THEN
        bal := -bal;
        sgn := CASE sgn WHEN 'C' THEN 'D' ELSE 'C' END;
    END IF;

    UPDATE ACCMST SET
        accmst_sAccName = nm,
        accmst_sAccShortName = coalesce(nullif(trim(_accuprname), ''), left(upper(replace(nm, ' ', '')), 10)),
        accmst_nGrpNo = grp,
        accmst_dCurrOpnBal = CASE WHEN cur.accmst_cAccGrpFlg = 'A' THEN bal ELSE 0 END,
        accmst_cCurrBalSign = CASE WHEN cur.accmst_cAccGrpFlg = 'A' AND sgn IN ('D', 'C') THEN sgn
                                   ELSE accmst_cCurrBalSign END,
        accmst_cLdgType = CASE WHEN cur.accmst_cAccGrpFlg = 'A'
                               THEN coalesce(fn_ledger_type(_accldrtype), accmst_cLdgType) END
    WHERE accmst_nAccNo = acc AND accmst_nFinYearNoFk = fy;

    IF grp <> cur.accmst_nGrpNo THEN
        WITH RECURSIVE sub(no, depth) AS (
            SELECT acc, 0
            UNION ALL
            SELECT a.accmst_nAccNo, sub.depth + 1 FROM ACCMST a JOIN sub ON a.accmst_nGrpNo = sub.no
            WHERE a.accmst_nFinYearNoFk = fy)
        UPDATE ACCMST a SET accmst_nLevelNo = coalesce(par.lvl, 0) + 1 + sub.depth,
                            accmst_cGrpType = coalesce(par.gtype, a.accmst_cGrpType)
        FROM sub WHERE a.accmst_nAccNo = sub.no AND a.accmst_nFinYearNoFk = fy;
    END IF;
    IF upper(trim(_moredetailflag)) = 'Y' THEN
        PERFORM acc_party_save(acc, fy, _intialname, _customeraddress1, _customeraddress2, _customercity,
            _customerpostalcode, _customercountry, _customeremail, _customerphone, _customerfax,
            _customer_contact_name, _customer_is_child_parent, _customer_parrent_id);
    END IF;
    IF _notes_snarr_desc IS NOT NULL THEN
        PERFORM acc_note_save(acc, fy, _notes_snarr_desc);
    END IF;
    RETURN acc;
END $$;

-- AccountDelete (clsCOA.returnResultDeleteAcct): deletes account _accid of year _finyearid with
-- its ACCBAL rows, note, supplier/customer details, narrations and bank instructions.
-- Result codes:  1 deleted
--                0 no such account
--               -1 it has sub-accounts
--               -2 it has postings (POSTNG, open items in AS_AllocateAmount or ACCBAL totals)
--               -3 it has an opening balance
-- _caseflag (G/A) is accepted for the caller's sake; the account's own flag decides.
CREATE OR REPLACE FUNCTION AccountDelete(_accid text DEFAULT NULL, _caseflag text DEFAULT NULL,
                                         _finyearid text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    acc integer := fn_num(_accid, -1)::integer;
    fy  integer := fn_finyearid(_finyearid);
    cur ACCMST%ROWTYPE;
BEGIN
    SELECT * INTO cur FROM ACCMST WHERE accmst_nAccNo = acc AND accmst_nFinYearNoFk = fy;
    IF NOT FOUND THEN
        RETURN 0;
    ELSIF EXISTS (SELECT 1 FROM ACCMST WHERE accmst_nGrpNo = acc AND accmst_nFinYearNoFk = fy) THEN
        RETURN -1;
    ELSIF EXISTS (SELECT 1 FROM POSTNG WHERE postng_nAccNo = acc AND postng_nFinYearNoFk = fy)
       OR EXISTS (SELECT 1 FROM AS_AllocateAmount WHERE Asa_nAccNo = acc AND Asa_nFinYearNoFk = fy)
       OR EXISTS (SELECT 1 FROM ACCBAL WHERE accbal_nAccNo = acc AND accbal_nFinYearNoFk = fy
                  AND (accbal_dTotMonthDr <> 0 OR accbal_dTotMonthCr <> 0)) THEN
        RETURN -2;
    ELSIF cur.accmst_dCurrOpnBal <> 0 THEN
        RETURN -3;
    END IF;
    DELETE FROM ACCBAL WHERE accbal_nAccNo = acc AND accbal_nFinYearNoFk = fy;
    DELETE FROM TRANSNOTES WHERE notes_lDocId = 0 AND notes_lAcctId = acc AND notes_nFinYearIdFk = fy;
    DELETE FROM OACS_SupplierCustomerInfo WHERE CustomerAccId = acc AND Customer_nFinYearFk = fy;
    DELETE FROM NARRATION WHERE Narration_IAcctId = acc;
    DELETE FROM BANKINSTRUCTION WHERE BankInstructions_IAcctId = acc;
    DELETE FROM ACCMST WHERE accmst_nAccNo = acc AND accmst_nFinYearNoFk = fy;
    RETURN 1;
END $$;

-- ProductInsert (clsItemSetup_Add.SaveData): a new item in year _finyearid: its name and
-- description in NARMST, its opening stock, minimum quantity, rates, units and accounts in ITMMST
-- (every value arrives as text; '' and the page's "not set" value -1000 count as 0; a unit or
-- account 0, none, is stored as 0). Quotes doubled by the page are undone.
-- Returns the new item code (max + 1 within the year); 0 when the name is empty or already used.
CREATE OR REPLACE FUNCTION ProductInsert(
    _item_name text DEFAULT NULL, _description text DEFAULT NULL, _openqty text DEFAULT NULL,
    _openval text DEFAULT NULL, _minqty text DEFAULT NULL, _purrate text DEFAULT NULL,
    _purunit text DEFAULT NULL, _puracc text DEFAULT NULL, _salesrate text DEFAULT NULL,
    _salesunit text DEFAULT NULL, _salesacc text DEFAULT NULL, _currdate text DEFAULT NULL,
    _passfinyear text DEFAULT NULL, _passenddate text DEFAULT NULL, _finyearid text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    fy   integer := fn_finyearid(_finyearid);
    nm   text := trim(fn_unescape(_item_name));
    code integer;
BEGIN
    IF coalesce(nm, '') = '' THEN
        RETURN 0;
    END IF;
    PERFORM pg_advisory_xact_lock(hashtext(current_schema() || '.narmst'));
    IF EXISTS (SELECT 1 FROM NARMST WHERE narmst_nFinYearNoFk = fy AND lower(narmst_sItemName) = lower(nm)) THEN
        RETURN 0;
    END IF;
    SELECT coalesce(max(narmst_sItemCode), 0) + 1 INTO code FROM NARMST WHERE narmst_nFinYearNoFk = fy;
    INSERT INTO NARMST (narmst_sItemCode, narmst_sItemName, narmst_sItemNarrDesc, narmst_nFinYearNoFk)
    VALUES (code, nm, fn_unescape(_description), fy);
    INSERT INTO ITMMST (itmmst_nItemCode, itmmst_dOpnBalQty, itmmst_dOpnBalVal, itmmst_dMinQty,
        itmmst_dPurRate, itmmst_sPurUnit, itmmst_nPurAccNo, itmmst_dSaleRate, itmmst_sSaleUnit,
        itmmst_nSaleAccNo, itmmst_dTotPurQty, itmmst_dTotSalesQty, itmmst_nFinYearNoFk)
    VALUES (code,
        fn_num(nullif(trim(_openqty), '-1000'))::integer, fn_num(nullif(trim(_openval), '-1000')),
        fn_num(nullif(trim(_minqty), '-1000'))::integer, fn_num(nullif(trim(_purrate), '-1000')),
        fn_num(nullif(trim(_purunit), '-1000'))::integer,
        fn_num(nullif(trim(_puracc), '-1000'))::integer,
        fn_num(nullif(trim(_salesrate), '-1000')),
        fn_num(nullif(trim(_salesunit), '-1000'))::integer,
        fn_num(nullif(trim(_salesacc), '-1000'))::integer,
        0, 0, fy);
    RETURN code;
END $$;

-- ModifyProductInsert (clsItemSetup_Add.SaveDataEdit): changes item _itemid of year _finyearid
-- (same values as ProductInsert; its purchased and sold quantities stay).
-- Returns the item code; 0 when the item does not exist or the name is empty or used by another item.
CREATE OR REPLACE FUNCTION ModifyProductInsert(
    _itemid integer DEFAULT NULL, _item_name text DEFAULT NULL, _description text DEFAULT NULL,
    _openqty text DEFAULT NULL, _openval text DEFAULT NULL, _minqty text DEFAULT NULL,
    _purrate text DEFAULT NULL, _purunit text DEFAULT NULL, _puracc text DEFAULT NULL,
    _salesrate text DEFAULT NULL, _salesunit text DEFAULT NULL, _salesacc text DEFAULT NULL,
    _finyearid integer DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    fy integer := fn_finyearid(_finyearid::text);
    nm text := trim(_item_name);
BEGIN
    IF coalesce(nm, '') = ''
       OR NOT EXISTS (SELECT 1 FROM NARMST WHERE narmst_sItemCode = _itemid AND narmst_nFinYearNoFk = fy)
       OR EXISTS (SELECT 1 FROM NARMST WHERE narmst_nFinYearNoFk = fy AND narmst_sItemCode <> _itemid
                  AND lower(narmst_sItemName) = lower(nm)) THEN
        RETURN 0;
    END IF;
    UPDATE NARMST SET narmst_sItemName = nm, narmst_sItemNarrDesc = fn_unescape(_description)
    WHERE narmst_sItemCode = _itemid AND narmst_nFinYearNoFk = fy;
    INSERT INTO ITMMST (itmmst_nItemCode, itmmst_nFinYearNoFk) VALUES (_itemid, fy)
    ON CONFLICT DO NOTHING;
    UPDATE ITMMST SET
        itmmst_dOpnBalQty = fn_num(nullif(trim(_openqty), '-1000'))::integer,
        itmmst_dOpnBalVal = fn_num(nullif(trim(_openval), '-1000')),
        itmmst_dMinQty    = fn_num(nullif(trim(_minqty), '-1000'))::integer,
        itmmst_dPurRate   = fn_num(nullif(trim(_purrate), '-1000')),
        itmmst_sPurUnit   = fn_num(nullif(trim(_purunit), '-1000'))::integer,
        itmmst_nPurAccNo  = fn_num(nullif(trim(_puracc), '-1000'))::integer,
        itmmst_dSaleRate  = fn_num(nullif(trim(_salesrate), '-1000')),
        itmmst_sSaleUnit  = fn_num(nullif(trim(_salesunit), '-1000'))::integer,
        itmmst_nSaleAccNo = fn_num(nullif(trim(_salesacc), '-1000'))::integer
    WHERE itmmst_nItemCode = _itemid AND itmmst_nFinYearNoFk = fy;
    RETURN _itemid;
END $$;

-- DelteProductInsert (clsItemSetup_Add.Delete): deletes item _itemid of year _finyearid.
-- Returns 1 deleted; 0 no such item; -2 it has stock movements (purchased/sold quantities or
-- invoice lines).
CREATE OR REPLACE FUNCTION DelteProductInsert(_itemid integer DEFAULT NULL, _finyearid integer DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    fy integer := fn_finyearid(_finyearid::text);
BEGIN
    IF NOT EXISTS (SELECT 1 FROM NARMST WHERE narmst_sItemCode = _itemid AND narmst_nFinYearNoFk = fy) THEN
        RETURN 0;
    ELSIF EXISTS (SELECT 1 FROM ITMMST WHERE itmmst_nItemCode = _itemid AND itmmst_nFinYearNoFk = fy
                  AND (itmmst_dTotPurQty <> 0 OR itmmst_dTotSalesQty <> 0))
       OR EXISTS (SELECT 1 FROM INVDTL WHERE invdtl_nItemCode = _itemid AND invdtl_nFinYearNoFk = fy) THEN
        RETURN -2;
    END IF;
    DELETE FROM ITMMST WHERE itmmst_nItemCode = _itemid AND itmmst_nFinYearNoFk = fy;
    DELETE FROM NARMST WHERE narmst_sItemCode = _itemid AND narmst_nFinYearNoFk = fy;
    RETURN 1;
END $$;

-- ps_Narration_Add_Update_Delete (clsDataGridEditing): _calltype 1 the ledgers of year _finyrid
-- for the new row's dropdown (accmst_sAccName, accmst_nAccNo, by name); 2 a new narration;
-- 3 change narration _narrationid; 4 delete it. Marking a narration default clears the default
-- of the account's other narrations. 2-4 return no rows.
CREATE OR REPLACE FUNCTION ps_Narration_Add_Update_Delete(
    _calltype integer DEFAULT NULL, _finyrid text DEFAULT NULL, _narrationid integer DEFAULT NULL,
    _narrationdesc text DEFAULT NULL, _defualtnarration boolean DEFAULT NULL,
    _narration_iacctid integer DEFAULT NULL)
RETURNS TABLE (accmst_sAccName varchar, accmst_nAccNo integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    id integer := _narrationid;
BEGIN
    IF _calltype = 1 THEN
        RETURN QUERY SELECT a.accmst_sAccName, a.accmst_nAccNo FROM ACCMST a
            WHERE a.accmst_cAccGrpFlg = 'A' AND a.accmst_nFinYearNoFk = fn_finyearid(_finyrid)
            ORDER BY a.accmst_sAccName;
    ELSIF _calltype = 2 THEN
        INSERT INTO NARRATION (NarrationDesc, DefualtNarration, Narration_IAcctId)
        VALUES (coalesce(_narrationdesc, ''), coalesce(_defualtnarration, false), _narration_iacctid)
        RETURNING NarrationId INTO id;
    ELSIF _calltype = 3 THEN
        UPDATE NARRATION SET NarrationDesc = coalesce(_narrationdesc, ''),
            DefualtNarration = coalesce(_defualtnarration, false),
            Narration_IAcctId = coalesce(_narration_iacctid, Narration_IAcctId)
        WHERE NarrationId = id;
    ELSIF _calltype = 4 THEN
        DELETE FROM NARRATION WHERE NarrationId = id;
    END IF;
    IF _calltype IN (2, 3) AND _defualtnarration THEN
        UPDATE NARRATION n SET DefualtNarration = false
        WHERE n.NarrationId <> id
          AND n.Narration_IAcctId = (SELECT m.Narration_IAcctId FROM NARRATION m WHERE m.NarrationId = id);
    END IF;
END $$;

-- ps_Bank_Instruction_Add_Update_Delete (clsDataGridEditing): _calltype 1 the bank ledgers (type
-- B) of year _finyrid for the dropdown (accmst_sAccName, accmst_nAccNo); 2 a new instruction;
-- 3 change instruction _bankinstructinidpk; 4 delete it. A default instruction clears the default
-- of the account's others. 2-4 return no rows.
CREATE OR REPLACE FUNCTION ps_Bank_Instruction_Add_Update_Delete(
    _calltype integer DEFAULT NULL, _finyrid text DEFAULT NULL,
    _bankinstructinidpk integer DEFAULT NULL, _bankinstructions text DEFAULT NULL,
    _defualtinstructions boolean DEFAULT NULL, _bankinstructions_iacctid integer DEFAULT NULL)
RETURNS TABLE (accmst_sAccName varchar, accmst_nAccNo integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    id integer := _bankinstructinidpk;
BEGIN
    IF _calltype = 1 THEN
        RETURN QUERY SELECT a.accmst_sAccName, a.accmst_nAccNo FROM ACCMST a
            WHERE a.accmst_cAccGrpFlg = 'A' AND a.accmst_cLdgType = 'B'
              AND a.accmst_nFinYearNoFk = fn_finyearid(_finyrid)
            ORDER BY a.accmst_sAccName;
    ELSIF _calltype = 2 THEN
        INSERT INTO BANKINSTRUCTION (BankInstructions, DefualtInstructions, BankInstructions_IAcctId)
        VALUES (coalesce(_bankinstructions, ''), coalesce(_defualtinstructions, false), _bankinstructions_iacctid)
        RETURNING BankInstructinIdPk INTO id;
    ELSIF _calltype = 3 THEN
        UPDATE BANKINSTRUCTION SET BankInstructions = coalesce(_bankinstructions, ''),
            DefualtInstructions = coalesce(_defualtinstructions, false),
            BankInstructions_IAcctId = coalesce(_bankinstructions_iacctid, BankInstructions_IAcctId)
        WHERE BankInstructinIdPk = id;
    ELSIF _calltype = 4 THEN
        DELETE FROM BANKINSTRUCTION WHERE BankInstructinIdPk = id;
    END IF;
    IF _calltype IN (2, 3) AND _defualtinstructions THEN
        UPDATE BANKINSTRUCTION b SET DefualtInstructions = false
        WHERE b.BankInstructinIdPk <> id
          AND b.BankInstructions_IAcctId = (SELECT c.BankInstructions_IAcctId FROM BANKINSTRUCTION c
                                            WHERE c.BankInstructinIdPk = id);
    END IF;
END $$;

-- ps_User_Info_Add_Update_Delete (clsDataGridEditing): the logins (oacs.aSTormeTor) of this
-- company database (LgDBName = current_schema(), case-insensitive).
--   _calltype 1 the ledgers of year _finyrid (accmst_sAccName, accmst_nAccNo), as the grid asks;
--   3 renames login _lgusernamehid to _lgusername (and an employee's UserName);
--   4 deletes login _lgusername.
-- A name already used by any login raises an error (the logins' unique index).
CREATE OR REPLACE FUNCTION ps_User_Info_Add_Update_Delete(
    _calltype integer DEFAULT NULL, _finyrid text DEFAULT NULL, _lgusername text DEFAULT NULL,
    _lgusernamehid text DEFAULT NULL)
RETURNS TABLE (accmst_sAccName varchar, accmst_nAccNo integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    db  text := current_schema();
    nm  text := trim(_lgusername);
BEGIN
    IF _calltype = 1 THEN
        RETURN QUERY SELECT a.accmst_sAccName, a.accmst_nAccNo FROM ACCMST a
            WHERE a.accmst_cAccGrpFlg = 'A' AND a.accmst_nFinYearNoFk = fn_finyearid(_finyrid)
            ORDER BY a.accmst_sAccName;
    ELSIF _calltype = 3 THEN
        UPDATE oacs.aSTormeTor l SET LgUsername = nm
        WHERE lower(l.LgUsername) = lower(trim(_lgusernamehid)) AND lower(l.LgDBName) = db;
        UPDATE EMPLOYEE e SET UserName = nm WHERE lower(e.UserName) = lower(trim(_lgusernamehid));
    ELSIF _calltype = 4 THEN
        DELETE FROM oacs.aSTormeTor l WHERE lower(l.LgUsername) = lower(nm) AND lower(l.LgDBName) = db;
        UPDATE EMPLOYEE e SET UserName = NULL WHERE lower(e.UserName) = lower(nm);
    END IF;
END $$;

-- PAYROLL_EMPLOYEE (clsProfileMgmt): one row whose first column, result, is the outcome.
--   _choice 0: a new employee (_employeeid; empty: the next EMPnnnn); result 1, 0 when the id exists
--     (the row also carries the employee's columns, so EmployeeId gives a generated id).
--   _choice 1: changes employee _employeeid and saves its login in oacs.aSTormeTor: user name
--     _usernm, password _userpwd (stored as given), LgDBName _db, category 1, linked by
--     LgEmployeeId; result 1, 0 when the employee does not exist or the user name belongs to
--     another login. An empty _usernm leaves the login alone.
--   _choice 2: the employee's row (result 1 and the EMPLOYEE columns); no row when unknown.
CREATE OR REPLACE FUNCTION PAYROLL_EMPLOYEE(
    _choice integer DEFAULT NULL, _employeeid text DEFAULT NULL, _employeename text DEFAULT NULL,
    _designation text DEFAULT NULL, _resaddress1 text DEFAULT NULL, _resaddress2 text DEFAULT NULL,
    _city text DEFAULT NULL, _postalcode text DEFAULT NULL, _country text DEFAULT NULL,
    _ninumber text DEFAULT NULL, _taxnumber text DEFAULT NULL, _dob text DEFAULT NULL,
    _gender text DEFAULT NULL, _martial text DEFAULT NULL, _grosssalary text DEFAULT NULL,
    _niletter text DEFAULT NULL, _doj text DEFAULT NULL, _isdirector text DEFAULT NULL,
    _db text DEFAULT NULL, _usernm text DEFAULT NULL, _nfinyearnofk text DEFAULT NULL,
    _userpwd text DEFAULT NULL)
RETURNS TABLE (result integer, EmployeeId varchar, EmployeeName varchar, Designation varchar,
    ResAddress1 varchar, ResAddress2 varchar, City varchar, PostalCode varchar, Country varchar,
    NINumber varchar, TaxNumber varchar, DOB varchar, Gender varchar, Marital varchar,
    GrossSalary numeric, NILetter varchar, DOJ varchar, IsDirector varchar, UserName varchar)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    id  text := trim(_employeeid);
    usr text := trim(_usernm);
    db  text := coalesce(nullif(trim(_db), ''), upper(current_schema()));
    res integer := 0;
    old text;
    lg  integer;
BEGIN
    IF _choice = 2 THEN
        RETURN QUERY SELECT 1, e.* FROM EMPLOYEE e WHERE e.EmployeeId = id;
        RETURN;
    ELSIF _choice = 0 THEN
        PERFORM pg_advisory_xact_lock(hashtext(current_schema() || '.employee'));
        IF coalesce(id, '') = '' THEN
            SELECT 'EMP' || lpad((coalesce(max(substr(e.EmployeeId, 4)::integer), 0) + 1)::text, 4, '0') INTO id
            FROM EMPLOYEE e WHERE e.EmployeeId ~ '^EMP[0-9]+$';
        END IF;
        IF NOT EXISTS (SELECT 1 FROM EMPLOYEE e WHERE e.EmployeeId = id) THEN
            INSERT INTO EMPLOYEE (EmployeeId, EmployeeName, Designation, ResAddress1, ResAddress2, City,
                PostalCode, Country, NINumber, TaxNumber, DOB, Gender, Marital, GrossSalary, NILetter, DOJ, IsDirector)
            VALUES (id, coalesce(_employeename, ''), _designation, _resaddress1, _resaddress2, _city,
                _postalcode, _country, _ninumber, _taxnumber, _dob, _gender, _martial,
                fn_num(_grosssalary, NULL), _niletter, _doj, _isdirector);
            res := 1;
        END IF;
    ELSIF _choice = 1 THEN
        SELECT e.UserName INTO old FROM EMPLOYEE e WHERE e.EmployeeId = id;
        IF FOUND AND NOT (coalesce(usr, '') <> '' AND EXISTS (
                SELECT 1 FROM oacs.aSTormeTor l WHERE lower(l.LgUsername) = lower(usr)
                  AND NOT (lower(l.LgDBName) = lower(db)
                           AND (l.LgEmployeeId IS NOT DISTINCT FROM id OR lower(l.LgUsername) = lower(coalesce(old, '')))))) THEN
            UPDATE EMPLOYEE e SET EmployeeName = coalesce(_employeename, e.EmployeeName),
                Designation = _designation, ResAddress1 = _resaddress1, ResAddress2 = _resaddress2,
                City = _city, PostalCode = _postalcode, Country = _country, NINumber = _ninumber,
                TaxNumber = _taxnumber, DOB = _dob, Gender = _gender, Marital = _martial,
                GrossSalary = fn_num(_grosssalary, NULL), NILetter = _niletter, DOJ = _doj,
                IsDirector = _isdirector, UserName = coalesce(nullif(usr, ''), e.UserName)
            WHERE e.EmployeeId = id;
            IF coalesce(usr, '') <> '' THEN
                SELECT l.LgId INTO lg FROM oacs.aSTormeTor l
                WHERE lower(l.LgDBName) = lower(db)
                  AND (l.LgEmployeeId IS NOT DISTINCT FROM id OR lower(l.LgUsername) = lower(coalesce(old, '')))
                ORDER BY (l.LgEmployeeId IS NOT DISTINCT FROM id) DESC LIMIT 1;
                IF lg IS NULL THEN
                    INSERT INTO oacs.aSTormeTor (LgUsername, LgPassword, LgCategory, LgIsActive, LgDBName, LgCmpID, LgEmployeeId)
                    VALUES (usr, _userpwd, 1, 1, db, (SELECT c.CompanyID FROM oacs.OACS_CompanyInformation c
                                                     WHERE lower(c.CmpDBName) = lower(db)), id);
                ELSE
                    UPDATE oacs.aSTormeTor l SET LgUsername = usr, LgPassword = coalesce(_userpwd, l.LgPassword),
                        LgDBName = db, LgEmployeeId = id
                    WHERE l.LgId = lg;
                END IF;
            END IF;
            res := 1;
        END IF;
    END IF;
    -- choices 0 and 1: the result with the employee's row as it is now (NULLs when there is none)
    RETURN QUERY SELECT res, e.* FROM (SELECT 1) one LEFT JOIN EMPLOYEE e ON e.EmployeeId = id;
END $$;
