-- One company database (all the companies of one accounting database).
-- Run with the company database as the current database (CREATE DATABASE first).

-- Session: the companies of the database and the security roles of user groups.
CREATE TABLE [M_COMPANY] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [COMPANYCODE] nvarchar(10) NOT NULL,
    [TITLE] nvarchar(60) NULL,
    [USE_TAX] int NOT NULL DEFAULT 0
);

CREATE TABLE [M_USERGROUP_ROLES] (
    [USERGROUP] nvarchar(20) NOT NULL,
    [ROLE_NAME] nvarchar(12) NOT NULL
);

-- Numeric and string parameters (LOCKING 2 or more: not changed).
CREATE TABLE [M_PARAMNUMS] (
    [PARAMKEY] int NOT NULL PRIMARY KEY,
    [PARAMVALUE] int NOT NULL,
    [LOCKING] int NOT NULL DEFAULT 0
);

-- The counters that are incremented and read back: the last comment id (2) and the next line
-- reference of accounting (1), purchasing (2000) and sales (3000) documents.
INSERT INTO [M_PARAMNUMS] ([PARAMKEY],[PARAMVALUE]) VALUES (1,1),(2,0),(2000,1),(3000,1);

CREATE TABLE [M_PARAMSTRINGS] (
    [PARAMKEY] int NOT NULL PRIMARY KEY,
    [PARAMSTRING] nvarchar(255) NULL,
    [TITLE] nvarchar(40) NULL,
    [LOCKING] int NOT NULL DEFAULT 0
);

-- Currencies and their rates from a start date.
CREATE TABLE [M_CURRENCY] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [CURRENCY] nvarchar(12) NOT NULL,
    [TITLE] nvarchar(40) NULL,
    [ACCESS] int NOT NULL DEFAULT 0,
    [SYMBOL] nvarchar(4) NULL,
    [DISPLAYDECIMALS] int NULL,
    [RATEDECIMALS] int NULL,
    [COMMID] int NOT NULL DEFAULT 0
);

CREATE TABLE [D_CURRENCY] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [CURRENCY] nvarchar(12) NOT NULL,
    [STARTDATE] datetime NOT NULL,
    [RATE] decimal(28,6) NOT NULL,
    [RATEDECIMALS] int NULL
);

-- Analysis indices and their values; keylists and their keys (and folders).
CREATE TABLE [M_KEYS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [KEYNAME] nvarchar(12) NOT NULL,
    [TITLE] nvarchar(40) NULL,
    [KEYLEDGER] nvarchar(1) NULL,
    [LEDGER] nvarchar(12) NULL,
    [KEYFIELD] nvarchar(18) NULL,
    [KEYVALUE] nvarchar(1) NULL,
    [KEYENTRIES] nvarchar(1) NULL,
    [KEYSTATE] nvarchar(1) NULL
);

CREATE TABLE [D_KEYVALUES] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [KEYNAME] nvarchar(12) NOT NULL,
    [KEYVALUE] nvarchar(18) NOT NULL,
    [TITLE] nvarchar(40) NULL
);

CREATE TABLE [M_KEYLIST] (
    [KEYLIST] nvarchar(12) NOT NULL,
    [TITLE] nvarchar(40) NULL,
    [HIERARCHICAL] int NOT NULL DEFAULT 0
);

CREATE TABLE [D_KEYLISTKEY] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [KEYLIST] nvarchar(12) NOT NULL,
    [KEYLISTKEY] nvarchar(12) NOT NULL,
    [TITLE] nvarchar(40) NULL,
    [KEYLISTNUMBER] int NULL,
    [KEYLISTVALUE] decimal(28,6) NULL,
    [KEYLISTTEXT] nvarchar(40) NULL,
    [PARENT_NODE_ID] int NULL,
    [FOLDER] int NOT NULL DEFAULT 0,
    [COMPANY_ID] int NULL
);

-- Periods (a register period has no PERIODEND).
CREATE TABLE [M_PERIOD] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [YEARCODE] nvarchar(10) NOT NULL,
    [PERIOD] nvarchar(4) NULL,
    [TITLE] nvarchar(40) NULL,
    [PERIODEND] datetime NULL,
    [ACCESS] int NOT NULL DEFAULT 0,
    [MNEMONIC] nvarchar(6) NULL,
    [COMPANYCODE] nvarchar(10) NULL
);

-- Ledgers with their userfields and payment-term profiles (D_NAMETERMS rows with ACCOUNT NULL);
-- accounts with their terms, name and address, bank, tax and subcontractor details, index
-- values, userfield values, HTML tabs and turnovers per year.
CREATE TABLE [M_LEDGER] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [LEDGER] nvarchar(12) NOT NULL,
    [TITLE] nvarchar(40) NULL,
    [TYPE] nvarchar(1) NULL,
    [NOMINAL] nvarchar(12) NULL,
    [ACCESS] int NOT NULL DEFAULT 0,
    [DETAILSTATUS] nvarchar(1) NULL,
    [INPUTALLOWED] nvarchar(1) NULL,
    [ACCOUNTRANGE] nvarchar(1) NULL,
    [FROMACCOUNT] nvarchar(12) NULL,
    [TOACCOUNT] nvarchar(12) NULL,
    [VATDEFCTRYCODE] nvarchar(2) NULL,
    [ADDRESSFORMAT] nvarchar(4) NULL,
    [CHANGEREF] int NOT NULL DEFAULT 0,
    [EXTERNALALLOC] nvarchar(1) NULL,
    [WRITEOFFLIMIT] decimal(28,6) NULL,
    [WRITEOFFDOCTYPE] nvarchar(4) NULL,
    [CURRDIFFDOCTYPE] nvarchar(4) NULL,
    [ADVANCEDSEARCH] nvarchar(1) NULL,
    [FLAGS] int NOT NULL DEFAULT 0,
    [COMMID] int NOT NULL DEFAULT 0,
    [VALIDATION] nvarchar(256) NULL,
    [ACC_DEFAULT_TAB] nvarchar(20) NULL,
    [BANK_DETAILS_REQUIRED] int NOT NULL DEFAULT 0,
    [PAYMENT_TERMS_REQUIRED] int NOT NULL DEFAULT 0,
    [ROLE_VIEW] nvarchar(12) NULL,
    [ROLE_MODIFY] nvarchar(12) NULL,
    [ROLE_VIEW_ACCOUNT] nvarchar(12) NULL,
    [ROLE_MODIFY_ACCOUNT] nvarchar(12) NULL,
    [ROLE_POST] nvarchar(12) NULL
);

