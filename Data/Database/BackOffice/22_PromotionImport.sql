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
