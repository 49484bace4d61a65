-- Receipt printing (Data/XML/Template/DataSouceList.xml): the columns the sale-receipt templates
-- read from the sale, its items and its payments. A table that another script of this folder
-- already creates is left as that script makes it.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'Item')
CREATE TABLE Item (
    fchrItemID varchar(40) NOT NULL PRIMARY KEY,
    fchrItemCode varchar(40) NULL,
    fchrItemName nvarchar(100) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RetailVouch')
CREATE TABLE RetailVouch (
    fchrRetailVouchID varchar(40) NOT NULL PRIMARY KEY,
    fchrCode varchar(40) NULL,
    fdtmDate datetime NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RetailVouchDetail')
CREATE TABLE RetailVouchDetail (
    fchrRetailVouchDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrRetailVouchID varchar(40) NOT NULL,
    fchrItemID varchar(40) NULL,
    flotQuantity float NULL,
    flotPrice float NULL,
    flotMoney float NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'SettleStyle')
CREATE TABLE SettleStyle (
    fchrSettleID varchar(40) NOT NULL PRIMARY KEY,
    fchrSettleCode varchar(40) NULL,
    fchrSettleName nvarchar(60) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'GatheringVouch')
CREATE TABLE GatheringVouch (
    fchrGatheringVouchID varchar(40) NOT NULL PRIMARY KEY,
    fchrRetailVouchID varchar(40) NULL,
    flotGatheringMoney float NULL,
    flotChangeMoney float NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'GatheringVouchDetail')
CREATE TABLE GatheringVouchDetail (
    fchrGatheringVouchDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrGatheringVouchID varchar(40) NOT NULL,
    fchrSettleID varchar(40) NULL,
    flotMoney float NULL,
    ftinOrder int NULL
)
GO
-- Which receipt printing the sale screens use: 1 the receipt printer's ActiveX control, 2 the print templates
-- of Data/XML/Template (PosPrint).
IF OBJECT_ID('Setting') IS NOT NULL AND NOT EXISTS (SELECT 1 FROM Setting WHERE fchrCode = 'PosPrintDesignVersion')
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('PosPrintDesignVersion', N'小票打印方式', '2', N'1:打印控件;2:打印模板', 'string', 'Retail', 30)
GO