CREATE TABLE [M_LEDGERUSERFIELDS] (
    [USERFIELD_ID] int NOT NULL,
    [LEDGER_ID] int NOT NULL DEFAULT 0,
    [USERFIELD_POSITION] int NULL,
    [MANDATORY] int NOT NULL DEFAULT 0
);

CREATE TABLE [D_NAMETERMS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [LEDGER] nvarchar(12) NOT NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [PROFILE] nvarchar(12) NULL,
    [TERMS] nvarchar(1) NULL,
    [TITLE] nvarchar(40) NULL,
    [TERMTYPE] nvarchar(1) NULL,
    [TERMMONTHS] int NULL,
    [TERMDAYS] int NULL,
    [TERMRATE] decimal(28,6) NULL,
    [GRACEPERIOD] int NULL,
    [WRITEOFFTYPE] nvarchar(1) NULL,
    [WRITEOFFVALUE] decimal(28,6) NULL,
    [DISCOUNT_NOMINAL] nvarchar(12) NULL
);

CREATE TABLE [M_ACCOUNT] (
    [CURRENCY] nvarchar(12) NULL,
    [ID] int IDENTITY(1,1) NOT NULL,
    [LEDGER] nvarchar(12) NULL,
    [LEDGER_ID] int NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [TITLE] nvarchar(40) NULL,
    [TYPE] nvarchar(1) NULL,
    [ALLOCATION] int NOT NULL DEFAULT 0,
    [DETAILSTATUS] nvarchar(1) NULL,
    [EXTERNALALLOC] nvarchar(1) NULL,
    [ACCESS] int NOT NULL DEFAULT 0,
    [INPUTALLOWED] nvarchar(1) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [ROLE_VIEW] nvarchar(12) NULL,
    [ROLE_MODIFY] nvarchar(12) NULL,
    [ROLE_POST] nvarchar(12) NULL
);

CREATE TABLE [M_NAMEACCOUNT] (
    [LEDGER] nvarchar(12) NOT NULL,
    [ACCOUNT] nvarchar(12) NOT NULL,
    [PRENAME] nvarchar(40) NULL,
    [ADDRESSNAME] nvarchar(45) NULL,
    [ADDRESS1] nvarchar(40) NULL,
    [ADDRESS2] nvarchar(40) NULL,
    [ADDRESS3] nvarchar(40) NULL,
    [POSTTOWN] nvarchar(40) NULL,
    [COUNTY] nvarchar(40) NULL,
    [POSTCODE1] nvarchar(6) NULL,
    [POSTCODE2] nvarchar(4) NULL,
    [COUNTRY] nvarchar(40) NULL,
    [TELEPHONE] nvarchar(32) NULL,
    [FAXNO] nvarchar(32) NULL,
    [TAXNUMBER] nvarchar(20) NULL,
    [CONTACT] nvarchar(40) NULL,
    [SALUTATION] nvarchar(30) NULL,
    [RSCOMMENT] nvarchar(40) NULL,
    [FACTORLEDGER] nvarchar(12) NULL,
    [FACTORACCOUNT] nvarchar(12) NULL,
    [CREDITLIMIT] decimal(28,6) NULL,
    [TAXCTRYCODE] nvarchar(2) NULL,
    [ADDRESSFORMAT] nvarchar(4) NULL,
    [TURNOVERLIMIT] decimal(28,6) NULL,
    [EMAIL_ADDRESS] nvarchar(256) NULL
);

CREATE TABLE [D_NAMEBANKINFO] (
    [LEDGER] nvarchar(12) NOT NULL,
    [ACCOUNT] nvarchar(12) NOT NULL,
    [BANKNAME] nvarchar(12) NULL,
    [SORTCODE] nvarchar(12) NULL,
    [BANKTYPE] nvarchar(1) NULL,
    [ACCOUNTTYPE] nvarchar(1) NULL,
    [ACCOUNTNUMBER] nvarchar(12) NULL,
    [TITLE] nvarchar(150) NULL,
    [USERREF] nvarchar(18) NULL
);

CREATE TABLE [M_TAXACCOUNT] (
    [LEDGER] nvarchar(12) NOT NULL,
    [ACCOUNT] nvarchar(12) NOT NULL,
    [STARTDATE] datetime NULL,
    [ENDDATE] datetime NULL,
    [TAXSTATUS] nvarchar(1) NULL,
    [AUTOMATIC] nvarchar(1) NULL
);

CREATE TABLE [M_SUBCONTRACT] (
    [LEDGER] nvarchar(12) NOT NULL,
    [ACCOUNT] nvarchar(12) NOT NULL,
    [CERTTYPE] nvarchar(7) NULL,
    [CERTNUM] nvarchar(13) NULL,
    [CERTSTARTDATE] datetime NULL,
    [CERTEXPDATE] datetime NULL,
    [PLINSCOMPNAME] nvarchar(40) NULL,
    [PLINSPOLICYNUM] nvarchar(20) NULL,
    [PLINSAMOUNT] decimal(28,6) NULL,
    [PLINSEXPDATE] datetime NULL,
    [PLINSEVIDENCE] nvarchar(1) NULL,
    [ELINSCOMPNAME] nvarchar(40) NULL,
    [ELINSPOLICYNUM] nvarchar(20) NULL,
    [ELINSAMOUNT] decimal(28,6) NULL,
    [ELINSEXPDATE] datetime NULL,
    [ELINSEVIDENCE] nvarchar(1) NULL,
    [RETMETHOD] nvarchar(1) NULL,
    [RETRATE] decimal(28,6) NULL,
    [RETLIMIT] decimal(28,6) NULL,
    [CERTUSER] nvarchar(26) NULL,
    [CERTNINUMBER] nvarchar(9) NULL,
    [CERTCMPYREG] decimal(28,6) NULL,
    [CERTTRADINGNAME] nvarchar(26) NULL,
    [CERTACTINGFOR] nvarchar(26) NULL
);

