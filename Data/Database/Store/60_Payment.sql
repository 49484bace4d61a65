-- Payment (part 029: the payment screen FormPay, stored-value card top-up and the card screens): the settle
-- styles the payment screen offers and their kinds, the bank-terminal records of a payment, the bills a
-- cashier picks to collect (references ReferRetailVouchForPay, ReferReturnVouchForPay, Ref_OweCustomer),
-- customers on credit, gift tokens and the stored-value card top-up promotions. A table or column that an
-- earlier script of this folder creates is left as it is.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'SettleStyle')
CREATE TABLE SettleStyle (
    fchrSettleID varchar(40) NOT NULL PRIMARY KEY
)
GO
IF COL_LENGTH('SettleStyle', 'fchrSettleCode') IS NULL ALTER TABLE SettleStyle ADD fchrSettleCode nvarchar(40) NULL
GO
IF COL_LENGTH('SettleStyle', 'fchrSettleName') IS NULL ALTER TABLE SettleStyle ADD fchrSettleName nvarchar(60) NULL
GO
IF COL_LENGTH('SettleStyle', 'fbitCash') IS NULL ALTER TABLE SettleStyle ADD fbitCash bit NULL
GO
IF COL_LENGTH('SettleStyle', 'fbitIsGiftToken') IS NULL ALTER TABLE SettleStyle ADD fbitIsGiftToken bit NULL
GO
IF COL_LENGTH('SettleStyle', 'fbitIsStoredCard') IS NULL ALTER TABLE SettleStyle ADD fbitIsStoredCard bit NULL
GO
IF COL_LENGTH('SettleStyle', 'fbitNoUsed') IS NULL ALTER TABLE SettleStyle ADD fbitNoUsed bit NULL
GO
IF COL_LENGTH('SettleStyle', 'fbitVipNoPoint') IS NULL ALTER TABLE SettleStyle ADD fbitVipNoPoint bit NOT NULL DEFAULT 0
GO
IF COL_LENGTH('SettleStyle', 'fbitDefault') IS NULL ALTER TABLE SettleStyle ADD fbitDefault bit NOT NULL DEFAULT 0
GO
IF COL_LENGTH('SettleStyle', 'varUserInterface') IS NULL ALTER TABLE SettleStyle ADD varUserInterface nvarchar(200) NULL
GO
IF COL_LENGTH('SettleStyle', 'fbitStoredCardTopUp') IS NULL ALTER TABLE SettleStyle ADD fbitStoredCardTopUp bit NOT NULL DEFAULT 0
GO
IF COL_LENGTH('SettleStyle', 'fbitSaleGathering') IS NULL ALTER TABLE SettleStyle ADD fbitSaleGathering bit NOT NULL DEFAULT 1
GO
IF COL_LENGTH('SettleStyle', 'fbitBank') IS NULL ALTER TABLE SettleStyle ADD fbitBank bit NOT NULL DEFAULT 0
GO
IF COL_LENGTH('SettleStyle', 'fbitAllinPayBank') IS NULL ALTER TABLE SettleStyle ADD fbitAllinPayBank bit NOT NULL DEFAULT 0
GO
IF COL_LENGTH('SettleStyle', 'fbitAllinPayWT') IS NULL ALTER TABLE SettleStyle ADD fbitAllinPayWT bit NOT NULL DEFAULT 0
GO
IF COL_LENGTH('SettleStyle', 'fbitWXPay') IS NULL ALTER TABLE SettleStyle ADD fbitWXPay bit NOT NULL DEFAULT 0
GO
IF COL_LENGTH('SettleStyle', 'fbitPaypal') IS NULL ALTER TABLE SettleStyle ADD fbitPaypal bit NOT NULL DEFAULT 0
GO
IF COL_LENGTH('SettleStyle', 'fintPayType') IS NULL ALTER TABLE SettleStyle ADD fintPayType int NOT NULL DEFAULT 0
GO
-- The settle styles of a new installation: cash is the default and gives change; the others are a bank card
-- on the bank terminal, a stored-value card and gift tokens (both cleared with the head office), WeChat and
-- Alipay (through the head office). Cash and bank card also take stored-value card top-ups.
IF NOT EXISTS (SELECT 1 FROM SettleStyle)
INSERT INTO SettleStyle (fchrSettleID, fchrSettleCode, fchrSettleName, fbitCash, fbitDefault, fbitIsGiftToken, fbitIsStoredCard,
    fbitNoUsed, fbitVipNoPoint, fbitStoredCardTopUp, fbitSaleGathering, fbitBank, fbitWXPay, fbitPaypal, fintPayType)
