-- Head office: members and their points (handler VIPPoint).
CREATE TABLE VIPConsumer (
    fchrVIPConsumerID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fnarConsumerCode nvarchar(50) NULL,
    fnarConsumerName nvarchar(100) NULL,
    fnarMobilePhone nvarchar(50) NULL,
    fnarVIPCardCode nvarchar(50) NULL,
    fchrVIPCardClassID varchar(50) NULL,
    fchrBrandID varchar(50) NULL,
    fchrDigStore varchar(50) NULL,
    fintWechatID int NULL,
    flotInitialTotal decimal(18, 2) NULL DEFAULT 0,
    fintMinusTotal decimal(18, 2) NULL DEFAULT 0,
    fintPointPayTotal decimal(18, 2) NULL DEFAULT 0,
    fintTotal decimal(18, 2) NULL DEFAULT 0,
    fintReturnTotal decimal(18, 2) NULL DEFAULT 0,
    fintInitTotal decimal(18, 2) NULL DEFAULT 0,
    flotGatheringMoney decimal(18, 2) NULL DEFAULT 0,
    fdtmLastConsumeTime datetime NULL
);

CREATE TABLE VIPPointRecord (
    fchrVIPPointRecordID varchar(50) NOT NULL PRIMARY KEY,
    fchrVIPConsumerID varchar(50) NOT NULL,
    fnarVIPCardCode nvarchar(50) NULL,
    fchrVIPCardClassID varchar(50) NULL,
    fchrStoreDefineID varchar(50) NULL,
    fchrStoreName nvarchar(100) NULL,
    fchrID varchar(50) NULL,
    fchrCode nvarchar(50) NULL,
    fchrSource varchar(50) NULL,
    fintPoint decimal(18, 2) NULL,
    flotGatheringMoney decimal(18, 2) NULL,
    fbitNegative bit NULL,
    flotGivePoint decimal(18, 2) NULL,
    fchrTransactor nvarchar(50) NULL,
    fchrDesc nvarchar(200) NULL,
    fdtmDate datetime NULL
);

-- The members' card classes and their discount levels (card types), which a member lookup answers with.
CREATE TABLE VIPCardType (
    fchrVipCardTypeID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrCardTypeCode nvarchar(40) NULL,
    fnarcardtypename nvarchar(60) NULL,
    fdecvipdiscountrate decimal(18, 4) NULL
);

CREATE TABLE VIPCardClass (
    fchrVIPCardClassID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrVIPCardClassCode nvarchar(40) NULL,
    fchrVIPCardClassName nvarchar(60) NULL,
    fchrVIPCardTypeID varchar(50) NULL,
    fchrAddPointRuleID varchar(50) NULL,
    fchrVIPPointPayRuleID varchar(50) NULL,
    fintCard int NOT NULL DEFAULT 0
);

CREATE TABLE TaldaVelTokenInfo (
    fchrID varchar(50) NOT NULL PRIMARY KEY,
    fchrBrandID varchar(50) NULL,
    fchraccesstoken varchar(500) NULL,
    fchrSecret varchar(500) NULL
);

CREATE TABLE WXDataSync (
    fchrID varchar(50) NOT NULL PRIMARY KEY,
    fchrItem nvarchar(50) NULL,
    ftinType tinyint NULL,
    fchrBrandID varchar(50) NULL,
    fdtmLastSyncDate datetime NULL,
    fdtmExecDate datetime NULL,
    fchrRetailVouchDetailId varchar(50) NULL
);

GO
-- Books the points of a sale (or a return, fbitNegative = 1) to the member: one VIPPointRecord
-- row, the member's running totals and last consumption; answers the record.
CREATE PROCEDURE dt_RM_UpdateVIPConsumerPoint
    @fchrVIPConsumerID varchar(50), @fnarVIPCardCode varchar(50), @fchrStoreDefineID varchar(50),
    @fchrStoreName varchar(100), @fchrID varchar(50), @fchrCode varchar(50), @fintPoint decimal(18, 2),
    @flotGatheringMoney decimal(18, 2), @fbitNegative int, @fdtmLastConsumeTime varchar(30),
    @fchrVIPCardClassID varchar(50), @fchrTransactor varchar(50), @fchrUEConnectType varchar(10),
    @flotGivePoint varchar(30), @fchrDesc varchar(200)