CREATE TABLE [D_ACCTKEYS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [LEDGER] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [KEYNAME] nvarchar(12) NULL,
    [KEYVALUE] nvarchar(18) NULL
);

CREATE TABLE [D_ACCOUNTUSERFIELDS] (
    [ACCOUNT_ID] int NOT NULL,
    [USERFIELD_ID] int NOT NULL,
    [USERFIELD_VALUE] nvarchar(256) NULL
);

CREATE TABLE [M_ACCOUNTHTMLTAB] (
    [LEDGER_ID] int NOT NULL
);

CREATE TABLE [D_NAMETURNOVER] (
    [LEDGER] nvarchar(12) NOT NULL,
    [ACCOUNT] nvarchar(12) NOT NULL,
    [YEARCODE] nvarchar(10) NULL,
    [TURNOVER] decimal(28,6) NULL,
    [ACCCURRENCY] decimal(28,6) NULL,
    [USERVALUE] decimal(28,6) NULL
);

-- Bank accounts, their statement lines (a sheet is the lines sharing SHEETNUM) and the lines'
-- analysis values.
CREATE TABLE [M_BANKACCT] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [BANKACCT] nvarchar(12) NOT NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [TITLE] nvarchar(40) NULL,
    [NOMINAL] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [SORTCODE] nvarchar(12) NULL,
    [BALANCE] decimal(28,6) NULL,
    [LASTSHEET] int NULL,
    [BANKTYPE] nvarchar(1) NULL,
    [ACCESS] int NOT NULL DEFAULT 0,
    [INPUTALLOWED] nvarchar(1) NULL,
    [COMMID] int NOT NULL DEFAULT 0
);

CREATE TABLE [D_BANKDETS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [BANKACCT] nvarchar(12) NOT NULL,
    [SHEETNUM] int NOT NULL,
    [LINENUM] int NOT NULL,
    [TRANSDATE] datetime NULL,
    [DESCRIPTION] nvarchar(30) NULL,
    [VALUE] decimal(28,6) NULL,
    [BALANCE] decimal(28,6) NULL,
    [ALLOCATION] int NOT NULL DEFAULT 0,
    [TRANSTYPE] nvarchar(4) NULL,
    [HIGHDATE] datetime NULL,
    [COMMID] int NOT NULL DEFAULT 0
);

CREATE TABLE [D_BANK_USERFIELDS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [BANK_DETAIL_ID] int NOT NULL,
    [USERFIELD_ID] int NOT NULL,
    [FIELD_VALUE] nvarchar(256) NULL
);

-- Nominals with their index values and analysis codes.
CREATE TABLE [M_NOMINAL] (
    [CURRENCY] nvarchar(12) NULL,
    [PROFILE] nvarchar(12) NULL,
    [USERFIELD_SET_ID] int NULL,
    [ID] int IDENTITY(1,1) NOT NULL,
    [NOMINAL] nvarchar(12) NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [TITLE] nvarchar(40) NULL,
    [LEDGER] nvarchar(12) NULL,
    [LEDGER_ID] int NULL,
    [ACCESS] int NOT NULL DEFAULT 0,
    [INPUTALLOWED] nvarchar(1) NULL,
    [TYPE] nvarchar(1) NULL,
    [ALLOCATION] int NOT NULL DEFAULT 0,
    [DETAILSTATUS] nvarchar(1) NULL,
    [EXTERNALALLOC] nvarchar(1) NULL,
    [SHOWUSERVALUE] nvarchar(1) NULL,
    [USE_BALANCE_CHECK] int NOT NULL DEFAULT 0,
    [MINIMUM_BALANCE] decimal(28,6) NULL,
    [MAXIMUM_BALANCE] decimal(28,6) NULL,
    [NOMAN1] nvarchar(8) NULL,
    [NOMAN2] nvarchar(8) NULL,
    [NOMAN3] nvarchar(8) NULL,
    [NOMAN4] nvarchar(8) NULL,
    [NOMAN5] nvarchar(8) NULL,
    [NOMAN6] nvarchar(8) NULL,
    [NOMAN7] nvarchar(8) NULL,
    [NOMAN8] nvarchar(20) NULL,
    [NOMAN9] nvarchar(20) NULL,
    [NOMAN10] nvarchar(20) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [ROLE_VIEW] nvarchar(12) NULL,
    [ROLE_MODIFY] nvarchar(12) NULL,
    [ROLE_ADD_LEDGER] nvarchar(12) NULL,
    [ROLE_POST] nvarchar(12) NULL
);

CREATE TABLE [D_NOMKEYS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [NOMINAL] nvarchar(12) NULL,
    [KEYNAME] nvarchar(12) NULL,
    [KEYVALUE] nvarchar(18) NULL,
    [COMPANYCODE] nvarchar(10) NULL
);

CREATE TABLE [D_NOMANALYSIS] (
    [KEYLIST] nvarchar(12) NULL,
    [ID] int IDENTITY(1,1) NOT NULL,
    [ANALYSISCODE] int NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [TITLE] nvarchar(40) NULL,
    [POSFROM] int NULL,
    [POSTO] int NULL,
    [NAVIGATE] int NULL,
    [PROTECTED] nvarchar(1) NULL,
    [REQUIRED] nvarchar(1) NULL
);

