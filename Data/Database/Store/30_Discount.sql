-- Promotions and discounts of the sale screen (part 027, UFIDA.Retail.Discount): promotion activities
-- (PromotionPloy) with their time windows, plans (PromotionUnitGroup), promotion methods
-- (PromotionPloyDetail: mode 1 price, 2 ratio, 3 money, 4 gift, 5 gift token; condition 1 amount M,
-- 4 quantity N, 5 both, 3/12/7/13/15 with a further step) and their thresholds (PromotionConditionDStep),
-- promotion prices, item bundles (Promotion, PromotionDetail; their view, once the items have all their columns, is in
-- 80_RetailReceipt.sql), the gifts and gift
-- tokens a sale gives (RetailGiftTokenLargess), member card types and classes and store price
-- adjustments for member prices. A table that an earlier script of this folder creates is left as it is.
CREATE TABLE PromotionPloy (
    fchrPromotionPloyID varchar(40) NOT NULL PRIMARY KEY,
    fchrPromotionPloyCode nvarchar(40) NULL,
    fchrPromotionPloyName nvarchar(100) NULL,
    fchrPromotionPloyTitle nvarchar(100) NULL,
    fdtmStartDate datetime NULL,
    fdtmEndDate datetime NULL,
    fbitStopExec bit NOT NULL DEFAULT 0,
    fbitMustBeExec bit NOT NULL DEFAULT 0,
    fchrVipPriceRule nvarchar(40) NULL,
    fbitAllowDiscountCard bit NOT NULL DEFAULT 0,
    fbitAllowPointPay bit NOT NULL DEFAULT 1,
    fbitDoubleScreen bit NOT NULL DEFAULT 0,
    ftinPromotionUnitOrder int NOT NULL DEFAULT 1,
    fchrMemo nvarchar(200) NULL
)
GO
CREATE TABLE PromotionPloyPeriod (
    fchrPPPeriodID varchar(40) NOT NULL PRIMARY KEY,
    fchrPromotionPloyID varchar(40) NOT NULL,
    fdtmStartTime varchar(12) NULL,
    fdtmEndTime varchar(12) NULL
)
GO
CREATE TABLE PromotionUnitGroup (
    fchrPromotionUnitGroupID varchar(40) NOT NULL PRIMARY KEY,
    fchrPromotionPloyID varchar(40) NOT NULL,
    fchrPromotionUnitGroupCode nvarchar(40) NULL,
    fchrPromotionUnitGroupName nvarchar(100) NULL,
    ftinOrder int NOT NULL DEFAULT 0
)
GO
CREATE TABLE PromotionPloyDetail (
    fchrPPDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrPromotionPloyID varchar(40) NOT NULL,
    fchrPromotionUnitGroupID varchar(40) NULL,
    fchrPromotionUnitName nvarchar(100) NULL,
    ftinPromotionUnitMode tinyint NOT NULL DEFAULT 0,
    ftinPromotionUnitCondition tinyint NOT NULL DEFAULT 0,
    fchrItemRangeSQL nvarchar(2000) NULL,
    fchrItemRangeSQLText nvarchar(500) NULL,
    fchrContItemRangeSQL nvarchar(2000) NULL,
    fintAssignMode int NOT NULL DEFAULT 0,
    fchrWeekDays varchar(10) NOT NULL DEFAULT '1234567',
    fbitOnlyVip int NOT NULL DEFAULT 0,
    fchrVipCardClassIDs nvarchar(500) NULL,
    fintvipbirth int NOT NULL DEFAULT 0,
    fintComptMethod int NOT NULL DEFAULT 1,
    fbitSelectLargess bit NOT NULL DEFAULT 0,
    ftinOrder int NOT NULL DEFAULT 0
)
GO
CREATE TABLE PromotionConditionDStep (
    fchrPPDStepID varchar(40) NOT NULL PRIMARY KEY,
    fchrPPDetailID varchar(40) NOT NULL,
    flotMinMoney float NOT NULL DEFAULT 0,
    flotMinQuantity float NOT NULL DEFAULT 0,
    flotDiscountRate float NULL,
    flotDiscount float NULL,
    flotStepMoney float NULL,
    flotStepQuantity float NULL,
    flotAddMoney float NULL,
    flotPresentNum float NULL,
    fchrPresentRangeSQL nvarchar(2000) NULL,
    fchrPresentRangeSQLNoUserDef nvarchar(2000) NULL,
    fchrPresentRangeSQLText nvarchar(500) NULL,
    fchrContItemRangeSQL nvarchar(2000) NULL
)
GO
CREATE TABLE PromotionPloyPrice (
    fchrPPPriceID varchar(40) NOT NULL PRIMARY KEY,
    fchrPPDetailID varchar(40) NOT NULL,
    fchrItemID varchar(40) NOT NULL,
    fchrFree1 nvarchar(60) NULL, fchrFree2 nvarchar(60) NULL, fchrFree3 nvarchar(60) NULL, fchrFree4 nvarchar(60) NULL, fchrFree5 nvarchar(60) NULL,
    fchrFree6 nvarchar(60) NULL, fchrFree7 nvarchar(60) NULL, fchrFree8 nvarchar(60) NULL, fchrFree9 nvarchar(60) NULL, fchrFree10 nvarchar(60) NULL,
    flotPromotionPrice float NULL,
    ftinSpecial tinyint NULL,
    flotMinQuantity float NULL,
    flotMaxQuantity float NULL
)
GO
CREATE TABLE Promotion (
    fchrPromotionID varchar(40) NOT NULL PRIMARY KEY,
    fnarPromotionCode nvarchar(40) NULL,
    fnarPromotionName nvarchar(100) NULL,
    fchrAddCode nvarchar(40) NULL,
    ftinPromotionType tinyint NOT NULL DEFAULT 0,
    fbitIsDynamic bit NOT NULL DEFAULT 0,
    flotPrice float NULL,
    fdtmStartDate datetime NULL,
    fdtmInvalidDate datetime NULL,
    fbitMultiPeriod bit NOT NULL DEFAULT 0,
    fbitNoUsed bit NOT NULL DEFAULT 0
)
GO
-- A bundle's start (@flag 0) or end (@flag 1) date as 'yyyy-MM-dd' text, compared with the bill's date;
-- no start date is the earliest day, no end date the last.
CREATE FUNCTION f_GetDateByDateTime (@date datetime, @flag int)
RETURNS varchar(10)
AS
BEGIN
    IF @date IS NULL
    BEGIN
        IF @flag = 0 RETURN '1900-01-01'
        RETURN '9999-12-31'
    END
    RETURN CONVERT(varchar(10), @date, 120)
