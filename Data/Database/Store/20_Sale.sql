-- Sales of the sale screen (039) as the store saves them (part 017: RetailDataHelper, GatheringDataHelper,
-- OweGatheringDataHelper): the sale (RetailVouch, RetailVouchDetail), its payment (GatheringVouch,
-- GatheringVouchDetail, gift tokens and change numbers taken), stored-card numbers sold (ReceiptSavingCardNO), stored-card use
-- (SavingCardConsumeNote), payments written off against sales (PaymentWrite), records still to upload to the
-- head office (OnLineFailedRecord), the journal of a sale being saved (VouchSession: an interrupted save is
-- repaired from it) and the stock a sale takes (ItemStocks, sp_ModifyItemStocks). A table that an earlier
-- script of this folder creates is left as it is.
CREATE TABLE VouchSession (
    fchrID varchar(40) NOT NULL PRIMARY KEY,
    fintType int NOT NULL,
    fchrCode nvarchar(40) NULL,
    fchrVouchType nvarchar(40) NULL,
    fchrData ntext NULL,
    ftinStatus tinyint NOT NULL DEFAULT 0,
    fdtmDate datetime NULL
)
GO
CREATE TABLE RetailVouch (
    fbitExport bit NULL,
    fbitNegative int NULL,
    fchrBackID nvarchar(200) NULL,
    fchrCode nvarchar(200) NULL,
    fchrCoRetailVouchID nvarchar(200) NULL,
    fchrDepartmentID nvarchar(200) NULL,
    fchrDiscountCardCode nvarchar(200) NULL,
    fchrDiscountCardNo nvarchar(200) NULL,
    fchrGatheringVouchID nvarchar(200) NULL,
    fchrMaker nvarchar(200) NULL,
    fchrRetailReportID nvarchar(200) NULL,
    fchrRetailVouchID varchar(40) NOT NULL PRIMARY KEY,
    fchrRetailVouchRelatingID nvarchar(200) NULL,
    fchrSaleTypeCode nvarchar(200) NULL,
    fchrSquadID nvarchar(200) NULL,
    fchrVerifier nvarchar(200) NULL,
    fchrWholeDiscountCode nvarchar(200) NULL,
    fdecvipdiscountrate decimal(18, 4) NULL,
    fdtmDate datetime NULL,
    fintVipLevel int NULL,
    flotDiscountCardRate float NULL,
    flotEffaceMoney float NULL,
    flotGatheringMoney float NULL,
    flotWholeDiscount float NULL,
    flotWholeDiscountRate float NULL,
    fnarvipcardcode nvarchar(200) NULL,
    ftinItemModel int NULL,
    fchrPromotionPloyID nvarchar(200) NULL,
    fchrVIPCardClassID nvarchar(200) NULL,
    fchrPromotionPloyIDList nvarchar(200) NULL,
    fdtmPlanShipmentDate varchar(30) NULL,
    fchrRemark nvarchar(200) NULL,
    fintPresellState int NULL,
    fchrShipmentStoreID nvarchar(200) NULL,
    ftinPreSellType int NULL,
    fchrPreSellStoreID nvarchar(200) NULL,
    fbitRestore int NULL,
    fbitAllowGiftToken int NULL,
    fbitAllowStoreCard int NULL,
    fchrOweCustID nvarchar(200) NULL,
    fbitIsOwe int NULL,
    fdtmPointPay varchar(30) NULL,
    flotPointPay float NULL,
    flotPointPayMoney float NULL,
    fchrVipConsumerID nvarchar(200) NULL,
    fchrSaleTypeID nvarchar(200) NULL,
    fchrUH1 nvarchar(200) NULL,
    fchrUH2 nvarchar(200) NULL,
    fchrUH3 nvarchar(200) NULL,
    fdtmUH4 datetime NULL,
    fintUH5 int NULL,
    fdtmUH6 datetime NULL,
    flotUH7 decimal(18, 4) NULL,
    fchrUH8 nvarchar(200) NULL,
    fchrUH9 nvarchar(200) NULL,
    fchrUH10 nvarchar(200) NULL,
    fchrUH11 nvarchar(200) NULL,
    fchrUH12 nvarchar(200) NULL,
    fchrUH13 nvarchar(200) NULL,
    fchrUH14 nvarchar(200) NULL,
    fintUH15 int NULL,
    flotUH16 decimal(18, 4) NULL,
    fchrdeliveradd nvarchar(200) NULL,
    fchrcusperson nvarchar(200) NULL,
    fbitMadeIn bit NULL,
    flotPointBalance float NULL,
    fintOID int NULL,
    fchrExpresscoID nvarchar(200) NULL,
    fchrExpressCode nvarchar(200) NULL,
    fchrExpressName nvarchar(200) NULL,
    ftinOffLine int NULL,
    fbitSN int NULL,
    ftinCenterDelivery int NULL,
    ftinProfitTo int NULL,
    fchrCenterDeliveryID nvarchar(200) NULL,
    fchrCenterDOrgID nvarchar(200) NULL,
    fbitModify int NULL,
    fchrPostalCode nvarchar(200) NULL,
    fchrMobileNo nvarchar(200) NULL,
    fchrECTradeCode nvarchar(200) NULL,
    fchrECOrderCode nvarchar(200) NULL,
    fchrCoECOrderCode nvarchar(200) NULL,
    fchrCoExpressCode nvarchar(200) NULL,
    fchrCoECOMobileNo nvarchar(200) NULL,
    fdtmECTrade datetime NULL,
    fbitECOrder int NULL,
    fdtmshipmentdate datetime NULL,
    fchrECOrderID nvarchar(200) NULL,
    fchrDRPECOrderID nvarchar(200) NULL,
    fchrMemberNo nvarchar(200) NULL,
    fintECState int NULL,
    fbitChangeNo int NULL,
    fchrChangeNoItemID nvarchar(200) NULL,
    fbitOfflinePointed int NULL,
    fchrPickupCode nvarchar(200) NULL,
    fintWechatID int NULL,
    fchrECGatheringMode nvarchar(200) NULL,
    fchrOpenID nvarchar(200) NULL,
    fchrVIPMobilePhone nvarchar(200) NULL,
    fchrYLStoredCardCode nvarchar(200) NULL,
    fchrAppointdate nvarchar(200) NULL,
    fchrAppointtime nvarchar(200) NULL,
    fchrWechatGiftToken nvarchar(200) NULL,
    fbitCalcVIP bit NULL,
    ftinSource int NULL,
    ftinPayment int NULL,
    ftinState int NULL,
    fchrStoreDefineID nvarchar(200) NULL,
    fchrPresellBillID nvarchar(200) NULL
)
GO
CREATE TABLE RetailVouchDetail (
    fchrRetailVouchDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrRetailVouchID varchar(40) NOT NULL,
    ftinOrder int NULL,
    fbitBatch bit NULL,
    fbitDiscount bit NULL,
    fbitElecGift bit NULL,
    fbitEndPromotion bit NULL,
    fbitInstantSale bit NULL,
    fbitIsGiftToken bit NULL,
    fbitIsItemGroup bit NULL,
    fbitIsStoredCard bit NULL,
    fbitIsVIP bit NULL,
    fbitReadDigitalScale bit NULL,
    fbitSerialNo bit NULL,
    fbitSpecial bit NULL,
    fbitSpecialShow bit NULL,
    fbitVIP bit NULL,
    fbitValidday bit NULL,
    fbitotc bit NULL,
    fchrBackID nvarchar(200) NULL,
    fchrBatchCode nvarchar(200) NULL,
    fchrChangeNo nvarchar(200) NULL,
    fchrCoRetailDetailID nvarchar(200) NULL,
    fchrDRPECOrderDetailID nvarchar(200) NULL,
    fchrDiscountCardCode nvarchar(200) NULL,
    fchrECOrderDetailID nvarchar(200) NULL,
    fchrEmployeeCode nvarchar(200) NULL,
    fchrEmployeeID nvarchar(200) NULL,
    fchrEmployeeName nvarchar(200) NULL,
    fchrFree1 nvarchar(200) NULL,
    fchrFree10 nvarchar(200) NULL,
    fchrFree2 nvarchar(200) NULL,
    fchrFree3 nvarchar(200) NULL,
    fchrFree4 nvarchar(200) NULL,
    fchrFree5 nvarchar(200) NULL,
    fchrFree6 nvarchar(200) NULL,
    fchrFree7 nvarchar(200) NULL,
    fchrFree8 nvarchar(200) NULL,
    fchrFree9 nvarchar(200) NULL,
    fchrGiftTokenNO nvarchar(200) NULL,
    fchrItemCode nvarchar(200) NULL,
    fchrItemID varchar(40) NULL,
    fchrLargessID nvarchar(200) NULL,
    fchrMemo nvarchar(200) NULL,
    fchrOtherOperator nvarchar(200) NULL,
    fchrPosID nvarchar(200) NULL,
    fchrPosName nvarchar(200) NULL,
    fchrProMode nvarchar(200) NULL,
    fchrPromotionCode nvarchar(200) NULL,
    fchrPromotionID nvarchar(200) NULL,
    fchrPromotionName nvarchar(200) NULL,
    fchrPromotionPloyID nvarchar(200) NULL,
    fchrPromotionPriceSpecial nvarchar(200) NULL,
    fchrSavingCardNO nvarchar(200) NULL,
    fchrSerialNO nvarchar(200) NULL,
    fchrVipCardTypeID nvarchar(200) NULL,
    fdtmOldSellDate datetime NULL,
    fdtmProduceDate datetime NULL,
    fintBackRule int NULL,
    fintGroupCount int NULL,
    fintLocaleDiscountType int NULL,
    fintProcess int NULL,
    fintSaleType int NULL,
    fintTeamNum int NULL,
    fintVipCardCode nvarchar(40) NULL,
    fintVipLevel int NULL,
    flotAccountReceivable float NULL,
    flotBarcodeMoney float NULL,
    flotBarcodeQuantity float NULL,
    flotCardTypeDisMoney float NULL,
    flotDiscount float NULL,
    flotDiscountCardMoney float NULL,
    flotDiscountRate float NULL,
    flotEffaceMoney float NULL,
    flotFactSellMoneybyEfface float NULL,
    flotFirstLocaleDiscountRate float NULL,
    flotKeyIn nvarchar(20) NULL,
    flotLocaleDiscount float NULL,
    flotLocaleDiscountRate float NULL,
    flotMoney float NULL,
    flotPrice float NULL,
    flotPromotionPloyMoney float NULL,
    flotPromotionPloyPrice float NULL,
    flotQuantity float NULL,
    flotQuotePrice float NULL,
    flotReferPrice float NULL,
    flotReferQuantity float NULL,
    flotStocksQuantity float NULL,
    flotUseQuantity float NULL,
    flotVIPPrice1 float NULL,
    flotVIPPrice2 float NULL,
    flotVIPPrice3 float NULL,
    flotVIPPrice4 float NULL,
    flotVIPPrice5 float NULL,
    flotVIPPrice6 float NULL,
    flotVipDiscountMoney float NULL,
    flotVipDiscountRate float NULL,
    flotVipPrice float NULL,
    flotrealprice float NULL,
    ftinItemModel int NULL,
    ftinItemType int NULL,
    ftinPresentType int NULL,
    ftinPromotionType int NULL,
    ftinSpecial int NULL,
    flotApportion float NULL
)
GO
CREATE TABLE GatheringVouch (
    fchrGatheringVouchID varchar(40) NOT NULL PRIMARY KEY,
    fchrCode nvarchar(40) NULL,
    fchrRetailVouchID varchar(40) NULL,
    fdtmDate datetime NULL,
    fchrSquadID varchar(40) NULL,
    fchrMaker nvarchar(40) NULL,
    flotGatheringMoney float NULL,
    flotChangeMoney float NULL,
    fbitNegative bit NULL,
    fchrOweCustID varchar(40) NULL,
    fbitIsOwe bit NULL,
    ftinPresellEnum int NULL,
    ftinPresellTypeEnum int NULL,
    ftinOffLine int NULL,
    fbitExport bit NULL,
    fbitHaveGiftToken bit NULL,
    fbitHaveStoredCard bit NULL,
    fchrMemo nvarchar(200) NULL
)
GO
CREATE TABLE GatheringVouchDetail (
    fchrGatheringVouchDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrGatheringVouchID varchar(40) NOT NULL,
    fchrSettleID varchar(40) NULL,
    flotMoney float NULL,
    flotOverflowMoney float NULL,
    fbitIsStoredCard bit NULL,
    fbitIsGiftToken bit NULL,
    fchrCardCode nvarchar(60) NULL,
    ftinOrder int NULL,
    fchrMemo nvarchar(200) NULL
)
GO
CREATE TABLE GatheringVouchGiftToken (
    fchrGatheringVouchGiftTokenID varchar(40) NOT NULL PRIMARY KEY,
    fchrGatheringVouchDetailID varchar(40) NULL,
    fchrGatheringVouchID varchar(40) NULL,
    fchrItemID varchar(40) NULL,
    flotMoney float NULL,
    flotQuantity float NULL,
    fbitIsNotExistItem bit NULL,
    ftinOrder int NULL
)
GO
CREATE TABLE GatheringVouchGiftTokenDetail (
    fchrGatheringVouchGiftTokenDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrGatheringVouchGiftTokenID varchar(40) NULL,
    fchrItemID varchar(40) NULL,
    fchrGiftTokenID varchar(40) NULL,
    fchrGiftTokenCode nvarchar(60) NULL,
    ftinOrder int NULL
)
GO
-- The change (pickup) numbers a payment used; the data exchange reports those of offline payments to the head office.
CREATE TABLE GatheringVouchChangeNo (
    fchrGatheringVouchID varchar(40) NOT NULL,
    fchrChangeNo nvarchar(60) NULL,
    fchrAccountID varchar(40) NULL,
    fchrGroupID varchar(40) NULL,
    fdtmUsedDate datetime NULL,
    fchrStoreDefineID varchar(40) NULL,
    fchrInOutVouchID varchar(40) NULL
)
GO
-- The pickup schemes downloaded from the head office and the items (and quantities) a change number of each scheme takes.
CREATE TABLE ChangeGroup (
    fchrGroupID varchar(40) NOT NULL PRIMARY KEY,
    fchrGroupCode nvarchar(50) NULL,
    fchrGroupName nvarchar(100) NULL
)
GO
CREATE TABLE ChangeGroupSub (
    fchrGroupID varchar(40) NOT NULL,
    fchrItemID varchar(40) NOT NULL,
    flotQuantity float NOT NULL DEFAULT 1
)
GO
CREATE TABLE ReceiptSavingCardNO (
    fchrReceiptSavingCardNOID varchar(40) NOT NULL PRIMARY KEY,
    fchrReceiptID varchar(40) NULL,
    fchrReceiptDetailID varchar(40) NULL,
    fchrInOutVouchDetailID varchar(40) NULL,
    fchrItemID varchar(40) NULL,
    fchrSCNO nvarchar(60) NULL,
    fchrSavingCardNO nvarchar(60) NULL,
    flotMoney float NULL
)
GO
CREATE TABLE SavingCardConsumeNote (
    fchrGatheringVouchID varchar(40) NOT NULL,
    cardcode nvarchar(60) NOT NULL,
    balanceMoney float NULL,
    ConsumeMoney float NULL,
    ConsumeDisMoney float NULL,
    fdtmDate datetime NULL,
    SettleID varchar(40) NULL,
    ftinOffLine int NULL
)
GO
CREATE TABLE PaymentWrite (
    fchrPaymentWriteID varchar(40) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(40) NULL,
    fchrGatheringVouchID varchar(40) NULL,
    fchrRetailVouchID varchar(40) NULL,
    flotAmount float NULL,
    fdtmWriteOff datetime NULL,
    ftinMode int NULL,
    ftinGathMode int NULL
)
GO
CREATE TABLE OnLineFailedRecord (
    fchrID varchar(40) NOT NULL,
    fchrMainID varchar(40) NULL,
    fdtmDate datetime NULL,
    fchrCode nvarchar(60) NULL,
    ftinType int NULL,
    ftinState int NULL
)
GO
-- The options and add-ons of a sale line (food options; priced ones are extra lines), kept with a held sale.
CREATE TABLE RetailVouchIngredient (
    fchrRetailVouchIngredientID varchar(40) NOT NULL PRIMARY KEY,
    fchrRetailVouchID varchar(40) NULL,
    fchrRVDetailParentID varchar(40) NULL,
    fchrRetailVouchDetailID varchar(40) NULL,
    fchrIngredientName nvarchar(100) NULL,
    flotQuantity float NULL,
    flotPrice float NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'ItemStocks')