AS
BEGIN
    DECLARE @id varchar(50)
    SET @id = CONVERT(varchar(50), NEWID())
    INSERT INTO VIPPointRecord (fchrVIPPointRecordID, fchrVIPConsumerID, fnarVIPCardCode, fchrVIPCardClassID, fchrStoreDefineID,
        fchrStoreName, fchrID, fchrCode, fchrSource, fintPoint, flotGatheringMoney, fbitNegative, flotGivePoint, fchrTransactor, fchrDesc, fdtmDate)
    VALUES (@id, @fchrVIPConsumerID, @fnarVIPCardCode, @fchrVIPCardClassID, @fchrStoreDefineID,
        @fchrStoreName, @fchrID, @fchrCode, 'RetailVouch', @fintPoint, @flotGatheringMoney, @fbitNegative, CONVERT(decimal(18, 2), ISNULL(NULLIF(@flotGivePoint, ''), '0')), @fchrTransactor, @fchrDesc, GETDATE())
    IF @fbitNegative = 1
        UPDATE VIPConsumer SET fintReturnTotal = ISNULL(fintReturnTotal, 0) + @fintPoint WHERE fchrVIPConsumerID = @fchrVIPConsumerID
    ELSE
        UPDATE VIPConsumer SET fintTotal = ISNULL(fintTotal, 0) + @fintPoint WHERE fchrVIPConsumerID = @fchrVIPConsumerID
    UPDATE VIPConsumer SET flotGatheringMoney = ISNULL(flotGatheringMoney, 0) + @flotGatheringMoney,
        fdtmLastConsumeTime = CONVERT(datetime, NULLIF(@fdtmLastConsumeTime, ''))
    WHERE fchrVIPConsumerID = @fchrVIPConsumerID AND ISNULL(@fdtmLastConsumeTime, '') <> ''
    SELECT * FROM VIPPointRecord WHERE fchrVIPPointRecordID = @id
END
GO

-- Books a point payment of a sale (积分抵款, handler VIPPoint fintType 3; @fintPoint negative): one VIPPointRecord
-- row of source VIPPointPay with the money the points paid, and the member's point payment total; answers the record.
CREATE PROCEDURE dt_RM_UpdateVIPConsumerPoint3
    @fchrVIPConsumerID varchar(50), @fnarVIPCardCode varchar(50), @fchrStoreDefineID varchar(50), @fchrStoreName varchar(100),
    @fchrID varchar(50), @fchrCode varchar(50), @fintPoint decimal(18, 2), @flotPointPayMoney decimal(18, 2),
    @fdtmLastConsumeTime varchar(30), @fchrVIPCardClassID varchar(50), @fchrUEConnectType varchar(10)
AS
BEGIN
    DECLARE @id varchar(50)
    SET @id = CONVERT(varchar(50), NEWID())
    INSERT INTO VIPPointRecord (fchrVIPPointRecordID, fchrVIPConsumerID, fnarVIPCardCode, fchrVIPCardClassID, fchrStoreDefineID,
        fchrStoreName, fchrID, fchrCode, fchrSource, fintPoint, flotGatheringMoney, fbitNegative, fdtmDate)
    VALUES (@id, @fchrVIPConsumerID, @fnarVIPCardCode, @fchrVIPCardClassID, @fchrStoreDefineID,
        @fchrStoreName, @fchrID, @fchrCode, 'VIPPointPay', @fintPoint, @flotPointPayMoney, 0, GETDATE())
    UPDATE VIPConsumer SET fintPointPayTotal = ISNULL(fintPointPayTotal, 0) + @fintPoint WHERE fchrVIPConsumerID = @fchrVIPConsumerID
    SELECT * FROM VIPPointRecord WHERE fchrVIPPointRecordID = @id
END
GO

