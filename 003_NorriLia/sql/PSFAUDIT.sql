-- PSFAUDIT: the session audit (sign-ins, sign-outs, database changes, failed sign-ins).
-- Run with PSFAUDIT as the current database (CREATE DATABASE PSFAUDIT first).

CREATE TABLE [MELRETIX_AUDITUSER] (
    [ID] int IDENTITY(1,1) NOT NULL,
    [DATABASE] nvarchar(20) NULL,
    [EVENTTIME] datetime NOT NULL,
    [SESSIONID] uniqueidentifier NOT NULL,
    [ACTION] int NOT NULL,
    [CLIENT] nvarchar(64) NULL,
    [USERID] nvarchar(50) NULL,
    [GROUPID] nvarchar(20) NULL,
    [EXTRA] nvarchar(128) NULL
);
