-- Sale screen (part 039: FormRetail and its commands): the item columns and the item view the sale screen
-- looks items up in (viewItemForSale; references Ref_BarCodeForSale and ref_EmployeeEnabled), the storage
-- position and special-price level functions its queries call, sale types and member notes. A table or
-- column that an earlier script of this folder creates is left as it is.
IF COL_LENGTH('Item', 'fbitCanSale') IS NULL ALTER TABLE Item ADD fbitCanSale bit NOT NULL DEFAULT 1
IF COL_LENGTH('Item', 'fbitPriceCanBeModify') IS NULL ALTER TABLE Item ADD fbitPriceCanBeModify bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'ftinCounterId') IS NULL ALTER TABLE Item ADD ftinCounterId int NULL
IF COL_LENGTH('Item', 'fbitUse') IS NULL ALTER TABLE Item ADD fbitUse bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fintProcess') IS NULL ALTER TABLE Item ADD fintProcess int NULL
IF COL_LENGTH('Item', 'fintSaleType') IS NULL ALTER TABLE Item ADD fintSaleType int NULL
IF COL_LENGTH('RMUserDefBase', 'fbitInput') IS NULL ALTER TABLE RMUserDefBase ADD fbitInput bit NOT NULL DEFAULT 0
IF COL_LENGTH('RMUserDefBase', 'fchrItem') IS NULL ALTER TABLE RMUserDefBase ADD fchrItem nvarchar(60) NULL
IF COL_LENGTH('ItemType', 'fchrItemTypeName') IS NULL ALTER TABLE ItemType ADD fchrItemTypeName nvarchar(60) NULL
-- The category tree of the sale settings (FormConfig): a category's level (1 is the top), whether it is a leaf.
IF COL_LENGTH('ItemType', 'fintLevel') IS NULL ALTER TABLE ItemType ADD fintLevel int NOT NULL DEFAULT 1
IF COL_LENGTH('ItemType', 'fbitEnd') IS NULL ALTER TABLE ItemType ADD fbitEnd bit NOT NULL DEFAULT 1
IF COL_LENGTH('ItemType', 'fbitIngredient') IS NULL ALTER TABLE ItemType ADD fbitIngredient bit NOT NULL DEFAULT 0
IF COL_LENGTH('ItemType', 'fintSaleType') IS NULL ALTER TABLE ItemType ADD fintSaleType int NULL
-- The dates the save of a return compares when it sums what earlier returns took back of a sold line.
IF COL_LENGTH('RetailVouch', 'fchrRetailDate') IS NULL ALTER TABLE RetailVouch ADD fchrRetailDate datetime NULL
IF COL_LENGTH('RetailVouch', 'fdtmModifyTime') IS NULL ALTER TABLE RetailVouch ADD fdtmModifyTime datetime NULL
GO
-- Special-price level of an item as the sale lines show it: 0 否, 1..6 一级..六级.
IF OBJECT_ID('f_SetSpecialLevels') IS NOT NULL DROP FUNCTION f_SetSpecialLevels
GO
CREATE FUNCTION f_SetSpecialLevels (@special int)
RETURNS nvarchar(10)
AS
BEGIN
    RETURN CASE ISNULL(@special, 0) WHEN 1 THEN N'一级' WHEN 2 THEN N'二级' WHEN 3 THEN N'三级'
        WHEN 4 THEN N'四级' WHEN 5 THEN N'五级' WHEN 6 THEN N'六级' ELSE N'否' END
END
GO
-- Storage position an item goes out of (sale) or comes back into (return): where the store holds most of
-- it, else the store's default out or in position.
IF OBJECT_ID('f_GetOutPosID') IS NOT NULL DROP FUNCTION f_GetOutPosID
GO
CREATE FUNCTION f_GetOutPosID (@fchrItemID varchar(40))
RETURNS varchar(40)
AS
BEGIN
    DECLARE @pos varchar(40)
    SELECT TOP 1 @pos = fchrPosID FROM ItemStocks WHERE fchrItemID = @fchrItemID AND ISNULL(fchrPosID, '') <> '' ORDER BY flotQuantity DESC
    IF @pos IS NULL SELECT TOP 1 @pos = fchrDefaultOutPosID FROM StoreDefine
    RETURN @pos
END
GO
IF OBJECT_ID('f_GetOutPosName') IS NOT NULL DROP FUNCTION f_GetOutPosName
GO
CREATE FUNCTION f_GetOutPosName (@fchrItemID varchar(40))
RETURNS nvarchar(60)
AS
BEGIN
    RETURN (SELECT fchrPosName FROM Position WHERE fchrPosID = dbo.f_GetOutPosID(@fchrItemID))