CREATE TABLE ItemStocks (
    fchrItemStocksID varchar(40) NOT NULL PRIMARY KEY
)
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrItemID') ALTER TABLE ItemStocks ADD fchrItemID varchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrFree1') ALTER TABLE ItemStocks ADD fchrFree1 nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrFree2') ALTER TABLE ItemStocks ADD fchrFree2 nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrFree3') ALTER TABLE ItemStocks ADD fchrFree3 nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrFree4') ALTER TABLE ItemStocks ADD fchrFree4 nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrFree5') ALTER TABLE ItemStocks ADD fchrFree5 nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrFree6') ALTER TABLE ItemStocks ADD fchrFree6 nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrFree7') ALTER TABLE ItemStocks ADD fchrFree7 nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrFree8') ALTER TABLE ItemStocks ADD fchrFree8 nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrFree9') ALTER TABLE ItemStocks ADD fchrFree9 nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrFree10') ALTER TABLE ItemStocks ADD fchrFree10 nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrBatchCode') ALTER TABLE ItemStocks ADD fchrBatchCode nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fchrPosID') ALTER TABLE ItemStocks ADD fchrPosID varchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fdtmProduceDate') ALTER TABLE ItemStocks ADD fdtmProduceDate datetime NULL
GO
-- The last day of a batch, which the payment's stock check reads from the stock and the sale lines.
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fdtmInvalidDate') ALTER TABLE ItemStocks ADD fdtmInvalidDate datetime NULL
IF COL_LENGTH('RetailVouchDetail', 'fdtmInvalidDate') IS NULL ALTER TABLE RetailVouchDetail ADD fdtmInvalidDate datetime NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'flotQuantity') ALTER TABLE ItemStocks ADD flotQuantity float NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'SettleStyle')
CREATE TABLE SettleStyle (
    fchrSettleID varchar(40) NOT NULL PRIMARY KEY
)
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('SettleStyle') AND name = 'fchrSettleCode') ALTER TABLE SettleStyle ADD fchrSettleCode nvarchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('SettleStyle') AND name = 'fchrSettleName') ALTER TABLE SettleStyle ADD fchrSettleName nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('SettleStyle') AND name = 'fbitCash') ALTER TABLE SettleStyle ADD fbitCash bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('SettleStyle') AND name = 'fbitIsGiftToken') ALTER TABLE SettleStyle ADD fbitIsGiftToken bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('SettleStyle') AND name = 'fbitIsStoredCard') ALTER TABLE SettleStyle ADD fbitIsStoredCard bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('SettleStyle') AND name = 'fbitNoUsed') ALTER TABLE SettleStyle ADD fbitNoUsed bit NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'Setting')
CREATE TABLE Setting (
    fchrCode nvarchar(60) NOT NULL PRIMARY KEY,
    fchrValue nvarchar(500) NULL
)
GO
-- How the sale screen takes the money (1: the sale is saved without payment; 2: the payment screen takes
-- it and a gathering voucher is saved with the sale) and whether the receipt prints after the save.
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('ReceiveMethod', N'收款方式', '2', N'1:不开收款单;2:开收款单', 'string', 'Retail', 20)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('RetailVouchPrintAfterSave', N'零售单保存后打印', '1', 'bool', 'Retail', 21)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('GatheringVouchPrintAfterSave', N'收款单保存后打印', '1', 'bool', 'Retail', 22)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'AppLog')
CREATE TABLE AppLog (
    fchrMessage nvarchar(2000) NULL,
    fchrType nvarchar(20) NULL,
    fintCategoryID int NULL,
    fchrRawData nvarchar(2000) NULL,
    fchrUser nvarchar(40) NULL,
    fdtmTime datetime NULL
)
GO
-- The sales whose lines sp_ModifyItemStocks has taken out of stock.
CREATE TABLE RetailVouchStocks (
    fchrRetailVouchID varchar(40) NOT NULL PRIMARY KEY
)
GO
-- Takes a saved sale's lines out of stock (returns, with negative quantities, put them back): one stock
-- row per item, free items, batch and location. A sale's lines leave the stock once: the save of a sale
-- and each payment of it (收款, 赊销收款 in parts) call this.
CREATE PROCEDURE sp_ModifyItemStocks
    @ReceiptID varchar(40),
    @ReceiptType varchar(40)