END
GO
CREATE TABLE PromotionDetail (
    fchrPromotionDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrPromotionID varchar(40) NOT NULL,
    fchrItemID varchar(40) NOT NULL,
    fintTeamNum int NOT NULL DEFAULT 1,
    fintQuantity float NOT NULL DEFAULT 1,
    flotRealPrice float NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'Item')
CREATE TABLE Item (
    fchrItemID varchar(40) NOT NULL PRIMARY KEY
)
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fchrItemCode') ALTER TABLE Item ADD fchrItemCode nvarchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fchrItemName') ALTER TABLE Item ADD fchrItemName nvarchar(100) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fchrBarCode') ALTER TABLE Item ADD fchrBarCode nvarchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fchrUnitName') ALTER TABLE Item ADD fchrUnitName nvarchar(20) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'flotQuotePrice') ALTER TABLE Item ADD flotQuotePrice float NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'flotVipPrice1') ALTER TABLE Item ADD flotVipPrice1 float NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'flotVipPrice2') ALTER TABLE Item ADD flotVipPrice2 float NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'flotVipPrice3') ALTER TABLE Item ADD flotVipPrice3 float NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'flotVipPrice4') ALTER TABLE Item ADD flotVipPrice4 float NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'flotVipPrice5') ALTER TABLE Item ADD flotVipPrice5 float NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'flotVipPrice6') ALTER TABLE Item ADD flotVipPrice6 float NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitVIP') ALTER TABLE Item ADD fbitVIP bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitSpecial') ALTER TABLE Item ADD fbitSpecial bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitDiscount') ALTER TABLE Item ADD fbitDiscount bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'ftinItemModel') ALTER TABLE Item ADD ftinItemModel tinyint NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('Item') AND name = 'fbitNoUsed') ALTER TABLE Item ADD fbitNoUsed bit NOT NULL DEFAULT 0
GO
CREATE TABLE RetailGiftTokenLargess (
    fchrRetailGiftTokenLargessID varchar(40) NOT NULL PRIMARY KEY,
    fchrRetailVouchID varchar(40) NOT NULL,
    flotAddMoney float NULL,
    flotQuantity float NULL,
    flotUnitPrice float NULL,
    flotCount float NULL,
    fstrAreaSQL nvarchar(2000) NULL,
    fstrFreeAreaSQL nvarchar(2000) NULL,
    fchrSalesPromotionID varchar(40) NULL,
    fchrBluePrintID varchar(40) NULL,
    fintSalesPromotionType int NULL,
    fchrLargessID varchar(40) NULL,
    fchrPreferentialQuomodoID varchar(40) NULL,
    fchrAreaDescription nvarchar(500) NULL,
    fchrQuomodoName nvarchar(100) NULL,
    fchrBluePrintName nvarchar(100) NULL,
    fchrSalesPromotionName nvarchar(100) NULL,
    fchrSalesPromotionTitle nvarchar(100) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'vipcardtype')
