-- Head office: the back system (ERP) that credit sales, O2O orders and e-invoices go to. Setting
-- BackSystem names it for an organization (DRP860, U8SCM or NC5X); the back system's connection
-- parameters (connparam): its server (ServerName, host:port of the ERP stand-in, stubs/U8Erp/settings.json)
-- and the e-invoice service's address (EinvoiceServerName). The exchange server's data items (dataitem)
-- are in 30_DataExchange.sql.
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

-- The e-invoice service's method of each job (einvoiceupload...), the invoicing units of the stores
-- (StoreDefine fchrEinvoiceOrgID) and the stores' customers (StoreDefine fchrCusomerID).
CREATE TABLE TaldaVelInterFace (
    fchrMethodeName varchar(50) NOT NULL,
    fchrInterFace nvarchar(200) NULL
);

CREATE TABLE EinvoiceOrg (
    fchrEinvoiceOrgID varchar(50) NOT NULL PRIMARY KEY,
    fchrU8Code nvarchar(50) NULL,
    cSalerTaxRegNo nvarchar(50) NULL,
    cSalerName nvarchar(100) NULL,
    cSalerBankName nvarchar(200) NULL,
    cSalerAddrPhone nvarchar(200) NULL
);

CREATE TABLE Customer (
    fchrCustomerID varchar(50) NOT NULL PRIMARY KEY,
    fchrCustomer nvarchar(50) NULL,
    fchrCustomerName nvarchar(100) NULL
);
ALTER TABLE StoreDefine ADD fchrEinvoiceOrgID varchar(50) NULL, fchrCusomerID varchar(50) NULL;
-- When the e-invoice handler last wrote a setting (eInvoicedef, the item field of the tax code).
ALTER TABLE Setting ADD fdtmLastModifyTime datetime NULL;
-- Whether an item is sold over the counter, as the back system's stock answer gives it.
ALTER TABLE Item ADD fbitOTC bit NULL;
GO
INSERT INTO connparam (id, [name], [value]) VALUES ('8C6729EA-B9BF-42B6-AB28-35851B3648D4', 'ServerName', '127.0.0.1:8090')
INSERT INTO connparam (id, [name], [value]) VALUES ('8C6729EA-B9BF-42B6-AB28-35851B3648D4', 'EinvoiceServerName', 'http://127.0.0.1:8090/einvoice/')
INSERT INTO TaldaVelInterFace (fchrMethodeName, fchrInterFace) VALUES ('einvoiceupload', 'einvoiceupload')
INSERT INTO TaldaVelInterFace (fchrMethodeName, fchrInterFace) VALUES ('einvoicereturned', 'einvoicereturned')
INSERT INTO TaldaVelInterFace (fchrMethodeName, fchrInterFace) VALUES ('einvoicedownstatus', 'einvoicedownstatus')
INSERT INTO Setting (fchrAccountID, fchrParamterCode, fchrValue) VALUES ('A0000000-0000-0000-0000-000000000001', 'BackSystem', 'U8SCM')
GO