AS
BEGIN
    IF @ReceiptType = 'RetailVouch' AND NOT EXISTS (SELECT 1 FROM RetailVouchStocks WHERE fchrRetailVouchID = @ReceiptID)
    BEGIN
        INSERT INTO RetailVouchStocks (fchrRetailVouchID) VALUES (@ReceiptID)
        INSERT INTO ItemStocks (fchrItemStocksID, fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5,
            fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10, fchrBatchCode, fchrPosID, flotQuantity)
        SELECT NEWID(), d.fchrItemID, d.fchrFree1, d.fchrFree2, d.fchrFree3, d.fchrFree4, d.fchrFree5,
            d.fchrFree6, d.fchrFree7, d.fchrFree8, d.fchrFree9, d.fchrFree10, d.fchrBatchCode, d.fchrPosID, 0
        FROM (SELECT DISTINCT fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7,
                fchrFree8, fchrFree9, fchrFree10, fchrBatchCode, fchrPosID
              FROM RetailVouchDetail WHERE fchrRetailVouchID = @ReceiptID AND ISNULL(ftinItemModel, 1) <> 0) d
        WHERE NOT EXISTS (SELECT 1 FROM ItemStocks s WHERE s.fchrItemID = d.fchrItemID
            AND ISNULL(s.fchrFree1, '') = ISNULL(d.fchrFree1, '') AND ISNULL(s.fchrFree2, '') = ISNULL(d.fchrFree2, '')
            AND ISNULL(s.fchrFree3, '') = ISNULL(d.fchrFree3, '') AND ISNULL(s.fchrFree4, '') = ISNULL(d.fchrFree4, '')
            AND ISNULL(s.fchrFree5, '') = ISNULL(d.fchrFree5, '') AND ISNULL(s.fchrFree6, '') = ISNULL(d.fchrFree6, '')
            AND ISNULL(s.fchrFree7, '') = ISNULL(d.fchrFree7, '') AND ISNULL(s.fchrFree8, '') = ISNULL(d.fchrFree8, '')
            AND ISNULL(s.fchrFree9, '') = ISNULL(d.fchrFree9, '') AND ISNULL(s.fchrFree10, '') = ISNULL(d.fchrFree10, '')
            AND ISNULL(s.fchrBatchCode, '') = ISNULL(d.fchrBatchCode, '') AND ISNULL(s.fchrPosID, '') = ISNULL(d.fchrPosID, ''))

        UPDATE ItemStocks SET flotQuantity = flotQuantity - ISNULL((SELECT SUM(d.flotQuantity) FROM RetailVouchDetail d
            WHERE d.fchrRetailVouchID = @ReceiptID AND ISNULL(d.ftinItemModel, 1) <> 0 AND d.fchrItemID = ItemStocks.fchrItemID
            AND ISNULL(d.fchrFree1, '') = ISNULL(ItemStocks.fchrFree1, '') AND ISNULL(d.fchrFree2, '') = ISNULL(ItemStocks.fchrFree2, '')
            AND ISNULL(d.fchrFree3, '') = ISNULL(ItemStocks.fchrFree3, '') AND ISNULL(d.fchrFree4, '') = ISNULL(ItemStocks.fchrFree4, '')
            AND ISNULL(d.fchrFree5, '') = ISNULL(ItemStocks.fchrFree5, '') AND ISNULL(d.fchrFree6, '') = ISNULL(ItemStocks.fchrFree6, '')
            AND ISNULL(d.fchrFree7, '') = ISNULL(ItemStocks.fchrFree7, '') AND ISNULL(d.fchrFree8, '') = ISNULL(ItemStocks.fchrFree8, '')
            AND ISNULL(d.fchrFree9, '') = ISNULL(ItemStocks.fchrFree9, '') AND ISNULL(d.fchrFree10, '') = ISNULL(ItemStocks.fchrFree10, '')
            AND ISNULL(d.fchrBatchCode, '') = ISNULL(ItemStocks.fchrBatchCode, '') AND ISNULL(d.fchrPosID, '') = ISNULL(ItemStocks.fchrPosID, '')), 0)
        WHERE fchrItemID IN (SELECT fchrItemID FROM RetailVouchDetail WHERE fchrRetailVouchID = @ReceiptID)
    END
