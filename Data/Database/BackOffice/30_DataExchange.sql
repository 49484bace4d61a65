-- The head office's data exchange with its stores (WsCore.asmx, stubs/DataExchangeServer): the stores'
-- registrations (DataConsumer: user id, registration key and unique code of a store) and the accounts that
-- may register them (DataExchangeAccount), the data item definitions (DataItemSchema: name, title, direction,
-- the store table the rows go to or come from, and the query that gives them: a download's on this database
-- with @StoreID and @AccountID, an upload's on the store database; keycolumn is the key an upload replaces
-- rows by, else it replaces all of the store's rows; license 'false' when the licence leaves the item out),
-- each store's data items with their state (dataitem, as the head office's handlers read it), and the tables
-- the items read and write (employees, settle styles, item prices, sales and their payments).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'DataConsumer')
CREATE TABLE DataConsumer (
    id varchar(50) NOT NULL PRIMARY KEY,
    regkey varchar(50) NOT NULL,
    onlycode varchar(50) NULL,
    fchrStoreDefineID varchar(50) NOT NULL,
    fbitEnabled bit NOT NULL DEFAULT 1,
    fbitInternet bit NULL,
    fbitFixedIP bit NULL,
    fchrRequestMsg nvarchar(2000) NULL,
    fdtmValidated datetime NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'DataExchangeAccount')
CREATE TABLE DataExchangeAccount (
    fchrUserName nvarchar(50) NOT NULL PRIMARY KEY,
    fchrPassword nvarchar(100) NULL,
    fchrAccountID varchar(50) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'DataItemSchema')
CREATE TABLE DataItemSchema (
    id varchar(50) NOT NULL PRIMARY KEY,
    name nvarchar(60) NOT NULL,
    title nvarchar(100) NULL,
    accessmode varchar(10) NOT NULL,
    tablename nvarchar(60) NOT NULL,
    keycolumn nvarchar(60) NULL,
    enabled bit NOT NULL DEFAULT 1,
    license varchar(10) NULL,
    contenttype varchar(10) NULL,
    format nvarchar(4000) NULL,
    fintOrder int NOT NULL DEFAULT 0
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'dataitem')
CREATE TABLE dataitem (
    id varchar(50) NOT NULL PRIMARY KEY,
    name nvarchar(60) NOT NULL,
    dataconsumerid varchar(50) NOT NULL,
    dataitemschemaid varchar(50) NOT NULL,
    enabled bit NOT NULL DEFAULT 1,
    logenabled varchar(10) NULL DEFAULT 'false',
    status int NOT NULL DEFAULT 1,
    size int NOT NULL DEFAULT -1,
    lastuploaded datetime NULL,
    lastdownloaded datetime NULL,
    lastprocessed datetime NULL,
    message nvarchar(500) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'Employee')