-- Locations and contacts of sales (MS_) and purchasing (MP_/DP_); stock types and items of
-- purchasing with their nominal splits.
CREATE TABLE [MS_LOCATION] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [LOCATION] nvarchar(14) NOT NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [TITLE] nvarchar(40) NULL,
    [PARENT] nvarchar(12) NULL,
    [NAME] nvarchar(18) NULL,
    [NODE] nvarchar(12) NULL,
    [NOMINAL] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [CONTACT] nvarchar(40) NULL,
    [DELIVERYADDRESS] nvarchar(254) NULL,
    [DELIVERYDETAILS] nvarchar(254) NULL,
    [ROUTE] nvarchar(12) NULL,
    [TAXTYPE] nvarchar(12) NULL,
    [VAT_NOMINAL_ID] int NULL
);

CREATE TABLE [MP_LOCATION] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [LOCATION] nvarchar(14) NOT NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [TITLE] nvarchar(40) NULL,
    [PARENT] nvarchar(12) NULL,
    [NAME] nvarchar(18) NULL,
    [NODE] nvarchar(12) NULL,
    [NOMINAL] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [CONTACT] nvarchar(40) NULL,
    [DELIVERYADDRESS] nvarchar(254) NULL,
    [DELIVERYDETAILS] nvarchar(254) NULL,
    [ROUTE] nvarchar(12) NULL,
    [TAXTYPE] nvarchar(12) NULL,
    [VAT_NOMINAL_ID] int NULL
);

CREATE TABLE [DP_CONTACT] (
    [LOCATION] nvarchar(14) NOT NULL,
    [CONTACTCODE] nvarchar(12) NOT NULL,
    [DEPARTMENT] nvarchar(40) NULL,
    [EMAIL] nvarchar(60) NULL,
    [FAXNO] nvarchar(32) NULL,
    [FORENAMES] nvarchar(40) NULL,
    [OFFICE] nvarchar(30) NULL,
    [PERSONTITLE] nvarchar(6) NULL,
    [SURNAME] nvarchar(30) NULL,
    [TELEPHONE] nvarchar(32) NULL
);

CREATE TABLE [MP_STOCKTYPE] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [STOCKTYPE] nvarchar(25) NOT NULL,
    [ALLOCATEDQTY] decimal(28,6) NULL,
    [ALTSTOCKCODE] nvarchar(12) NULL,
    [COSTPRICE] decimal(28,6) NULL,
    [DESCRIPTION] nvarchar(254) NULL,
    [DIMINISHING] nvarchar(1) NULL,
    [INSTOCKQTY] decimal(28,6) NULL,
    [MAXSTOCK] decimal(28,6) NULL,
    [MINSTOCK] decimal(28,6) NULL,
    [NAME] nvarchar(18) NULL,
    [NODE] nvarchar(40) NULL,
    [ORDERMIN] decimal(28,6) NULL,
    [PARENT] nvarchar(12) NULL,
    [PORDEREDQTY] decimal(28,6) NULL,
    [PRINTSTATUS] nvarchar(1) NULL,
    [REORDER] decimal(28,6) NULL,
    [SECONDCODE] nvarchar(12) NULL,
    [SHELFLIFE] decimal(28,6) NULL,
    [SORDEREDQTY] decimal(28,6) NULL,
    [STDCOSTPRICE1] decimal(28,6) NULL,
    [STDCOSTPRICE2] decimal(28,6) NULL,
    [TAXTYPE] nvarchar(12) NULL,
    [TITLE] nvarchar(40) NULL,
    [UNIT] nvarchar(20) NULL,
    [UNITDP] int NULL,
    [VATCODE] nvarchar(3) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [USEDATES] int NOT NULL DEFAULT 0,
    [USEBATCH] int NOT NULL DEFAULT 0
);

CREATE TABLE [DP_STOCKITEM] (
    [STOCKITEM] nvarchar(25) NOT NULL,
    [STOCKTYPE] nvarchar(25) NOT NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [ITEMSPERBATCH] decimal(28,6) NULL,
    [LEADTIME] decimal(28,6) NULL,
    [LEDGER] nvarchar(12) NULL,
    [NOTES] nvarchar(60) NULL,
    [ORDERECO] decimal(28,6) NULL,
    [ORDERMIN] decimal(28,6) NULL,
    [PREFSUPPLIER] int NULL,
    [PRICE] decimal(28,6) NULL,
    [PRODUCTREF] nvarchar(40) NULL,
    [PRODUCTTITLE] nvarchar(40) NULL,
    [QUANTITY] decimal(28,6) NULL,
    [TAXTYPE] nvarchar(12) NULL,
    [TITLE] nvarchar(40) NULL,
    [UNIT] nvarchar(20) NULL,
    [UNITDP] int NULL,
    [COMMID] int NOT NULL DEFAULT 0
);

CREATE TABLE [DD_STOCKNOMSPLIT] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [STOCKTYPE] nvarchar(25) NOT NULL,
    [STOCKITEM] nvarchar(25) NOT NULL,
    [ITEMTYPE] nvarchar(1) NOT NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [NOMINAL] nvarchar(12) NULL,
    [NOMINAL_ID] int NULL,
    [NOMINAL_DB_ID] int NULL,
    [LEDGER] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [ACCOUNT_ID] int NULL,
    [RATE] decimal(28,6) NULL,
    [UPCOUNT] int NOT NULL DEFAULT 0
);