END
GO
IF OBJECT_ID('f_GetPosID') IS NOT NULL DROP FUNCTION f_GetPosID
GO
CREATE FUNCTION f_GetPosID (@fchrItemID varchar(40))
RETURNS varchar(40)
AS
BEGIN
    DECLARE @pos varchar(40)
    SELECT TOP 1 @pos = fchrPosID FROM ItemStocks WHERE fchrItemID = @fchrItemID AND ISNULL(fchrPosID, '') <> '' ORDER BY flotQuantity DESC
    IF @pos IS NULL SELECT TOP 1 @pos = fchrDefaultInPosID FROM StoreDefine
    RETURN @pos
END
GO
IF OBJECT_ID('f_GetPosName') IS NOT NULL DROP FUNCTION f_GetPosName
GO
CREATE FUNCTION f_GetPosName (@fchrItemID varchar(40))
RETURNS nvarchar(60)
AS
BEGIN
    RETURN (SELECT fchrPosName FROM Position WHERE fchrPosID = dbo.f_GetPosID(@fchrItemID))
END
GO
-- The items the sale screen sells, with their type code and name (the screen adds fbitCanSale=1).
IF OBJECT_ID('viewItemForSale') IS NOT NULL DROP VIEW viewItemForSale
GO
CREATE VIEW viewItemForSale AS
SELECT i.*, t.fchrItemType, t.fchrItemTypeName
FROM Item i
LEFT JOIN ItemType t ON t.fchrItemTypeID = i.fchrItemTypeID
WHERE ISNULL(i.fbitNoUsed, 0) = 0
GO
-- A bundle's items as the sale screen puts them into the sale (组合促销, a typed bundle code): the item with every
-- column the items have by now, its price in the bundle (PromotionDetail.flotPrice, else its own) as its price,
-- its type, its print type's template and printer, and its place in the bundle.
IF COL_LENGTH('Item', 'floatSaleTax') IS NULL ALTER TABLE Item ADD floatSaleTax float NULL
IF COL_LENGTH('Item', 'fbitFitWholeFavorable') IS NULL ALTER TABLE Item ADD fbitFitWholeFavorable bit NULL
IF COL_LENGTH('PromotionDetail', 'flotPrice') IS NULL ALTER TABLE PromotionDetail ADD flotPrice float NULL
GO
CREATE VIEW ViewItemForPromotion AS
SELECT i.fchrItemID, i.fchrItemCode, i.fchrItemName, i.fbitSerialNo, i.fbitIsGiftToken, i.fbitBatch, i.fbitValidDay,
    i.fbitfree1, i.fbitfree2, i.fbitfree3, i.fbitfree4, i.fbitfree5, i.fbitfree6, i.fbitfree7, i.fbitfree8, i.fbitfree9, i.fbitfree10,
    i.fchrPrintTypeID, i.fchrBarCode, i.fchrUnitName, ISNULL(d.flotPrice, i.flotQuotePrice) AS flotQuotePrice,
    i.flotVipPrice1, i.flotVipPrice2, i.flotVipPrice3, i.flotVipPrice4, i.flotVipPrice5, i.flotVipPrice6, i.fbitVIP, i.fbitSpecial,
    i.fbitDiscount, i.ftinItemModel, i.fbitNoUsed, i.fchrAddCode, i.fchrUnitID, i.fchrItemTypeID, i.fchrSpec, i.fchrLevel,
    i.fchrProducingArea, i.fchrYear, i.fchrQuarter, i.fbitOTC, i.fintValidDays, i.fbitIsStoredCard, i.fbitElecGift, i.fbitIngredient,
    i.fintBackRule, i.fchrGtCode, i.fchrItemCDef1, i.fchrItemCDef2, i.fchrItemCDef3, i.fchrItemCDef4, i.fchrItemCDef5, i.fchrItemCDef6,
    i.fchrItemCDef7, i.fchrItemCDef8, i.fchrItemCDef9, i.fchrItemCDef10, i.fchrItemCDef11, i.fchrItemCDef12, i.fchrItemCDef13,
    i.fchrItemCDef14, i.fchrItemCDef15, i.fchrItemCDef16, i.fbitInstantSale, i.fdtmGiftInvalidate, i.fchrSql, i.fintSerialNoLen,
    i.fbitCanSale, i.fbitPriceCanBeModify, i.ftinCounterId, i.fbitUse, i.fintProcess, i.fintSaleType, i.floatSaleTax,
    i.fbitFitWholeFavorable, t.fchrItemType, t.fchrItemTypeName, pt.fchrTemplateName, pp.fchrPrinterName,
    d.fchrPromotionID, d.fintTeamNum, d.fintQuantity, d.flotRealPrice, p.ftinPromotionType, p.fbitIsDynamic
