-- PSFSYSTEM: users, groups' access, settings, sequences, registered databases, roles and tasks.
-- Run with PSFSYSTEM as the current database (CREATE DATABASE PSFSYSTEM first).

CREATE TABLE [M_USER] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [USERID] nvarchar(50) NOT NULL,
    [TITLE] nvarchar(60) NULL,
    [EMAILADDR] nvarchar(128) NULL,
    [USERGROUP] nvarchar(20) NULL,
    [PASSWORD] nvarchar(64) NULL,
    [PWDEXPIRES] datetime NULL,
    [WINDOWSAUTH] int NOT NULL DEFAULT 0
);

CREATE TABLE [M_DATABASE] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [NAME] nvarchar(20) NOT NULL,
    [TITLE] nvarchar(60) NULL,
    [VERSION] int NOT NULL,
    [EVENTENGINE] int NOT NULL DEFAULT 0
);

-- A group's access to a company of a database for an application: ACCESS is 1 (none),
-- 2 (update) or 6 (full); ACCESSLEVEL 0 to 9.
CREATE TABLE [M_ACCESS] (
    [USERGROUP] nvarchar(20) NOT NULL,
    [DATABASE] nvarchar(20) NOT NULL,
    [APPLICATION] nvarchar(40) NOT NULL,
    [COMPANYCODE] nvarchar(10) NOT NULL,
    [ACCESS] int NOT NULL,
    [ACCESSLEVEL] int NOT NULL,
    PRIMARY KEY ([USERGROUP], [DATABASE], [APPLICATION], [COMPANYCODE])
);

-- Settings of a class for a database, company and user; empty for all.
CREATE TABLE [M_SETTINGS] (
    [DATABASE] nvarchar(20) NOT NULL,
    [CLASS] nvarchar(40) NOT NULL,
    [SETTING] nvarchar(40) NOT NULL,
    [COMPANYCODE] nvarchar(10) NOT NULL,
    [USERID] nvarchar(50) NOT NULL,
    [VALUE] nvarchar(1000) NULL,
    PRIMARY KEY ([DATABASE], [CLASS], [SETTING], [COMPANYCODE], [USERID])
);

CREATE TABLE [M_SEQUENCE] (
    [DATABASE] nvarchar(20) NOT NULL,
    [NAME] nvarchar(40) NOT NULL,
    [VALUE] int NOT NULL,
    PRIMARY KEY ([DATABASE], [NAME])
);

CREATE TABLE [M_SECURITY_ROLES] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [ROLE_NAME] nvarchar(12) NOT NULL,
    [DESCRIPTION] nvarchar(60) NULL
);

CREATE TABLE [MELRETIX_TASKS] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [USERID] nvarchar(24) NOT NULL,
    [TASKDATE] datetime NOT NULL,
    [TEXT] nvarchar(50) NULL,
    [HYPERLINK] nvarchar(128) NULL
);
