-- Member (VIP) and barcode data of the store: members, cards, card classes and their point rules, point
-- redemption, the barcode rules with the standard field relations, and the columns of the shared tables
-- (Item, RetailVouch...) that the member, point and barcode jobs read. A table that another script of this
-- folder already creates is kept, and only the columns it lacks are added.

IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'Item')
    CREATE TABLE Item (fchrItemID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('Item', 'fchrItemCode') IS NULL ALTER TABLE Item ADD fchrItemCode varchar(40) NULL
IF COL_LENGTH('Item', 'fchrItemName') IS NULL ALTER TABLE Item ADD fchrItemName nvarchar(100) NULL
IF COL_LENGTH('Item', 'fchrAddCode') IS NULL ALTER TABLE Item ADD fchrAddCode varchar(40) NULL
IF COL_LENGTH('Item', 'fchrBarCode') IS NULL ALTER TABLE Item ADD fchrBarCode varchar(40) NULL
IF COL_LENGTH('Item', 'fchrUnitID') IS NULL ALTER TABLE Item ADD fchrUnitID varchar(40) NULL
IF COL_LENGTH('Item', 'fchrUnitName') IS NULL ALTER TABLE Item ADD fchrUnitName nvarchar(20) NULL
IF COL_LENGTH('Item', 'fchrItemTypeID') IS NULL ALTER TABLE Item ADD fchrItemTypeID varchar(40) NULL
IF COL_LENGTH('Item', 'fchrSpec') IS NULL ALTER TABLE Item ADD fchrSpec nvarchar(60) NULL
IF COL_LENGTH('Item', 'fchrLevel') IS NULL ALTER TABLE Item ADD fchrLevel nvarchar(20) NULL
IF COL_LENGTH('Item', 'fchrProducingArea') IS NULL ALTER TABLE Item ADD fchrProducingArea nvarchar(60) NULL
IF COL_LENGTH('Item', 'fchrYear') IS NULL ALTER TABLE Item ADD fchrYear nvarchar(10) NULL
IF COL_LENGTH('Item', 'fchrQuarter') IS NULL ALTER TABLE Item ADD fchrQuarter nvarchar(10) NULL
IF COL_LENGTH('Item', 'flotQuotePrice') IS NULL ALTER TABLE Item ADD flotQuotePrice float NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitNoUsed') IS NULL ALTER TABLE Item ADD fbitNoUsed bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'ftinItemModel') IS NULL ALTER TABLE Item ADD ftinItemModel tinyint NOT NULL DEFAULT 1
IF COL_LENGTH('Item', 'fbitDiscount') IS NULL ALTER TABLE Item ADD fbitDiscount bit NOT NULL DEFAULT 1
IF COL_LENGTH('Item', 'fbitSpecial') IS NULL ALTER TABLE Item ADD fbitSpecial bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitOTC') IS NULL ALTER TABLE Item ADD fbitOTC bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitVIP') IS NULL ALTER TABLE Item ADD fbitVIP bit NOT NULL DEFAULT 1
IF COL_LENGTH('Item', 'fbitBatch') IS NULL ALTER TABLE Item ADD fbitBatch bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitValidDay') IS NULL ALTER TABLE Item ADD fbitValidDay bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fintValidDays') IS NULL ALTER TABLE Item ADD fintValidDays int NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitSerialNo') IS NULL ALTER TABLE Item ADD fbitSerialNo bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitIsGiftToken') IS NULL ALTER TABLE Item ADD fbitIsGiftToken bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitIsStoredCard') IS NULL ALTER TABLE Item ADD fbitIsStoredCard bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitElecGift') IS NULL ALTER TABLE Item ADD fbitElecGift bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitIngredient') IS NULL ALTER TABLE Item ADD fbitIngredient bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fintBackRule') IS NULL ALTER TABLE Item ADD fintBackRule int NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fchrGtCode') IS NULL ALTER TABLE Item ADD fchrGtCode varchar(40) NULL
IF COL_LENGTH('Item', 'fchrPrintTypeID') IS NULL ALTER TABLE Item ADD fchrPrintTypeID varchar(40) NULL
IF COL_LENGTH('Item', 'fbitFree1') IS NULL ALTER TABLE Item ADD fbitFree1 bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitFree2') IS NULL ALTER TABLE Item ADD fbitFree2 bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitFree3') IS NULL ALTER TABLE Item ADD fbitFree3 bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitFree4') IS NULL ALTER TABLE Item ADD fbitFree4 bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitFree5') IS NULL ALTER TABLE Item ADD fbitFree5 bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitFree6') IS NULL ALTER TABLE Item ADD fbitFree6 bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitFree7') IS NULL ALTER TABLE Item ADD fbitFree7 bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitFree8') IS NULL ALTER TABLE Item ADD fbitFree8 bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitFree9') IS NULL ALTER TABLE Item ADD fbitFree9 bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fbitFree10') IS NULL ALTER TABLE Item ADD fbitFree10 bit NOT NULL DEFAULT 0
IF COL_LENGTH('Item', 'fchrItemCDef1') IS NULL ALTER TABLE Item ADD fchrItemCDef1 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef2') IS NULL ALTER TABLE Item ADD fchrItemCDef2 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef3') IS NULL ALTER TABLE Item ADD fchrItemCDef3 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef4') IS NULL ALTER TABLE Item ADD fchrItemCDef4 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef5') IS NULL ALTER TABLE Item ADD fchrItemCDef5 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef6') IS NULL ALTER TABLE Item ADD fchrItemCDef6 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef7') IS NULL ALTER TABLE Item ADD fchrItemCDef7 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef8') IS NULL ALTER TABLE Item ADD fchrItemCDef8 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef9') IS NULL ALTER TABLE Item ADD fchrItemCDef9 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef10') IS NULL ALTER TABLE Item ADD fchrItemCDef10 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef11') IS NULL ALTER TABLE Item ADD fchrItemCDef11 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef12') IS NULL ALTER TABLE Item ADD fchrItemCDef12 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef13') IS NULL ALTER TABLE Item ADD fchrItemCDef13 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef14') IS NULL ALTER TABLE Item ADD fchrItemCDef14 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef15') IS NULL ALTER TABLE Item ADD fchrItemCDef15 nvarchar(120) NULL
IF COL_LENGTH('Item', 'fchrItemCDef16') IS NULL ALTER TABLE Item ADD fchrItemCDef16 nvarchar(120) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'Position')
    CREATE TABLE Position (fchrPosID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('Position', 'fchrPosCode') IS NULL ALTER TABLE Position ADD fchrPosCode varchar(40) NULL
IF COL_LENGTH('Position', 'fchrPosName') IS NULL ALTER TABLE Position ADD fchrPosName nvarchar(60) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'PrintType')
    CREATE TABLE PrintType (fchrPrintTypeID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('PrintType', 'fchrTemplateName') IS NULL ALTER TABLE PrintType ADD fchrTemplateName nvarchar(100) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'PrintTypeToPrinter')
    CREATE TABLE PrintTypeToPrinter (fchrPrintTypeID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('PrintTypeToPrinter', 'fchrPrinterName') IS NULL ALTER TABLE PrintTypeToPrinter ADD fchrPrinterName nvarchar(100) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'UserDefine')
    CREATE TABLE UserDefine (fchrFieldName varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('UserDefine', 'fchrItemName') IS NULL ALTER TABLE UserDefine ADD fchrItemName nvarchar(60) NULL
IF COL_LENGTH('UserDefine', 'ftinExtendType') IS NULL ALTER TABLE UserDefine ADD ftinExtendType tinyint NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'UserDefineDatas')
    CREATE TABLE UserDefineDatas (fchrID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('UserDefineDatas', 'fchrFieldName') IS NULL ALTER TABLE UserDefineDatas ADD fchrFieldName varchar(40) NULL
IF COL_LENGTH('UserDefineDatas', 'fchrCode') IS NULL ALTER TABLE UserDefineDatas ADD fchrCode nvarchar(40) NULL
IF COL_LENGTH('UserDefineDatas', 'fchrValue') IS NULL ALTER TABLE UserDefineDatas ADD fchrValue nvarchar(120) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'ItemAllotAnalysis')
    CREATE TABLE ItemAllotAnalysis (fchrID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('ItemAllotAnalysis', 'fchrItemID') IS NULL ALTER TABLE ItemAllotAnalysis ADD fchrItemID varchar(40) NULL
IF COL_LENGTH('ItemAllotAnalysis', 'fchrFieldName') IS NULL ALTER TABLE ItemAllotAnalysis ADD fchrFieldName varchar(40) NULL
IF COL_LENGTH('ItemAllotAnalysis', 'fchrCode') IS NULL ALTER TABLE ItemAllotAnalysis ADD fchrCode nvarchar(40) NULL
IF COL_LENGTH('ItemAllotAnalysis', 'fchrValue') IS NULL ALTER TABLE ItemAllotAnalysis ADD fchrValue nvarchar(120) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'barCodeRule')
    CREATE TABLE barCodeRule (fchrRuleID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('barCodeRule', 'fchrRuleCode') IS NULL ALTER TABLE barCodeRule ADD fchrRuleCode varchar(40) NULL
IF COL_LENGTH('barCodeRule', 'fchrRuleName') IS NULL ALTER TABLE barCodeRule ADD fchrRuleName nvarchar(60) NULL
IF COL_LENGTH('barCodeRule', 'fintType') IS NULL ALTER TABLE barCodeRule ADD fintType int NOT NULL DEFAULT 0
IF COL_LENGTH('barCodeRule', 'fintLen') IS NULL ALTER TABLE barCodeRule ADD fintLen int NOT NULL DEFAULT 0
IF COL_LENGTH('barCodeRule', 'fbitUsed') IS NULL ALTER TABLE barCodeRule ADD fbitUsed bit NOT NULL DEFAULT 1
IF COL_LENGTH('barCodeRule', 'ftinSourceType') IS NULL ALTER TABLE barCodeRule ADD ftinSourceType tinyint NOT NULL DEFAULT 0
IF COL_LENGTH('barCodeRule', 'ftinBulkCargo') IS NULL ALTER TABLE barCodeRule ADD ftinBulkCargo tinyint NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'barcoderuledetail')
    CREATE TABLE barcoderuledetail (fchrRuleDetailID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('barcoderuledetail', 'fchrRuleID') IS NULL ALTER TABLE barcoderuledetail ADD fchrRuleID varchar(40) NOT NULL
IF COL_LENGTH('barcoderuledetail', 'fchrItemCode') IS NULL ALTER TABLE barcoderuledetail ADD fchrItemCode varchar(10) NOT NULL
IF COL_LENGTH('barcoderuledetail', 'fintStartPosition') IS NULL ALTER TABLE barcoderuledetail ADD fintStartPosition int NOT NULL DEFAULT 1
IF COL_LENGTH('barcoderuledetail', 'fintLen') IS NULL ALTER TABLE barcoderuledetail ADD fintLen int NOT NULL DEFAULT 0
IF COL_LENGTH('barcoderuledetail', 'fintFormatType') IS NULL ALTER TABLE barcoderuledetail ADD fintFormatType int NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'BarCodeRuleCollateDetail')
    CREATE TABLE BarCodeRuleCollateDetail (fchrCollateDetailID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrRuleID') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrRuleID varchar(40) NOT NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrBarCodeNO') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrBarCodeNO varchar(60) NOT NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrItemID') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrItemID varchar(40) NOT NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrPosID') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrPosID varchar(40) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrProduceNO') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrProduceNO nvarchar(40) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fdtmProduceDate') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fdtmProduceDate datetime NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrFree1') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrFree1 nvarchar(120) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrFree2') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrFree2 nvarchar(120) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrFree3') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrFree3 nvarchar(120) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrFree4') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrFree4 nvarchar(120) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrFree5') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrFree5 nvarchar(120) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrFree6') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrFree6 nvarchar(120) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrFree7') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrFree7 nvarchar(120) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrFree8') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrFree8 nvarchar(120) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrFree9') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrFree9 nvarchar(120) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fchrFree10') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fchrFree10 nvarchar(120) NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'flotQuantity') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD flotQuantity float NOT NULL DEFAULT 1
