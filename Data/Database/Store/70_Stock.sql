-- Stock documents of the back office (part 030, UFIDA.Retail.InputData, on the template screens of 007): the
-- stock in/out vouchers with their receive/send types, the stock they move (sp_ModifyInOutVouchStocks, called by
-- the save and delete templates Save_OtherOut and Delete_OtherOut), the stock seen per item (viewItemStocks),
-- stock-taking (CheckSetout with the book quantities of the items it counts, their list CheckSetoutItemList,
-- viewItemStocksCheck, sp_SaveCheckSetoutDetail), requisitions (RequireVouch), shelf-position adjustments (AdjustPosition) and the
-- competitor-brand survey (RivalBrand*). A table or column that an earlier script of this folder creates is left
-- as it is.
IF COL_LENGTH('InOutVouch', 'fchrRSTypeID') IS NULL ALTER TABLE InOutVouch ADD fchrRSTypeID varchar(40) NULL
IF COL_LENGTH('InOutVouch', 'fbitExport') IS NULL ALTER TABLE InOutVouch ADD fbitExport bit NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'ReceiveSendType')
CREATE TABLE ReceiveSendType (
    fchrRSTypeID varchar(40) NOT NULL PRIMARY KEY,
    fchrRSTypeCode varchar(40) NULL,
    fchrRSTypeName nvarchar(60) NULL,
    fbitGiftTokenAsSale bit NOT NULL DEFAULT 0
)
GO
-- The stock a saved in/out voucher moves: @Flag 1 applies the voucher's lines, 0 takes them back (before the
-- voucher is changed or deleted). In-types add to the stock, every other type takes from it.
IF EXISTS (SELECT 1 FROM sysobjects WHERE name = 'sp_ModifyInOutVouchStocks')
DROP PROCEDURE sp_ModifyInOutVouchStocks
GO
CREATE PROCEDURE sp_ModifyInOutVouchStocks
    @ReceiptID varchar(40),
    @Flag int
