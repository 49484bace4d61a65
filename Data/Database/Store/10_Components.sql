-- Template screens, the voucher save and the reference pickers (UFIDA.Retail.Components,
-- UFIDA.Retail.DataAccess): the reference and voucher definitions, the in/out vouchers with
-- their serial numbers, and the tables their checks read. A table that another script of this
-- folder already creates is left as that script makes it.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'Item')
CREATE TABLE Item (
    fchrItemID varchar(40) NOT NULL PRIMARY KEY,
    fchrItemCode varchar(40) NULL,
    fchrItemName nvarchar(100) NULL
)
GO
-- The item's serial-number, batch, free-attribute and print-type switches, added to the Item
-- table whichever script of this folder made it.
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitSerialNo')
ALTER TABLE Item ADD fbitSerialNo bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitIsGiftToken')
ALTER TABLE Item ADD fbitIsGiftToken bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitBatch')
ALTER TABLE Item ADD fbitBatch bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitValidDay')
ALTER TABLE Item ADD fbitValidDay bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitfree1')
ALTER TABLE Item ADD fbitfree1 bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitfree2')
ALTER TABLE Item ADD fbitfree2 bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitfree3')
ALTER TABLE Item ADD fbitfree3 bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitfree4')
ALTER TABLE Item ADD fbitfree4 bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitfree5')
ALTER TABLE Item ADD fbitfree5 bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitfree6')
ALTER TABLE Item ADD fbitfree6 bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitfree7')
ALTER TABLE Item ADD fbitfree7 bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitfree8')
ALTER TABLE Item ADD fbitfree8 bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitfree9')
ALTER TABLE Item ADD fbitfree9 bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitfree10')
ALTER TABLE Item ADD fbitfree10 bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fchrPrintTypeID')
ALTER TABLE Item ADD fchrPrintTypeID varchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'ReferSet')
CREATE TABLE ReferSet (
    fchrReferName varchar(60) NOT NULL PRIMARY KEY,
    fchrTableName nvarchar(400) NULL,
    fchrWhere nvarchar(1000) NULL,
    fchrGroupBy nvarchar(200) NULL,
    fchrOrderBy nvarchar(200) NULL,
    fintFilterType int NULL,
    fbitPaging bit NULL,
    fchrPrimaryKey varchar(60) NULL,
    fchrChildTableName1 nvarchar(400) NULL,
    fchrChildQuerySql1 nvarchar(1000) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'ReferSets')