IF COL_LENGTH('BarCodeRuleCollateDetail', 'flotMoney') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD flotMoney float NULL
IF COL_LENGTH('BarCodeRuleCollateDetail', 'fbitSN') IS NULL ALTER TABLE BarCodeRuleCollateDetail ADD fbitSN bit NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'BarCodeRuleRelate')
    CREATE TABLE BarCodeRuleRelate (fchrItemCode varchar(10) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('BarCodeRuleRelate', 'fchrName') IS NULL ALTER TABLE BarCodeRuleRelate ADD fchrName nvarchar(40) NULL
IF COL_LENGTH('BarCodeRuleRelate', 'fchrTableName') IS NULL ALTER TABLE BarCodeRuleRelate ADD fchrTableName varchar(60) NULL
IF COL_LENGTH('BarCodeRuleRelate', 'fchrTableField') IS NULL ALTER TABLE BarCodeRuleRelate ADD fchrTableField varchar(60) NULL
IF COL_LENGTH('BarCodeRuleRelate', 'fchrOutputFields') IS NULL ALTER TABLE BarCodeRuleRelate ADD fchrOutputFields nvarchar(2000) NULL
IF COL_LENGTH('BarCodeRuleRelate', 'fchrWhere') IS NULL ALTER TABLE BarCodeRuleRelate ADD fchrWhere nvarchar(400) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'ItemGiftTokenUsingRule')
    CREATE TABLE ItemGiftTokenUsingRule (fchrGtUsRuleID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('ItemGiftTokenUsingRule', 'fchrAccountID') IS NULL ALTER TABLE ItemGiftTokenUsingRule ADD fchrAccountID varchar(40) NULL
IF COL_LENGTH('ItemGiftTokenUsingRule', 'fintType') IS NULL ALTER TABLE ItemGiftTokenUsingRule ADD fintType int NOT NULL DEFAULT 0
IF COL_LENGTH('ItemGiftTokenUsingRule', 'fintStart') IS NULL ALTER TABLE ItemGiftTokenUsingRule ADD fintStart int NOT NULL DEFAULT 1
IF COL_LENGTH('ItemGiftTokenUsingRule', 'fintLength') IS NULL ALTER TABLE ItemGiftTokenUsingRule ADD fintLength int NOT NULL DEFAULT 0
IF COL_LENGTH('ItemGiftTokenUsingRule', 'fintItem') IS NULL ALTER TABLE ItemGiftTokenUsingRule ADD fintItem int NOT NULL DEFAULT 1
IF COL_LENGTH('ItemGiftTokenUsingRule', 'fbitNoUsed') IS NULL ALTER TABLE ItemGiftTokenUsingRule ADD fbitNoUsed bit NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'StoreDefine')
    CREATE TABLE StoreDefine (fchrStoreDefineID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('StoreDefine', 'fchrAccountID') IS NULL ALTER TABLE StoreDefine ADD fchrAccountID varchar(40) NULL
IF COL_LENGTH('StoreDefine', 'fchrStoreCode') IS NULL ALTER TABLE StoreDefine ADD fchrStoreCode varchar(40) NULL
IF COL_LENGTH('StoreDefine', 'fchrStoreName') IS NULL ALTER TABLE StoreDefine ADD fchrStoreName nvarchar(100) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'CheckSetout')
    CREATE TABLE CheckSetout (fchrCheckSetoutID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('CheckSetout', 'fchrCode') IS NULL ALTER TABLE CheckSetout ADD fchrCode varchar(40) NULL
IF COL_LENGTH('CheckSetout', 'fbitCheck') IS NULL ALTER TABLE CheckSetout ADD fbitCheck bit NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'CheckSetoutDetail')
    CREATE TABLE CheckSetoutDetail (fchrCheckSetoutDetailID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('CheckSetoutDetail', 'fchrCheckSetoutID') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrCheckSetoutID varchar(40) NOT NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrItemID') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrItemID varchar(40) NULL
IF COL_LENGTH('CheckSetoutDetail', 'fchrPosID') IS NULL ALTER TABLE CheckSetoutDetail ADD fchrPosID varchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VIPCardClass')
    CREATE TABLE VIPCardClass (fchrVIPCardClassID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('VIPCardClass', 'fchrVIPCardClassCode') IS NULL ALTER TABLE VIPCardClass ADD fchrVIPCardClassCode varchar(40) NULL
IF COL_LENGTH('VIPCardClass', 'fchrVIPCardClassName') IS NULL ALTER TABLE VIPCardClass ADD fchrVIPCardClassName nvarchar(60) NULL
IF COL_LENGTH('VIPCardClass', 'fchrVipCardTypeID') IS NULL ALTER TABLE VIPCardClass ADD fchrVipCardTypeID varchar(40) NULL
IF COL_LENGTH('VIPCardClass', 'fchrAddPointRuleID') IS NULL ALTER TABLE VIPCardClass ADD fchrAddPointRuleID varchar(40) NULL
IF COL_LENGTH('VIPCardClass', 'fchrVIPPointPayRuleID') IS NULL ALTER TABLE VIPCardClass ADD fchrVIPPointPayRuleID varchar(40) NULL
IF COL_LENGTH('VIPCardClass', 'fintCard') IS NULL ALTER TABLE VIPCardClass ADD fintCard int NOT NULL DEFAULT 0
GO
-- The card class's point payment rule (积分抵款 on the sale screen): flotPoint points pay flotMoney, on the
-- lines that fchrItemSql (a filter of the sale's lines) leaves.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VIPPointPayRule')
    CREATE TABLE VIPPointPayRule (fchrVIPPointPayRuleID varchar(40) NOT NULL PRIMARY KEY, flotPoint float NOT NULL DEFAULT 0,
        flotMoney float NOT NULL DEFAULT 0, fchrItemSql nvarchar(2000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VIPCardAddPointRule')
    CREATE TABLE VIPCardAddPointRule (fchrAddPointRuleID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('VIPCardAddPointRule', 'fchrAddPointRuleCode') IS NULL ALTER TABLE VIPCardAddPointRule ADD fchrAddPointRuleCode varchar(40) NULL
IF COL_LENGTH('VIPCardAddPointRule', 'fchrAddPointRuleName') IS NULL ALTER TABLE VIPCardAddPointRule ADD fchrAddPointRuleName nvarchar(60) NULL
IF COL_LENGTH('VIPCardAddPointRule', 'flotMoney') IS NULL ALTER TABLE VIPCardAddPointRule ADD flotMoney float NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointRule', 'flotPoint') IS NULL ALTER TABLE VIPCardAddPointRule ADD flotPoint float NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointRule', 'fintObject') IS NULL ALTER TABLE VIPCardAddPointRule ADD fintObject int NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointRule', 'fintCalcMode') IS NULL ALTER TABLE VIPCardAddPointRule ADD fintCalcMode int NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointRule', 'fbitContainRecharge') IS NULL ALTER TABLE VIPCardAddPointRule ADD fbitContainRecharge bit NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointRule', 'fbitNoUsed') IS NULL ALTER TABLE VIPCardAddPointRule ADD fbitNoUsed bit NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VIPCardAddPointRuleDetail')
    CREATE TABLE VIPCardAddPointRuleDetail (fchrAddPointRuleDetailID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('VIPCardAddPointRuleDetail', 'fchrAddPointRuleID') IS NULL ALTER TABLE VIPCardAddPointRuleDetail ADD fchrAddPointRuleID varchar(40) NOT NULL
IF COL_LENGTH('VIPCardAddPointRuleDetail', 'fintOrder') IS NULL ALTER TABLE VIPCardAddPointRuleDetail ADD fintOrder int NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointRuleDetail', 'fchrRuleSQL') IS NULL ALTER TABLE VIPCardAddPointRuleDetail ADD fchrRuleSQL nvarchar(2000) NULL
IF COL_LENGTH('VIPCardAddPointRuleDetail', 'flotMoney') IS NULL ALTER TABLE VIPCardAddPointRuleDetail ADD flotMoney float NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointRuleDetail', 'flotPoint') IS NULL ALTER TABLE VIPCardAddPointRuleDetail ADD flotPoint float NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointRuleDetail', 'fintCalcMode') IS NULL ALTER TABLE VIPCardAddPointRuleDetail ADD fintCalcMode int NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VIPCardAddPointMultiple')
    CREATE TABLE VIPCardAddPointMultiple (fchrAddPointMultipleID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('VIPCardAddPointMultiple', 'fchrAddPointRuleID') IS NULL ALTER TABLE VIPCardAddPointMultiple ADD fchrAddPointRuleID varchar(40) NOT NULL
IF COL_LENGTH('VIPCardAddPointMultiple', 'fchrAddPointRuleDetailID') IS NULL ALTER TABLE VIPCardAddPointMultiple ADD fchrAddPointRuleDetailID varchar(40) NULL
IF COL_LENGTH('VIPCardAddPointMultiple', 'fintSetMode') IS NULL ALTER TABLE VIPCardAddPointMultiple ADD fintSetMode int NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointMultiple', 'fintMultipleType') IS NULL ALTER TABLE VIPCardAddPointMultiple ADD fintMultipleType int NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointMultiple', 'fintCalCount') IS NULL ALTER TABLE VIPCardAddPointMultiple ADD fintCalCount int NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointMultiple', 'fintMonthInYear') IS NULL ALTER TABLE VIPCardAddPointMultiple ADD fintMonthInYear int NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointMultiple', 'fintDayInMonth') IS NULL ALTER TABLE VIPCardAddPointMultiple ADD fintDayInMonth int NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointMultiple', 'fintDayInWeek') IS NULL ALTER TABLE VIPCardAddPointMultiple ADD fintDayInWeek int NOT NULL DEFAULT 0
IF COL_LENGTH('VIPCardAddPointMultiple', 'flotMultiple') IS NULL ALTER TABLE VIPCardAddPointMultiple ADD flotMultiple float NOT NULL DEFAULT 1
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VipConsumer')
    CREATE TABLE VipConsumer (fchrVipConsumerID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('VipConsumer', 'fnarConsumerName') IS NULL ALTER TABLE VipConsumer ADD fnarConsumerName nvarchar(100) NULL
IF COL_LENGTH('VipConsumer', 'fnarSex') IS NULL ALTER TABLE VipConsumer ADD fnarSex nvarchar(10) NULL
IF COL_LENGTH('VipConsumer', 'fnarMobilePhone') IS NULL ALTER TABLE VipConsumer ADD fnarMobilePhone nvarchar(100) NULL
IF COL_LENGTH('VipConsumer', 'fnarPhone') IS NULL ALTER TABLE VipConsumer ADD fnarPhone nvarchar(50) NULL
IF COL_LENGTH('VipConsumer', 'fnarEmail') IS NULL ALTER TABLE VipConsumer ADD fnarEmail nvarchar(100) NULL
IF COL_LENGTH('VipConsumer', 'fnarAddress') IS NULL ALTER TABLE VipConsumer ADD fnarAddress nvarchar(200) NULL
IF COL_LENGTH('VipConsumer', 'fnarPostalCode') IS NULL ALTER TABLE VipConsumer ADD fnarPostalCode nvarchar(20) NULL
IF COL_LENGTH('VipConsumer', 'fnarCertificateType') IS NULL ALTER TABLE VipConsumer ADD fnarCertificateType nvarchar(20) NULL
IF COL_LENGTH('VipConsumer', 'fnarCertificateCode') IS NULL ALTER TABLE VipConsumer ADD fnarCertificateCode nvarchar(50) NULL
IF COL_LENGTH('VipConsumer', 'fchrVIPCardClassID') IS NULL ALTER TABLE VipConsumer ADD fchrVIPCardClassID varchar(40) NULL
IF COL_LENGTH('VipConsumer', 'fchrVipCards') IS NULL ALTER TABLE VipConsumer ADD fchrVipCards nvarchar(1000) NULL
IF COL_LENGTH('VipConsumer', 'fchrStoreID') IS NULL ALTER TABLE VipConsumer ADD fchrStoreID varchar(40) NULL
IF COL_LENGTH('VipConsumer', 'fchrEmployee') IS NULL ALTER TABLE VipConsumer ADD fchrEmployee nvarchar(60) NULL
IF COL_LENGTH('VipConsumer', 'fchrSource') IS NULL ALTER TABLE VipConsumer ADD fchrSource nvarchar(40) NULL
IF COL_LENGTH('VipConsumer', 'fchrVIPCusDefine') IS NULL ALTER TABLE VipConsumer ADD fchrVIPCusDefine nvarchar(400) NULL
IF COL_LENGTH('VipConsumer', 'fchrOpenID') IS NULL ALTER TABLE VipConsumer ADD fchrOpenID varchar(100) NULL
IF COL_LENGTH('VipConsumer', 'fchrOCTID') IS NULL ALTER TABLE VipConsumer ADD fchrOCTID varchar(100) NULL
IF COL_LENGTH('VipConsumer', 'fchrElectVipID') IS NULL ALTER TABLE VipConsumer ADD fchrElectVipID varchar(40) NULL
IF COL_LENGTH('VipConsumer', 'fintBirthdayYear') IS NULL ALTER TABLE VipConsumer ADD fintBirthdayYear int NULL
IF COL_LENGTH('VipConsumer', 'fintBirthdayMonth') IS NULL ALTER TABLE VipConsumer ADD fintBirthdayMonth int NULL
IF COL_LENGTH('VipConsumer', 'fintBirthdayDay') IS NULL ALTER TABLE VipConsumer ADD fintBirthdayDay int NULL
IF COL_LENGTH('VipConsumer', 'fdtmBirthday') IS NULL ALTER TABLE VipConsumer ADD fdtmBirthday datetime NULL
IF COL_LENGTH('VipConsumer', 'fdtmApplyTime') IS NULL ALTER TABLE VipConsumer ADD fdtmApplyTime datetime NULL
IF COL_LENGTH('VipConsumer', 'fdtmDate') IS NULL ALTER TABLE VipConsumer ADD fdtmDate datetime NULL
IF COL_LENGTH('VipConsumer', 'fdtmEnd') IS NULL ALTER TABLE VipConsumer ADD fdtmEnd datetime NULL
IF COL_LENGTH('VipConsumer', 'fdtmStop') IS NULL ALTER TABLE VipConsumer ADD fdtmStop datetime NULL
IF COL_LENGTH('VipConsumer', 'fbitExport') IS NULL ALTER TABLE VipConsumer ADD fbitExport bit NOT NULL DEFAULT 0
IF COL_LENGTH('VipConsumer', 'fbitProvide') IS NULL ALTER TABLE VipConsumer ADD fbitProvide bit NOT NULL DEFAULT 0
IF COL_LENGTH('VipConsumer', 'fbitNoUsed') IS NULL ALTER TABLE VipConsumer ADD fbitNoUsed bit NOT NULL DEFAULT 0
IF COL_LENGTH('VipConsumer', 'fintWechatID') IS NULL ALTER TABLE VipConsumer ADD fintWechatID int NULL
IF COL_LENGTH('VipConsumer', 'flotPointBalance') IS NULL ALTER TABLE VipConsumer ADD flotPointBalance float NOT NULL DEFAULT 0
IF COL_LENGTH('VipConsumer', 'flotInitialTotal') IS NULL ALTER TABLE VipConsumer ADD flotInitialTotal float NOT NULL DEFAULT 0
IF COL_LENGTH('VipConsumer', 'fintInitTotal') IS NULL ALTER TABLE VipConsumer ADD fintInitTotal float NOT NULL DEFAULT 0
IF COL_LENGTH('VipConsumer', 'fintTotal') IS NULL ALTER TABLE VipConsumer ADD fintTotal float NOT NULL DEFAULT 0
IF COL_LENGTH('VipConsumer', 'fintMinusTotal') IS NULL ALTER TABLE VipConsumer ADD fintMinusTotal float NOT NULL DEFAULT 0
IF COL_LENGTH('VipConsumer', 'fintPointPayTotal') IS NULL ALTER TABLE VipConsumer ADD fintPointPayTotal float NOT NULL DEFAULT 0
IF COL_LENGTH('VipConsumer', 'fintReturnTotal') IS NULL ALTER TABLE VipConsumer ADD fintReturnTotal float NOT NULL DEFAULT 0
IF COL_LENGTH('VipConsumer', 'fchrVIPCusDefine1') IS NULL ALTER TABLE VipConsumer ADD fchrVIPCusDefine1 nvarchar(200) NULL, fchrVIPCusDefine2 nvarchar(200) NULL, fchrVIPCusDefine3 nvarchar(200) NULL, fchrVIPCusDefine4 nvarchar(200) NULL, fchrVIPCusDefine5 nvarchar(200) NULL, fchrVIPCusDefine6 nvarchar(200) NULL, fchrVIPCusDefine7 nvarchar(200) NULL, fchrVIPCusDefine8 nvarchar(200) NULL, fchrVIPCusDefine9 nvarchar(200) NULL, fchrVIPCusDefine10 nvarchar(200) NULL, fchrVIPCusDefine11 nvarchar(200) NULL, fchrVIPCusDefine12 nvarchar(200) NULL, fchrVIPCusDefine13 nvarchar(200) NULL, fchrVIPCusDefine14 nvarchar(200) NULL, fchrVIPCusDefine15 nvarchar(200) NULL, fchrVIPCusDefine16 nvarchar(200) NULL, fchrVIPCusDefine17 nvarchar(200) NULL, fchrVIPCusDefine18 nvarchar(200) NULL, fchrVIPCusDefine19 nvarchar(200) NULL, fchrVIPCusDefine20 nvarchar(200) NULL, fchrVIPCusDefine21 nvarchar(200) NULL, fchrVIPCusDefine22 nvarchar(200) NULL, fchrVIPCusDefine23 nvarchar(200) NULL, fchrVIPCusDefine24 nvarchar(200) NULL, fchrVIPCusDefine25 nvarchar(200) NULL, fchrVIPCusDefine26 nvarchar(200) NULL, fchrVIPCusDefine27 nvarchar(200) NULL, fchrVIPCusDefine28 nvarchar(200) NULL, fchrVIPCusDefine29 nvarchar(200) NULL, fchrVIPCusDefine30 nvarchar(200) NULL, fchrVIPCusDefine31 nvarchar(200) NULL, fchrVIPCusDefine32 nvarchar(200) NULL, fchrVIPCusDefine33 nvarchar(200) NULL, fchrVIPCusDefine34 nvarchar(200) NULL, fchrVIPCusDefine35 nvarchar(200) NULL, fchrVIPCusDefine36 nvarchar(200) NULL, fchrVIPCusDefine37 nvarchar(200) NULL, fchrVIPCusDefine38 nvarchar(200) NULL, fchrVIPCusDefine39 nvarchar(200) NULL, fchrVIPCusDefine40 nvarchar(200) NULL, fchrVIPCusDefine41 nvarchar(200) NULL, fchrVIPCusDefine42 nvarchar(200) NULL, fchrVIPCusDefine43 nvarchar(200) NULL, fchrVIPCusDefine44 nvarchar(200) NULL, fchrVIPCusDefine45 nvarchar(200) NULL, fchrVIPCusDefine46 nvarchar(200) NULL, fchrVIPCusDefine47 nvarchar(200) NULL, fchrVIPCusDefine48 nvarchar(200) NULL, fchrVIPCusDefine49 nvarchar(200) NULL, fchrVIPCusDefine50 nvarchar(200) NULL, fchrVIPCusDefine51 nvarchar(200) NULL, fchrVIPCusDefine52 nvarchar(200) NULL, fchrVIPCusDefine53 nvarchar(200) NULL, fchrVIPCusDefine54 nvarchar(200) NULL, fchrVIPCusDefine55 nvarchar(200) NULL, fchrVIPCusDefine56 nvarchar(200) NULL, fchrVIPCusDefine57 nvarchar(200) NULL, fchrVIPCusDefine58 nvarchar(200) NULL, fchrVIPCusDefine59 nvarchar(200) NULL, fchrVIPCusDefine60 nvarchar(200) NULL
IF COL_LENGTH('VipConsumer', 'fchrWXCode') IS NULL ALTER TABLE VipConsumer ADD fchrWXCode varchar(100) NULL
IF COL_LENGTH('VipConsumer', 'fchrElectVipName') IS NULL ALTER TABLE VipConsumer ADD fchrElectVipName nvarchar(100) NULL
IF COL_LENGTH('VipConsumer', 'fdtmElectCount') IS NULL ALTER TABLE VipConsumer ADD fdtmElectCount datetime NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VipCodeCollate')
    CREATE TABLE VipCodeCollate (fchrVipCode varchar(60) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('VipCodeCollate', 'fchrVipConsumerID') IS NULL ALTER TABLE VipCodeCollate ADD fchrVipConsumerID varchar(40) NULL
IF COL_LENGTH('VipCodeCollate', 'fnarConsumerName') IS NULL ALTER TABLE VipCodeCollate ADD fnarConsumerName nvarchar(100) NULL
IF COL_LENGTH('VipCodeCollate', 'fchrVIPCardClassID') IS NULL ALTER TABLE VipCodeCollate ADD fchrVIPCardClassID varchar(40) NULL
IF COL_LENGTH('VipCodeCollate', 'fbitUse') IS NULL ALTER TABLE VipCodeCollate ADD fbitUse bit NOT NULL DEFAULT 0
IF COL_LENGTH('VipCodeCollate', 'fintLevels') IS NULL ALTER TABLE VipCodeCollate ADD fintLevels int NOT NULL DEFAULT 0
IF COL_LENGTH('VipCodeCollate', 'fdtmStartDate') IS NULL ALTER TABLE VipCodeCollate ADD fdtmStartDate datetime NULL
IF COL_LENGTH('VipCodeCollate', 'fdtmEndDate') IS NULL ALTER TABLE VipCodeCollate ADD fdtmEndDate datetime NULL
IF COL_LENGTH('VipCodeCollate', 'fdtmStopDate') IS NULL ALTER TABLE VipCodeCollate ADD fdtmStopDate datetime NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VipMinusRecords')
    CREATE TABLE VipMinusRecords (fchrVipMinusRecordsID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('VipMinusRecords', 'fchrCode') IS NULL ALTER TABLE VipMinusRecords ADD fchrCode varchar(40) NULL
IF COL_LENGTH('VipMinusRecords', 'fchrDescription') IS NULL ALTER TABLE VipMinusRecords ADD fchrDescription nvarchar(200) NULL
IF COL_LENGTH('VipMinusRecords', 'fdtmStartDate') IS NULL ALTER TABLE VipMinusRecords ADD fdtmStartDate datetime NULL
IF COL_LENGTH('VipMinusRecords', 'fdtmEndDate') IS NULL ALTER TABLE VipMinusRecords ADD fdtmEndDate datetime NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VipMinusRecordsDetail')
    CREATE TABLE VipMinusRecordsDetail (fchrVipMinusRecordsDetailID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('VipMinusRecordsDetail', 'fchrVipMinusRecordsID') IS NULL ALTER TABLE VipMinusRecordsDetail ADD fchrVipMinusRecordsID varchar(40) NULL
IF COL_LENGTH('VipMinusRecordsDetail', 'fchrVIPConsumerID') IS NULL ALTER TABLE VipMinusRecordsDetail ADD fchrVIPConsumerID varchar(40) NULL
IF COL_LENGTH('VipMinusRecordsDetail', 'fintMinusTotal') IS NULL ALTER TABLE VipMinusRecordsDetail ADD fintMinusTotal float NOT NULL DEFAULT 0
IF COL_LENGTH('VipMinusRecordsDetail', 'fintMinus') IS NULL ALTER TABLE VipMinusRecordsDetail ADD fintMinus float NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VIPMinusRecordsStep')
    CREATE TABLE VIPMinusRecordsStep (fchrVIPMinusRecordsStepID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('VIPMinusRecordsStep', 'fchrVipMinusRecordsID') IS NULL ALTER TABLE VIPMinusRecordsStep ADD fchrVipMinusRecordsID varchar(40) NULL
IF COL_LENGTH('VIPMinusRecordsStep', 'fintStandard') IS NULL ALTER TABLE VIPMinusRecordsStep ADD fintStandard float NOT NULL DEFAULT 0
IF COL_LENGTH('VIPMinusRecordsStep', 'fchrRemark') IS NULL ALTER TABLE VIPMinusRecordsStep ADD fchrRemark nvarchar(200) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'VIPMinusItem')
    CREATE TABLE VIPMinusItem (fchrVIPMinusItemID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('VIPMinusItem', 'fchrVipMinusRecordsID') IS NULL ALTER TABLE VIPMinusItem ADD fchrVipMinusRecordsID varchar(40) NULL
IF COL_LENGTH('VIPMinusItem', 'fchrItem') IS NULL ALTER TABLE VIPMinusItem ADD fchrItem varchar(40) NULL
IF COL_LENGTH('VIPMinusItem', 'fchrItemName') IS NULL ALTER TABLE VIPMinusItem ADD fchrItemName nvarchar(100) NULL
IF COL_LENGTH('VIPMinusItem', 'flotPoint') IS NULL ALTER TABLE VIPMinusItem ADD flotPoint float NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RMUserDefBase')
    CREATE TABLE RMUserDefBase (fchrUID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('RMUserDefBase', 'fchrClass') IS NULL ALTER TABLE RMUserDefBase ADD fchrClass nvarchar(40) NULL
IF COL_LENGTH('RMUserDefBase', 'fchrItem') IS NULL ALTER TABLE RMUserDefBase ADD fchrItem nvarchar(60) NULL
IF COL_LENGTH('RMUserDefBase', 'fchrDicDbName') IS NULL ALTER TABLE RMUserDefBase ADD fchrDicDbName varchar(60) NULL
IF COL_LENGTH('RMUserDefBase', 'fchrType') IS NULL ALTER TABLE RMUserDefBase ADD fchrType nvarchar(20) NULL
IF COL_LENGTH('RMUserDefBase', 'fbitUsed') IS NULL ALTER TABLE RMUserDefBase ADD fbitUsed bit NOT NULL DEFAULT 0
IF COL_LENGTH('RMUserDefBase', 'fbitInputList') IS NULL ALTER TABLE RMUserDefBase ADD fbitInputList bit NOT NULL DEFAULT 0
IF COL_LENGTH('RMUserDefBase', 'fbitInputWhere') IS NULL ALTER TABLE RMUserDefBase ADD fbitInputWhere bit NOT NULL DEFAULT 0
IF COL_LENGTH('RMUserDefBase', 'fbitMultiInput') IS NULL ALTER TABLE RMUserDefBase ADD fbitMultiInput bit NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'SettleStyle')
    CREATE TABLE SettleStyle (fchrSettleID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('SettleStyle', 'fbitVipNoPoint') IS NULL ALTER TABLE SettleStyle ADD fbitVipNoPoint bit NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RetailVouch')
    CREATE TABLE RetailVouch (fchrRetailVouchID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('RetailVouch', 'fchrCode') IS NULL ALTER TABLE RetailVouch ADD fchrCode varchar(40) NULL
IF COL_LENGTH('RetailVouch', 'fdtmDate') IS NULL ALTER TABLE RetailVouch ADD fdtmDate datetime NULL
IF COL_LENGTH('RetailVouch', 'ftinState') IS NULL ALTER TABLE RetailVouch ADD ftinState tinyint NOT NULL DEFAULT 1
IF COL_LENGTH('RetailVouch', 'fbitNegative') IS NULL ALTER TABLE RetailVouch ADD fbitNegative bit NOT NULL DEFAULT 0
IF COL_LENGTH('RetailVouch', 'flotMoneySum') IS NULL ALTER TABLE RetailVouch ADD flotMoneySum float NOT NULL DEFAULT 0
IF COL_LENGTH('RetailVouch', 'fchrVipConsumerID') IS NULL ALTER TABLE RetailVouch ADD fchrVipConsumerID varchar(40) NULL
IF COL_LENGTH('RetailVouch', 'fnarVipCardCode') IS NULL ALTER TABLE RetailVouch ADD fnarVipCardCode nvarchar(60) NULL
IF COL_LENGTH('RetailVouch', 'fchrVIPCardClassID') IS NULL ALTER TABLE RetailVouch ADD fchrVIPCardClassID varchar(40) NULL
IF COL_LENGTH('RetailVouch', 'fchrOweCustID') IS NULL ALTER TABLE RetailVouch ADD fchrOweCustID varchar(40) NULL
IF COL_LENGTH('RetailVouch', 'fchrCoRetailVouchID') IS NULL ALTER TABLE RetailVouch ADD fchrCoRetailVouchID varchar(40) NULL
IF COL_LENGTH('RetailVouch', 'flotCurrentPoint') IS NULL ALTER TABLE RetailVouch ADD flotCurrentPoint float NOT NULL DEFAULT 0
IF COL_LENGTH('RetailVouch', 'flotPointBalance') IS NULL ALTER TABLE RetailVouch ADD flotPointBalance float NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RetailVouchDetail')
    CREATE TABLE RetailVouchDetail (fchrRetailVouchDetailID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('RetailVouchDetail', 'fchrRetailVouchID') IS NULL ALTER TABLE RetailVouchDetail ADD fchrRetailVouchID varchar(40) NOT NULL
IF COL_LENGTH('RetailVouchDetail', 'ftinOrder') IS NULL ALTER TABLE RetailVouchDetail ADD ftinOrder int NULL
IF COL_LENGTH('RetailVouchDetail', 'fchrItemID') IS NULL ALTER TABLE RetailVouchDetail ADD fchrItemID varchar(40) NULL
IF COL_LENGTH('RetailVouchDetail', 'flotQuantity') IS NULL ALTER TABLE RetailVouchDetail ADD flotQuantity float NULL
IF COL_LENGTH('RetailVouchDetail', 'flotPrice') IS NULL ALTER TABLE RetailVouchDetail ADD flotPrice float NULL
IF COL_LENGTH('RetailVouchDetail', 'flotMoney') IS NULL ALTER TABLE RetailVouchDetail ADD flotMoney float NULL
IF COL_LENGTH('RetailVouchDetail', 'fchrCoRetailDetailID') IS NULL ALTER TABLE RetailVouchDetail ADD fchrCoRetailDetailID varchar(40) NULL
IF COL_LENGTH('RetailVouchDetail', 'fchrPromotionPloyID') IS NULL ALTER TABLE RetailVouchDetail ADD fchrPromotionPloyID varchar(40) NULL
IF COL_LENGTH('RetailVouchDetail', 'fbitPromotionVip') IS NULL ALTER TABLE RetailVouchDetail ADD fbitPromotionVip bit NOT NULL DEFAULT 1
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'GatheringVouch')
    CREATE TABLE GatheringVouch (fchrGatheringVouchID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('GatheringVouch', 'fchrRetailVouchID') IS NULL ALTER TABLE GatheringVouch ADD fchrRetailVouchID varchar(40) NULL
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'GatheringVouchDetail')
    CREATE TABLE GatheringVouchDetail (fchrGatheringVouchDetailID varchar(40) NOT NULL PRIMARY KEY)
GO
IF COL_LENGTH('GatheringVouchDetail', 'fchrGatheringVouchID') IS NULL ALTER TABLE GatheringVouchDetail ADD fchrGatheringVouchID varchar(40) NOT NULL
IF COL_LENGTH('GatheringVouchDetail', 'fchrSettleID') IS NULL ALTER TABLE GatheringVouchDetail ADD fchrSettleID varchar(40) NULL
IF COL_LENGTH('GatheringVouchDetail', 'flotMoney') IS NULL ALTER TABLE GatheringVouchDetail ADD flotMoney float NULL
GO
-- The standard relations of the barcode rule fields (barcoderuledetail.fchrItemCode) to what they
-- select: the item (its columns, and those the sale's item reference Ref_BarCodeForSale names) by its code (1), helper code (21) or barcode (22), the ten free items (2-9, 16,
-- 17) by their value codes, the batch (11) and the date (12); the amount fields (18, 19, 103, 104,
-- 105, 110) are read from the barcode itself.
IF NOT EXISTS (SELECT 1 FROM BarCodeRuleRelate)
BEGIN
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('1', N'商品编码', 'Item', 'fchrItemCode', '*, fchrItemID AS 存货id, fchrBarCode AS 条码, fchrItemCode AS 存货编码, fchrItemName AS 存货名称, fchrAddCode AS 助记码, fchrSpec AS 规格型号, fchrUnitName AS 计量单位, ISNULL(flotQuotePrice,0) AS 零售价, ftinItemModel AS 商品模式, ISNULL(fbitPriceCanBeModify,0) AS 是否允许开单改价, ISNULL(fbitVIP,0) AS 是否适用VIP卡, ISNULL(fbitDiscount,0) AS 是否适用折扣卡, ISNULL(fbitOTC,0) AS 是否非处方药, ISNULL(fbitSerialNo,0) AS 是否序列号管理, ISNULL(fbitBatch,0) AS 是否批次管理, ISNULL(fbitValidDay,0) AS 是否有效期管理, fintSerialNoLen AS 序列号长度, fintValidDays AS 有效天数, fchrLevel AS 药品等级, fchrProducingArea AS 产地, ISNULL(fbitSpecial,0) AS 特价编号, dbo.f_SetSpecialLevels(fbitSpecial) AS 是否特殊商品, (SELECT t.fchrItemType FROM ItemType t WHERE t.fchrItemTypeID = Item.fchrItemTypeID) AS 商品类别编码, (SELECT t.fchrItemTypeName FROM ItemType t WHERE t.fchrItemTypeID = Item.fchrItemTypeID) AS fchrItemTypeName, fchrQuarter AS 季节, fchrYear AS 年份, ISNULL(flotVipPrice1,0) AS VIP一级价, ISNULL(flotVipPrice2,0) AS VIP二级价, ISNULL(flotVipPrice3,0) AS VIP三级价, ISNULL(flotVipPrice4,0) AS VIP四级价, ISNULL(flotVipPrice5,0) AS VIP五级价, ISNULL(flotVipPrice6,0) AS VIP六级价, ISNULL(fbitfree1,0) AS 启用自由项1, ISNULL(fbitfree2,0) AS 启用自由项2, ISNULL(fbitfree3,0) AS 启用自由项3, ISNULL(fbitfree4,0) AS 启用自由项4, ISNULL(fbitfree5,0) AS 启用自由项5, ISNULL(fbitfree6,0) AS 启用自由项6, ISNULL(fbitfree7,0) AS 启用自由项7, ISNULL(fbitfree8,0) AS 启用自由项8, ISNULL(fbitfree9,0) AS 启用自由项9, ISNULL(fbitfree10,0) AS 启用自由项10, CASE WHEN ftinItemModel = 0 THEN NULL ELSE dbo.f_GetOutPosID(fchrItemID) END AS 货位ID, CASE WHEN ftinItemModel = 0 THEN NULL ELSE dbo.f_GetOutPosName(fchrItemID) END AS 货位名称, Cast(fbitFree1 as tinyint)+Cast(fbitFree2 as tinyint)+Cast(fbitFree3 as tinyint)+Cast(fbitFree4 as tinyint)+Cast(fbitFree5 as tinyint)+Cast(fbitFree6 as tinyint)+Cast(fbitFree7 as tinyint)+Cast(fbitFree8 as tinyint)+Cast(fbitFree9 as tinyint)+Cast(fbitFree10 as tinyint) AS UsedFreeCount', NULL)
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) SELECT '21', N'助记码', fchrTableName, 'fchrAddCode', fchrOutputFields, NULL FROM BarCodeRuleRelate WHERE fchrItemCode = '1'
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) SELECT '22', N'条形码', fchrTableName, 'fchrBarCode', fchrOutputFields, NULL FROM BarCodeRuleRelate WHERE fchrItemCode = '1'
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('2', N'自由项1', 'UserDefineDatas', 'fchrCode', 'fchrValue AS fchrFree1', 'fchrFieldName=''fchrFree1''')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('3', N'自由项2', 'UserDefineDatas', 'fchrCode', 'fchrValue AS fchrFree2', 'fchrFieldName=''fchrFree2''')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('4', N'自由项3', 'UserDefineDatas', 'fchrCode', 'fchrValue AS fchrFree3', 'fchrFieldName=''fchrFree3''')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('5', N'自由项4', 'UserDefineDatas', 'fchrCode', 'fchrValue AS fchrFree4', 'fchrFieldName=''fchrFree4''')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('6', N'自由项5', 'UserDefineDatas', 'fchrCode', 'fchrValue AS fchrFree5', 'fchrFieldName=''fchrFree5''')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('7', N'自由项6', 'UserDefineDatas', 'fchrCode', 'fchrValue AS fchrFree6', 'fchrFieldName=''fchrFree6''')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('8', N'自由项7', 'UserDefineDatas', 'fchrCode', 'fchrValue AS fchrFree7', 'fchrFieldName=''fchrFree7''')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('9', N'自由项8', 'UserDefineDatas', 'fchrCode', 'fchrValue AS fchrFree8', 'fchrFieldName=''fchrFree8''')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('16', N'自由项9', 'UserDefineDatas', 'fchrCode', 'fchrValue AS fchrFree9', 'fchrFieldName=''fchrFree9''')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrTableName, fchrTableField, fchrOutputFields, fchrWhere) VALUES ('17', N'自由项10', 'UserDefineDatas', 'fchrCode', 'fchrValue AS fchrFree10', 'fchrFieldName=''fchrFree10''')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrOutputFields) VALUES ('11', N'批号', 'fchrBatchCode')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName, fchrOutputFields) VALUES ('12', N'生产日期', 'fdtmProduceDate')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName) VALUES ('18', N'数量')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName) VALUES ('19', N'金额')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName) VALUES ('103', N'条码数量')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName) VALUES ('104', N'条码金额')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName) VALUES ('105', N'条码单价')
    INSERT INTO BarCodeRuleRelate (fchrItemCode, fchrName) VALUES ('110', N'形成单价')