FROM PromotionDetail d
INNER JOIN Promotion p ON p.fchrPromotionID = d.fchrPromotionID
INNER JOIN Item i ON i.fchrItemID = d.fchrItemID
LEFT JOIN ItemType t ON t.fchrItemTypeID = i.fchrItemTypeID
LEFT JOIN PrintType pt ON pt.fchrPrintTypeID = i.fchrPrintTypeID
LEFT JOIN PrintTypeToPrinter pp ON pp.fchrPrintTypeID = i.fchrPrintTypeID
GO
-- A held sale's lines as the sale screen shows them when it is resumed: with the item's name, unit and spec;
-- and the sale's state that the stock checks read of the lines (unpaid, presale, online order).
IF OBJECT_ID('viewRetailVouchDetail') IS NOT NULL DROP VIEW viewRetailVouchDetail
GO
CREATE VIEW viewRetailVouchDetail AS
SELECT d.*, i.fchrItemName, i.fchrUnitID, i.fchrUnitName, i.fchrSpec, v.ftinPayment, v.fbitNegative, v.fintPresellState, v.ftinState,
    v.ftinSource, v.fbitECOrder, v.fchrECOrderID, v.fintECState, v.fchrShipmentStoreID
FROM RetailVouchDetail d
LEFT JOIN Item i ON i.fchrItemID = d.fchrItemID
LEFT JOIN RetailVouch v ON v.fchrRetailVouchID = d.fchrRetailVouchID
GO
-- The sale screen's item reference: each field under the name the template's 录入区 reads it by.
DELETE FROM ReferSet WHERE fchrReferName IN ('Ref_BarCodeForSale', 'ref_EmployeeEnabled')
DELETE FROM ReferSets WHERE fchrReferName IN ('Ref_BarCodeForSale', 'ref_EmployeeEnabled')
GO
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('Ref_BarCodeForSale', 'viewItemForSale', '', '', 'fchrItemCode', 1, 1, 'fchrItemID'),
       ('ref_EmployeeEnabled', 'Employee', 'ISNULL(fbitNoUsed,0)=0', '', 'fchrEmployeeCode', 2, 0, 'fchrEmployeeID')
