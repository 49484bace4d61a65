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