END
GO
-- Card and member relation check (VipDoWith): @State 0 the card may be given to the member, 1 it
-- belongs to another member (@BackVipConsumeName), 3 it is stopped, 4 it does not exist.
IF OBJECT_ID('procCheckVIPConsumerRelation') IS NOT NULL DROP PROCEDURE procCheckVIPConsumerRelation
GO
CREATE PROCEDURE procCheckVIPConsumerRelation
    @fchrvipconsumerid nvarchar(100), @fchrVipCode nvarchar(100),
    @BackVipConsumeName nvarchar(100) OUTPUT, @State int OUTPUT
AS
BEGIN
    SET @State = 0
    SET @BackVipConsumeName = ''
    IF NOT EXISTS (SELECT 1 FROM VipCodeCollate WHERE fchrVipCode = @fchrVipCode)
    BEGIN
        SET @State = 4
        RETURN
    END
    SELECT @BackVipConsumeName = ISNULL(fnarConsumerName, ''),
        @State = CASE WHEN fdtmStopDate IS NOT NULL AND fdtmStopDate <= GETDATE() THEN 3
                      WHEN ISNULL(fchrVipConsumerID, '') <> '' AND fchrVipConsumerID <> ISNULL(@fchrvipconsumerid, '') THEN 1
                      ELSE 0 END
    FROM VipCodeCollate WHERE fchrVipCode = @fchrVipCode