-- Cancels what the store booked for sales it could not save (handler VIPPoint fintType 4, the store's failed
-- records; @fchrID one sale or several, comma separated): their point records go and the member's totals with them.
CREATE PROCEDURE dt_RM_UpdateVIPConsumerPoint4 @fchrID varchar(8000)
AS
BEGIN
    UPDATE VIPConsumer SET
        fintPointPayTotal = ISNULL(fintPointPayTotal, 0) - ISNULL((SELECT SUM(r.fintPoint) FROM VIPPointRecord r WHERE r.fchrVIPConsumerID = VIPConsumer.fchrVIPConsumerID
            AND r.fchrSource = 'VIPPointPay' AND CHARINDEX(',' + r.fchrID + ',', ',' + @fchrID + ',') > 0), 0),
        fintTotal = ISNULL(fintTotal, 0) - ISNULL((SELECT SUM(r.fintPoint) FROM VIPPointRecord r WHERE r.fchrVIPConsumerID = VIPConsumer.fchrVIPConsumerID
            AND r.fchrSource = 'RetailVouch' AND r.fbitNegative = 0 AND CHARINDEX(',' + r.fchrID + ',', ',' + @fchrID + ',') > 0), 0),
        fintReturnTotal = ISNULL(fintReturnTotal, 0) - ISNULL((SELECT SUM(r.fintPoint) FROM VIPPointRecord r WHERE r.fchrVIPConsumerID = VIPConsumer.fchrVIPConsumerID
            AND r.fchrSource = 'RetailVouch' AND r.fbitNegative = 1 AND CHARINDEX(',' + r.fchrID + ',', ',' + @fchrID + ',') > 0), 0)
    WHERE fchrVIPConsumerID IN (SELECT fchrVIPConsumerID FROM VIPPointRecord WHERE CHARINDEX(',' + fchrID + ',', ',' + @fchrID + ',') > 0)
    DELETE FROM VIPPointRecord WHERE fchrSource IN ('VIPPointPay', 'RetailVouch') AND CHARINDEX(',' + fchrID + ',', ',' + @fchrID + ',') > 0
END
GO

