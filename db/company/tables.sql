-- A company database's tables and the seed rows that no job creates (PostgreSQL).
-- Kept in the main database's OACS_SCRIPTTABE and run by clsCreateCompany.CreateNewDB inside the
-- new company's schema. Dates are YYYYMMDD numbers; signs are D and C; every table carries its
-- financial year id (the first year is 1).

CREATE TABLE FINYEAR (
    finyear_nFinYearNo   integer PRIMARY KEY,
    finyear_lStartDt     integer NOT NULL,
    finyear_lEndDt       integer NOT NULL
);

-- Groups ('G') and ledgers ('A') in a tree: accmst_nGrpNo is the parent.
CREATE TABLE ACCMST (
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
    accmst_nFinYearNoFk  integer NOT NULL,
    PRIMARY KEY (accmst_nAccNo, accmst_nFinYearNoFk)
);

-- One row per ledger per month end of the year with that month's debit and credit totals.
CREATE TABLE ACCBAL (
    accbal_nAccNo        integer NOT NULL,
    accbal_lMonthEndDt   integer NOT NULL,
    accbal_dTotMonthDr   numeric(18,2) NOT NULL DEFAULT 0,
    accbal_dTotMonthCr   numeric(18,2) NOT NULL DEFAULT 0,
    accbal_nFinYearNoFk  integer NOT NULL,
    PRIMARY KEY (accbal_nAccNo, accbal_lMonthEndDt, accbal_nFinYearNoFk)
);