AS
BEGIN
    DECLARE @Sign float
    SELECT @Sign = CASE WHEN fchrVouchType IN ('C30', 'E01', 'C15', 'C18', 'C20') THEN 1 ELSE -1 END
    FROM InOutVouch WHERE fchrInOutVouchID = @ReceiptID
    IF @Flag = 0
        SET @Sign = -@Sign

    INSERT INTO ItemStocks (fchrItemStocksID, fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5,
        fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10, fchrBatchCode, fchrPosID, flotQuantity)
    SELECT NEWID(), d.fchrItemID, d.fchrFree1, d.fchrFree2, d.fchrFree3, d.fchrFree4, d.fchrFree5,
        d.fchrFree6, d.fchrFree7, d.fchrFree8, d.fchrFree9, d.fchrFree10, d.fchrBatchCode, d.fchrPosID, 0
    FROM (SELECT DISTINCT fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7,
            fchrFree8, fchrFree9, fchrFree10, fchrBatchCode, fchrPosID
          FROM InOutVouchDetail WHERE fchrInOutVouchID = @ReceiptID) d
    WHERE NOT EXISTS (SELECT 1 FROM ItemStocks s WHERE s.fchrItemID = d.fchrItemID
        AND ISNULL(s.fchrFree1, '') = ISNULL(d.fchrFree1, '') AND ISNULL(s.fchrFree2, '') = ISNULL(d.fchrFree2, '')
        AND ISNULL(s.fchrFree3, '') = ISNULL(d.fchrFree3, '') AND ISNULL(s.fchrFree4, '') = ISNULL(d.fchrFree4, '')
        AND ISNULL(s.fchrFree5, '') = ISNULL(d.fchrFree5, '') AND ISNULL(s.fchrFree6, '') = ISNULL(d.fchrFree6, '')
        AND ISNULL(s.fchrFree7, '') = ISNULL(d.fchrFree7, '') AND ISNULL(s.fchrFree8, '') = ISNULL(d.fchrFree8, '')
        AND ISNULL(s.fchrFree9, '') = ISNULL(d.fchrFree9, '') AND ISNULL(s.fchrFree10, '') = ISNULL(d.fchrFree10, '')
        AND ISNULL(s.fchrBatchCode, '') = ISNULL(d.fchrBatchCode, '') AND ISNULL(s.fchrPosID, '') = ISNULL(d.fchrPosID, ''))

    UPDATE ItemStocks SET flotQuantity = ISNULL(flotQuantity, 0) + @Sign * ISNULL((SELECT SUM(d.flotQuantity) FROM InOutVouchDetail d
        WHERE d.fchrInOutVouchID = @ReceiptID AND d.fchrItemID = ItemStocks.fchrItemID
        AND ISNULL(d.fchrFree1, '') = ISNULL(ItemStocks.fchrFree1, '') AND ISNULL(d.fchrFree2, '') = ISNULL(ItemStocks.fchrFree2, '')
        AND ISNULL(d.fchrFree3, '') = ISNULL(ItemStocks.fchrFree3, '') AND ISNULL(d.fchrFree4, '') = ISNULL(ItemStocks.fchrFree4, '')
        AND ISNULL(d.fchrFree5, '') = ISNULL(ItemStocks.fchrFree5, '') AND ISNULL(d.fchrFree6, '') = ISNULL(ItemStocks.fchrFree6, '')
        AND ISNULL(d.fchrFree7, '') = ISNULL(ItemStocks.fchrFree7, '') AND ISNULL(d.fchrFree8, '') = ISNULL(ItemStocks.fchrFree8, '')
        AND ISNULL(d.fchrFree9, '') = ISNULL(ItemStocks.fchrFree9, '') AND ISNULL(d.fchrFree10, '') = ISNULL(ItemStocks.fchrFree10, '')
        AND ISNULL(d.fchrBatchCode, '') = ISNULL(ItemStocks.fchrBatchCode, '') AND ISNULL(d.fchrPosID, '') = ISNULL(ItemStocks.fchrPosID, '')), 0)
    WHERE fchrItemID IN (SELECT fchrItemID FROM InOutVouchDetail WHERE fchrInOutVouchID = @ReceiptID)
END
GO
-- The stock of each item, attribute set, batch and position, with the item's own flags.
IF EXISTS (SELECT 1 FROM sysobjects WHERE name = 'viewItemStocks')
DROP VIEW viewItemStocks
GO
CREATE VIEW viewItemStocks AS
SELECT s.fchrItemStocksID, s.fchrItemID, i.fchrItemCode, i.fchrItemName, i.fchrUnitName, i.fchrBarCode, i.flotQuotePrice,
    s.fchrFree1, s.fchrFree2, s.fchrFree3, s.fchrFree4, s.fchrFree5, s.fchrFree6, s.fchrFree7, s.fchrFree8, s.fchrFree9, s.fchrFree10,
    s.fchrBatchCode, s.fdtmProduceDate, s.fchrPosID, p.fchrPosCode, p.fchrPosName, s.flotQuantity,
    i.fbitNoUsed, i.ftinItemModel, i.fbitSerialNo, i.fbitBatch, i.fbitValidDay