END
GO
-- Ties a sale to its payment: the payment's ID and the shipment date go onto the sale and its amount onto what
-- an earlier payment left on it (a sale saved unpaid holds none, whatever amount it was saved with); a sale or
-- return (not a presale) that a payment settles is done (ftinState 1) and paid (ftinPayment 2, out of the payment
-- screen's lists) when not on credit, or on credit when what it holds then covers the sale's lines (as the sale
-- screen marks a credit sale paid in full): 赊销收款 then no longer lists it.
-- A row in the result is an error message.
CREATE PROCEDURE procGatheringRVouchCheck
    @fchrRetailVouchID varchar(40),
    @fchrGatheringVouchID varchar(40),
    @GatheringMoney float,
    @fintPresellState int,
    @fdtmShipmentDate datetime
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM RetailVouch WHERE fchrRetailVouchID = @fchrRetailVouchID)
        SELECT N'零售单不存在！' AS fchrMessage
    ELSE
        UPDATE RetailVouch SET fchrGatheringVouchID = ISNULL(@fchrGatheringVouchID, fchrGatheringVouchID),
            flotGatheringMoney = CASE WHEN fchrGatheringVouchID IS NULL THEN 0 ELSE ISNULL(flotGatheringMoney, 0) END + @GatheringMoney, fdtmshipmentdate = @fdtmShipmentDate,
            ftinPayment = CASE WHEN @fchrGatheringVouchID IS NOT NULL AND @fintPresellState = 0
                AND (ISNULL(fbitIsOwe, 0) = 0 OR ROUND(CASE WHEN fchrGatheringVouchID IS NULL THEN 0 ELSE ISNULL(flotGatheringMoney, 0) END + @GatheringMoney, 2) >= ROUND((SELECT SUM(d.flotMoney) FROM RetailVouchDetail d
                WHERE d.fchrRetailVouchID = @fchrRetailVouchID), 2)) THEN 2 ELSE ftinPayment END,
            ftinState = CASE WHEN @fchrGatheringVouchID IS NOT NULL AND @fintPresellState = 0 THEN 1 ELSE ftinState END
        WHERE fchrRetailVouchID = @fchrRetailVouchID