CREATE TABLE Employee (
    fchrEmployeeID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrStoreDefineID varchar(50) NULL,
    fchrEmployeeCode nvarchar(40) NULL,
    fchrEmployeeName nvarchar(60) NULL,
    fchrDepartmentID varchar(50) NULL,
    fbitNoUsed bit NOT NULL DEFAULT 0
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'SettleStyle')
CREATE TABLE SettleStyle (
    fchrSettleID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrSettleCode nvarchar(40) NULL,
    fchrSettleName nvarchar(60) NULL,
    fbitCash bit NULL,
    fbitNoUsed bit NOT NULL DEFAULT 0
)
GO
IF COL_LENGTH('Item', 'fchrItemTypeID') IS NULL ALTER TABLE Item ADD fchrItemTypeID varchar(50) NULL
GO
IF COL_LENGTH('Item', 'fchrBarCode') IS NULL ALTER TABLE Item ADD fchrBarCode varchar(40) NULL
GO
IF COL_LENGTH('Item', 'fchrUnitName') IS NULL ALTER TABLE Item ADD fchrUnitName nvarchar(20) NULL
GO
IF COL_LENGTH('Item', 'fchrSpec') IS NULL ALTER TABLE Item ADD fchrSpec nvarchar(100) NULL
GO
IF COL_LENGTH('Item', 'flotQuotePrice') IS NULL ALTER TABLE Item ADD flotQuotePrice float NOT NULL DEFAULT 0
GO
IF COL_LENGTH('Item', 'fbitNoUsed') IS NULL ALTER TABLE Item ADD fbitNoUsed bit NOT NULL DEFAULT 0
GO
IF COL_LENGTH('StoreStocks', 'fchrStoreStocksID') IS NULL ALTER TABLE StoreStocks ADD fchrStoreStocksID varchar(40) NOT NULL DEFAULT NEWID()
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RetailVouch')
CREATE TABLE RetailVouch (
    fchrRetailVouchID varchar(40) NOT NULL PRIMARY KEY,
    fchrStoreDefineID varchar(50) NULL,
    fchrCode nvarchar(40) NULL,
    fdtmDate datetime NULL,
    fchrMaker nvarchar(40) NULL,
    fchrSquadID varchar(40) NULL,
    fbitNegative int NULL,
    fbitIsOwe bit NULL,
    ftinPreSellType int NULL,
    fchrVipConsumerID varchar(40) NULL,
    fnarvipcardcode nvarchar(40) NULL,
    flotGatheringMoney float NULL,
    flotEffaceMoney float NULL,
    fchrGatheringVouchID varchar(40) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RetailVouchDetail')
CREATE TABLE RetailVouchDetail (
    fchrRetailVouchDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrRetailVouchID varchar(40) NOT NULL,
    fchrStoreDefineID varchar(50) NULL,
    ftinOrder int NULL,
    fchrItemID varchar(40) NULL,
    fchrItemCode nvarchar(40) NULL,
    fchrEmployeeID varchar(40) NULL,
    flotQuantity float NULL,
    flotQuotePrice float NULL,
    flotPrice float NULL,
    flotMoney float NULL,
    flotDiscount float NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'GatheringVouch')
CREATE TABLE GatheringVouch (
    fchrGatheringVouchID varchar(40) NOT NULL PRIMARY KEY,
    fchrStoreDefineID varchar(50) NULL,
    fchrCode nvarchar(40) NULL,
    fchrRetailVouchID varchar(40) NULL,
    fdtmDate datetime NULL,
    fchrMaker nvarchar(40) NULL,
    flotGatheringMoney float NULL,
    flotChangeMoney float NULL,
    fbitNegative bit NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'GatheringVouchDetail')
CREATE TABLE GatheringVouchDetail (
    fchrGatheringVouchDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrGatheringVouchID varchar(40) NOT NULL,
    fchrStoreDefineID varchar(50) NULL,
    fchrSettleID varchar(40) NULL,
    flotMoney float NULL,
    fchrCardCode nvarchar(60) NULL,
    ftinOrder int NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM DataItemSchema)
INSERT INTO DataItemSchema (id, name, title, accessmode, tablename, keycolumn, contenttype, format, fintOrder) VALUES
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B01', 'StoreDefineInfo', N'门店信息', 'Download', 'StoreDefine', NULL, 'false',
 'SELECT fchrStoreDefineID, fchrStoreCode, fchrStoreName, fchrWarehouseID FROM StoreDefine WHERE fchrStoreDefineID = @StoreID', 1),
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B02', 'ItemType', N'商品分类', 'Download', 'ItemType', NULL, 'false',
 'SELECT fchrItemTypeID, fchrItemType AS fchrItemTypeCode, fchrItemType, fchrItemTypeName FROM ItemType WHERE fchrAccountID = @AccountID', 2),
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B03', 'Item', N'商品档案', 'Download', 'Item', NULL, 'false',
 'SELECT fchrItemID, fchrItemCode, fchrItemName, fchrBarCode, fchrUnitName, fchrSpec, fchrItemTypeID, flotQuotePrice, fbitNoUsed FROM Item WHERE fchrAccountID = @AccountID', 3),
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B04', 'Employee', N'职员档案', 'Download', 'Employee', NULL, 'false',
 'SELECT fchrEmployeeID, fchrEmployeeCode, fchrEmployeeName, fchrDepartmentID, fbitNoUsed FROM Employee WHERE fchrAccountID = @AccountID AND (fchrStoreDefineID IS NULL OR fchrStoreDefineID = @StoreID)', 4),
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B05', 'SettleStyle', N'结算方式', 'Download', 'SettleStyle', NULL, 'false',
 'SELECT fchrSettleID, fchrSettleCode, fchrSettleName, fbitCash, fbitNoUsed FROM SettleStyle WHERE fchrAccountID = @AccountID', 5),
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B06', 'ItemStocks', N'门店库存', 'Download', 'ItemStocks', NULL, 'false',
 'SELECT fchrStoreStocksID AS fchrItemStocksID, fchrItemID, fchrFree1, fchrFree2, fchrPosition AS fchrPosID, flotQuantity FROM StoreStocks WHERE fchrStoreDefineID = @StoreID', 6),
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B11', 'RetailVouch', N'零售单', 'Upload', 'RetailVouch', 'fchrRetailVouchID', 'false',
 'SELECT * FROM RetailVouch', 11),
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B12', 'RetailVouchDetail', N'零售单明细', 'Upload', 'RetailVouchDetail', 'fchrRetailVouchDetailID', 'false',
 'SELECT * FROM RetailVouchDetail', 12),
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B13', 'GatheringVouch', N'收款单', 'Upload', 'GatheringVouch', 'fchrGatheringVouchID', 'false',
 'SELECT * FROM GatheringVouch', 13),
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B14', 'GatheringVouchDetail', N'收款单明细', 'Upload', 'GatheringVouchDetail', 'fchrGatheringVouchDetailID', 'false',
 'SELECT * FROM GatheringVouchDetail', 14),
('6D0B2C1E-3A51-4C7E-9B0A-1F2E3D4C5B15', 'StoreStocks', N'门店库存上传', 'Upload', 'StoreStocks', NULL, 'false',
 'SELECT fchrItemID, fchrFree1, fchrFree2, fchrPosID AS fchrPosition, flotQuantity FROM ItemStocks', 15)
GO
-- The template database beside the head office's, which the exchange server's settings name
-- (ServerConfig.GetDataBaseConnectionString): the stores' own back-office databases.
IF DB_ID('U8DRP_DataBase') IS NULL
    CREATE DATABASE U8DRP_DataBase
GO
IF OBJECT_ID('U8DRP_DataBase..Sys_StoreDataBase') IS NULL
    CREATE TABLE U8DRP_DataBase..Sys_StoreDataBase (
        fchrStoreDefineID varchar(50) NOT NULL,
        fchrServerName varchar(100) NULL,
        fchrDatabaseName varchar(100) NULL,
        fchrDBuserName varchar(100) NULL,
        fchrDBpassword varchar(100) NULL
    )
GO
