-- The main database "OACS" (schema oacs) for PostgreSQL: companies, their partners, the logins,
-- the company-database name generator, the template charts of accounts, the script tables that
-- clsCreateCompany.CreateNewDB builds a company database from, and the main database's procedures.
-- Dates of the company page are kept as the dd/mm/yyyy text it sends; a company database keeps
-- YYYYMMDD numbers.

CREATE SCHEMA IF NOT EXISTS oacs;
CREATE SCHEMA IF NOT EXISTS master;
SET search_path = oacs;

-- ---------------------------------------------------------------------------------------------
-- Tables
-- ---------------------------------------------------------------------------------------------

CREATE TABLE OACS_CompanyInformation (
    CompanyID             serial PRIMARY KEY,
    CompanyName           varchar(100) NOT NULL,
    RegisteredAddress     varchar(200),
    City                  varchar(50),
    PostalCode            varchar(20),
    IncorporationNo       varchar(30),
    DateOfIncorporation   varchar(20),
    CorporationTaxRef     varchar(30),
    PayeDisrictRef        varchar(30),
    AccountingRef         varchar(30),
    CompanyLogo           varchar(500),
    VATRegistrationNo     varchar(30),
    VATPhoneNo            varchar(30),
    FinancialYear         varchar(20),          -- dd/mm/yyyy
    FinancialYear_EndDate varchar(20),          -- dd/mm/yyyy
    TamplateID            integer,
    ConcernType           integer,
    InvoiceSuffix         varchar(20),
    InvoiceStart          integer,
    No_of_Patners         integer,
    VatRate1              numeric(9,2),
    VatRate2              numeric(9,2),
    VatRate3              numeric(9,2),
    vataplly              integer,
    PayeeScheme           integer,
    CmpDBName             varchar(20),          -- set when the company database is set up
    CountryIdFk           varchar(10),
    IsActive              integer NOT NULL DEFAULT 0,
    CreatedOn             timestamp NOT NULL DEFAULT now()
);

-- The partners (directors) of a company, in the order the page sent them.
CREATE TABLE OACS_PartnerInfo (
    PartnerId             serial PRIMARY KEY,
    CompanyFK             integer NOT NULL REFERENCES OACS_CompanyInformation,
    SortOrder             integer NOT NULL,
    ManagingFlag          varchar(10),
    PartnerShipPercentage numeric(9,2),
    FirstName             varchar(50),
    LastName              varchar(50),
    Address1              varchar(100),
    Address2              varchar(100),
    Phone                 varchar(30),
    Mobile                varchar(30),
    Fax                   varchar(30),
    Email                 varchar(100)
);

-- Logins: LgDBName names the company database (as CreateNewDB spells it, e.g. CMP1001),
-- LgCategory 0 company administrator, 1 employee; LgPassword is base64 text.
CREATE TABLE aSTormeTor (
    LgId          serial PRIMARY KEY,
    LgUsername    varchar(50) NOT NULL,
    LgPassword    varchar(200),
    LgCategory    integer NOT NULL DEFAULT 0,
    LgIsActive    integer NOT NULL DEFAULT 1,
    LgDBName      varchar(20),
    LgCmpID       integer,
    LgEmployeeId  varchar(20)
);
CREATE UNIQUE INDEX aSTormeTor_username ON aSTormeTor (lower(LgUsername));

-- The next company database's name: alphabet || LastNumber (CMP1001, CMP1002, ...).
CREATE TABLE aSLastDBName (
    AId        integer PRIMARY KEY,
    LastNumber integer NOT NULL
);
CREATE TABLE asAlphabets (
    AId      integer PRIMARY KEY,
    alphabet varchar(5) NOT NULL
);