CREATE TABLE vipcardtype (
    fchrVipCardTypeID varchar(40) NOT NULL PRIMARY KEY
)
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('vipcardtype') AND name = 'fchrCardTypeCode') ALTER TABLE vipcardtype ADD fchrCardTypeCode nvarchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('vipcardtype') AND name = 'fnarcardtypename') ALTER TABLE vipcardtype ADD fnarcardtypename nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('vipcardtype') AND name = 'fdecvipdiscountrate') ALTER TABLE vipcardtype ADD fdecvipdiscountrate decimal(18, 4) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('vipcardtype') AND name = 'fintDiscountModle') ALTER TABLE vipcardtype ADD fintDiscountModle int NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('vipcardtype') AND name = 'fintVipPriceClass') ALTER TABLE vipcardtype ADD fintVipPriceClass int NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('vipcardtype') AND name = 'fintVipLevel') ALTER TABLE vipcardtype ADD fintVipLevel int NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('vipcardtype') AND name = 'fbitNoUsed') ALTER TABLE vipcardtype ADD fbitNoUsed bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VIPCardClass')
CREATE TABLE VIPCardClass (
    fchrVIPCardClassID varchar(40) NOT NULL PRIMARY KEY
)
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('VIPCardClass') AND name = 'fchrVIPCardClassCode') ALTER TABLE VIPCardClass ADD fchrVIPCardClassCode nvarchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('VIPCardClass') AND name = 'fchrVIPCardClassName') ALTER TABLE VIPCardClass ADD fchrVIPCardClassName nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('VIPCardClass') AND name = 'fchrVIPCardTypeID') ALTER TABLE VIPCardClass ADD fchrVIPCardTypeID varchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('VIPCardClass') AND name = 'fchrVIPPointPayRuleID') ALTER TABLE VIPCardClass ADD fchrVIPPointPayRuleID varchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('VIPCardClass') AND name = 'fchrAddPointRuleID') ALTER TABLE VIPCardClass ADD fchrAddPointRuleID varchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('VIPCardClass') AND name = 'fbitNoUsed') ALTER TABLE VIPCardClass ADD fbitNoUsed bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('VIPCardClass') AND name = 'fbitDefaultClass') ALTER TABLE VIPCardClass ADD fbitDefaultClass bit NULL
GO
CREATE TABLE ItemAdjustPrice (
    fchrItemAdjustPriceID varchar(40) NOT NULL PRIMARY KEY,
    fchrItemID varchar(40) NOT NULL,
    fchrFree1 nvarchar(60) NULL, fchrFree2 nvarchar(60) NULL, fchrFree3 nvarchar(60) NULL, fchrFree4 nvarchar(60) NULL, fchrFree5 nvarchar(60) NULL,
    fchrFree6 nvarchar(60) NULL, fchrFree7 nvarchar(60) NULL, fchrFree8 nvarchar(60) NULL, fchrFree9 nvarchar(60) NULL, fchrFree10 nvarchar(60) NULL,
    fdtmDate datetime NULL,
    flotQuotePrice float NULL,
    flotVipPrice1 float NULL, flotVipPrice2 float NULL, flotVipPrice3 float NULL,
    flotVipPrice4 float NULL, flotVipPrice5 float NULL, flotVipPrice6 float NULL
)
GO
-- The bundle reference (Data/XML/Refer/ref_Promotion.xml, F11 and a typed bundle code): the bundles in use,
-- their code and name under the names the sale screen's date and code conditions use.
IF OBJECT_ID('viewPromotion') IS NOT NULL DROP VIEW viewPromotion
GO
CREATE VIEW viewPromotion AS
SELECT p.*, p.fnarPromotionCode AS fchrPromotionCode, p.fnarPromotionName AS fchrPromotionName
FROM Promotion p
WHERE ISNULL(p.fbitNoUsed, 0) = 0
GO
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = 'ref_Promotion')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('ref_Promotion', 'viewPromotion', '', '', 'fchrPromotionCode', 2, 0, 'fchrPromotionID')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = 'ref_Promotion')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('ref_Promotion', 'fchrPromotionID', N'促销组合ID', 0, '=', '''', '''', 1),
       ('ref_Promotion', 'fchrPromotionCode', N'促销组合编码', 1, 'LIKE', '''', '''', 2),
       ('ref_Promotion', 'fchrPromotionName', N'促销组合名称', 1, 'LIKE', '''', '''', 3),
       ('ref_Promotion', 'fchrAddCode', N'助记码', 1, 'LIKE', '''', '''', 4),
       ('ref_Promotion', 'fbitIsDynamic', N'是否动态促销', 0, '=', '', '', 5),
       ('ref_Promotion', 'ISNULL(flotPrice,0)', N'组合价', 0, '=', '', '', 6)
GO