-- Document types of accounts (M_), sales (MS_) and purchasing (MP_), number ranges, who may
-- create which purchasing type with which first status, statuses, and the budget check
-- settings of a type and status for a group (BUDGET, YTD_BUDGET: C check, E enforce).
CREATE TABLE [M_DOCTYPE] (
    [CURRENCY] nvarchar(12) NULL,
    [DOCTYPE] nvarchar(4) NOT NULL PRIMARY KEY,
    [TITLE] nvarchar(40) NULL,
    [ACCESS] int NOT NULL DEFAULT 0,
    [CALCDISCOUNTS] nvarchar(1) NULL,
    [DETAILSTATUS] nvarchar(1) NULL,
    [DOCCOUNT] int NOT NULL DEFAULT 0,
    [INPUTALLOWED] nvarchar(1) NULL,
    [RANGETYPE] nvarchar(1) NULL,
    [REGISTER] int NULL,
    [REVERSAL] nvarchar(1) NULL,
    [REVERSALN] int NULL,
    [SHOWTURNOVER] nvarchar(1) NULL,
    [REGISTERFORM] nvarchar(32) NULL,
    [AUTOPRINTUDI] int NULL,
    [INPUTFORM] nvarchar(32) NULL,
    [OUTPUTFORM] nvarchar(33) NULL,
    [UFMAP1] int NULL,
    [UFMAP2] int NULL,
    [UFMAP3] int NULL,
    [UFNAME1] nvarchar(20) NULL,
    [UFNAME2] nvarchar(20) NULL,
    [UFNAME3] nvarchar(20) NULL,
    [CHECK_MINIMUM_BALANCE] int NULL,
    [CHECK_MAXIMUM_BALANCE] int NULL,
    [COMMID] int NOT NULL DEFAULT 0
);

CREATE TABLE [D_DOCTYPERANGE] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DOCTYPE] nvarchar(4) NOT NULL,
    [RANGETYPE] nvarchar(1) NULL,
    [DETAILSTATUS] nvarchar(1) NULL,
    [ACCESS] int NOT NULL DEFAULT 0,
    [FIRSTNUMBER] int NOT NULL,
    [NEXTNUMBER] int NOT NULL,
    [LASTNUMBER] int NOT NULL,
    [COMMID] int NOT NULL DEFAULT 0
);

CREATE TABLE [MS_DOCTYPE] (
    [DOCTYPE] nvarchar(4) NOT NULL PRIMARY KEY,
    [DOCCOUNT] int NOT NULL DEFAULT 0
);

CREATE TABLE [MP_DOCTYPE] (
    [DOCTYPE] nvarchar(4) NOT NULL PRIMARY KEY,
    [DOCCOUNT] int NOT NULL DEFAULT 0
);

CREATE TABLE [MP_DOCUSER] (
    [SQSUSERGROUP] nvarchar(20) NOT NULL,
    [DOCTYPE] nvarchar(4) NOT NULL,
    [ALLOWCREATE] nvarchar(1) NULL,
    [INITIALSTATUS] nvarchar(10) NULL
);

CREATE TABLE [MP_DOCSTATUS] (
    [POPSTATUS] nvarchar(10) NOT NULL PRIMARY KEY,
    [TITLE] nvarchar(40) NULL,
    [SETDETAILS] nvarchar(1) NULL,
    [SETDOCUMENT] nvarchar(1) NULL,
    [SETLINKED] nvarchar(1) NULL,
    [AUTOPRINT] nvarchar(1) NULL,
    [COMMITAMOUNT] nvarchar(1) NULL,
    [FIXED] nvarchar(1) NULL,
    [ADVANCE] nvarchar(4) NULL,
    [STOCKLINK] nvarchar(4) NULL,
    [DISPUTE] nvarchar(6) NULL,
    [ACCRUE_VALUE] int NULL
);

CREATE TABLE [DP_DOCUSERSTATUS] (
    [DOCTYPE] nvarchar(4) NOT NULL,
    [POPSTATUS] nvarchar(10) NOT NULL,
    [SQSUSERGROUP] nvarchar(20) NOT NULL,
    [BUDGET] nvarchar(1) NULL,
    [AMOUNT] decimal(28,6) NULL,
    [THRESHOLD] decimal(28,6) NULL,
    [YTD_BUDGET] nvarchar(1) NULL,
    [ALLOCATE] nvarchar(1) NULL,
    [VIEWDOC] nvarchar(1) NULL
);

-- Accounting documents and lines with their analysis (userfield) values, posted and held
-- (HM_/HD_: hold and templates).
CREATE TABLE [M_DOCUMENT] (
    [CURRENCY] nvarchar(12) NULL,
    [ID] int IDENTITY(1,1) NOT NULL,
    [DOCNUM] int NOT NULL,
    [DOCTYPE] nvarchar(4) NOT NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [DOCDATE] datetime NULL,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL,
    [INPUTDATE] datetime NULL,
    [INPUTTIME] datetime NULL,
    [USERID] nvarchar(24) NULL,
    [USERFIELD1] nvarchar(30) NULL,
    [USERFIELD2] nvarchar(30) NULL,
    [USERFIELD3] nvarchar(30) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [AUTHUSER] nvarchar(24) NULL,
    [AUTHSTATUS] nvarchar(12) NULL,
    [PREVIOUSDATE] datetime NULL,
    [PREVIOUSTIME] datetime NULL,
    [UPCOUNT] int NULL
);

CREATE TABLE [D_DETAILS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DOC_ID] int NULL,
    [DOCTYPE] nvarchar(4) NULL,
    [DOCNUM] int NULL,
    [REFNO] int NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL,
    [DOCDATE] datetime NULL,
    [DUEDATE] datetime NULL,
    [INPUTDATE] datetime NULL,
    [INPUTTIME] datetime NULL,
    [NOMINAL] nvarchar(12) NULL,
    [LEDGER] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [DESCRIPTION] nvarchar(30) NULL,
    [DETAILSTATUS] nvarchar(1) NULL,
    [TAXTYPE] nvarchar(12) NULL,
    [VALUE] decimal(28,6) NULL,
    [NOMCURRENCY] decimal(28,6) NULL,
    [ACCCURRENCY] decimal(28,6) NULL,
    [DOCCURRENCY] decimal(28,6) NULL,
    [USERVALUE] decimal(28,6) NULL,
    [DISCOUNT] decimal(28,6) NULL,
    [ALLOCATION] int NOT NULL DEFAULT 0,
    [HIGHDATE] datetime NULL,
    [HIGHYEAR] nvarchar(10) NULL,
    [HIGHPERIOD] nvarchar(4) NULL,
    [PAYLIST] nvarchar(12) NULL,
    [XLEDGER] nvarchar(12) NULL,
    [XACCOUNT] nvarchar(12) NULL,
    [USERFIELD1] nvarchar(30) NULL,
    [USERFIELD2] nvarchar(30) NULL,
    [USERFIELD3] nvarchar(30) NULL,
    [AUTHUSER] nvarchar(24) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [TRANSACTIONTYPE] int NOT NULL DEFAULT 0
);