END
GO
-- A presale delivered wholly on credit (the sale screen's credit save of a presale state 3 or more, nothing
-- collected): the payment's ID, if any, goes onto it and the amount onto what it holds; it stays unpaid, so that
-- 赊销收款 finds it. A row in the result is an error message.
CREATE PROCEDURE procGatheringRGVouchCheck
    @fchrRetailVouchID varchar(40),
    @fchrGatheringVouchID varchar(40),
    @GatheringMoney float,
    @fintPresellState int
AS
BEGIN
    UPDATE RetailVouch SET fchrGatheringVouchID = ISNULL(@fchrGatheringVouchID, fchrGatheringVouchID),
        flotGatheringMoney = ISNULL(flotGatheringMoney, 0) + @GatheringMoney
    WHERE fchrRetailVouchID = @fchrRetailVouchID
    IF @@ROWCOUNT = 0
        SELECT N'零售单不存在！' AS fchrMessage
END
GO
-- A paid presale (fintPresellState 2) delivered: the balance taken onto it, the stock moved, state 4; or
-- returned: state 6 (a presale takes no stock). A row in the result is an error message.
CREATE PROCEDURE procShipmentForRGVouch
    @fchrRetailVouchID varchar(40),
    @GatheringMoney float,
    @shipmentdate datetime
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM RetailVouch WHERE fchrRetailVouchID = @fchrRetailVouchID AND fintPresellState = 2)
        SELECT N'预订单不存在或已处理！' AS fchrMessage
    ELSE
    BEGIN
        UPDATE RetailVouch SET fintPresellState = 4, fdtmShipmentDate = @shipmentdate,
            flotGatheringMoney = ISNULL(flotGatheringMoney, 0) + @GatheringMoney
        WHERE fchrRetailVouchID = @fchrRetailVouchID
        EXEC sp_ModifyItemStocks @ReceiptID = @fchrRetailVouchID, @ReceiptType = 'RetailVouch'
    END