END
GO
-- The member's birthday and the sale's date, for the birthday multiples of the point rules.
IF OBJECT_ID('procFillVIPInfoByRetailVouchID') IS NOT NULL DROP PROCEDURE procFillVIPInfoByRetailVouchID
GO
CREATE PROCEDURE procFillVIPInfoByRetailVouchID @fchrRetailVouchID varchar(40)
AS
BEGIN
    SELECT c.fchrVipConsumerID, c.fintBirthdayYear, c.fintBirthdayMonth, c.fintBirthdayDay, v.fdtmDate
    FROM RetailVouch v INNER JOIN VipConsumer c ON c.fchrVipConsumerID = v.fchrVipConsumerID
    WHERE v.fchrRetailVouchID = @fchrRetailVouchID
END
GO
-- What VIPPointRule works the points of a sale out from, in this order: 0 the point rule of the
-- member's card class, 1 its detail rules, 2 the sale's lines, 3 its payments, 4 the sale when it
-- has a member, 5 the promotions' point multiples, 6 the member, 7 the store, 8 the sale, 9 the
-- rule's date multiples.
IF OBJECT_ID('procVIPPointByRetailVouchID') IS NOT NULL DROP PROCEDURE procVIPPointByRetailVouchID
GO
CREATE PROCEDURE procVIPPointByRetailVouchID @fchrRetailVouchID varchar(40), @fintBirthState int = 0
AS
BEGIN
    DECLARE @ruleID varchar(40)
    SELECT @ruleID = r.fchrAddPointRuleID
    FROM RetailVouch v INNER JOIN VIPCardClass c ON c.fchrVIPCardClassID = v.fchrVIPCardClassID
        INNER JOIN VIPCardAddPointRule r ON r.fchrAddPointRuleID = c.fchrAddPointRuleID
    WHERE v.fchrRetailVouchID = @fchrRetailVouchID AND r.fbitNoUsed = 0

    SELECT fchrAddPointRuleID, flotMoney, flotPoint, fintObject, fintCalcMode, fbitContainRecharge
    FROM VIPCardAddPointRule WHERE fchrAddPointRuleID = @ruleID
    SELECT fchrAddPointRuleID, fchrAddPointRuleDetailID, flotMoney, flotPoint, fchrRuleSQL, fintCalcMode
    FROM VIPCardAddPointRuleDetail WHERE fchrAddPointRuleID = @ruleID ORDER BY fintOrder
    SELECT d.fchrRetailVouchDetailID, d.fchrItemID, i.fchrItemCode, i.fchrItemTypeID, d.flotQuantity, d.flotMoney,
        CAST(CASE WHEN ISNULL(d.fbitPromotionVip, 1) = 1 AND ISNULL(i.fbitVIP, 1) = 1 THEN 1 ELSE 0 END AS bit) AS fbitPromotionVip,
        ISNULL(d.fchrPromotionPloyID, '') AS fchrPromotionPloyID, v.ftinState,
        CAST(-1 AS float) AS fchrSalesPromotionPoint, CAST(0 AS float) AS flotApportionPoint
    FROM RetailVouchDetail d INNER JOIN RetailVouch v ON v.fchrRetailVouchID = d.fchrRetailVouchID
        LEFT JOIN Item i ON i.fchrItemID = d.fchrItemID
    WHERE d.fchrRetailVouchID = @fchrRetailVouchID ORDER BY d.ftinOrder
    SELECT gd.fchrGatheringVouchDetailID, gd.fchrSettleID, gd.flotMoney, ISNULL(s.fbitVipNoPoint, 0) AS fbitVipNoPoint
    FROM GatheringVouch g INNER JOIN GatheringVouchDetail gd ON gd.fchrGatheringVouchID = g.fchrGatheringVouchID
        LEFT JOIN SettleStyle s ON s.fchrSettleID = gd.fchrSettleID
    WHERE g.fchrRetailVouchID = @fchrRetailVouchID
    SELECT fchrRetailVouchID, fchrVipConsumerID FROM RetailVouch
    WHERE fchrRetailVouchID = @fchrRetailVouchID AND ISNULL(fchrVipConsumerID, '') <> ''
    SELECT CAST('' AS nvarchar(400)) AS fchrSql, CAST(1 AS float) AS flotMulti FROM RetailVouch WHERE 1 = 0
    SELECT c.fchrVipConsumerID, c.fintBirthdayMonth, c.fintBirthdayDay, v.fdtmDate
    FROM RetailVouch v INNER JOIN VipConsumer c ON c.fchrVipConsumerID = v.fchrVipConsumerID
    WHERE v.fchrRetailVouchID = @fchrRetailVouchID
    SELECT fchrStoreDefineID, fchrAccountID FROM StoreDefine
    SELECT fchrRetailVouchID, fchrOweCustID FROM RetailVouch WHERE fchrRetailVouchID = @fchrRetailVouchID
    SELECT fchrAddPointRuleID, fchrAddPointRuleDetailID, fintSetMode, fintMultipleType, fintCalCount, fintMonthInYear,
        fintDayInMonth, fintDayInWeek, flotMultiple
    FROM VIPCardAddPointMultiple WHERE fchrAddPointRuleID = @ruleID
