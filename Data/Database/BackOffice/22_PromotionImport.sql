-- Head office: what the Excel import of promotions (part 011, PromotionByExcel) reads: items with
-- their types and free attributes (columns added to 12_StoreStocks.sql's Item), and the account's
-- user-defined analysis values.
ALTER TABLE Item ADD fchrItemTypeID varchar(50) NULL;
ALTER TABLE Item ADD fchrUnit nvarchar(20) NULL;
ALTER TABLE Item ADD fchrSpec nvarchar(100) NULL;
ALTER TABLE Item ADD fbitFree1 bit NOT NULL DEFAULT 0;
ALTER TABLE Item ADD fbitFree2 bit NOT NULL DEFAULT 0;
ALTER TABLE Item ADD fbitFree3 bit NOT NULL DEFAULT 0;
ALTER TABLE Item ADD fbitFree4 bit NOT NULL DEFAULT 0;
ALTER TABLE Item ADD fbitFree5 bit NOT NULL DEFAULT 0;
ALTER TABLE Item ADD fbitFree6 bit NOT NULL DEFAULT 0;
ALTER TABLE Item ADD fbitFree7 bit NOT NULL DEFAULT 0;
ALTER TABLE Item ADD fbitFree8 bit NOT NULL DEFAULT 0;
ALTER TABLE Item ADD fbitFree9 bit NOT NULL DEFAULT 0;
ALTER TABLE Item ADD fbitFree10 bit NOT NULL DEFAULT 0;

CREATE TABLE ItemType (
    fchrItemTypeID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrItemType nvarchar(50) NULL,
    fchrItemTypeName nvarchar(100) NULL
);

CREATE TABLE UserDef (
    fchrDefItemID varchar(50) NOT NULL,
    fchrAccountID varchar(50) NULL,
    fintOrder int NULL
);

CREATE TABLE UserDefValues (
    fchrValueID varchar(50) NOT NULL,
    fchrDefItemID varchar(50) NULL,
    fchrAccountID varchar(50) NULL,
    fchrValueName nvarchar(100) NULL
);

CREATE TABLE ItemAllotAnalysis (
    fchrItemID varchar(50) NOT NULL,
    fchrDefItemID varchar(50) NULL,
    fchrValueID varchar(50) NULL,
    fchrAccountID varchar(50) NULL
);
-- The price lists and their items (part 011 ItemPriceSet adds an item to price lists).
CREATE TABLE RetailPrice (
    fchrQuoteID uniqueidentifier NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrQuoteCode nvarchar(50) NULL,
    fchrQuoteName nvarchar(100) NULL
);

CREATE TABLE RetailPriceDetail (
    fchrdetailID uniqueidentifier NOT NULL PRIMARY KEY,
    fchrQuoteID uniqueidentifier NOT NULL,
    fchrItemID varchar(50) NOT NULL,
    fchrAccountID varchar(50) NULL,
    flotRetailPrice decimal(18, 4) NULL,
    fbitSpecial bit NULL,
    flotVipPrice1 decimal(18, 4) NULL,
    flotVipPrice2 decimal(18, 4) NULL,
    flotVipPrice3 decimal(18, 4) NULL,
    flotVipPrice4 decimal(18, 4) NULL,
    flotVipPrice5 decimal(18, 4) NULL,
    flotVipPrice6 decimal(18, 4) NULL,
    fbitExport bit NULL,
    fdtmTimeStamp datetime NULL,
    fdtmLastModifyTime datetime NULL
);
GO
