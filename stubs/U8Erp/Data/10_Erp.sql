-- The ERP stand-in's own database (U8Erp), made by stubs/U8Erp/start through the SQL Server stand-in:
-- the tables its answers are computed from and what the head office sends to it is kept in.

-- The EAI's trace of each document it took: business key, the answer's item (succeed="0" is done).
CREATE TABLE EAI_TRACE (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    BizDataKey nvarchar(100) NULL,
    cRootTag nvarchar(50) NULL,
    cProc nvarchar(20) NULL,
    cSender nvarchar(50) NULL,
    EventResult nvarchar(2000) NULL,
    EventTime datetime NULL
);

-- Credit customers and departments (a store's credit) with their credit lines, and the credit sales
-- they owe (iMoney, of which iPaid is paid).
CREATE TABLE Customer (
    cCusCode nvarchar(20) NOT NULL PRIMARY KEY,
    cCusName nvarchar(100) NULL,
    iCusCreLine decimal(18, 2) NOT NULL DEFAULT 0
);

CREATE TABLE Department (
    cDepCode nvarchar(20) NOT NULL PRIMARY KEY,
    cDepName nvarchar(100) NULL,
    iDepCreLine decimal(18, 2) NOT NULL DEFAULT 0
);

CREATE TABLE CreditSale (
    cVouchCode nvarchar(50) NOT NULL PRIMARY KEY,
    cCusCode nvarchar(20) NULL,
    cDepCode nvarchar(20) NULL,
    dDate datetime NULL,
    iMoney decimal(18, 2) NOT NULL DEFAULT 0,
    iPaid decimal(18, 2) NOT NULL DEFAULT 0
);

-- The e-invoice service: an account's settings (cGroupCloudClientID), the item field that holds the tax
-- code (SPBM), the tokens it gave and the invoices uploaded with their states.
CREATE TABLE TI_AccInformation (
    cAcc nvarchar(50) NOT NULL,
    cName nvarchar(50) NOT NULL,
    cValue nvarchar(200) NULL
);

CREATE TABLE TI_ComparisonRelation (
    cName nvarchar(50) NOT NULL,
    cRelationValue nvarchar(50) NOT NULL
);

CREATE TABLE EinvoiceToken (
    cToken nvarchar(50) NOT NULL PRIMARY KEY,
    cAcc nvarchar(50) NULL,
    cClientID nvarchar(200) NULL,
    dIssued datetime NULL
);

CREATE TABLE Einvoice (
    cGUID nvarchar(50) NOT NULL PRIMARY KEY,
    cAcc nvarchar(50) NULL,
    cFPQQLSH nvarchar(50) NULL,
    cLSDBH nvarchar(50) NULL,
    iJSHJ nvarchar(30) NULL,
    cRequest nvarchar(max) NULL,
    cState nvarchar(20) NULL,
    dChanged datetime NULL
);
GO
INSERT INTO Customer (cCusCode, cCusName, iCusCreLine) VALUES ('C001', N'东方贸易公司', 500);
INSERT INTO Customer (cCusCode, cCusName, iCusCreLine) VALUES ('C002', N'南城商行', 2000);
INSERT INTO CreditSale (cVouchCode, cCusCode, dDate, iMoney, iPaid) VALUES ('FH0001', 'C002', '2026-01-05', 300, 100);
INSERT INTO Department (cDepCode, cDepName, iDepCreLine) VALUES ('D01', N'零售部', 10000);
INSERT INTO TI_AccInformation (cAcc, cName, cValue) VALUES ('001', 'cGroupCloudClientID', 'RM-CLIENT-001');
INSERT INTO TI_ComparisonRelation (cName, cRelationValue) VALUES ('cinvdefine1', 'SPBM');
GO