CREATE TABLE [D_DA_VALUES] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DETAIL_ID] int NOT NULL,
    [USERFIELD_ID] int NOT NULL,
    [USERFIELD_VALUE] nvarchar(254) NULL
);

CREATE TABLE [HM_DOCUMENT] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DOCNUM] int NOT NULL,
    [DOCTYPE] nvarchar(4) NOT NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [DOCDATE] datetime NULL,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL,
    [INPUTDATE] datetime NULL,
    [INPUTTIME] datetime NULL,
    [USERID] nvarchar(24) NULL,
    [CURRENCY] nvarchar(12) NULL,
    [USERFIELD1] nvarchar(30) NULL,
    [USERFIELD2] nvarchar(30) NULL,
    [USERFIELD3] nvarchar(30) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [AUTHUSER] nvarchar(24) NULL,
    [PREVIOUSDATE] datetime NULL,
    [PREVIOUSTIME] datetime NULL,
    [UPCOUNT] int NULL
);

CREATE TABLE [HD_DETAILS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DOC_ID] int NULL,
    [DOCTYPE] nvarchar(4) NULL,
    [DOCNUM] int NULL,
    [REFNO] int NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL,
    [DOCDATE] datetime NULL,
    [DUEDATE] datetime NULL,
    [INPUTDATE] datetime NULL,
    [INPUTTIME] datetime NULL,
    [NOMINAL] nvarchar(12) NULL,
    [LEDGER] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [DESCRIPTION] nvarchar(30) NULL,
    [DETAILSTATUS] nvarchar(1) NULL,
    [TAXTYPE] nvarchar(12) NULL,
    [VALUE] decimal(28,6) NULL,
    [NOMCURRENCY] decimal(28,6) NULL,
    [ACCCURRENCY] decimal(28,6) NULL,
    [DOCCURRENCY] decimal(28,6) NULL,
    [USERVALUE] decimal(28,6) NULL,
    [DISCOUNT] decimal(28,6) NULL,
    [ALLOCATION] int NOT NULL DEFAULT 0,
    [HIGHDATE] datetime NULL,
    [HIGHYEAR] nvarchar(10) NULL,
    [HIGHPERIOD] nvarchar(4) NULL,
    [PAYLIST] nvarchar(12) NULL,
    [XLEDGER] nvarchar(12) NULL,
    [XACCOUNT] nvarchar(12) NULL,
    [USERFIELD1] nvarchar(30) NULL,
    [USERFIELD2] nvarchar(30) NULL,
    [USERFIELD3] nvarchar(30) NULL,
    [AUTHUSER] nvarchar(24) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [TRANSACTIONTYPE] int NOT NULL DEFAULT 0
);

CREATE TABLE [HD_DA_VALUES] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DETAIL_ID] int NOT NULL,
    [USERFIELD_ID] int NOT NULL,
    [USERFIELD_VALUE] nvarchar(254) NULL
);

-- Sales and purchasing documents, lines, links from line to line (REFNOFROM to REFNOTO),
-- analysis values, nominal splits of lines, purchasing events and commitments.
CREATE TABLE [MS_DOCUMENT] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DOCTYPE] nvarchar(4) NOT NULL,
    [DOCNUM] int NOT NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [NOMINAL] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [DOCDATE] datetime NULL,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL,
    [INPUTDATE] datetime NULL,
    [INPUTTIME] datetime NULL,
    [USERID] nvarchar(24) NULL,
    [USERFIELD1] nvarchar(30) NULL,
    [USERFIELD2] nvarchar(30) NULL,
    [USERFIELD3] nvarchar(30) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [AUTHUSER] nvarchar(24) NULL,
    [AUTHSTATUS] nvarchar(12) NULL,
    [SOPSTATUS] nvarchar(10) NULL,
    [DELIVERYCOST] decimal(28,6) NULL,
    [NOTES] nvarchar(60) NULL,
    [CONTACTCODE] nvarchar(12) NULL,
    [LOCATION] nvarchar(14) NULL,
    [PERSON] nvarchar(30) NULL,
    [REQUIREDDATE] datetime NULL,
    [SETTLEMENTAMOUNT] decimal(28,6) NULL,
    [SOURCEREF] nvarchar(256) NULL,
    [UPCOUNT] int NULL
);

CREATE TABLE [DS_DETAILS] (
    [NOMINAL] nvarchar(12) NULL,
    [DOCTYPE] nvarchar(4) NOT NULL,
    [DOCNUM] int NOT NULL,
    [REFNO] int NOT NULL,
    [COMPANYCODE] nvarchar(10) NOT NULL,
    [BUDGETCODE] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [ID] int IDENTITY(1,1) NOT NULL,
    [DOC_ID] int NULL,
    [DESCRIPTION] nvarchar(30) NULL,
    [DOCDATE] datetime NULL,
    [DUEDATE] datetime NULL,
    [INPUTDATE] datetime NULL,
    [INPUTTIME] datetime NULL,
    [TAXTYPE] nvarchar(12) NULL,
    [USERFIELD1] nvarchar(30) NULL,
    [USERFIELD2] nvarchar(30) NULL,
    [USERFIELD3] nvarchar(30) NULL,
    [AUTHUSER] nvarchar(24) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL,
    [ACTIONEDQTY] decimal(28,6) NULL,
    [ALLOCATEDQTY] decimal(28,6) NULL,
    [AMOUNT] decimal(28,6) NULL,
    [LOCATION] nvarchar(14) NULL,
    [SOPSTATUS] nvarchar(10) NULL,
    [TOTALAMOUNT] decimal(28,6) NULL,
    [DISCOUNTAMOUNT] decimal(28,6) NULL,
    [DISCOUNTRATE] decimal(28,6) NULL,
    [QUANTITY] decimal(28,6) NULL,
    [STOCKITEM] nvarchar(25) NULL,
    [STOCKTYPE] nvarchar(25) NULL,
    [UNIT] nvarchar(20) NULL,
    [UPCOUNT] int NULL,
    [USERID] nvarchar(24) NULL,
    [VATRATE] decimal(28,6) NULL
);