END
GO
CREATE PROCEDURE procShipmentBackForRGVouch
    @fchrRetailVouchID varchar(40)
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM RetailVouch WHERE fchrRetailVouchID = @fchrRetailVouchID AND fintPresellState = 2)
        SELECT N'预订单不存在或已处理！' AS fchrMessage
    ELSE
        UPDATE RetailVouch SET fintPresellState = 6 WHERE fchrRetailVouchID = @fchrRetailVouchID
END
GO
-- The sales a cashier has put on hold (fbitNegative 2), for the sale screen's resume key (refer template
-- ref_零售单解挂); its member is read back with the sale.
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = N'ref_零售单解挂')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES (N'ref_零售单解挂', 'RetailVouch', 'fbitNegative=2', '', 'fchrCode', 2, 0, 'fchrRetailVouchID')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = N'ref_零售单解挂')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES (N'ref_零售单解挂', 'fchrRetailVouchID', 'fchrRetailVouchID', 0, '=', '''', '''', 1),
       (N'ref_零售单解挂', 'fchrCode', 'fchrCode', 1, 'LIKE', '''', '''', 2),
       (N'ref_零售单解挂', 'fdtmDate', N'单据日期', 0, '=', '''', '''', 3),
       (N'ref_零售单解挂', 'fchrMaker', 'fchrMaker', 1, 'LIKE', '''', '''', 4),
       (N'ref_零售单解挂', 'ISNULL(fchrVipConsumerID,'''')', 'fchrVipConsumerID', 0, '=', '''', '''', 5)
GO
-- The paid presales that the sale screen's delivery and presale return pick from (refer templates
-- Ref_PresellBill and Ref_PresellBillForBack; the screen gives the state and store condition).
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = 'Ref_PresellBill')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('Ref_PresellBill', 'RetailVouch', 'fbitNegative=0', '', 'fchrCode', 2, 0, 'fchrRetailVouchID')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = 'Ref_PresellBill')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('Ref_PresellBill', 'fchrRetailVouchID', 'fchrRetailVouchID', 0, '=', '''', '''', 1),
       ('Ref_PresellBill', 'fchrCode', 'fchrCode', 1, 'LIKE', '''', '''', 2),
       ('Ref_PresellBill', 'fdtmDate', N'单据日期', 0, '=', '''', '''', 3),
       ('Ref_PresellBill', 'fdtmPlanShipmentDate', N'发货日期', 0, '=', '''', '''', 4),
       ('Ref_PresellBill', 'flotGatheringMoney', 'flotGatheringMoney', 0, '=', '', '', 5)
GO
-- A held sale read back whole when it is resumed (SQLSource.GetOneVoucherData, voucher 'retailvouch'), with its
-- serial numbers, stored-value card numbers and gift token numbers; its lines with the item's name and unit
-- (viewRetailVouchDetail, 80_RetailReceipt.sql).
IF NOT EXISTS (SELECT 1 FROM VoucherSet WHERE fchrVoucherName = 'retailvouch')
INSERT INTO VoucherSet (fchrVoucherName, fchrMainTableName, fchrDetailTableName, fchrMainViewName, fchrDetailViewName,
    fchrMainPrimaryKey, fchrDetailPrimaryKey, fchrDetailForeignKey, fchrDetailOrderFieldName, fchrSerialNoTableName, fchrSavingCardNoTableName, fchrGiftTokenNOTableName)
VALUES ('retailvouch', 'RetailVouch', 'RetailVouchDetail', 'RetailVouch', 'viewRetailVouchDetail',
    'fchrRetailVouchID', 'fchrRetailVouchDetailID', 'fchrRetailVouchID', 'ftinOrder', 'RetailSerialNo', 'ReceiptSavingCardNO', 'ReceiptGiftTokenNO')
GO
IF NOT EXISTS (SELECT 1 FROM VoucherSets WHERE fchrVoucherName = 'retailvouch')
INSERT INTO VoucherSets (fchrVoucherName, fchrFieldName, fbitMainVouch) VALUES ('retailvouch', '*', 1), ('retailvouch', '*', 0)
GO