VALUES ('00000000-0000-0000-0001-000000000001', '01', N'现金', 1, 1, 0, 0, 0, 0, 1, 1, 0, 0, 0, 0),
       ('00000000-0000-0000-0001-000000000002', '02', N'银行卡', 0, 0, 0, 0, 0, 0, 1, 1, 1, 0, 0, 0),
       ('00000000-0000-0000-0001-000000000003', '03', N'储值卡', 0, 0, 0, 1, 0, 1, 0, 1, 0, 0, 0, 0),
       ('00000000-0000-0000-0001-000000000004', '04', N'礼券', 0, 0, 1, 0, 0, 1, 0, 1, 0, 0, 0, 0),
       ('00000000-0000-0000-0001-000000000005', '05', N'微信支付', 0, 0, 0, 0, 0, 0, 0, 1, 0, 1, 0, 0),
       ('00000000-0000-0000-0001-000000000006', '06', N'支付宝', 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 1, 0)
GO
-- The most change the payment screen gives.
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('MaxChangeMoney', N'最大找零金额', '100', 'int,99999', 'int', 'Retail', 23)
GO
-- What the payment grid adds to a payment line: the paying bank, account and note number.
IF COL_LENGTH('GatheringVouchDetail', 'fchrBankName') IS NULL ALTER TABLE GatheringVouchDetail ADD fchrBankName nvarchar(60) NULL
GO
IF COL_LENGTH('GatheringVouchDetail', 'fchrBankAccNo') IS NULL ALTER TABLE GatheringVouchDetail ADD fchrBankAccNo nvarchar(60) NULL
GO
IF COL_LENGTH('GatheringVouchDetail', 'fchrNotesNo') IS NULL ALTER TABLE GatheringVouchDetail ADD fchrNotesNo nvarchar(60) NULL
GO
-- Whether the line was paid by bank card and earns no member points (a pickup voucher's payment line sets both).
IF COL_LENGTH('GatheringVouchDetail', 'fbitBank') IS NULL ALTER TABLE GatheringVouchDetail ADD fbitBank bit NULL
GO
IF COL_LENGTH('GatheringVouchDetail', 'fbitVipNoPoint') IS NULL ALTER TABLE GatheringVouchDetail ADD fbitVipNoPoint bit NULL
GO
-- A payment taken on the bank terminal or online (ftinType 0 bank card, 2 WeChat, 3 Alipay): what a refund
-- of it needs (trade date, voucher and reference number).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'GatheringVouchBankPosDetail')
CREATE TABLE GatheringVouchBankPosDetail (
    fchrGatheringVouchDetailID varchar(40) NOT NULL,
    fchrGatheringVouchID varchar(40) NULL,
    fchrSettleID varchar(40) NULL,
    fchrTradeDate varchar(20) NULL,
    fchrBankName nvarchar(60) NULL,
    fchrCreditCode nvarchar(60) NULL,
    fchrVoucherCode nvarchar(60) NULL,
    fchrReferenceCode nvarchar(60) NULL,
    fchrTradeMoney nvarchar(30) NULL,
    ftinType int NULL
)
GO
-- The sale's electronic invoice (set after a payment that asked for one).
IF COL_LENGTH('RetailVouch', 'fchreInvoiceURL') IS NULL ALTER TABLE RetailVouch ADD fchreInvoiceURL nvarchar(400) NULL
GO
IF COL_LENGTH('RetailVouch', 'finteInvoiceState') IS NULL ALTER TABLE RetailVouch ADD finteInvoiceState int NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'ItemType')
CREATE TABLE ItemType (
    fchrItemTypeID varchar(40) NOT NULL PRIMARY KEY,
    fchrItemTypeCode nvarchar(40) NULL,
    fchrItemType nvarchar(60) NULL
)
GO
-- Customers who buy on credit, and whether a full return of a credit sale is paid back (fbitGathering).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'OweCustomer')
CREATE TABLE OweCustomer (
    fchrOweCustID varchar(40) NOT NULL PRIMARY KEY,
    fchrOCTID varchar(40) NULL,
    fchrOweCust nvarchar(40) NULL,
    fchrOweCustName nvarchar(100) NULL,
    fbitControl bit NOT NULL DEFAULT 0,
    fbitGathering bit NOT NULL DEFAULT 0
)
GO
-- A credit customer no longer used (fbitNoUsed), as the member's credit customer and the picker leave it out.
IF COL_LENGTH('OweCustomer', 'fbitNoUsed') IS NULL ALTER TABLE OweCustomer ADD fbitNoUsed bit NOT NULL DEFAULT 0
GO
-- Gift tokens by code; a token taken in payment is marked used (fintState 1).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'GiftToken')
CREATE TABLE GiftToken (
    fchrGiftTokenID varchar(40) NOT NULL PRIMARY KEY,
    fchrGiftTokenCode nvarchar(60) NOT NULL,
    fchrItemID varchar(40) NULL,
    fintState int NOT NULL DEFAULT 0
)
GO
-- An item sold without checking stock at payment (parameter IsInstantSaleCheckStocks).
IF COL_LENGTH('Item', 'fbitInstantSale') IS NULL ALTER TABLE Item ADD fbitInstantSale bit NULL
GO
-- The gift tokens each gift-token settle style takes, and what a gift-token item carries: its face value
-- (flotQuotePrice), whether its codes are taken back (fintBackRule 1), its last day and the items it may pay.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'SettleGiftToken')
CREATE TABLE SettleGiftToken (
    fchrSettleID varchar(40) NOT NULL,
    fchrItemID varchar(40) NOT NULL
)
GO
IF COL_LENGTH('Item', 'flotQuotePrice') IS NULL ALTER TABLE Item ADD flotQuotePrice float NULL
GO
IF COL_LENGTH('Item', 'fdtmGiftInvalidate') IS NULL ALTER TABLE Item ADD fdtmGiftInvalidate datetime NULL
GO
IF COL_LENGTH('Item', 'fchrSql') IS NULL ALTER TABLE Item ADD fchrSql nvarchar(1000) NULL
GO
IF COL_LENGTH('Item', 'fbitElecGift') IS NULL ALTER TABLE Item ADD fbitElecGift bit NULL
GO
IF COL_LENGTH('Item', 'fintBackRule') IS NULL ALTER TABLE Item ADD fintBackRule int NULL
GO
IF COL_LENGTH('Item', 'fchrSpec') IS NULL ALTER TABLE Item ADD fchrSpec nvarchar(100) NULL
GO
IF COL_LENGTH('Item', 'fintSerialNoLen') IS NULL ALTER TABLE Item ADD fintSerialNoLen int NULL
GO
-- Stored-value card top-up promotions: the promotion in force and its steps (the settlement amount that
-- earns a recharge amount, points or gifts).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RechargePloy')
CREATE TABLE RechargePloy (
    fchrRechargePloyID varchar(40) NOT NULL PRIMARY KEY,
    fchrRechargeCode nvarchar(40) NULL,
    fchrRechargeName nvarchar(100) NULL,
    fchrRechargeTitle nvarchar(200) NULL,
    fdtmBeginDate datetime NULL,
    fdtmEndDate datetime NULL,
    fbitNoUsed bit NOT NULL DEFAULT 0
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RechargePloyDetail')
CREATE TABLE RechargePloyDetail (
    fchrRechargePloyDetailID varchar(40) NOT NULL PRIMARY KEY,
    fchrRechargePloyID varchar(40) NOT NULL,
    flotMinMoney float NULL,
    flotMaxMoney float NULL,
    flotGiveMoney float NULL,
    flotGivePoint float NULL,
    fintGiveNumber int NULL,
    flotDetailMoney float NULL,
    fchrItemSql nvarchar(1000) NULL
)
GO
-- The step of a promotion that an amount reaches: with @Mode 0 the recharge amount, the step and the points
-- for a settlement amount; with @Mode 1 the gift items' filter, how many gifts and the step.
IF OBJECT_ID('procGetDepositPromo') IS NOT NULL DROP PROCEDURE procGetDepositPromo
GO
CREATE PROCEDURE procGetDepositPromo
    @Mode int,
    @fchrRechargePloyID varchar(40),
    @flotMoney float
AS
BEGIN
    IF @Mode = 0
        SELECT @flotMoney + ISNULL(flotGiveMoney, 0) AS flotRechargeMoney, fchrRechargePloyDetailID, ISNULL(flotGivePoint, 0) AS flotGivePoint
        FROM RechargePloyDetail
        WHERE fchrRechargePloyID = @fchrRechargePloyID AND @flotMoney >= flotMinMoney AND @flotMoney < ISNULL(flotMaxMoney, @flotMoney + 1)
    ELSE
        SELECT ISNULL(fchrItemSql, '1=2') AS fchrItemSql, ISNULL(fintGiveNumber, 0) AS fintGiveNumber, fchrRechargePloyDetailID
        FROM RechargePloyDetail
        WHERE fchrRechargePloyID = @fchrRechargePloyID AND @flotMoney >= flotMinMoney AND @flotMoney < ISNULL(flotMaxMoney, @flotMoney + 1)
END
GO
-- The bills a cashier picks to collect: sales not yet paid (ftinPayment 2 is paid), with what the payment
-- screen reads of them; ReferReturnVouchForPay the returns among them. Their number is the presale state.
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = 'ReferRetailVouchForPay')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('ReferRetailVouchForPay', 'RetailVouch', 'ISNULL(ftinPayment,0)<>2 AND ISNULL(fbitNegative,0)=0', '', 'fchrCode', 2, 0, 'fchrRetailVouchID'),
       ('ReferReturnVouchForPay', 'RetailVouch', 'ISNULL(ftinPayment,0)<>2 AND ISNULL(fbitNegative,0)=1', '', 'fchrCode', 2, 0, 'fchrRetailVouchID')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = 'ReferRetailVouchForPay')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('ReferRetailVouchForPay', 'fchrRetailVouchID', 'fchrRetailVouchID', 0, '=', '''', '''', 1),
       ('ReferRetailVouchForPay', 'fchrCode', 'fchrCode', 1, 'LIKE', '''', '''', 2),
       ('ReferRetailVouchForPay', 'fdtmDate', N'单据日期', 0, '=', '''', '''', 3),
       ('ReferRetailVouchForPay', 'ISNULL(fintPresellState,0)', 'fintPresellState', 0, '=', '', '', 4),
       ('ReferRetailVouchForPay', 'ISNULL(ftinPreSellType,0)', 'ftinPresellType', 0, '=', '', '', 5),
       ('ReferRetailVouchForPay', 'ISNULL(fbitIsOwe,0)', 'fbitIsOwe', 0, '=', '', '', 6),
       ('ReferRetailVouchForPay', 'fchrOweCustID', 'fchrOweCustID', 0, '=', '''', '''', 7),
       ('ReferRetailVouchForPay', 'fchrVipConsumerID', 'fchrVipConsumerID', 0, '=', '''', '''', 8),
       ('ReferRetailVouchForPay', 'fnarvipcardcode', 'fnarVipCardCode', 0, '=', '''', '''', 9),
       ('ReferReturnVouchForPay', 'fchrRetailVouchID', 'fchrRetailVouchID', 0, '=', '''', '''', 1),
       ('ReferReturnVouchForPay', 'fchrCode', 'fchrCode', 1, 'LIKE', '''', '''', 2),
       ('ReferReturnVouchForPay', 'fdtmDate', N'单据日期', 0, '=', '''', '''', 3),
       ('ReferReturnVouchForPay', 'ISNULL(fintPresellState,0)', 'fintPresellState', 0, '=', '', '', 4),
       ('ReferReturnVouchForPay', 'ISNULL(fbitIsOwe,0)', 'fbitIsOwe', 0, '=', '', '', 5),
       ('ReferReturnVouchForPay', 'fchrOweCustID', 'fchrOweCustID', 0, '=', '''', '''', 6),
       ('ReferReturnVouchForPay', 'fchrVipConsumerID', 'fchrVipConsumerID', 0, '=', '''', '''', 7)
GO
-- Whether the bill is an online order's sale or return (fbitECOrder): its payment uploads it to the head office.
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = 'ReferRetailVouchForPay' AND fchrDescription = 'fbitECOrder')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('ReferRetailVouchForPay', 'ISNULL(fbitECOrder,0)', 'fbitECOrder', 0, '=', '', '', 10),
       ('ReferReturnVouchForPay', 'ISNULL(fbitECOrder,0)', 'fbitECOrder', 0, '=', '', '', 8)
GO
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = 'Ref_OweCustomer')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('Ref_OweCustomer', 'OweCustomer', '', '', 'fchrOweCust', 2, 0, 'fchrOweCustID')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = 'Ref_OweCustomer')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('Ref_OweCustomer', 'fchrOweCustID', 'fchrOweCustID', 0, '=', '''', '''', 1),
       ('Ref_OweCustomer', 'fchrOweCust', 'fchrOweCust', 1, 'LIKE', '''', '''', 2),
       ('Ref_OweCustomer', 'fchrOweCustName', 'fchrOweCustName', 1, 'LIKE', '''', '''', 3),
       ('Ref_OweCustomer', 'fbitControl', N'是否控制信用额度', 0, '=', '', '', 4),
       ('Ref_OweCustomer', 'fchrOCTID', N'赊销客户行ID', 0, '=', '''', '''', 5)
GO
-- Whether gift-token items of a payment are known here: with an item, how many items of that ID there
-- are; without one, how many gift-token lines of the payment name an item that does not exist.
IF OBJECT_ID('procIsExistItem') IS NOT NULL DROP PROCEDURE procIsExistItem
GO
CREATE PROCEDURE procIsExistItem
    @fchrGatheringVouchID varchar(40),
    @fchrItemID varchar(40) = NULL
AS
BEGIN
    IF @fchrItemID IS NOT NULL
        SELECT COUNT(*) AS fintCount FROM Item WHERE fchrItemID = @fchrItemID
    ELSE
        SELECT COUNT(*) AS fintCount FROM GatheringVouchGiftToken g
        WHERE g.fchrGatheringVouchID = @fchrGatheringVouchID AND NOT EXISTS (SELECT 1 FROM Item i WHERE i.fchrItemID = g.fchrItemID)
END
GO
-- How each payment line is spread over the sale's lines (the apportion of a payment, written after it is
-- saved): amount and discount per sale line, and per settle style and gift token.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'PaymentWriteDetail')
CREATE TABLE PaymentWriteDetail (
    fchrPaymentWriteDetailID uniqueidentifier NOT NULL PRIMARY KEY,
    fchrGatheringVouchDetailID uniqueidentifier NULL,
    fchrRetailVouchDetailID uniqueidentifier NULL,
    flotAmount decimal(18, 4) NULL,
    flotDiscountAmount decimal(18, 4) NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'DTPaymentWriteDetail')
CREATE TABLE DTPaymentWriteDetail (
    fchrID uniqueidentifier NOT NULL PRIMARY KEY,
    fchrGatheringVouchDetailID uniqueidentifier NULL,
    fchrRetailVouchDetailID uniqueidentifier NULL,
    fchrSettleID uniqueidentifier NULL,
    fchrCode nvarchar(60) NULL,
    fintType int NULL,
    flotAmount float NULL,
    flotDisAmount float NULL,
    flotOverflowMoney float NULL
)
GO
-- The apportion's marks: the discount part of each payment line, and the gift-token and stored-card parts
-- of each sale line and of the sale.
IF COL_LENGTH('GatheringVouch', 'fbitApportion') IS NULL ALTER TABLE GatheringVouch ADD fbitApportion int NULL
GO
IF COL_LENGTH('GatheringVouchDetail', 'flotDisApportion') IS NULL ALTER TABLE GatheringVouchDetail ADD flotDisApportion float NULL
GO
IF COL_LENGTH('RetailVouch', 'fbitApportion') IS NULL ALTER TABLE RetailVouch ADD fbitApportion int NULL
GO
IF COL_LENGTH('RetailVouch', 'flotGiftApportion') IS NULL ALTER TABLE RetailVouch ADD flotGiftApportion float NULL
GO
IF COL_LENGTH('RetailVouch', 'flotGiftDisApportion') IS NULL ALTER TABLE RetailVouch ADD flotGiftDisApportion float NULL
GO
IF COL_LENGTH('RetailVouch', 'flotCardApportion') IS NULL ALTER TABLE RetailVouch ADD flotCardApportion float NULL
GO
IF COL_LENGTH('RetailVouch', 'flotCardDisApportion') IS NULL ALTER TABLE RetailVouch ADD flotCardDisApportion float NULL
GO
IF COL_LENGTH('RetailVouchDetail', 'flotGiftApportion') IS NULL ALTER TABLE RetailVouchDetail ADD flotGiftApportion float NULL
GO
IF COL_LENGTH('RetailVouchDetail', 'flotGiftDisApportion') IS NULL ALTER TABLE RetailVouchDetail ADD flotGiftDisApportion float NULL
GO
IF COL_LENGTH('RetailVouchDetail', 'flotCardApportion') IS NULL ALTER TABLE RetailVouchDetail ADD flotCardApportion float NULL
GO
IF COL_LENGTH('RetailVouchDetail', 'flotCardDisApportion') IS NULL ALTER TABLE RetailVouchDetail ADD flotCardDisApportion float NULL
GO
-- What a sale's lines carry that the payment checks when the cashier takes the money at the till: the
-- serial numbers sold, the gift tokens sold, and the electronic gift tokens the sale gives.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RetailSerialNo')
CREATE TABLE RetailSerialNo (
    fchrID varchar(40) NOT NULL PRIMARY KEY DEFAULT NEWID(),
    fchrReceiptID varchar(40) NOT NULL,
    fchrReceiptDetailID varchar(40) NOT NULL,
    fchrItemID varchar(40) NULL,
    fchrSN nvarchar(60) NOT NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'ReceiptGiftTokenNO')
CREATE TABLE ReceiptGiftTokenNO (
    fchrID varchar(40) NOT NULL PRIMARY KEY DEFAULT NEWID(),
    fchrReceiptID varchar(40) NOT NULL,
    fchrReceiptDetailID varchar(40) NOT NULL,
    fchrItemID varchar(40) NULL,
    fchrGTNO nvarchar(60) NOT NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RetailVouchElecGiftToken')
CREATE TABLE RetailVouchElecGiftToken (
    fchrRetailVouchElecGifttokenID varchar(40) NOT NULL PRIMARY KEY,
    fchrRetailVouchID varchar(40) NULL,
    fchrRetailVouchDetailID varchar(40) NULL,
    fchrGiftTokenID varchar(40) NULL,
    fchrGiftTokenCode nvarchar(60) NULL,
    flotQuotePrice float NULL,
    fdtmGiftInvalidate datetime NULL
)
GO
-- A stored-value card's item: the batch check reads whether the store keeps batches (Setting.fbitLocal).
IF COL_LENGTH('Setting', 'fbitLocal') IS NULL ALTER TABLE Setting ADD fbitLocal bit NULL
GO
-- A cashier's limits on a stored-value card's top-up (amount and discount rate, low and high).
IF COL_LENGTH('Operator', 'flotDepositDM') IS NULL ALTER TABLE Operator ADD flotDepositDM decimal(18, 2) NULL
IF COL_LENGTH('Operator', 'flotDepositUM') IS NULL ALTER TABLE Operator ADD flotDepositUM decimal(18, 2) NULL
IF COL_LENGTH('Operator', 'flotCardDiscountDM') IS NULL ALTER TABLE Operator ADD flotCardDiscountDM decimal(18, 2) NULL
IF COL_LENGTH('Operator', 'flotCardDiscountUM') IS NULL ALTER TABLE Operator ADD flotCardDiscountUM decimal(18, 2) NULL
GO
-- A top-up's sale of the card's item keeps the cashier's note.
IF COL_LENGTH('RetailVouch', 'fchrMemo') IS NULL ALTER TABLE RetailVouch ADD fchrMemo nvarchar(255) NULL
GO
