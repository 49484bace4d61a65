-- Head office: the back system (ERP) that credit sales, O2O orders and e-invoices go to. Setting
-- BackSystem names it for an organization (DRP860, U8SCM or NC5X); the back system's connection
-- parameters (connparam: its server name, account...) are in their plainest form: none is set, as no
-- ERP is reachable. The exchange server's data items (dataitem) are in 30_DataExchange.sql.
CREATE TABLE connparam (
    id varchar(50) NOT NULL,
    [name] nvarchar(100) NOT NULL,
    [value] nvarchar(500) NULL
);

-- The e-invoice service's token and client ID of an organization, as the e-invoice handler keeps them.
CREATE TABLE EinvoiceTokenInfo (
    fchrID varchar(50) NOT NULL PRIMARY KEY,
    fchrValue nvarchar(2000) NULL,
    fchrCode varchar(50) NOT NULL,
    fchrName nvarchar(100) NULL,
    fdtmLastModifyTime datetime NULL,
    fchrAccountID varchar(50) NOT NULL
);
GO
INSERT INTO Setting (fchrAccountID, fchrParamterCode, fchrValue) VALUES ('A0000000-0000-0000-0000-000000000001', 'BackSystem', 'U8SCM')
GO