CREATE TABLE ReferSets (
    fchrReferName varchar(60) NOT NULL,
    fchrFieldName varchar(100) NOT NULL,
    fchrDescription nvarchar(60) NULL,
    fbitFilter bit NULL,
    fchrOperator varchar(20) NULL,
    fchrLMark varchar(10) NULL,
    fchrRMark varchar(10) NULL,
    fintOrder int NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VoucherSet')
CREATE TABLE VoucherSet (
    fchrVoucherName varchar(60) NOT NULL PRIMARY KEY,
    fchrMainTableName varchar(60) NULL,
    fchrDetailTableName varchar(60) NULL,
    fchrMainViewName varchar(60) NULL,
    fchrDetailViewName varchar(60) NULL,
    fchrMainPrimaryKey varchar(60) NULL,
    fchrDetailPrimaryKey varchar(60) NULL,
    fchrDetailForeignKey varchar(60) NULL,
    fchrDetailOrderFieldName varchar(60) NULL,
    fchrSerialNoTableName varchar(60) NULL,
    fchrSavingCardNoTableName varchar(60) NULL,
    fchrGiftTokenNOTableName varchar(60) NULL,
    fchrVoucherDecription nvarchar(100) NULL,
    fbitDatasClear bit NULL,
    fintClearOrder int NULL,
    fchrDefaultWhere nvarchar(500) NULL,
    fchrClearWhere nvarchar(500) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VoucherSets')
CREATE TABLE VoucherSets (
    fchrVoucherName varchar(60) NOT NULL,
    fchrFieldName varchar(100) NOT NULL,
    fbitMainVouch bit NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'InOutVouch')
CREATE TABLE InOutVouch (
    fchrInOutVouchID varchar(40) NOT NULL PRIMARY KEY,
    fchrCode varchar(40) NULL,
    fdtmDate datetime NULL,
    fchrVouchType varchar(10) NULL,
    fchrMemo nvarchar(200) NULL,
    fbitTempSave bit NULL,
    ftinOffLine int NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'InOutVouchDetail')
CREATE TABLE InOutVouchDetail (
    fchrInOutVouchDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrInOutVouchID varchar(40) NOT NULL,
    fchrItemID varchar(40) NULL,
    flotQuantity float NULL,
    flotPrice float NULL,
    flotMoney float NULL,
    fchrPosID varchar(40) NULL,
    fchrbatchcode varchar(60) NULL,
    fdtmProduceDate datetime NULL,
    fchrfree1 nvarchar(60) NULL,
    fchrfree2 nvarchar(60) NULL,
    fchrfree3 nvarchar(60) NULL,
    fchrfree4 nvarchar(60) NULL,
    fchrfree5 nvarchar(60) NULL,
    fchrfree6 nvarchar(60) NULL,
    fchrfree7 nvarchar(60) NULL,
    fchrfree8 nvarchar(60) NULL,
    fchrfree9 nvarchar(60) NULL,
    fchrfree10 nvarchar(60) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'InOutSerialNO')
CREATE TABLE InOutSerialNO (
    fchrID varchar(40) NOT NULL PRIMARY KEY,
    fchrReceiptID varchar(40) NOT NULL,
    fchrReceiptDetailID varchar(40) NOT NULL,
    fchrSN nvarchar(60) NOT NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'PrintTypeToPrinter')
CREATE TABLE PrintTypeToPrinter (
    fchrPrintTypeID varchar(40) NOT NULL PRIMARY KEY,
    fchrPrinterName nvarchar(200) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'DatabaseResource')
CREATE TABLE DatabaseResource (
    fchrResKey nvarchar(200) NOT NULL,
    fchrCultureName varchar(20) NOT NULL,
    fchrResValue nvarchar(400) NULL
)
GO
-- The serial numbers on the store's in/out vouchers, with their line's item, free attributes, batch,
-- production date and position (the serial-number checks of UFIDA.Retail.DataAccess.Data).
IF EXISTS (SELECT 1 FROM sysobjects WHERE name = 'viewSerialNoInVouch')
DROP VIEW viewSerialNoInVouch
GO
CREATE VIEW viewSerialNoInVouch AS
SELECT s.fchrSN, s.fchrReceiptID, s.fchrReceiptDetailID, d.fchrItemID, d.fchrPosID, d.fchrbatchcode, d.fdtmProduceDate,
    d.fchrfree1, d.fchrfree2, d.fchrfree3, d.fchrfree4, d.fchrfree5, d.fchrfree6, d.fchrfree7, d.fchrfree8, d.fchrfree9, d.fchrfree10
FROM InOutSerialNO s
INNER JOIN InOutVouchDetail d ON d.fchrInOutVouchDetailID = s.fchrReceiptDetailID
GO
-- The item reference (Data/XML/Refer/商品.xml): items by code or name, the text typed matching anywhere.
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = '商品')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('商品', 'Item', '', '', 'fchrItemCode', 2, 0, 'fchrItemID')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = '商品')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('商品', 'fchrItemID', 'fchrItemID', 0, '=', '''', '''', 1),
       ('商品', 'fchrItemCode', 'fchrItemCode', 1, 'LIKE', '''', '''', 2),
       ('商品', 'fchrItemName', 'fchrItemName', 1, 'LIKE', '''', '''', 3)
GO
-- Data clearing (系统管理 › 数据清理及初始化): the voucher types that may be cleared up to a date, in their
-- order (SQLDest.ClearDatas deletes a type's vouchers dated before the cutoff), and the sales target
-- periods that ended by the cutoff.
IF EXISTS (SELECT 1 FROM sysobjects WHERE name = 'viewVoucherset')
DROP VIEW viewVoucherset
GO
CREATE VIEW viewVoucherset AS
SELECT fchrVoucherName, fchrVoucherDecription, fbitDatasClear, fintClearOrder FROM VoucherSet
GO
IF NOT EXISTS (SELECT 1 FROM VoucherSet WHERE fchrVoucherName = 'inoutvouch')
INSERT INTO VoucherSet (fchrVoucherName, fchrMainTableName, fchrDetailTableName, fchrMainPrimaryKey, fchrDetailPrimaryKey, fchrDetailForeignKey,
    fchrVoucherDecription, fbitDatasClear, fintClearOrder)
VALUES ('inoutvouch', 'InOutVouch', 'InOutVouchDetail', 'fchrInOutVouchID', 'fchrInOutVouchDetailID', 'fchrInOutVouchID', N'其他出入库单', 1, 1)
GO
IF OBJECT_ID('procSalesTargetClear') IS NOT NULL DROP PROCEDURE procSalesTargetClear
GO
CREATE PROCEDURE procSalesTargetClear @EndDate datetime
AS
BEGIN
    DELETE FROM SalesTargetPeriod WHERE fdtmEndDate <= @EndDate
END
GO