CREATE TABLE [DS_DETAILREF] (
    [REFNOFROM] int NOT NULL,
    [REFNOTO] int NOT NULL,
    [LINKQTY] decimal(28,6) NULL
);

CREATE TABLE [DS_DA_VALUES] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DETAIL_ID] int NOT NULL,
    [USERFIELD_ID] int NOT NULL,
    [USERFIELD_VALUE] nvarchar(254) NULL
);

CREATE TABLE [MP_DOCUMENT] (
    [ACCOUNT] nvarchar(12) NULL,
    [NOMINAL] nvarchar(12) NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [ID] int IDENTITY(1,1) NOT NULL,
    [DOCTYPE] nvarchar(4) NULL,
    [DOCNUM] int NULL,
    [DOCDATE] datetime NULL,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL,
    [INPUTDATE] datetime NULL,
    [INPUTTIME] datetime NULL,
    [USERID] nvarchar(24) NULL,
    [USERFIELD1] nvarchar(30) NULL,
    [USERFIELD2] nvarchar(30) NULL,
    [USERFIELD3] nvarchar(30) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [AUTHUSER] nvarchar(24) NULL,
    [AUTHSTATUS] nvarchar(12) NULL,
    [POPSTATUS] nvarchar(10) NULL,
    [ADDRESS] nvarchar(254) NULL,
    [AMOUNT] decimal(28,6) NULL,
    [SOURCINGCOST] decimal(28,6) NULL,
    [CONTACTCODE] nvarchar(12) NULL,
    [LOCATION] nvarchar(14) NULL,
    [PERSON] nvarchar(30) NULL,
    [REQUIREDDATE] datetime NULL,
    [SETTLEMENTAMOUNT] decimal(28,6) NULL,
    [SOURCEREF] nvarchar(256) NULL,
    [UPCOUNT] int NULL
);

CREATE TABLE [DP_DETAILS] (
    [DOCTYPE] nvarchar(4) NOT NULL,
    [DOCNUM] int NOT NULL,
    [REFNO] int NOT NULL,
    [COMPANYCODE] nvarchar(10) NOT NULL,
    [BUDGETCODE] nvarchar(12) NULL,
    [ID] int IDENTITY(1,1) NOT NULL,
    [DOC_ID] int NULL,
    [NOMINAL] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [PNOMINAL] nvarchar(12) NULL,
    [PACCOUNT] nvarchar(12) NULL,
    [DESCRIPTION] nvarchar(30) NULL,
    [DOCDATE] datetime NULL,
    [DUEDATE] datetime NULL,
    [INPUTDATE] datetime NULL,
    [INPUTTIME] datetime NULL,
    [TAXTYPE] nvarchar(12) NULL,
    [USERFIELD1] nvarchar(30) NULL,
    [USERFIELD2] nvarchar(30) NULL,
    [USERFIELD3] nvarchar(30) NULL,
    [AUTHUSER] nvarchar(24) NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL,
    [ACTIONEDQTY] decimal(28,6) NULL,
    [DISCOUNTAMOUNT] decimal(28,6) NULL,
    [DISCOUNTRATE] decimal(28,6) NULL,
    [QUANTITY] decimal(28,6) NULL,
    [STOCKITEM] nvarchar(25) NULL,
    [STOCKTYPE] nvarchar(25) NULL,
    [UNIT] nvarchar(20) NULL,
    [UPCOUNT] int NULL,
    [USERID] nvarchar(24) NULL,
    [VATRATE] decimal(28,6) NULL,
    [POPSTATUS] nvarchar(10) NULL,
    [PRICEPERBATCH] decimal(28,6) NULL,
    [SHOWPRICES] nvarchar(1) NULL,
    [TOTALCOST] decimal(28,6) NULL,
    [ITEMSPERBATCH] decimal(28,6) NULL
);

CREATE TABLE [DP_DETAILREF] (
    [REFNOFROM] int NOT NULL,
    [REFNOTO] int NOT NULL,
    [LINKQTY] decimal(28,6) NULL
);

CREATE TABLE [DP_DA_VALUES] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DETAIL_ID] int NOT NULL,
    [USERFIELD_ID] int NOT NULL,
    [USERFIELD_VALUE] nvarchar(254) NULL
);

CREATE TABLE [DD_NOMINALSPLIT] (
    [NOMINAL] nvarchar(12) NULL,
    [NOMINAL_DB_ID] int NULL,
    [COMPANYCODE] nvarchar(10) NULL,
    [ACCOUNT_ID] int NULL,
    [ID] int IDENTITY(1,1) NOT NULL,
    [DETAIL_ID] int NULL,
    [DOCTYPE] nvarchar(4) NULL,
    [DOCNUM] int NULL,
    [REFNO] int NULL,
    [LEDGER] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [TYPE] nvarchar(1) NULL,
    [VALUE] decimal(28,6) NULL,
    [RATE] decimal(28,6) NULL,
    [NOMINAL_ID] int NULL,
    [AUTHUSER] nvarchar(24) NULL,
    [UPCOUNT] int NOT NULL DEFAULT 0
);

CREATE TABLE [MP_DOCEVENT] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [EVENT] nvarchar(20) NOT NULL,
    [EVENTDATE] datetime NULL,
    [DOCTYPE] nvarchar(4) NOT NULL,
    [DOCNUM] int NOT NULL,
    [REFNO] int NULL,
    [USERID] nvarchar(24) NULL,
    [DATA1] nvarchar(254) NULL,
    [DATA2] nvarchar(254) NULL,
    [DATA3] nvarchar(254) NULL
);