-- Template charts of accounts: ACCMST's columns plus the template id.
CREATE TABLE OACS_TemplateMaster (
    TemplateId   integer PRIMARY KEY,
    TemplateName varchar(50) NOT NULL
);
CREATE TABLE OACS_ACCMST (
    accmst_nTemplateId   integer NOT NULL,
    accmst_nAccNo        integer NOT NULL,
    accmst_sAccName      varchar(100) NOT NULL,
    accmst_sAccShortName varchar(10),
    accmst_nLevelNo      integer NOT NULL DEFAULT 0,
    accmst_dCurrOpnBal   numeric(18,2) NOT NULL DEFAULT 0,
    accmst_cCurrBalSign  char(1) NOT NULL DEFAULT 'D',
    accmst_nGrpNo        integer NOT NULL DEFAULT 0,
    accmst_cAccGrpFlg    char(1) NOT NULL,
    accmst_cGrpType      char(1),
    accmst_cLdgType      char(1),
    accmst_nTransfer     integer NOT NULL DEFAULT 0,
    accmst_nFinYearNoFk  integer NOT NULL DEFAULT 1,
    PRIMARY KEY (accmst_nTemplateId, accmst_nAccNo, accmst_nFinYearNoFk)
);

-- The company database scripts (filled by the setup script from db/company/*.sql).
CREATE TABLE OACS_SCRIPTTABE             (Id serial PRIMARY KEY, Table_Script text);
CREATE TABLE OACS_TRIGGER_TABLE          (Id serial PRIMARY KEY, Trg_Trigger text);
CREATE TABLE OACS_VIEW_SCRIPT_TABLE      (Id serial PRIMARY KEY, View_ViewScript text);
CREATE TABLE OACS_FUNCTION_SCRIPT_TABALE (Id serial PRIMARY KEY, Udf_Function text);
CREATE TABLE OACS_PROCEDURE_SCRIPT_TABLE (Id serial PRIMARY KEY, Prc_Procedure text);

-- ---------------------------------------------------------------------------------------------
-- Seed rows
-- ---------------------------------------------------------------------------------------------

INSERT INTO aSLastDBName (AId, LastNumber) VALUES (1, 1001);
INSERT INTO asAlphabets (AId, alphabet) VALUES (1, 'CMP');

INSERT INTO OACS_TemplateMaster (TemplateId, TemplateName) VALUES (1, 'Standard');

-- Template 1. Groups: 1-4 the roots, the rest sub-groups; ledgers (A) with their ledger types:
-- B bank, M cash, C customer, S supplier, D general. Account 7 (Profit and Loss Account) is kept
-- by the system and left out of the bank/cash journal's account lists; 82 is the VAT ledger.
INSERT INTO OACS_ACCMST (accmst_nTemplateId, accmst_nAccNo, accmst_sAccName, accmst_sAccShortName,
        accmst_nLevelNo, accmst_cCurrBalSign, accmst_nGrpNo, accmst_cAccGrpFlg, accmst_cGrpType,
        accmst_cLdgType, accmst_nFinYearNoFk) VALUES
    (1,  1, 'Assets',                 'ASSETS',     1, 'D',  0, 'G', 'A', NULL, 1),
    (1,  2, 'Liabilities',            'LIABILITIE', 1, 'C',  0, 'G', 'L', NULL, 1),
    (1,  3, 'Income',                 'INCOME',     1, 'D',  0, 'G', 'I', NULL, 1),
    (1,  4, 'Expenses',               'EXPENSES',   1, 'C',  0, 'G', 'E', NULL, 1),
    (1,  5, 'Capital and Reserves',   'CAPITALAND', 2, 'C',  2, 'G', 'L', NULL, 1),
    (1,  6, 'Capital Account',        'CAPITALACC', 3, 'C',  5, 'A', 'L', 'D',  1),
    (1,  7, 'Profit and Loss Account','PROFITANDL', 3, 'C',  5, 'A', 'L', 'D',  1),
    (1,  8, 'Current Assets',         'CURRENTASS', 2, 'D',  1, 'G', 'A', NULL, 1),
    (1,  9, 'Bank Accounts',          'BANKACCOUN', 3, 'D',  8, 'G', 'A', NULL, 1),
    (1, 10, 'Bank Current Account',   'BANKCURREN', 4, 'D',  9, 'A', 'A', 'B',  1),
    (1, 11, 'Cash',                   'CASH',       3, 'D',  8, 'G', 'A', NULL, 1),
    (1, 12, 'Cash in Hand',           'CASHINHAND', 4, 'D', 11, 'A', 'A', 'M',  1),
    (1, 13, 'Sundry Debtors',         'SUNDRYDEBT', 3, 'D',  8, 'G', 'A', NULL, 1),
    (1, 14, 'Stock in Hand',          'STOCKINHAN', 3, 'D',  8, 'A', 'A', 'D',  1),
    (1, 15, 'Fixed Assets',           'FIXEDASSET', 2, 'D',  1, 'G', 'A', NULL, 1),
    (1, 16, 'Furniture and Equipment','FURNITUREA', 3, 'D', 15, 'A', 'A', 'D',  1),
    (1, 17, 'Current Liabilities',    'CURRENTLIA', 2, 'C',  2, 'G', 'L', NULL, 1),
    (1, 18, 'Sundry Creditors',       'SUNDRYCRED', 3, 'C', 17, 'G', 'L', NULL, 1),
    (1, 19, 'Duties and Taxes',       'DUTIESANDT', 3, 'C', 17, 'G', 'L', NULL, 1),
    (1, 20, 'Sales',                  'SALES',      2, 'D',  3, 'G', 'I', NULL, 1),
    (1, 21, 'Sales Account',          'SALESACCOU', 3, 'C', 20, 'A', 'I', 'D',  1),
    (1, 22, 'Other Income',           'OTHERINCOM', 2, 'D',  3, 'G', 'I', NULL, 1),
    (1, 23, 'Interest Received',      'INTERESTRE', 3, 'C', 22, 'A', 'I', 'D',  1),
    (1, 24, 'Purchases',              'PURCHASES',  2, 'C',  4, 'G', 'E', NULL, 1),
    (1, 25, 'Purchase Account',       'PURCHASEAC', 3, 'D', 24, 'A', 'E', 'D',  1),
    (1, 26, 'Indirect Expenses',      'INDIRECTEX', 2, 'C',  4, 'G', 'E', NULL, 1),
    (1, 27, 'Salaries',               'SALARIES',   3, 'D', 26, 'A', 'E', 'D',  1),
    (1, 28, 'Rent',                   'RENT',       3, 'D', 26, 'A', 'E', 'D',  1),
    (1, 29, 'Bank Charges',           'BANKCHARGE', 3, 'D', 26, 'A', 'E', 'D',  1),
    (1, 30, 'Office Expenses',        'OFFICEEXPE', 3, 'D', 26, 'A', 'E', 'D',  1),
    (1, 82, 'VAT Account',            'VATACCOUNT', 4, 'C', 19, 'A', 'L', 'D',  1);

-- ---------------------------------------------------------------------------------------------
-- Procedures
-- ---------------------------------------------------------------------------------------------

-- CompanyPersonalDetails: saves a company and its partners.
--   _choice '1' new company, '2' update of company _cmpid (its partners are replaced).
--   The partner fields arrive as lists joined by '!!!' (one entry per partner, same order);
--   a partner with neither first nor last name is skipped.
--   Returns the company id; 0 when the name is empty or _cmpid names no company.
CREATE OR REPLACE FUNCTION oacs.CompanyPersonalDetails(
    _choice text DEFAULT NULL, _cmpid text DEFAULT NULL,
    _financialyear text DEFAULT NULL, _endfinancialyear text DEFAULT NULL,
    _tmpid integer DEFAULT NULL, _concerntype integer DEFAULT NULL,
    _companyname text DEFAULT NULL, _registeredaddress text DEFAULT NULL,
    _city text DEFAULT NULL, _postalcode text DEFAULT NULL, _companylogo text DEFAULT NULL,
    _payeescheme integer DEFAULT NULL, _incorporationno text DEFAULT NULL,
    _incorporationdate text DEFAULT NULL, _corporationtaxref text DEFAULT NULL,
    _payedistrictref text DEFAULT NULL, _accountingref text DEFAULT NULL,
    _vataplly integer DEFAULT NULL, _vatregistrationno text DEFAULT NULL, _vatphone text DEFAULT NULL,
    _vatrate1 numeric DEFAULT NULL, _vatrate2 numeric DEFAULT NULL, _vatrate3 numeric DEFAULT NULL,
    _no_of_patners integer DEFAULT NULL, _managingflag text DEFAULT NULL,
    _partnershippercentage text DEFAULT NULL, _lastname text DEFAULT NULL,
    _firstname text DEFAULT NULL, _address1 text DEFAULT NULL, _address2 text DEFAULT NULL,
    _phone text DEFAULT NULL, _mobile text DEFAULT NULL, _fax text DEFAULT NULL,
    _email text DEFAULT NULL, _invoicesuffix text DEFAULT NULL, _invoicestart text DEFAULT NULL,
    _countryidfk text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    cmp integer;
    n   integer;
    i   integer;
    pct text;
BEGIN
    IF coalesce(trim(_companyname), '') = '' THEN
        RETURN 0;
    END IF;
    IF trim(_choice) = '2' THEN
        cmp := CASE WHEN trim(_cmpid) ~ '^[0-9]+$' THEN trim(_cmpid)::integer END;
        UPDATE oacs.OACS_CompanyInformation SET
            CompanyName = _companyname, RegisteredAddress = _registeredaddress, City = _city,
            PostalCode = _postalcode, IncorporationNo = _incorporationno,
            DateOfIncorporation = _incorporationdate, CorporationTaxRef = _corporationtaxref,
            PayeDisrictRef = _payedistrictref, AccountingRef = _accountingref,
            CompanyLogo = coalesce(nullif(_companylogo, ''), CompanyLogo),
            VATRegistrationNo = _vatregistrationno, VATPhoneNo = _vatphone,
            FinancialYear = _financialyear, FinancialYear_EndDate = _endfinancialyear,
            TamplateID = _tmpid, ConcernType = _concerntype, InvoiceSuffix = _invoicesuffix,
            InvoiceStart = CASE WHEN trim(_invoicestart) ~ '^[0-9]+$' THEN trim(_invoicestart)::integer END,
            No_of_Patners = _no_of_patners, VatRate1 = _vatrate1, VatRate2 = _vatrate2,
            VatRate3 = _vatrate3, vataplly = _vataplly, PayeeScheme = _payeescheme,
            CountryIdFk = _countryidfk
        WHERE CompanyID = cmp;
        IF NOT FOUND THEN
            RETURN 0;
        END IF;
        DELETE FROM oacs.OACS_PartnerInfo WHERE CompanyFK = cmp;
    ELSE
        INSERT INTO oacs.OACS_CompanyInformation (CompanyName, RegisteredAddress, City, PostalCode,
            IncorporationNo, DateOfIncorporation, CorporationTaxRef, PayeDisrictRef, AccountingRef,
            CompanyLogo, VATRegistrationNo, VATPhoneNo, FinancialYear, FinancialYear_EndDate,
            TamplateID, ConcernType, InvoiceSuffix, InvoiceStart, No_of_Patners, VatRate1, VatRate2,
            VatRate3, vataplly, PayeeScheme, CountryIdFk)
        VALUES (_companyname, _registeredaddress, _city, _postalcode, _incorporationno,
            _incorporationdate, _corporationtaxref, _payedistrictref, _accountingref, _companylogo,
            _vatregistrationno, _vatphone, _financialyear, _endfinancialyear, _tmpid, _concerntype,
            _invoicesuffix,
            CASE WHEN trim(_invoicestart) ~ '^[0-9]+$' THEN trim(_invoicestart)::integer END,
            _no_of_patners, _vatrate1, _vatrate2, _vatrate3, _vataplly, _payeescheme, _countryidfk)
        RETURNING CompanyID INTO cmp;
    END IF;

    -- one entry per '!!!'-separated piece of the longest list
    n := 1 + greatest(
        (length(coalesce(_firstname, '')) - length(replace(coalesce(_firstname, ''), '!!!', ''))) / 3,
        (length(coalesce(_lastname, ''))  - length(replace(coalesce(_lastname, ''),  '!!!', ''))) / 3);
    FOR i IN 1 .. n LOOP
        IF trim(split_part(coalesce(_firstname, ''), '!!!', i)) <> ''
           OR trim(split_part(coalesce(_lastname, ''), '!!!', i)) <> '' THEN
            pct := trim(split_part(coalesce(_partnershippercentage, ''), '!!!', i));
            INSERT INTO oacs.OACS_PartnerInfo (CompanyFK, SortOrder, ManagingFlag, PartnerShipPercentage,
                FirstName, LastName, Address1, Address2, Phone, Mobile, Fax, Email)
            VALUES (cmp, i, trim(split_part(coalesce(_managingflag, ''), '!!!', i)),
                CASE WHEN pct ~ '^[0-9]+(\.[0-9]*)?$' THEN pct::numeric END,
                trim(split_part(coalesce(_firstname, ''), '!!!', i)),
                trim(split_part(coalesce(_lastname, ''), '!!!', i)),
                trim(split_part(coalesce(_address1, ''), '!!!', i)),
                trim(split_part(coalesce(_address2, ''), '!!!', i)),
                trim(split_part(coalesce(_phone, ''), '!!!', i)),
                trim(split_part(coalesce(_mobile, ''), '!!!', i)),
                trim(split_part(coalesce(_fax, ''), '!!!', i)),
                trim(split_part(coalesce(_email, ''), '!!!', i)));
        END IF;
    END LOOP;
    RETURN cmp;
END $$;

-- psPersonalInfo: the partners of company _companyfk in the order they were saved; with
-- _manageflag given (not empty) only those whose ManagingFlag equals it (case-insensitive).
CREATE OR REPLACE FUNCTION oacs.psPersonalInfo(_companyfk text DEFAULT NULL, _manageflag text DEFAULT NULL)
RETURNS SETOF oacs.OACS_PartnerInfo LANGUAGE sql STABLE AS $$
    SELECT p.* FROM oacs.OACS_PartnerInfo p
    WHERE p.CompanyFK::text = trim(_companyfk)
      AND (coalesce(trim(_manageflag), '') = '' OR upper(p.ManagingFlag) = upper(trim(_manageflag)))
    ORDER BY p.SortOrder, p.PartnerId;
$$;

-- CompanyActivateDelete: _choice 3 sets up a new company database _dbname (its schema already
-- holds the company tables, functions and procedures) for company _cmpid:
--   FINYEAR _finyearid from _finyear/_finenddate (YYYYMMDD), the accounts of template _tid
--   (template 1 when _tid has none) into ACCMST with an ACCBAL row per ledger per month end,
--   CmpDBName/IsActive on the company row, and the name generator moved on (LastNumber + 1).
-- Returns 1 on success; 0 when the schema is missing, the dates are bad, the database already
-- has accounts for that year, or _choice is not 3.
CREATE OR REPLACE FUNCTION oacs.CompanyActivateDelete(
    _choice text DEFAULT NULL, _finyear text DEFAULT NULL, _finenddate text DEFAULT NULL,
    _finyearid integer DEFAULT NULL, _dbname text DEFAULT NULL, _tid integer DEFAULT NULL,
    _cmpid text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    s    text := lower(trim(_dbname));
    fy   integer := coalesce(nullif(_finyearid, 0), 1);
    tid  integer := _tid;
    d1   date;
    d2   date;
    cnt  integer;
BEGIN
    IF trim(_choice) IS DISTINCT FROM '3' OR s IS NULL
       OR NOT EXISTS (SELECT 1 FROM pg_namespace WHERE nspname = s) THEN
        RETURN 0;
    END IF;
    IF trim(_finyear) !~ '^[0-9]{8}$' OR trim(_finenddate) !~ '^[0-9]{8}$' THEN
        RETURN 0;
    END IF;
    d1 := to_date(trim(_finyear), 'YYYYMMDD');
    d2 := to_date(trim(_finenddate), 'YYYYMMDD');
    IF d2 < d1 THEN
        RETURN 0;
    END IF;
    EXECUTE format('SELECT count(*) FROM %I.accmst WHERE accmst_nFinYearNoFk = $1', s) INTO cnt USING fy;
    IF cnt > 0 THEN
        RETURN 0;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM oacs.OACS_ACCMST WHERE accmst_nTemplateId = tid) THEN
        tid := 1;
    END IF;

    EXECUTE format('INSERT INTO %I.finyear (finyear_nFinYearNo, finyear_lStartDt, finyear_lEndDt)
                    VALUES ($1, $2, $3) ON CONFLICT (finyear_nFinYearNo) DO UPDATE
                    SET finyear_lStartDt = EXCLUDED.finyear_lStartDt, finyear_lEndDt = EXCLUDED.finyear_lEndDt', s)
        USING fy, trim(_finyear)::integer, trim(_finenddate)::integer;

    EXECUTE format('INSERT INTO %I.accmst (accmst_nAccNo, accmst_sAccName, accmst_sAccShortName,
                        accmst_nLevelNo, accmst_dCurrOpnBal, accmst_cCurrBalSign, accmst_nGrpNo,
                        accmst_cAccGrpFlg, accmst_cGrpType, accmst_cLdgType, accmst_nTransfer,
                        accmst_nFinYearNoFk)
                    SELECT DISTINCT ON (t.accmst_nAccNo) t.accmst_nAccNo, t.accmst_sAccName,
                        t.accmst_sAccShortName, t.accmst_nLevelNo, t.accmst_dCurrOpnBal,
                        t.accmst_cCurrBalSign, t.accmst_nGrpNo, t.accmst_cAccGrpFlg,
                        t.accmst_cGrpType, t.accmst_cLdgType, 0, $2
                    FROM oacs.OACS_ACCMST t WHERE t.accmst_nTemplateId = $1
                    ORDER BY t.accmst_nAccNo, t.accmst_nFinYearNoFk', s)
        USING tid, fy;

    EXECUTE format('INSERT INTO %I.accbal (accbal_nAccNo, accbal_lMonthEndDt, accbal_dTotMonthDr,
                        accbal_dTotMonthCr, accbal_nFinYearNoFk)
                    SELECT a.accmst_nAccNo,
                        to_char(m + interval ''1 month - 1 day'', ''YYYYMMDD'')::integer, 0, 0, $1
                    FROM %I.accmst a
                    CROSS JOIN generate_series(date_trunc(''month'', $2::date),
                                               date_trunc(''month'', $3::date), interval ''1 month'') m
                    WHERE a.accmst_cAccGrpFlg = ''A'' AND a.accmst_nFinYearNoFk = $1
                    ON CONFLICT DO NOTHING', s, s)
        USING fy, d1, d2;

    UPDATE oacs.OACS_CompanyInformation SET CmpDBName = trim(_dbname), IsActive = 1
    WHERE CompanyID::text = trim(_cmpid);
    UPDATE oacs.aSLastDBName SET LastNumber = LastNumber + 1;
    RETURN 1;
END $$;

-- CompanyGeneratePassword: one row (e-mail of the company's managing partner - the first partner
-- when none is marked managing -, a new login name not yet in aSTormeTor), made of the company's
-- name (letters and digits, up to 8) and a number; _cmpname (the database name) when the name
-- has no letters or digits. No row when company _cmpid does not exist.
CREATE OR REPLACE FUNCTION oacs.CompanyGeneratePassword(_cmpid text DEFAULT NULL, _cmpname text DEFAULT NULL)
RETURNS TABLE (email varchar, loginname varchar) LANGUAGE plpgsql AS $$
DECLARE
    cname text;
    base  text;
    cand  text;
    k     integer := 0;
BEGIN
    SELECT c.CompanyName INTO cname FROM oacs.OACS_CompanyInformation c WHERE c.CompanyID::text = trim(_cmpid);
    IF NOT FOUND THEN
        RETURN;
    END IF;
    base := left(lower(regexp_replace(coalesce(cname, ''), '[^A-Za-z0-9]', '', 'g')), 8);
    IF base = '' THEN
        base := lower(regexp_replace(coalesce(_cmpname, 'user'), '[^A-Za-z0-9]', '', 'g'));
    END IF;
    cand := base || trim(_cmpid);
    WHILE EXISTS (SELECT 1 FROM oacs.aSTormeTor l WHERE lower(l.LgUsername) = cand) LOOP
        k := k + 1;
        cand := base || trim(_cmpid) || k;
    END LOOP;
    RETURN QUERY
        SELECT (SELECT p.Email FROM oacs.OACS_PartnerInfo p WHERE p.CompanyFK::text = trim(_cmpid)
                ORDER BY (upper(coalesce(p.ManagingFlag, '')) IN ('Y', 'YES', '1', 'TRUE', 'T', 'M')) DESC,
                         p.SortOrder LIMIT 1),
               cand::varchar;
END $$;

-- OACS_updateAccounts: deletes template account _accid of template _tmpid (main database).
--   _choice 1: the account alone, refused when it is a group with sub-accounts;
--   _choice 2: the account with all its sub-accounts.
-- One row, one column: 1 deleted, -1 has sub-accounts (choice 1), 0 not found / bad choice.
CREATE OR REPLACE FUNCTION oacs.OACS_updateAccounts(_accid text DEFAULT NULL, _tmpid text DEFAULT NULL,
                                                    _choice integer DEFAULT NULL)
RETURNS TABLE (result integer) LANGUAGE plpgsql AS $$
DECLARE
    acc integer := CASE WHEN trim(_accid) ~ '^[0-9]+$' THEN trim(_accid)::integer END;
    tid integer := CASE WHEN trim(_tmpid) ~ '^[0-9]+$' THEN trim(_tmpid)::integer END;
BEGIN
    IF acc IS NULL OR NOT EXISTS (SELECT 1 FROM oacs.OACS_ACCMST t
                                  WHERE t.accmst_nTemplateId = tid AND t.accmst_nAccNo = acc) THEN
        RETURN QUERY SELECT 0;
        RETURN;
    END IF;
    IF _choice = 1 THEN
        IF EXISTS (SELECT 1 FROM oacs.OACS_ACCMST t WHERE t.accmst_nTemplateId = tid AND t.accmst_nGrpNo = acc) THEN
            RETURN QUERY SELECT -1;
            RETURN;
        END IF;
        DELETE FROM oacs.OACS_ACCMST t WHERE t.accmst_nTemplateId = tid AND t.accmst_nAccNo = acc;
    ELSIF _choice = 2 THEN
        WITH RECURSIVE sub(no) AS (
            SELECT acc
            UNION
            SELECT t.accmst_nAccNo FROM oacs.OACS_ACCMST t JOIN sub ON t.accmst_nGrpNo = sub.no
            WHERE t.accmst_nTemplateId = tid)
        DELETE FROM oacs.OACS_ACCMST t USING sub
        WHERE t.accmst_nTemplateId = tid AND t.accmst_nAccNo = sub.no;
    ELSE
        RETURN QUERY SELECT 0;
        RETURN;
    END IF;
    RETURN QUERY SELECT 1;
END $$;