-- A saved document: its type (S sale invoice, P purchase invoice, MBP, MBR, CP, CR, BT, CT, JV),
-- its series (the document's date as YYYYMMDD) and number within it.
CREATE TABLE DOCHDR (
    dochdr_lDocId        serial PRIMARY KEY,
    dochdr_sDocType      varchar(5) NOT NULL,
    dochdr_sDocSeries    varchar(20) NOT NULL,
    dochdr_nDocNo        integer NOT NULL,
    dochdr_lDocDt        integer NOT NULL,
    dochdr_sRefNo        varchar(50),
    dochdr_sChequeNo     varchar(50),
    dochdr_dNetAmt       numeric(18,2) NOT NULL DEFAULT 0,
    dochdr_nFinYearNoFk  integer NOT NULL
);

-- A document's postings; its debits equal its credits.
CREATE TABLE POSTNG (
    postng_lPostId       serial PRIMARY KEY,
    postng_lDocId        integer NOT NULL REFERENCES DOCHDR,
    postng_nAccNo        integer NOT NULL,
    postng_dAmtBase      numeric(18,2) NOT NULL,
    postng_cAmtSign      char(1) NOT NULL,
    postng_nFinYearNoFk  integer NOT NULL
);

-- Narrations by document and account; document 0 holds a ledger's own note.
CREATE TABLE TRANSNOTES (
    notes_lDocId         integer NOT NULL,
    notes_lAcctId        integer NOT NULL,
    notes_sNarr_Desc     text,
    notes_nFinYearIdFk   integer NOT NULL
);

-- Sale and purchase invoice lines (SALEREPORT, the stock movements).
CREATE TABLE INVDTL (
    invdtl_lDocId        integer NOT NULL REFERENCES DOCHDR,
    invdtl_nItemCode     integer NOT NULL,
    invdtl_dQty          integer NOT NULL,
    invdtl_dRate         numeric(18,2) NOT NULL,
    invdtl_dAmount       numeric(18,2) NOT NULL,
    invdtl_dVat          numeric(18,2) NOT NULL DEFAULT 0,
    invdtl_nFinYearNoFk  integer NOT NULL,
    -- the account the line was posted to (the item's sale or purchase account; for an extra
    -- income or expense line, whose invdtl_nItemCode is 0, that line's account)
    invdtl_nAccNo        integer
);

-- Open items of customers and suppliers: invoices (S, P) and payments or receipts (BP, BR).
-- Status P pending, U unallocated, A fully allocated.
CREATE TABLE AS_AllocateAmount (
    Asa_nId              serial PRIMARY KEY,
    Asa_nAccNo           integer NOT NULL,
    Asa_lDocId           integer,
    Asa_sDocSeries       varchar(50) NOT NULL,
    Asa_sdoctype         varchar(3) NOT NULL,
    Asa_iDocDt           integer NOT NULL,
    Asa_dAmtBase         numeric(18,2) NOT NULL DEFAULT 0,
    Asa_dAmtAllocate     numeric(18,2) NOT NULL DEFAULT 0,
    Asa_cAmtSign         char(1) NOT NULL,
    Asa_Status           char(1) NOT NULL,
    Asa_sReferenceNo     varchar(50),
    Asa_nTransferId      integer,
    Asa_nFinYearNoFk     integer NOT NULL
);

-- Document numbering by transaction type (SLR, PLR: the invoice series).
CREATE TABLE NUMGEN (
    numgen_sTxnTyp       varchar(5) NOT NULL,
    numgen_nLastNo       integer NOT NULL,
    numgen_nFinYearNoFk  integer NOT NULL,
    PRIMARY KEY (numgen_sTxnTyp, numgen_nFinYearNoFk)
);

CREATE TABLE UNITMASTER (
    UnitId               integer PRIMARY KEY,
    UnitName             varchar(20) NOT NULL
);

-- Items: name by code and year (NARMST) and its stock figures (ITMMST).
CREATE TABLE NARMST (
    narmst_sItemCode     integer NOT NULL,
    narmst_sItemName     varchar(100) NOT NULL,
    narmst_sItemNarrDesc text,
    narmst_nFinYearNoFk  integer NOT NULL,
    PRIMARY KEY (narmst_sItemCode, narmst_nFinYearNoFk)
);

CREATE TABLE ITMMST (
    itmmst_nItemCode     integer NOT NULL,
    itmmst_dOpnBalQty    integer NOT NULL DEFAULT 0,
    itmmst_dOpnBalVal    numeric(18,2) NOT NULL DEFAULT 0,
    itmmst_dMinQty       integer NOT NULL DEFAULT 0,
    itmmst_dPurRate      numeric(18,2) NOT NULL DEFAULT 0,
    itmmst_sPurUnit      integer,
    itmmst_nPurAccNo     integer,
    itmmst_dSaleRate     numeric(18,2) NOT NULL DEFAULT 0,
    itmmst_sSaleUnit     integer,
    itmmst_nSaleAccNo    integer,
    itmmst_dTotPurQty    integer NOT NULL DEFAULT 0,
    itmmst_dTotSalesQty  integer NOT NULL DEFAULT 0,
    itmmst_nFinYearNoFk  integer NOT NULL,
    PRIMARY KEY (itmmst_nItemCode, itmmst_nFinYearNoFk)
);

CREATE TABLE LedgerTypeMaster (
    LadgerID             varchar(5) PRIMARY KEY,
    LadgerName           varchar(30) NOT NULL,
    LadgerType           char(1) NOT NULL,
    ParentGrpType        varchar(4) NOT NULL
);

CREATE TABLE OACS_SupplierCustomerInfo (
    CustomerAccId            integer NOT NULL,
    Customer_nFinYearFk      integer NOT NULL,
    Customer_Intial_Name     varchar(20),
    CustomerAddress1         varchar(100),
    CustomerAddress2         varchar(100),
    CustomerCity             varchar(50),
    CustomerPostalCode       varchar(20),
    CustomerCountry          varchar(50),
    CustomerEmail            varchar(100),
    CustomerPhone            varchar(30),
    CustomerFax              varchar(30),
    Customer_Contact_Name    varchar(100),
    Customer_Is_Child_Parent integer NOT NULL DEFAULT 0,
    Customer_Parrent_Id      integer NOT NULL DEFAULT 0,
    PRIMARY KEY (CustomerAccId, Customer_nFinYearFk)
);

CREATE TABLE INVOICEFORMAT (
    InvoiceFormatPk      integer PRIMARY KEY,
    InvoiceFormatName    varchar(50) NOT NULL,
    DefualtFormat        integer NOT NULL DEFAULT 0
);

CREATE TABLE NARRATION (
    NarrationId          serial PRIMARY KEY,
    NarrationDesc        text NOT NULL,
    DefualtNarration     boolean NOT NULL DEFAULT false,
    Narration_IAcctId    integer NOT NULL
);

CREATE TABLE BANKINSTRUCTION (
    BankInstructinIdPk       serial PRIMARY KEY,
    BankInstructions         text NOT NULL,
    DefualtInstructions      boolean NOT NULL DEFAULT false,
    BankInstructions_IAcctId integer NOT NULL
);

CREATE TABLE EMPLOYEE (
    EmployeeId           varchar(20) PRIMARY KEY,
    EmployeeName         varchar(100) NOT NULL,
    Designation          varchar(50),
    ResAddress1          varchar(100),
    ResAddress2          varchar(100),
    City                 varchar(50),
    PostalCode           varchar(20),
    Country              varchar(50),
    NINumber             varchar(20),
    TaxNumber            varchar(20),
    DOB                  varchar(10),
    Gender               varchar(10),
    Marital              varchar(10),
    GrossSalary          numeric(18,2),
    NILetter             varchar(5),
    DOJ                  varchar(10),
    IsDirector           varchar(5),
    UserName             varchar(50)
);

INSERT INTO UNITMASTER (UnitId, UnitName) VALUES (1, 'Nos'), (2, 'Kg'), (3, 'Ltr'), (4, 'Box'), (5, 'Mtr');

INSERT INTO LedgerTypeMaster (LadgerID, LadgerName, LadgerType, ParentGrpType) VALUES
    ('1', 'Bank', 'B', 'A'),
    ('2', 'Cash', 'M', 'A'),
    ('3', 'Customer', 'C', 'A'),
    ('4', 'Supplier', 'S', 'L'),
    ('5', 'General', 'D', 'ALIE');

INSERT INTO INVOICEFORMAT (InvoiceFormatPk, InvoiceFormatName, DefualtFormat) VALUES
    (1, 'Standard', 1), (2, 'With VAT column', 0), (3, 'Compact', 0);