FROM ItemStocks s
INNER JOIN Item i ON i.fchrItemID = s.fchrItemID
LEFT JOIN Position p ON p.fchrPosID = s.fchrPosID
GO
-- Stock-taking: the sheet (its number in fchrCode) and, for each item it counts, the book quantity when it was saved
-- (flotOldQuantity), in the order of the sheet (ftinOrder).
IF COL_LENGTH('CheckSetout', 'fdtmDate') IS NULL ALTER TABLE CheckSetout ADD fdtmDate datetime NULL
IF COL_LENGTH('CheckSetout', 'fchrMemo') IS NULL ALTER TABLE CheckSetout ADD fchrMemo nvarchar(255) NULL
IF COL_LENGTH('CheckSetout', 'fchrSerialStrictManage') IS NULL ALTER TABLE CheckSetout ADD fchrSerialStrictManage varchar(1) NULL
IF COL_LENGTH('CheckSetout', 'fbitTempSave') IS NULL ALTER TABLE CheckSetout ADD fbitTempSave bit NOT NULL DEFAULT 0
IF COL_LENGTH('CheckSetout', 'fbitExport') IS NULL ALTER TABLE CheckSetout ADD fbitExport bit NOT NULL DEFAULT 0
GO
IF COL_LENGTH('CheckSetoutDetail', 'fchrFree1') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrFree1 nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrFree2') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrFree2 nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrFree3') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrFree3 nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrFree4') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrFree4 nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrFree5') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrFree5 nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrFree6') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrFree6 nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrFree7') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrFree7 nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrFree8') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrFree8 nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrFree9') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrFree9 nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrFree10') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrFree10 nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrBatchCode') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrBatchCode nvarchar(60) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fdtmProduceDate') IS NULL ALTER TABLE CheckSetoutDetail ADD fdtmProduceDate datetime NULL
IF COL_LENGTH('CheckSetoutDetail', 'flotOldQuantity') IS NULL ALTER TABLE CheckSetoutDetail ADD flotOldQuantity float NULL
IF COL_LENGTH('CheckSetoutDetail', 'ftinOrder') IS NULL ALTER TABLE CheckSetoutDetail ADD ftinOrder int NULL
GO
-- The items a stock-taking snapshot or sheet is working on (fchrSource 'CheckSetout'), in the sheet's order.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'CheckSetoutItemList')
CREATE TABLE CheckSetoutItemList (
    fchrSource varchar(20) NOT NULL,
    fchrItemID varchar(40) NOT NULL,
    fchrFree1 nvarchar(60) NULL,
    fchrFree2 nvarchar(60) NULL,
    fchrFree3 nvarchar(60) NULL,
    fchrFree4 nvarchar(60) NULL,
    fchrFree5 nvarchar(60) NULL,
    fchrFree6 nvarchar(60) NULL,
    fchrFree7 nvarchar(60) NULL,
    fchrFree8 nvarchar(60) NULL,
    fchrFree9 nvarchar(60) NULL,
    fchrFree10 nvarchar(60) NULL,
    fchrBatchCode nvarchar(60) NULL,
    fchrPosID varchar(40) NULL,
    fdtmInvalidDate datetime NULL,
    fdtmProduceDate datetime NULL,
    ftinOrder int NULL
)
GO
-- The lines of a saved stock-taking sheet, from the items its save listed (ItemStocksSave writes them to
-- CheckSetoutItemList in the sheet's order), each with its book stock; the list is then emptied. Called by the save
-- template Save_CheckSetout.
IF EXISTS (SELECT 1 FROM sysobjects WHERE name = 'sp_SaveCheckSetoutDetail')
DROP PROCEDURE sp_SaveCheckSetoutDetail
GO
CREATE PROCEDURE sp_SaveCheckSetoutDetail
    @CheckSetoutID varchar(40)
AS
BEGIN
    INSERT INTO CheckSetoutDetail (fchrCheckSetoutDetailID, fchrCheckSetoutID, fchrItemID, fchrFree1, fchrFree2, fchrFree3,
        fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10, fchrBatchCode, fdtmProduceDate, fchrPosID,
        flotOldQuantity, ftinOrder)
    SELECT NEWID(), @CheckSetoutID, l.fchrItemID, l.fchrFree1, l.fchrFree2, l.fchrFree3, l.fchrFree4, l.fchrFree5, l.fchrFree6,
        l.fchrFree7, l.fchrFree8, l.fchrFree9, l.fchrFree10, l.fchrBatchCode, l.fdtmProduceDate, l.fchrPosID,
        ISNULL((SELECT SUM(s.flotQuantity) FROM ItemStocks s WHERE s.fchrItemID = l.fchrItemID
            AND ISNULL(s.fchrFree1, '') = ISNULL(l.fchrFree1, '') AND ISNULL(s.fchrFree2, '') = ISNULL(l.fchrFree2, '')
            AND ISNULL(s.fchrFree3, '') = ISNULL(l.fchrFree3, '') AND ISNULL(s.fchrFree4, '') = ISNULL(l.fchrFree4, '')
            AND ISNULL(s.fchrFree5, '') = ISNULL(l.fchrFree5, '') AND ISNULL(s.fchrFree6, '') = ISNULL(l.fchrFree6, '')
            AND ISNULL(s.fchrFree7, '') = ISNULL(l.fchrFree7, '') AND ISNULL(s.fchrFree8, '') = ISNULL(l.fchrFree8, '')
            AND ISNULL(s.fchrFree9, '') = ISNULL(l.fchrFree9, '') AND ISNULL(s.fchrFree10, '') = ISNULL(l.fchrFree10, '')
            AND ISNULL(s.fchrBatchCode, '') = ISNULL(l.fchrBatchCode, '') AND ISNULL(s.fchrPosID, '') = ISNULL(l.fchrPosID, '')), 0),
        l.ftinOrder
    FROM CheckSetoutItemList l
    WHERE l.fchrSource = 'CheckSetout'

    DELETE FROM CheckSetoutItemList WHERE fchrSource = 'CheckSetout'
END
GO
-- Each listed item with its book stock (flotQuantity, the same as flotAccountQuantity) for the snapshot.
IF EXISTS (SELECT 1 FROM sysobjects WHERE name = 'viewItemStocksCheck')
DROP VIEW viewItemStocksCheck
GO
CREATE VIEW viewItemStocksCheck AS
SELECT l.fchrSource, i.fchrItemID, i.fchrItemCode, i.fchrItemName, i.fchrAddCode, i.fchrBarCode, i.fchrUnitName, i.fchrLevel,
    i.fbitSpecial, i.fbitDiscount, i.fchrProducingArea, i.fbitOTC, i.fchrSpec, i.flotQuotePrice, i.ftinItemModel,
    i.fbitValidDay, i.fbitBatch, i.fbitfree1, i.fbitfree2, i.fbitfree3, i.fbitfree4, i.fbitfree5, i.fbitfree6, i.fbitfree7,
    i.fbitfree8, i.fbitfree9, i.fbitfree10, i.fchrItemCDef1, i.fchrItemCDef2, i.fchrItemCDef3, i.fchrItemCDef4,
    i.fchrItemCDef5, i.fchrItemCDef6, i.fchrItemCDef7, i.fchrItemCDef8, i.fchrItemCDef9, i.fchrItemCDef10,
    i.fchrItemCDef11, i.fchrItemCDef12, i.fchrItemCDef13, i.fchrItemCDef14, i.fchrItemCDef15, i.fchrItemCDef16,
    0 AS fintProcess,
    l.fchrFree1, l.fchrFree2, l.fchrFree3, l.fchrFree4, l.fchrFree5, l.fchrFree6, l.fchrFree7, l.fchrFree8, l.fchrFree9,
    l.fchrFree10, l.fchrBatchCode, l.fdtmProduceDate, l.fchrPosID, p.fchrPosCode, p.fchrPosName,
    ISNULL(q.flotQuantity, 0) AS flotQuantity, ISNULL(q.flotQuantity, 0) AS flotAccountQuantity, 0 AS flotQuantityLoss
FROM CheckSetoutItemList l
INNER JOIN Item i ON i.fchrItemID = l.fchrItemID
LEFT JOIN Position p ON p.fchrPosID = l.fchrPosID
LEFT JOIN (SELECT fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8,
        fchrFree9, fchrFree10, fchrBatchCode, fchrPosID, SUM(flotQuantity) AS flotQuantity
    FROM ItemStocks
    GROUP BY fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9,
        fchrFree10, fchrBatchCode, fchrPosID) q
    ON q.fchrItemID = l.fchrItemID
    AND ISNULL(q.fchrFree1, '') = ISNULL(l.fchrFree1, '') AND ISNULL(q.fchrFree2, '') = ISNULL(l.fchrFree2, '')
    AND ISNULL(q.fchrFree3, '') = ISNULL(l.fchrFree3, '') AND ISNULL(q.fchrFree4, '') = ISNULL(l.fchrFree4, '')
    AND ISNULL(q.fchrFree5, '') = ISNULL(l.fchrFree5, '') AND ISNULL(q.fchrFree6, '') = ISNULL(l.fchrFree6, '')
    AND ISNULL(q.fchrFree7, '') = ISNULL(l.fchrFree7, '') AND ISNULL(q.fchrFree8, '') = ISNULL(l.fchrFree8, '')
    AND ISNULL(q.fchrFree9, '') = ISNULL(l.fchrFree9, '') AND ISNULL(q.fchrFree10, '') = ISNULL(l.fchrFree10, '')
    AND ISNULL(q.fchrBatchCode, '') = ISNULL(l.fchrBatchCode, '') AND ISNULL(q.fchrPosID, '') = ISNULL(l.fchrPosID, '')
GO
-- The receive/send type picker of the in/out vouchers (Refer/Ref_ReceiveSendType.xml).
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = 'Ref_ReceiveSendType')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('Ref_ReceiveSendType', 'ReceiveSendType', '', '', 'fchrRSTypeCode', 2, 0, 'fchrRSTypeID')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = 'Ref_ReceiveSendType')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('Ref_ReceiveSendType', 'fchrRSTypeID', 'fchrRSTypeID', 0, '=', '''', '''', 1),
       ('Ref_ReceiveSendType', 'fchrRSTypeCode', 'fchrRSTypeCode', 1, 'LIKE', '''', '''', 2),
       ('Ref_ReceiveSendType', 'fchrRSTypeName', 'fchrRSTypeName', 1, 'LIKE', '''', '''', 3)
GO
-- The browse picker of the in voucher (Refer/Ref_OtherInVouch.xml): the saved other-in vouchers, newest first; the
-- picked one opens through VoucherSet 'OtherInVouch' (head InOutVouch, lines with their items' codes and names).
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = 'Ref_OtherInVouch')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('Ref_OtherInVouch', 'InOutVouch', 'fchrVouchType = ''C18''', '', 'fchrCode DESC', 2, 0, 'fchrInOutVouchID')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = 'Ref_OtherInVouch')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('Ref_OtherInVouch', 'fchrInOutVouchID', 'fchrInOutVouchID', 0, '=', '''', '''', 1),
       ('Ref_OtherInVouch', 'fchrCode', 'fchrCode', 1, 'LIKE', '''', '''', 2),
       ('Ref_OtherInVouch', 'fdtmDate', 'fdtmDate', 0, '=', '''', '''', 3),
       ('Ref_OtherInVouch', 'fchrMemo', 'fchrMemo', 1, 'LIKE', '''', '''', 4)
GO
IF OBJECT_ID('viewInOutVouchDetail') IS NOT NULL DROP VIEW viewInOutVouchDetail
GO
CREATE VIEW viewInOutVouchDetail AS
SELECT d.fchrInOutVouchDetailID, d.fchrInOutVouchID, d.fchrItemID, i.fchrItemCode, i.fchrItemName, d.flotQuantity, d.flotPrice AS flotQuotePrice, d.flotMoney
FROM InOutVouchDetail d LEFT JOIN Item i ON i.fchrItemID = d.fchrItemID
GO
IF NOT EXISTS (SELECT 1 FROM VoucherSet WHERE fchrVoucherName = 'OtherInVouch')
INSERT INTO VoucherSet (fchrVoucherName, fchrMainTableName, fchrDetailTableName, fchrMainViewName, fchrDetailViewName,
    fchrMainPrimaryKey, fchrDetailPrimaryKey, fchrDetailForeignKey)
VALUES ('OtherInVouch', 'InOutVouch', 'InOutVouchDetail', 'InOutVouch', 'viewInOutVouchDetail', 'fchrInOutVouchID', 'fchrInOutVouchDetailID', 'fchrInOutVouchID')
GO
IF NOT EXISTS (SELECT 1 FROM VoucherSets WHERE fchrVoucherName = 'OtherInVouch')
INSERT INTO VoucherSets (fchrVoucherName, fchrFieldName, fbitMainVouch) VALUES ('OtherInVouch', '*', 1), ('OtherInVouch', '*', 0)
GO
-- The position picker of the position adjustment (Refer/Ref_Position.xml).
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = 'Ref_Position')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('Ref_Position', 'Position', '', '', 'fchrPosCode', 2, 0, 'fchrPosID')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = 'Ref_Position')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('Ref_Position', 'fchrPosID', 'fchrPosID', 0, '=', '''', '''', 1),
       ('Ref_Position', 'fchrPosCode', 'fchrPosCode', 1, 'LIKE', '''', '''', 2),
       ('Ref_Position', 'fchrPosName', 'fchrPosName', 1, 'LIKE', '''', '''', 3)
GO
-- Requisitions to the head office: the items wanted and when (RequireVouch).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RequireVouch')
CREATE TABLE RequireVouch (
    fchrRequireVouchID varchar(40) NOT NULL PRIMARY KEY,
    fchrCode varchar(40) NULL,
    fdtmDate datetime NULL,
    fchrMemo nvarchar(255) NULL,
    fbitTempSave bit NOT NULL DEFAULT 0,
    fbitExport bit NOT NULL DEFAULT 0
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RequireVouchDetail')
CREATE TABLE RequireVouchDetail (
    fchrRequireVouchDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrRequireVouchID varchar(40) NOT NULL,
    fchrItemID varchar(40) NULL,
    flotQuantity float NULL,
    fdtmRequireDate datetime NULL,
    fchrMemo nvarchar(255) NULL
)
GO
-- Shelf-position adjustments: each line moves a quantity of an item from one position to another
-- (sp_ModifyAdjustPositionStocks, called by the save template Save_AdjustPosition).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'AdjustPosition')
CREATE TABLE AdjustPosition (
    fchrAdjustPositionID varchar(40) NOT NULL PRIMARY KEY,
    fchrCode varchar(40) NULL,
    fdtmDate datetime NULL,
    fchrMemo nvarchar(255) NULL,
    fbitTempSave bit NOT NULL DEFAULT 0,
    fbitExport bit NOT NULL DEFAULT 0
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'AdjustPositionDetail')
CREATE TABLE AdjustPositionDetail (
    fchrAdjustPositionDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrAdjustPositionID varchar(40) NOT NULL,
    fchrItemID varchar(40) NULL,
    fchrOutPosID varchar(40) NULL,
    fchrInPosID varchar(40) NULL,
    flotQuantity float NULL,
    fchrBatchCode nvarchar(60) NULL,
    fdtmProduceDate datetime NULL
)
GO
-- @Flag 1 moves each line's quantity from its out position to its in position, 0 moves it back.
IF EXISTS (SELECT 1 FROM sysobjects WHERE name = 'sp_ModifyAdjustPositionStocks')
DROP PROCEDURE sp_ModifyAdjustPositionStocks
GO
CREATE PROCEDURE sp_ModifyAdjustPositionStocks
    @AdjustPositionID varchar(40),
    @Flag int
AS
BEGIN
    DECLARE @Sign float
    SET @Sign = CASE WHEN @Flag = 0 THEN -1 ELSE 1 END

    INSERT INTO ItemStocks (fchrItemStocksID, fchrItemID, fchrBatchCode, fchrPosID, flotQuantity)
    SELECT NEWID(), d.fchrItemID, d.fchrBatchCode, d.fchrPosID, 0
    FROM (SELECT DISTINCT fchrItemID, fchrBatchCode, fchrInPosID AS fchrPosID FROM AdjustPositionDetail WHERE fchrAdjustPositionID = @AdjustPositionID
          UNION SELECT DISTINCT fchrItemID, fchrBatchCode, fchrOutPosID FROM AdjustPositionDetail WHERE fchrAdjustPositionID = @AdjustPositionID) d
    WHERE NOT EXISTS (SELECT 1 FROM ItemStocks s WHERE s.fchrItemID = d.fchrItemID
        AND ISNULL(s.fchrBatchCode, '') = ISNULL(d.fchrBatchCode, '') AND ISNULL(s.fchrPosID, '') = ISNULL(d.fchrPosID, ''))

    UPDATE ItemStocks SET flotQuantity = ISNULL(flotQuantity, 0) + @Sign * (
        ISNULL((SELECT SUM(d.flotQuantity) FROM AdjustPositionDetail d WHERE d.fchrAdjustPositionID = @AdjustPositionID
            AND d.fchrItemID = ItemStocks.fchrItemID AND ISNULL(d.fchrBatchCode, '') = ISNULL(ItemStocks.fchrBatchCode, '')
            AND ISNULL(d.fchrInPosID, '') = ISNULL(ItemStocks.fchrPosID, '')), 0)
        - ISNULL((SELECT SUM(d.flotQuantity) FROM AdjustPositionDetail d WHERE d.fchrAdjustPositionID = @AdjustPositionID
            AND d.fchrItemID = ItemStocks.fchrItemID AND ISNULL(d.fchrBatchCode, '') = ISNULL(ItemStocks.fchrBatchCode, '')
            AND ISNULL(d.fchrOutPosID, '') = ISNULL(ItemStocks.fchrPosID, '')), 0))
    WHERE fchrItemID IN (SELECT fchrItemID FROM AdjustPositionDetail WHERE fchrAdjustPositionID = @AdjustPositionID)
        AND ISNULL(fchrFree1, '') = '' AND ISNULL(fchrFree2, '') = '' AND ISNULL(fchrFree3, '') = '' AND ISNULL(fchrFree4, '') = ''
        AND ISNULL(fchrFree5, '') = '' AND ISNULL(fchrFree6, '') = '' AND ISNULL(fchrFree7, '') = '' AND ISNULL(fchrFree8, '') = ''
        AND ISNULL(fchrFree9, '') = '' AND ISNULL(fchrFree10, '') = ''
END
GO
-- The competitor-brand survey: the brands (RivalBrand) and the sales recorded for them (RivalBrandResult), written by
-- BrandOperator; the brand picker of its detail dialog (Refer/Ref_brandInfo.xml).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RivalBrand')
CREATE TABLE RivalBrand (
    fchrRivalBrandID varchar(40) NOT NULL PRIMARY KEY,
    fchrRivalBrandCode varchar(40) NULL,
    fchrRivalBrandName nvarchar(100) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RivalBrandResult')
CREATE TABLE RivalBrandResult (
    fchrRivalBrandResultID varchar(40) NOT NULL PRIMARY KEY,
    fchrRivalBrandResultCode varchar(40) NULL,
    fbitTempSave bit NOT NULL DEFAULT 0,
    fbitExport bit NOT NULL DEFAULT 0,
    fdtmDate datetime NULL,
    fchrMaker nvarchar(60) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RivalBrandResultDetail')
CREATE TABLE RivalBrandResultDetail (
    fchrRivalBrandResultDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrRivalBrandResultID varchar(40) NOT NULL,
    fchrRivalBrandID varchar(40) NULL,
    flotMoney float NULL,
    ftinOrder int NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = 'Ref_brandInfo')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('Ref_brandInfo', 'RivalBrand', '', '', 'fchrRivalBrandCode', 2, 0, 'fchrRivalBrandID')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = 'Ref_brandInfo')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('Ref_brandInfo', 'fchrRivalBrandID', 'fchrRivalBrandID', 0, '=', '''', '''', 1),
       ('Ref_brandInfo', 'fchrRivalBrandCode', 'fchrRivalBrandCode', 1, 'LIKE', '''', '''', 2),
       ('Ref_brandInfo', 'fchrRivalBrandName', 'fchrRivalBrandName', 1, 'LIKE', '''', '''', 3)
GO