END
GO
-- Keeps the points worked out for a sale on it, with the member's balance when it is given.
IF OBJECT_ID('procVIPRetailPoint') IS NOT NULL DROP PROCEDURE procVIPRetailPoint
GO
CREATE PROCEDURE procVIPRetailPoint @fchrRetailVouchID varchar(40), @flotCurrentPoint float, @flotPointBalance float = -1
AS
BEGIN
    UPDATE RetailVouch SET flotCurrentPoint = @flotCurrentPoint,
        flotPointBalance = CASE WHEN @flotPointBalance >= 0 THEN @flotPointBalance ELSE flotPointBalance END
    WHERE fchrRetailVouchID = @fchrRetailVouchID
END
GO
-- The member card picker (Refer/Ref_VipCode.xml) of a new member's card field: the free cards of the card pool.
IF NOT EXISTS (SELECT 1 FROM ReferSet WHERE fchrReferName = 'Ref_VipCode')
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES ('Ref_VipCode', 'VipCodeCollate', 'ISNULL(fbitUse,0)=0', '', 'fchrVipCode', 2, 0, 'fchrVipCode')
GO
IF NOT EXISTS (SELECT 1 FROM ReferSets WHERE fchrReferName = 'Ref_VipCode')
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES ('Ref_VipCode', 'fchrVipCode', 'fchrVipCode', 1, 'LIKE', '''', '''', 1),
       ('Ref_VipCode', 'fchrVipConsumerID', 'fchrVipConsumerID', 0, '=', '''', '''', 2),
       ('Ref_VipCode', 'fnarConsumerName', 'fnarConsumerName', 1, 'LIKE', '''', '''', 3)
GO
-- The sale screen's member entry (frmVipCardCode) before a member is known: the store's members holding the
-- typed card (@VipCode, one of fchrVipCards) or whose name, phone, mobile phone or certificate number is the
-- typed text (@DecryptValue, or as kept encrypted, @EncryptValue), with the columns that the screen and its
-- member choice (frmSelectVip) read. No row: the screen asks the head office when points are kept online.
IF OBJECT_ID('procQueryVipInfo') IS NOT NULL DROP PROCEDURE procQueryVipInfo
GO
CREATE PROCEDURE procQueryVipInfo @BillDate varchar(30), @EncryptValue nvarchar(200), @DecryptValue nvarchar(200), @VipCode nvarchar(100)
AS
BEGIN
    DECLARE @StoreID varchar(40)
    SELECT @StoreID = fchrStoreDefineID FROM StoreDefine
    SELECT c.fchrVIPCardClassName, v.fchrVipConsumerID AS fchrvipconsumerid, v.fchrVIPCardClassID, v.fnarConsumerName AS fnarconsumername,
        v.fnarPhone AS fnarphone, v.fnarMobilePhone AS fnarmobilephone, v.fdtmApplyTime, v.fchrVipCards AS fchrVipCode, v.fchrVipCards AS fchrvipcards,
        ISNULL(v.fintMinusTotal, 0) + ISNULL(v.fintReturnTotal, 0) + ISNULL(v.flotInitialTotal, 0) + ISNULL(v.fintTotal, 0)
            + ISNULL(v.fintInitTotal, 0) + ISNULL(v.fintPointPayTotal, 0) AS flotPointBalance,
        c.fchrVIPCardTypeID, t.fdecvipdiscountrate, t.fnarcardtypename, v.fdtmEnd, v.fdtmStop, v.fbitNoUsed, c.fintCard,
        CASE WHEN ISNULL(v.fchrStoreID, '') <> @StoreID THEN N'否' ELSE N'是' END AS fbitOneStore,
        v.fintBirthdayYear, v.fintBirthdayMonth, v.fintBirthdayDay, c.fchrVIPPointPayRuleID, c.fchrAddPointRuleID, v.fintWechatID, v.fchrSource, v.fchrOpenID
    FROM VipConsumer v INNER JOIN VIPCardClass c ON c.fchrVIPCardClassID = v.fchrVIPCardClassID
        INNER JOIN vipcardtype t ON t.fchrVipCardTypeID = c.fchrVIPCardTypeID
    WHERE (ISNULL(@VipCode, '') <> '' AND ',' + v.fchrVipCards + ',' LIKE '%,' + @VipCode + ',%')
        OR (ISNULL(@DecryptValue, '') <> '' AND (v.fnarConsumerName IN (@EncryptValue, @DecryptValue) OR v.fnarPhone IN (@EncryptValue, @DecryptValue)
            OR v.fnarMobilePhone IN (@EncryptValue, @DecryptValue) OR v.fnarCertificateCode IN (@EncryptValue, @DecryptValue)))
    ORDER BY v.fdtmApplyTime
END
GO
-- The stores that deliver (the member panel names the member's store; presale and suspended sales name the delivering
-- store), as the head office hands them down.
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'ShipmentStoreDefine')
    CREATE TABLE ShipmentStoreDefine (fchrStoreDefineID varchar(40) NOT NULL PRIMARY KEY, fchrAccountID varchar(40) NULL,
        fchrStoreCode nvarchar(40) NULL, fchrStoreName nvarchar(100) NULL)
GO
-- The members with their card class, discount level and point balance, which the sale's member panel (VipOperate) and
-- the member screens read by column name.
IF OBJECT_ID('ViewVipConsumerList') IS NOT NULL DROP VIEW ViewVipConsumerList
GO
CREATE VIEW ViewVipConsumerList AS
SELECT
    v.fchrVipConsumerID, v.fnarConsumerName, v.fnarSex, v.fnarMobilePhone, v.fnarPhone, v.fnarEmail, v.fnarAddress,
    v.fnarPostalCode, v.fnarCertificateType, v.fnarCertificateCode, v.fchrVIPCardClassID, v.fchrVipCards,
    v.fchrStoreID, v.fchrEmployee, v.fchrSource, v.fchrVIPCusDefine, v.fchrOpenID, v.fchrOCTID, v.fchrElectVipID,
    v.fintBirthdayYear, v.fintBirthdayMonth, v.fintBirthdayDay, v.fdtmBirthday, v.fdtmApplyTime, v.fdtmDate,
    v.fdtmEnd, v.fdtmStop, v.fbitExport, v.fbitProvide, v.fbitNoUsed, v.fintWechatID, v.flotInitialTotal,
    v.fintInitTotal, v.fintTotal, v.fintMinusTotal, v.fintPointPayTotal, v.fintReturnTotal, v.fchrVIPCusDefine1,
    v.fchrVIPCusDefine2, v.fchrVIPCusDefine3, v.fchrVIPCusDefine4, v.fchrVIPCusDefine5, v.fchrVIPCusDefine6,
    v.fchrVIPCusDefine7, v.fchrVIPCusDefine8, v.fchrVIPCusDefine9, v.fchrVIPCusDefine10, v.fchrVIPCusDefine11,
    v.fchrVIPCusDefine12, v.fchrVIPCusDefine13, v.fchrVIPCusDefine14, v.fchrVIPCusDefine15, v.fchrVIPCusDefine16,
    v.fchrVIPCusDefine17, v.fchrVIPCusDefine18, v.fchrVIPCusDefine19, v.fchrVIPCusDefine20, v.fchrVIPCusDefine21,
    v.fchrVIPCusDefine22, v.fchrVIPCusDefine23, v.fchrVIPCusDefine24, v.fchrVIPCusDefine25, v.fchrVIPCusDefine26,
    v.fchrVIPCusDefine27, v.fchrVIPCusDefine28, v.fchrVIPCusDefine29, v.fchrVIPCusDefine30, v.fchrVIPCusDefine31,
    v.fchrVIPCusDefine32, v.fchrVIPCusDefine33, v.fchrVIPCusDefine34, v.fchrVIPCusDefine35, v.fchrVIPCusDefine36,
    v.fchrVIPCusDefine37, v.fchrVIPCusDefine38, v.fchrVIPCusDefine39, v.fchrVIPCusDefine40, v.fchrVIPCusDefine41,
    v.fchrVIPCusDefine42, v.fchrVIPCusDefine43, v.fchrVIPCusDefine44, v.fchrVIPCusDefine45, v.fchrVIPCusDefine46,
    v.fchrVIPCusDefine47, v.fchrVIPCusDefine48, v.fchrVIPCusDefine49, v.fchrVIPCusDefine50, v.fchrVIPCusDefine51,
    v.fchrVIPCusDefine52, v.fchrVIPCusDefine53, v.fchrVIPCusDefine54, v.fchrVIPCusDefine55, v.fchrVIPCusDefine56,
    v.fchrVIPCusDefine57, v.fchrVIPCusDefine58, v.fchrVIPCusDefine59, v.fchrVIPCusDefine60, v.fchrWXCode,
    v.fchrElectVipName, v.fdtmElectCount,
    c.fchrVIPCardClassName, c.fchrVIPCardTypeID, t.fnarcardtypename, t.fdecvipdiscountrate,
    ISNULL(v.fintMinusTotal, 0) + ISNULL(v.fintReturnTotal, 0) + ISNULL(v.flotInitialTotal, 0) + ISNULL(v.fintTotal, 0)
        + ISNULL(v.fintInitTotal, 0) + ISNULL(v.fintPointPayTotal, 0) AS flotPointBalance
FROM VipConsumer v LEFT JOIN VIPCardClass c ON c.fchrVIPCardClassID = v.fchrVIPCardClassID
    LEFT JOIN vipcardtype t ON t.fchrVipCardTypeID = c.fchrVIPCardTypeID
GO
