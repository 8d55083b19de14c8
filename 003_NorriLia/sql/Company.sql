-- One company database (all the companies of one accounting database).
-- Run with the company database as the current database (CREATE DATABASE first).

-- Session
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

-- Parameters
CREATE TABLE [M_PARAMNUMS] (
    [PARAMKEY] int NOT NULL PRIMARY KEY,
    [PARAMVALUE] int NOT NULL,
    [LOCKING] int NOT NULL DEFAULT 0
);

CREATE TABLE [M_PARAMSTRINGS] (
    [PARAMKEY] int NOT NULL PRIMARY KEY,
    [PARAMSTRING] nvarchar(255) NULL,
    [LOCKING] int NOT NULL DEFAULT 0
);

-- Currencies
CREATE TABLE [D_CURRENCY] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [CURRENCY] nvarchar(12) NOT NULL,
    [STARTDATE] datetime NOT NULL,
    [RATE] decimal(28,6) NOT NULL,
    [RATEDECIMALS] int NULL
);

-- Periods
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

-- Documents
CREATE TABLE [D_DETAILS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [YEARCODE] nvarchar(10) NULL,
    [PERIOD] nvarchar(4) NULL
);