CREATE TABLE [M_COMMITMENTS] (
    [DOCTYPE] nvarchar(4) NOT NULL,
    [DOCNUM] int NOT NULL,
    [REFNO] int NOT NULL,
    [NOMINAL] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NULL,
    [COMMITVAL] decimal(28,6) NOT NULL DEFAULT 0,
    [LEDGER] nvarchar(12) NULL,
    [PERIOD] nvarchar(4) NULL,
    [YEARCODE] nvarchar(10) NULL,
    [NOMINAL_ID] int NULL,
    [COMPANYCODE] nvarchar(10) NOT NULL,
    [DETAIL_ID] int NULL
);

-- Recurring sales documents (a quotation SOURCETYPE/DOCNUM copied to invoices) and interim
-- documents with their lines.
CREATE TABLE [M_DOCRECUR] (
    [NAME] nvarchar(18) NOT NULL PRIMARY KEY,
    [DOCNUM] int NOT NULL,
    [ENDDATE] datetime NULL,
    [INTERVAL] int NULL,
    [INTERVALTYPE] nvarchar(1) NULL,
    [MONTHEND] nvarchar(1) NULL,
    [NUMOCCUR] int NULL,
    [PERIODTYPE] int NULL,
    [SOURCETYPE] nvarchar(4) NULL,
    [STARTDATE] datetime NULL,
    [TARGETSTATUS] nvarchar(10) NULL,
    [TARGETTYPE] nvarchar(4) NULL,
    [TITLE] nvarchar(40) NULL
);

CREATE TABLE [M_INTERIMDOC] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [TYPE] nvarchar(4) NOT NULL,
    [DOCNUM] int NOT NULL,
    [DOCDATE] datetime NULL,
    [USERID] nvarchar(24) NULL,
    [AUTHUSER] nvarchar(24) NULL,
    [AUTHSTATUS] nvarchar(12) NULL,
    [INFO1] nvarchar(30) NULL,
    [ACCDOC_ID] int NULL,
    [CLOSED] int NOT NULL DEFAULT 0,
    [COMMID] int NOT NULL DEFAULT 0,
    [NOMINAL_ID] int NULL,
    [ACCOUNT_ID] int NULL
);

CREATE TABLE [D_INTERIMDET] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DOC_ID] int NOT NULL,
    [DETAILDATE] datetime NULL,
    [NOMINAL_ID] int NULL,
    [ACCOUNT_ID] int NULL,
    [INFO1] nvarchar(40) NULL,
    [INFO2] nvarchar(40) NULL,
    [INFO3] nvarchar(40) NULL,
    [INFO4] nvarchar(40) NULL,
    [QUANTITY] decimal(28,6) NULL,
    [ITEMVALUE] decimal(28,6) NULL,
    [VATRATE] decimal(28,6) NULL,
    [LINETYPE] int NULL,
    [COMMID] int NOT NULL DEFAULT 0,
    [TAXTYPE] nvarchar(12) NULL
);

-- Budgets, budget profiles and the amounts of a budget per nominal (M_NPBUDGET) or per
-- account (M_APBUDGET) and period.
CREATE TABLE [M_BUDGET] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [BUDGETCODE] nvarchar(12) NOT NULL,
    [TITLE] nvarchar(40) NULL,
    [ACCESS] int NOT NULL DEFAULT 0,
    [TRANSACTIONAL] int NOT NULL DEFAULT 1
);

CREATE TABLE [M_BUDPROFILE] (
    [PROFILE] nvarchar(12) NOT NULL PRIMARY KEY,
    [TITLE] nvarchar(40) NULL,
    [ENTRYMODE] nvarchar(1) NULL
);

CREATE TABLE [M_NPBUDGET] (
    [BUDGETCODE] nvarchar(12) NOT NULL,
    [COMPANYCODE] nvarchar(10) NOT NULL,
    [NOMINAL] nvarchar(12) NOT NULL,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL,
    [BALANCE] decimal(28,6) NOT NULL DEFAULT 0
);

CREATE TABLE [M_APBUDGET] (
    [BUDGETCODE] nvarchar(12) NOT NULL,
    [COMPANYCODE] nvarchar(10) NOT NULL,
    [NOMINAL] nvarchar(12) NULL,
    [LEDGER] nvarchar(12) NULL,
    [ACCOUNT] nvarchar(12) NOT NULL,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL,
    [BALANCE] decimal(28,6) NOT NULL DEFAULT 0
);

-- Scheduled tasks, events, userfield definitions and sets, comments.
CREATE TABLE [M_SCHEDULED_TASK] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [RULE_ID] int NOT NULL,
    [RUN_AT] datetime NULL,
    [REPEAT] int NOT NULL DEFAULT 0,
    [REPEAT_UNIT] int NOT NULL,
    [COMPANYCODE] nvarchar(10) NULL
);

CREATE TABLE [D_EVENT] (
    [OBJECT_TYPE] int NOT NULL,
    [EVENT_TYPE] int NOT NULL,
    [ROW_ID] int NOT NULL,
    [PARAMETER] nvarchar(256) NULL,
    [USER_ID] int NULL,
    [COMPANYCODE] nvarchar(10) NULL
);

CREATE TABLE [M_USERFIELDS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [TITLE] nvarchar(40) NOT NULL,
    [DATA_TYPE] int NOT NULL,
    [KEYLIST] nvarchar(12) NULL,
    [DESCRIPTION] nvarchar(64) NULL,
    [LEDGER_ID] int NULL
);

CREATE TABLE [M_USERFIELD_SETS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [SET_NAME] nvarchar(12) NOT NULL,
    [DESCRIPTION] nvarchar(40) NULL
);

CREATE TABLE [D_USERFIELD_SETS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [SET_ID] int NOT NULL,
    [USERFIELD_ID] int NOT NULL,
    [MANDATORY] int NOT NULL DEFAULT 0,
    [VISIBILITY] int NOT NULL DEFAULT 0
);

CREATE TABLE [M_COMMENTS] (
    [COMMID] int NOT NULL PRIMARY KEY,
    [COMMTEXT] nvarchar(max) NULL
);