GO
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('Ref_BarCodeForSale', 'fchrItemID', N'存货id', 0, '=', '''', '''', 1),
       ('Ref_BarCodeForSale', 'fchrBarCode', N'条码', 1, 'LIKE', '''', '''', 2),
       ('Ref_BarCodeForSale', 'fchrItemCode', N'存货编码', 1, 'LIKE', '''', '''', 3),
       ('Ref_BarCodeForSale', 'fchrItemName', N'存货名称', 1, 'LIKE', '''', '''', 4),
       ('Ref_BarCodeForSale', 'fchrAddCode', N'助记码', 1, 'LIKE', '''', '''', 5),
       ('Ref_BarCodeForSale', 'fchrSpec', N'规格型号', 0, '=', '''', '''', 6),
       ('Ref_BarCodeForSale', 'fchrUnitName', N'计量单位', 0, '=', '''', '''', 7),
       ('Ref_BarCodeForSale', 'fchrUnitID', 'fchrUnitID', 0, '=', '''', '''', 8),
       ('Ref_BarCodeForSale', 'ISNULL(flotQuotePrice,0)', N'零售价', 0, '=', '', '', 9),
       ('Ref_BarCodeForSale', 'ftinItemModel', N'商品模式', 0, '=', '', '', 10),
       ('Ref_BarCodeForSale', 'ISNULL(fbitPriceCanBeModify,0)', N'是否允许开单改价', 0, '=', '', '', 11),
       ('Ref_BarCodeForSale', 'ISNULL(fbitVIP,0)', N'是否适用VIP卡', 0, '=', '', '', 12),
       ('Ref_BarCodeForSale', 'ISNULL(fbitDiscount,0)', N'是否适用折扣卡', 0, '=', '', '', 13),
       ('Ref_BarCodeForSale', 'ISNULL(fbitOTC,0)', N'是否非处方药', 0, '=', '', '', 14),
       ('Ref_BarCodeForSale', 'ISNULL(fbitSerialNo,0)', N'是否序列号管理', 0, '=', '', '', 15),
       ('Ref_BarCodeForSale', 'ISNULL(fbitBatch,0)', N'是否批次管理', 0, '=', '', '', 16),
       ('Ref_BarCodeForSale', 'ISNULL(fbitValidDay,0)', N'是否有效期管理', 0, '=', '', '', 17),
       ('Ref_BarCodeForSale', 'ISNULL(fbitIsGiftToken,0)', 'fbitIsGiftToken', 0, '=', '', '', 18),
       ('Ref_BarCodeForSale', 'ISNULL(fbitIsStoredCard,0)', 'fbitIsStoredCard', 0, '=', '', '', 19),
       ('Ref_BarCodeForSale', 'ISNULL(fbitElecGift,0)', 'fbitElecGift', 0, '=', '', '', 20),
       ('Ref_BarCodeForSale', 'ISNULL(fbitInstantSale,0)', 'fbitInstantSale', 0, '=', '', '', 21),
       ('Ref_BarCodeForSale', 'ISNULL(fbitIngredient,0)', 'fbitIngredient', 0, '=', '', '', 22),
       ('Ref_BarCodeForSale', 'fintBackRule', 'fintBackRule', 0, '=', '', '', 23),
       ('Ref_BarCodeForSale', 'fintProcess', 'fintProcess', 0, '=', '', '', 24),
       ('Ref_BarCodeForSale', 'fintSaleType', 'fintSaleType', 0, '=', '', '', 25),
       ('Ref_BarCodeForSale', 'fintSerialNoLen', N'序列号长度', 0, '=', '', '', 26),
       ('Ref_BarCodeForSale', 'fintValidDays', N'有效天数', 0, '=', '', '', 27),
       ('Ref_BarCodeForSale', 'fchrLevel', N'药品等级', 0, '=', '''', '''', 28),
       ('Ref_BarCodeForSale', 'fchrProducingArea', N'产地', 0, '=', '''', '''', 29),
       ('Ref_BarCodeForSale', 'CAST(ISNULL(fbitSpecial,0) AS int)', N'特价编号', 0, '=', '', '', 30),
       ('Ref_BarCodeForSale', 'dbo.f_SetSpecialLevels(fbitSpecial)', N'是否特殊商品', 0, '=', '', '', 31),
       ('Ref_BarCodeForSale', 'fchrItemType', N'商品类别编码', 0, '=', '''', '''', 32),
       ('Ref_BarCodeForSale', 'fchrItemTypeName', 'fchrItemTypeName', 0, '=', '''', '''', 33),
       ('Ref_BarCodeForSale', 'fchrQuarter', N'季节', 0, '=', '''', '''', 34),
       ('Ref_BarCodeForSale', 'fchrYear', N'年份', 0, '=', '''', '''', 35),
       ('Ref_BarCodeForSale', 'ISNULL(flotVipPrice1,0)', N'VIP一级价', 0, '=', '', '', 36),
       ('Ref_BarCodeForSale', 'ISNULL(flotVipPrice2,0)', N'VIP二级价', 0, '=', '', '', 37),
       ('Ref_BarCodeForSale', 'ISNULL(flotVipPrice3,0)', N'VIP三级价', 0, '=', '', '', 38),
       ('Ref_BarCodeForSale', 'ISNULL(flotVipPrice4,0)', N'VIP四级价', 0, '=', '', '', 39),
       ('Ref_BarCodeForSale', 'ISNULL(flotVipPrice5,0)', N'VIP五级价', 0, '=', '', '', 40),
       ('Ref_BarCodeForSale', 'ISNULL(flotVipPrice6,0)', N'VIP六级价', 0, '=', '', '', 41),
       ('Ref_BarCodeForSale', 'ISNULL(fbitfree1,0)', N'启用自由项1', 0, '=', '', '', 42),
       ('Ref_BarCodeForSale', 'ISNULL(fbitfree2,0)', N'启用自由项2', 0, '=', '', '', 43),
       ('Ref_BarCodeForSale', 'ISNULL(fbitfree3,0)', N'启用自由项3', 0, '=', '', '', 44),
       ('Ref_BarCodeForSale', 'ISNULL(fbitfree4,0)', N'启用自由项4', 0, '=', '', '', 45),
       ('Ref_BarCodeForSale', 'ISNULL(fbitfree5,0)', N'启用自由项5', 0, '=', '', '', 46),
       ('Ref_BarCodeForSale', 'ISNULL(fbitfree6,0)', N'启用自由项6', 0, '=', '', '', 47),
       ('Ref_BarCodeForSale', 'ISNULL(fbitfree7,0)', N'启用自由项7', 0, '=', '', '', 48),
       ('Ref_BarCodeForSale', 'ISNULL(fbitfree8,0)', N'启用自由项8', 0, '=', '', '', 49),
       ('Ref_BarCodeForSale', 'ISNULL(fbitfree9,0)', N'启用自由项9', 0, '=', '', '', 50),
       ('Ref_BarCodeForSale', 'ISNULL(fbitfree10,0)', N'启用自由项10', 0, '=', '', '', 51),
       ('Ref_BarCodeForSale', 'CASE WHEN ftinItemModel = 0 THEN NULL ELSE dbo.f_GetOutPosID(fchrItemID) END', N'货位ID', 0, '=', '', '', 52),
       ('Ref_BarCodeForSale', 'CASE WHEN ftinItemModel = 0 THEN NULL ELSE dbo.f_GetOutPosName(fchrItemID) END', N'货位名称', 0, '=', '', '', 53),
       ('ref_EmployeeEnabled', 'fchrEmployeeID', 'fchrEmployeeID', 0, '=', '''', '''', 1),
       ('ref_EmployeeEnabled', 'fchrEmployeeCode', 'fchrEmployeeCode', 1, 'LIKE', '''', '''', 2),
       ('ref_EmployeeEnabled', 'fchrEmployeeName', 'fchrEmployeeName', 1, 'LIKE', '''', '''', 3)
GO
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
SELECT 'Ref_BarCodeForSale', name, name, 0, '=', '''', '''', 60 + colid FROM syscolumns
WHERE id = OBJECT_ID('Item') AND name LIKE 'fchrItemCDef%'
GO
-- The item buttons of the touch sale (UFrmItemPicker, FormItemButton) and the other item look-ups by code read the
-- same fields of the same view under the reference name ItemForSale.
DELETE FROM ReferSet WHERE fchrReferName = 'ItemForSale'
DELETE FROM ReferSets WHERE fchrReferName = 'ItemForSale'
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
SELECT 'ItemForSale', fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey FROM ReferSet WHERE fchrReferName = 'Ref_BarCodeForSale'
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
SELECT 'ItemForSale', fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder FROM ReferSets WHERE fchrReferName = 'Ref_BarCodeForSale'
GO
-- The item box while a bundle is open (Ref_ItemForPromotion, on the condition fchrpromotionID='...'): the bundle's items
-- with the sale's item fields, their price in the bundle, and the bundle, member item and shared price the sale line takes.
DELETE FROM ReferSet WHERE fchrReferName = 'Ref_ItemForPromotion'
DELETE FROM ReferSets WHERE fchrReferName = 'Ref_ItemForPromotion'
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
SELECT 'Ref_ItemForPromotion', 'ViewItemForPromotion', fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey FROM ReferSet WHERE fchrReferName = 'Ref_BarCodeForSale'
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
SELECT 'Ref_ItemForPromotion', fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder FROM ReferSets WHERE fchrReferName = 'Ref_BarCodeForSale'
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('Ref_ItemForPromotion', 'fchrPromotionID', N'促销ID', 0, '=', '''', '''', 101),
       ('Ref_ItemForPromotion', 'fintTeamNum', N'成员项', 0, '=', '', '', 102),
       ('Ref_ItemForPromotion', 'ISNULL(flotRealPrice,0)', N'分摊价格', 0, '=', '', '', 103),
       ('Ref_ItemForPromotion', 'ftinPromotionType', N'促销类型', 0, '=', '', '', 104)
GO
-- Sale types the cashier may give a sale (fintModel 1 sale, 2 other; fbitDefault the one a new sale takes).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'SaleType')
CREATE TABLE SaleType (
    fchrSaleTypeID varchar(40) NOT NULL PRIMARY KEY,
    fchrSaleTypeCode nvarchar(40) NULL,
    fchrSaleTypeName nvarchar(60) NULL,
    fintModel int NULL,
    fbitDefault bit NOT NULL DEFAULT 0,
    fbitNoUsed bit NOT NULL DEFAULT 0
)
GO
-- Notes the cashier keeps on a member (the member screen's note list).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VipConsumerNote')
CREATE TABLE VipConsumerNote (
    fchrVipCode varchar(60) NOT NULL,
    fdtmNoteDate datetime NULL,
    fchrNote nvarchar(500) NULL
)
GO
-- The lines of earlier sales that can still be returned against them (the sale screen's 原单退货, list
-- template 列表_退货商品_W): each sold line with what is left of it, its quantity less what the saved returns
-- that refer to it (fchrCoRetailDetailID) took back, and the sale's header fields the return takes over.
IF OBJECT_ID('viewRetailVouchForBack') IS NOT NULL DROP VIEW viewRetailVouchForBack
GO
CREATE VIEW viewRetailVouchForBack AS
SELECT d.fchrRetailVouchDetailID AS id, d.fchrRetailVouchID, d.fchrCoRetailDetailID, d.ftinOrder, v.fchrCode, v.fdtmDate AS 单据日期,
    d.fchrItemID, d.fchrItemCode, i.fchrItemName, i.fchrUnitName, d.flotQuotePrice, d.flotPrice,
    d.flotQuantity + ISNULL((SELECT SUM(b.flotQuantity) FROM RetailVouchDetail b INNER JOIN RetailVouch r ON r.fchrRetailVouchID = b.fchrRetailVouchID
        WHERE b.fchrCoRetailDetailID = d.fchrRetailVouchDetailID AND r.fbitNegative <> 2), 0) AS flotQuantity,
    d.ftinItemModel, d.fbitDiscount, d.fbitVIP, d.fchrPromotionID, d.ftinPresentType, d.fchrChangeNo, d.fintBackRule,
    v.fbitChangeNo, v.fchrChangeNoItemID, v.fchrVipConsumerID, v.fchrVIPCardClassID, v.fnarvipcardcode AS VIP卡号, v.flotPointBalance,
    v.fchrYLStoredCardCode, v.fchrSaleTypeID, v.fchrSaleTypeCode, v.fchrOpenID, v.fintWechatID, v.fchrOweCustID,
    v.fchrUH1, v.fchrUH2, v.fchrUH3, v.fdtmUH4, v.fintUH5, v.fdtmUH6, v.flotUH7, v.fchrUH8, v.fchrUH9, v.fchrUH10, v.fchrUH11,
    v.fchrUH12, v.fchrUH13, v.fchrUH14, v.fintUH15, v.flotUH16, v.fchrdeliveradd, v.fchrcusperson
FROM RetailVouchDetail d
INNER JOIN RetailVouch v ON v.fchrRetailVouchID = d.fchrRetailVouchID
INNER JOIN Item i ON i.fchrItemID = d.fchrItemID
WHERE v.fbitNegative = 0 AND d.flotQuantity > 0
GO
DELETE FROM ReferSet WHERE fchrReferName = N'列表_退货商品_W'
DELETE FROM ReferSets WHERE fchrReferName = N'列表_退货商品_W'
GO
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES (N'列表_退货商品_W', 'viewRetailVouchForBack', 'flotQuantity>0', '', 'fchrCode,ftinOrder', 0, 0, 'id')
GO
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
SELECT N'列表_退货商品_W', name, name, 0, '=', '''', '''', colid FROM syscolumns
WHERE id = OBJECT_ID('viewRetailVouchForBack')
GO
-- The day-end close (零售日报, frmRetailReport): its three settings (delete held sales, delete unpaid sales
-- and returns, how many sales one report sums), the reports it makes and their lines, one per item.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'BaseParameterData')
CREATE TABLE BaseParameterData (
    fchrID varchar(40) NOT NULL PRIMARY KEY,
    fchrValue nvarchar(200) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM BaseParameterData WHERE fchrID = 'A57809D0-7AA8-49E0-8328-782EAF196302')
INSERT INTO BaseParameterData (fchrID, fchrValue) VALUES ('A57809D0-7AA8-49E0-8328-782EAF196302', '1'),
    ('BBB93BCF-670D-44E2-A420-032363038743', '1'), ('BBC52D43-71EE-493F-BA8D-3D0E8DDB3603', '50')
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RetailReport')
CREATE TABLE RetailReport (
    fchrRetailReportID varchar(40) NOT NULL PRIMARY KEY,
    fchrCode nvarchar(40) NULL,
    fdtmDate datetime NULL,
    fdtmRetailVouchDate datetime NULL,
    ftinSource int NULL,
    ftinState int NULL,
    fintPresellStyle int NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RetailReportDetail')
CREATE TABLE RetailReportDetail (
    fchrRetailReportDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrRetailReportID varchar(40) NOT NULL,
    fchrItemID varchar(40) NULL,
    flotQuantity float NULL,
    flotMoney float NULL
)
GO
-- Deletes the held sales (@fbitSuspend 1) and the unpaid sales and returns (@fbitNoPay 1), then sums the paid
-- sales not yet closed into reports of at most @fintMax sales each; each sale keeps its report's ID.
IF OBJECT_ID('procDoWithRetailReport') IS NOT NULL DROP PROCEDURE procDoWithRetailReport
GO
CREATE PROCEDURE procDoWithRetailReport
    @fintMax int,
    @fbitNoPay int,
    @fbitSuspend int
AS
BEGIN
    DECLARE @id varchar(40)
    IF @fbitSuspend = 1
    BEGIN
        DELETE FROM RetailVouchDetail WHERE fchrRetailVouchID IN (SELECT fchrRetailVouchID FROM RetailVouch WHERE fbitNegative = 2)
        DELETE FROM RetailVouch WHERE fbitNegative = 2
    END
    IF @fbitNoPay = 1
    BEGIN
        DELETE FROM RetailVouchDetail WHERE fchrRetailVouchID IN (SELECT fchrRetailVouchID FROM RetailVouch WHERE fchrGatheringVouchID IS NULL AND fbitNegative <> 2)
        DELETE FROM RetailVouch WHERE fchrGatheringVouchID IS NULL AND fbitNegative <> 2
    END
    WHILE EXISTS (SELECT 1 FROM RetailVouch WHERE ISNULL(fbitExport, 0) = 0 AND fchrGatheringVouchID IS NOT NULL AND fchrRetailReportID IS NULL)
    BEGIN
        SET @id = NEWID()
        INSERT INTO RetailReport (fchrRetailReportID, fdtmDate, fdtmRetailVouchDate) VALUES (@id, GETDATE(), CONVERT(datetime, CONVERT(varchar(10), GETDATE(), 120)))
        UPDATE RetailVouch SET fchrRetailReportID = @id WHERE fchrRetailVouchID IN (SELECT TOP (@fintMax) fchrRetailVouchID FROM RetailVouch
            WHERE ISNULL(fbitExport, 0) = 0 AND fchrGatheringVouchID IS NOT NULL AND fchrRetailReportID IS NULL ORDER BY fdtmDate)
        INSERT INTO RetailReportDetail (fchrRetailReportDetailID, fchrRetailReportID, fchrItemID, flotQuantity, flotMoney)
        SELECT NEWID(), @id, d.fchrItemID, SUM(d.flotQuantity), SUM(d.flotMoney) FROM RetailVouchDetail d
            INNER JOIN RetailVouch v ON v.fchrRetailVouchID = d.fchrRetailVouchID WHERE v.fchrRetailReportID = @id GROUP BY d.fchrItemID
    END
END
GO
-- The item picker of the sale screen (touch mode, UFrmItemPicker): the categories as a tree by code (a child's
-- code starts with its parent's), with each item's pinyin initials for the search box; its ingredient bar (the
-- groups and the ingredients in rows and columns: an ingredient of its own name, ftinSource 0, or an item)
-- and the price adjustments that give an item its current price.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'Ingredient')
CREATE TABLE Ingredient (
    fchrIngredientID varchar(40) NOT NULL PRIMARY KEY,
    fchrGroupName nvarchar(60) NULL,
    ftinSource int NOT NULL DEFAULT 0,
    fchrIngredientName nvarchar(100) NULL,
    fchrItemID varchar(40) NULL,
    fintRow int NOT NULL DEFAULT 0,
    fintColumn int NOT NULL DEFAULT 0,
    fbitNoUsed bit NOT NULL DEFAULT 0
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'PriceAdjust')
CREATE TABLE PriceAdjust (
    fchrPriceAdjustID varchar(40) NOT NULL PRIMARY KEY,
    fdtmStartDate datetime NULL,
    fdtmEndDate datetime NULL,
    fbitNoUsed bit NOT NULL DEFAULT 0
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'PriceAdjustDetail')
CREATE TABLE PriceAdjustDetail (
    fchrPriceAdjustDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrPriceAdjustID varchar(40) NOT NULL,
    fchrItemID varchar(40) NOT NULL,
    flotQuotePrice decimal(18, 4) NULL
)
GO
IF OBJECT_ID('procGetItemType') IS NOT NULL DROP PROCEDURE procGetItemType
GO
CREATE PROCEDURE procGetItemType
AS
SELECT fchrItemTypeID, fchrItemType, fchrItemTypeName, fintLevel, fbitEnd FROM ItemType ORDER BY fchrItemType
GO
-- Pinyin initials of a text: each Chinese character by the first character of its initial in the Chinese
-- collation's pinyin order, other characters upper-cased as they are.
IF OBJECT_ID('f_GetPy') IS NOT NULL DROP FUNCTION f_GetPy
GO
CREATE FUNCTION f_GetPy (@str nvarchar(4000))
RETURNS nvarchar(4000)
AS
BEGIN
    DECLARE @i int, @c nchar(1), @re nvarchar(4000)
    SET @i = 1
    SET @re = N''
    WHILE @i <= LEN(@str)
    BEGIN
        SET @c = SUBSTRING(@str, @i, 1)
        SET @re = @re + CASE WHEN UNICODE(@c) < 19968 OR UNICODE(@c) > 40869 THEN UPPER(@c)
            WHEN @c >= N'帀' COLLATE Chinese_PRC_CI_AS THEN N'Z' WHEN @c >= N'丫' COLLATE Chinese_PRC_CI_AS THEN N'Y'
            WHEN @c >= N'夕' COLLATE Chinese_PRC_CI_AS THEN N'X' WHEN @c >= N'屲' COLLATE Chinese_PRC_CI_AS THEN N'W'
            WHEN @c >= N'他' COLLATE Chinese_PRC_CI_AS THEN N'T' WHEN @c >= N'仨' COLLATE Chinese_PRC_CI_AS THEN N'S'
            WHEN @c >= N'呥' COLLATE Chinese_PRC_CI_AS THEN N'R' WHEN @c >= N'七' COLLATE Chinese_PRC_CI_AS THEN N'Q'
            WHEN @c >= N'妑' COLLATE Chinese_PRC_CI_AS THEN N'P' WHEN @c >= N'噢' COLLATE Chinese_PRC_CI_AS THEN N'O'
            WHEN @c >= N'拏' COLLATE Chinese_PRC_CI_AS THEN N'N' WHEN @c >= N'嘸' COLLATE Chinese_PRC_CI_AS THEN N'M'
            WHEN @c >= N'垃' COLLATE Chinese_PRC_CI_AS THEN N'L' WHEN @c >= N'咔' COLLATE Chinese_PRC_CI_AS THEN N'K'
            WHEN @c >= N'丌' COLLATE Chinese_PRC_CI_AS THEN N'J' WHEN @c >= N'铪' COLLATE Chinese_PRC_CI_AS THEN N'H'
            WHEN @c >= N'旮' COLLATE Chinese_PRC_CI_AS THEN N'G' WHEN @c >= N'发' COLLATE Chinese_PRC_CI_AS THEN N'F'
            WHEN @c >= N'妸' COLLATE Chinese_PRC_CI_AS THEN N'E' WHEN @c >= N'咑' COLLATE Chinese_PRC_CI_AS THEN N'D'
            WHEN @c >= N'嚓' COLLATE Chinese_PRC_CI_AS THEN N'C' WHEN @c >= N'八' COLLATE Chinese_PRC_CI_AS THEN N'B'
            ELSE N'A' END
        SET @i = @i + 1
    END
    RETURN @re
END
GO
-- The operator reference of the supervisor authorization (frmInputOperator): the fields its handler reads.
DELETE FROM ReferSet WHERE fchrReferName = 'ref_Operator'
DELETE FROM ReferSets WHERE fchrReferName = 'ref_Operator'
GO
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('ref_Operator', 'Operator', 'fbitEnabled=1', '', 'fchrLoginName', 2, 0, 'fchrId')
GO
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('ref_Operator', 'fchrId', 'fchrId', 0, '=', '''', '''', 1),
       ('ref_Operator', 'fchrLoginName', 'fchrLoginName', 1, 'LIKE', '''', '''', 2),
       ('ref_Operator', 'fchrName', 'fchrName', 1, 'LIKE', '''', '''', 3),
       ('ref_Operator', 'fchrPassword', 'fchrPassword', 0, '=', '''', '''', 4),
       ('ref_Operator', 'fchrSalt', 'fchrSalt', 0, '=', '''', '''', 5),
       ('ref_Operator', 'fintExpired', 'fintExpired', 0, '=', '', '', 6),
       ('ref_Operator', 'fdtmLastUpdated', 'fdtmLastUpdated', 0, '=', '''', '''', 7),
       ('ref_Operator', 'fbitAllowOpenDrawer', 'fbitAllowOpenDrawer', 0, '=', '', '', 8),
       ('ref_Operator', 'fbitAllowReturn', 'fbitAllowReturn', 0, '=', '', '', 9),
       ('ref_Operator', 'fbitAllowNegative', 'fbitAllowNegative', 0, '=', '', '', 10),
       ('ref_Operator', 'fbitAllowChange', 'fbitAllowChange', 0, '=', '', '', 11),
       ('ref_Operator', 'fintDiscountType', 'fintDiscountType', 0, '=', '', '', 12),
       ('ref_Operator', 'fintDiscountRatio', 'fintDiscountRatio', 0, '=', '', '', 13),
       ('ref_Operator', 'fintDiscountRatioHighLimit', 'fintDiscountRatioHighLimit', 0, '=', '', '', 14),
       ('ref_Operator', 'fintDiscountSum', 'fintDiscountSum', 0, '=', '', '', 15)
GO