-- The member lookup (handler VIPPoint, fintType 5; the sale screen's member entry): the members whose
-- card (@VipCode), code, mobile phone or card (@DecryptValue), ID (@CsmID) or member platform ID
-- (@wechatmemberid) is given, each given value narrowing, with the point balance, the card class and
-- its discount level, the member's store, and the columns the store reads; what the head office keeps
-- no column for comes back empty.
CREATE PROCEDURE procGetVipArch
    @StoreID varchar(50), @VipCode nvarchar(50) = NULL, @DecryptValue nvarchar(50) = NULL, @CsmID varchar(50) = NULL,
    @wechatmemberid varchar(50) = NULL, @fbitUEFliter varchar(10) = '0', @fintquery varchar(10) = '0'
AS
BEGIN
    SELECT v.fchrVIPConsumerID AS fchrvipconsumerid, v.fchrAccountID, v.fnarConsumerCode AS fnarconsumercode,
        v.fnarConsumerName AS fnarconsumername, v.fnarMobilePhone AS fnarmobilephone, v.fnarVIPCardCode AS fchrVipCards,
        v.fchrVIPCardClassID, c.fchrVIPCardClassName, c.fchrVIPCardTypeID, t.fdecvipdiscountrate, t.fnarcardtypename,
        c.fchrVIPPointPayRuleID, c.fchrAddPointRuleID, ISNULL(c.fintCard, 0) AS fintCard, 0 AS fbitNoUsed, CAST(NULL AS datetime) AS fdtmEnd,
        CAST(NULL AS datetime) AS fdtmStop, CAST(NULL AS int) AS fintBirthdayYear, CAST(NULL AS int) AS fintBirthdayMonth,
        CAST(NULL AS int) AS fintBirthdayDay, CAST(NULL AS varchar(50)) AS fchrSource, v.fintWechatID, CAST(NULL AS varchar(50)) AS fchrOpenID,
        v.fchrBrandID, v.fchrDigStore, v.fchrDigStore AS fchrStoreID, v.flotInitialTotal, v.fintMinusTotal, v.fintPointPayTotal, v.fintTotal, v.fintReturnTotal, v.fintInitTotal,
        ISNULL(v.flotInitialTotal, 0) + ISNULL(v.fintMinusTotal, 0) + ISNULL(v.fintPointPayTotal, 0) + ISNULL(v.fintTotal, 0)
            + ISNULL(v.fintReturnTotal, 0) + ISNULL(v.fintInitTotal, 0) AS flotPointBalance
    FROM VIPConsumer v LEFT JOIN VIPCardClass c ON c.fchrVIPCardClassID = v.fchrVIPCardClassID
        LEFT JOIN VIPCardType t ON t.fchrVipCardTypeID = c.fchrVIPCardTypeID
    WHERE (ISNULL(@VipCode, '') = '' OR v.fnarVIPCardCode = @VipCode)
        AND (ISNULL(@DecryptValue, '') = '' OR v.fnarConsumerCode = @DecryptValue OR v.fnarMobilePhone = @DecryptValue OR v.fnarVIPCardCode = @DecryptValue)
        AND (ISNULL(@CsmID, '') = '' OR v.fchrVIPConsumerID = @CsmID)
        AND (ISNULL(@wechatmemberid, '') = '' OR CONVERT(varchar(50), v.fintWechatID) = @wechatmemberid)
    ORDER BY v.fnarConsumerCode
END
GO
-- A member saved at a store (new-member entry): the member as the head office holds it, looked up
-- before the save (no row: a new member, synced on) and read back for the sync.
CREATE PROCEDURE procGetInsertU8VipConsumer @fchrVIPConsumerID varchar(50)
AS
BEGIN
    SELECT fchrVIPConsumerID AS retailguid, fnarConsumerCode AS ccode, fnarConsumerName AS cname, fnarMobilePhone AS cmobilephone,
        fnarVIPCardCode AS cvipcode, fchrVIPCardClassID AS cgradecode, fchrDigStore AS cretailstorecode
    FROM VIPConsumer WHERE fchrVIPConsumerID = @fchrVIPConsumerID
END
GO
-- Writes a store's member into VIPConsumer: a new member is added, a known one updated. The
-- parameters the table holds no column for are taken and left.
CREATE PROCEDURE dt_RM_InsertVIPConsumer_Store
    @fchrvipconsumerid varchar(50), @fnarconsumername nvarchar(100), @fnarconsumercode nvarchar(50),
    @fchrVIPCardClassID varchar(50), @fdtmApplyTime varchar(30), @fchrDigStore varchar(50), @fchrVIPCode varchar(50),
    @fchrElectVipID varchar(50), @fchrWXCode varchar(50),
    @fchrVIPCusDefine1 varchar(120), @fchrVIPCusDefine2 varchar(120), @fchrVIPCusDefine3 varchar(120),
    @fchrVIPCusDefine4 varchar(120), @fchrVIPCusDefine5 varchar(120), @fchrVIPCusDefine6 varchar(120),
    @fchrVIPCusDefine7 varchar(120), @fchrVIPCusDefine8 varchar(120), @fchrVIPCusDefine9 varchar(120),
    @fchrVIPCusDefine10 varchar(120), @fchrVIPCusDefine11 varchar(120), @fchrVIPCusDefine12 varchar(120),
    @fchrVIPCusDefine13 varchar(120), @fchrVIPCusDefine14 varchar(120), @fchrVIPCusDefine15 varchar(120),
    @fchrVIPCusDefine16 varchar(120), @fchrVIPCusDefine17 varchar(120), @fchrVIPCusDefine18 varchar(120),
    @fchrVIPCusDefine19 varchar(120), @fchrVIPCusDefine20 varchar(120), @fchrVIPCusDefine21 varchar(120),
    @fchrVIPCusDefine22 varchar(120), @fchrVIPCusDefine23 varchar(120), @fchrVIPCusDefine24 varchar(120),
    @fchrVIPCusDefine25 varchar(120), @fchrVIPCusDefine26 varchar(120), @fchrVIPCusDefine27 varchar(120),
    @fchrVIPCusDefine28 varchar(120), @fchrVIPCusDefine29 varchar(120), @fchrVIPCusDefine30 varchar(120),
    @fchrVIPCusDefine31 varchar(120), @fchrVIPCusDefine32 varchar(120), @fchrVIPCusDefine33 varchar(120),
    @fchrVIPCusDefine34 varchar(120), @fchrVIPCusDefine35 varchar(120), @fchrVIPCusDefine36 varchar(120),
    @fchrVIPCusDefine37 varchar(120), @fchrVIPCusDefine38 varchar(120), @fchrVIPCusDefine39 varchar(120),
    @fchrVIPCusDefine40 varchar(120), @fchrVIPCusDefine41 varchar(120), @fchrVIPCusDefine42 varchar(120),
    @fchrVIPCusDefine43 varchar(120), @fchrVIPCusDefine44 varchar(120), @fchrVIPCusDefine45 varchar(120),
    @fchrVIPCusDefine46 varchar(120), @fchrVIPCusDefine47 varchar(120), @fchrVIPCusDefine48 varchar(120),
    @fchrVIPCusDefine49 varchar(120), @fchrVIPCusDefine50 varchar(120), @fchrVIPCusDefine51 varchar(120),
    @fchrVIPCusDefine52 varchar(120), @fchrVIPCusDefine53 varchar(120), @fchrVIPCusDefine54 varchar(120),
    @fchrVIPCusDefine55 varchar(120), @fchrVIPCusDefine56 varchar(120), @fchrVIPCusDefine57 varchar(120),
    @fchrVIPCusDefine58 varchar(120), @fchrVIPCusDefine59 varchar(120), @fchrVIPCusDefine60 varchar(120),
    @fdtmStop varchar(30), @fchrElectVipName varchar(100), @fdtmElectCount varchar(30), @fnarsex varchar(10),
    @fintBirthdayYear varchar(10), @fintBirthdayMonth varchar(10), @fintBirthdayDay varchar(10),
    @fnarcertificatetype varchar(20), @fnarcertificatecode varchar(50), @fnarphone varchar(50),
    @fnarmobilephone varchar(50), @fnaremail varchar(100), @fnaraddress varchar(200), @fnarpostalcode varchar(20),
    @fchrTransactor varchar(50), @fchrAccountID varchar(50) = NULL
AS
BEGIN
    IF EXISTS (SELECT 1 FROM VIPConsumer WHERE fchrVIPConsumerID = @fchrvipconsumerid)
        UPDATE VIPConsumer SET fchrAccountID = ISNULL(@fchrAccountID, fchrAccountID), fnarConsumerCode = @fnarconsumercode, fnarConsumerName = @fnarconsumername,
            fnarMobilePhone = @fnarmobilephone, fnarVIPCardCode = @fchrVIPCode, fchrVIPCardClassID = @fchrVIPCardClassID,
            fchrDigStore = @fchrDigStore
        WHERE fchrVIPConsumerID = @fchrvipconsumerid
    ELSE
        INSERT INTO VIPConsumer (fchrVIPConsumerID, fchrAccountID, fnarConsumerCode, fnarConsumerName, fnarMobilePhone, fnarVIPCardCode,
            fchrVIPCardClassID, fchrDigStore)
        VALUES (@fchrvipconsumerid, @fchrAccountID, @fnarconsumercode, @fnarconsumername, @fnarmobilephone, @fchrVIPCode,
            @fchrVIPCardClassID, @fchrDigStore)
END
GO
-- The enterprise settings database beside the head office's (the handlers read
-- U8DRP_EntData..sys_UserPara): no UEServer row keeps members and points on the head office alone.
IF DB_ID('U8DRP_EntData') IS NULL
    CREATE DATABASE U8DRP_EntData
GO
IF OBJECT_ID('U8DRP_EntData..sys_UserPara') IS NULL
    CREATE TABLE U8DRP_EntData..sys_UserPara (
        fchrItem varchar(50) NOT NULL PRIMARY KEY,
        fchrValue nvarchar(200) NULL
    )
GO
