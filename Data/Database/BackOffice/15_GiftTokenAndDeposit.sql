-- Head office: gift tokens and item serial numbers with their sale and use state (handler SN,
-- part 008 ClsStoredCard.setSN*), and members' deposit vouchers and adjustments (handler Deposit,
-- part 008 ClsDeposit).
CREATE TABLE GiftToken (
    fchrGiftTokenID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrItemID varchar(50) NULL,
    fintType int NULL,
    fchrGiftTokenCode nvarchar(60) NOT NULL,
    flotAmount decimal(18, 2) NULL,
    flotDiscount decimal(18, 2) NULL,
    fdtmGiftInvalidate datetime NULL,
    fbitSaled bit NOT NULL DEFAULT 0,
    fintState int NOT NULL DEFAULT 0,
    fchrStoreDefineID varchar(50) NULL,
    fdtmSaleDate datetime NULL,
    fdtmUseDate datetime NULL,
    fchrReceiptID varchar(50) NULL,
    fchrVipConsumerID varchar(50) NULL
);

CREATE TABLE SerialNO (
    fchrSerialNOID varchar(50) NOT NULL PRIMARY KEY,
    fchrSerialNO nvarchar(60) NOT NULL,
    fchrItemID varchar(50) NULL,
    fchrReceiptID varchar(50) NULL,
    fchrReceiptDetailID varchar(50) NULL,
    flotAmount decimal(18, 2) NULL,
    fdtmGiftInvalidate datetime NULL,
    fbitSaled bit NOT NULL DEFAULT 0,
    fintState int NOT NULL DEFAULT 0,
    fchrStoreDefineID varchar(50) NULL,
    fdtmSaleDate datetime NULL,
    fdtmUseDate datetime NULL,
    fchrVipConsumerID varchar(50) NULL
);

CREATE TABLE DepositVouch (
    fchrDepositID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrStoreDefineID varchar(50) NULL,
    fchrDepartmentID varchar(50) NULL,
    fdtmDate datetime NULL,
    fchrSquadID varchar(50) NULL,
    fchrSquadName nvarchar(50) NULL,
    fchrCode nvarchar(50) NULL,
    fchrMaker nvarchar(50) NULL,
    ftinType int NULL,
    fchrVipConsumerID varchar(50) NULL,
    fchrRetailCode nvarchar(50) NULL,
    fchrRetailVouchID varchar(50) NULL,
    fchrMemo nvarchar(200) NULL
);

CREATE TABLE DepositVouchDetail (
    fchrDepositDetailID varchar(50) NOT NULL PRIMARY KEY,
    fchrDepositID varchar(50) NOT NULL,
    fchrItemID varchar(50) NULL,
    fchrBatchCode nvarchar(50) NULL,
    fdtmProduceDate datetime NULL,
    fchrUnitID varchar(50) NULL,
    fchrUnitName nvarchar(50) NULL,
    flotQuantity decimal(18, 4) NULL,
    fchrDepositUnitID varchar(50) NULL,
    fchrDepositUnitName nvarchar(50) NULL,
    flotDepositQuantity decimal(18, 4) NULL,
    ftinOrder int NULL,
    fchrMemo nvarchar(200) NULL,
    flotBeforeQuantity decimal(18, 4) NULL,
    flotAfterQuantity decimal(18, 4) NULL,
    flotPrice decimal(18, 4) NULL
);

CREATE TABLE DepositAdjust (
    fchrDepositAdjustID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrStoreDefineID varchar(50) NULL,
    fchrDepartmentID varchar(50) NULL,
    fdtmDate datetime NULL,
    fchrSquadID varchar(50) NULL,
    fchrSquadName nvarchar(50) NULL,
    fchrCode nvarchar(50) NULL,
    fchrMaker nvarchar(50) NULL,
    fintAdjustType int NULL,
    fchrVipConsumerID varchar(50) NULL,
    fchrMemo nvarchar(200) NULL
);

CREATE TABLE DepositAdjustDetail (
    fchrDepositAdjustDetailID varchar(50) NOT NULL PRIMARY KEY,
    fchrDepositAdjustID varchar(50) NOT NULL,
    fchrItemID varchar(50) NULL,
    fchrBatchCode nvarchar(50) NULL,
    fdtmProduceDate datetime NULL,
    fchrUnitID varchar(50) NULL,
    fchrUnitName nvarchar(50) NULL,
    flotQuantity decimal(18, 4) NULL,
    fchrDepositUnitID varchar(50) NULL,
    fchrDepositUnitName nvarchar(50) NULL,
    flotDepositQuantity decimal(18, 4) NULL,
    ftinOrder int NULL,
    fchrMemo nvarchar(200) NULL,
    flotBeforeQuantity decimal(18, 4) NULL,
    flotAfterQuantity decimal(18, 4) NULL
);

GO
-- The lines of a saved deposit voucher, as the Deposit handler answers them after a save.
CREATE PROCEDURE dt_RM_DepositVouchDetail @fchrDepositID varchar(50)
AS
BEGIN
    SELECT * FROM DepositVouchDetail WHERE fchrDepositID = @fchrDepositID ORDER BY ftinOrder
END
GO
-- The lines of a saved deposit adjustment.
CREATE PROCEDURE dt_RM_DepositAdjustDetail @fchrDepositAdjustID varchar(50)
AS
BEGIN
    SELECT * FROM DepositAdjustDetail WHERE fchrDepositAdjustID = @fchrDepositAdjustID ORDER BY ftinOrder
END
GO
-- One page of the rows a deposit list procedure has found (#found, numbered by fintRowNo): @PageSize
-- rows (all when 0), with the page count and the number of rows found.
CREATE PROCEDURE dt_RM_DepositPage @PageSize float, @PageIndex float, @PageCount float OUTPUT, @TotalRecord float OUTPUT
AS
BEGIN
    SELECT @TotalRecord = COUNT(*) FROM #found
    IF ISNULL(@PageSize, 0) <= 0
    BEGIN
        SET @PageCount = 1
        SELECT * FROM #found ORDER BY fintRowNo
    END
    ELSE
    BEGIN
        SET @PageCount = CEILING(@TotalRecord / @PageSize)
        SELECT * FROM #found WHERE fintRowNo > (CASE WHEN @PageIndex > 1 THEN @PageIndex - 1 ELSE 0 END) * @PageSize
            AND fintRowNo <= (CASE WHEN @PageIndex > 1 THEN @PageIndex ELSE 1 END) * @PageSize ORDER BY fintRowNo
    END
END
GO
-- The deposit vouchers of a store (handler Deposit, list): by type, member IDs (a comma list), item, code,
-- date range, member name and mobile phone, each given value narrowing; paged by dt_RM_DepositPage.
CREATE PROCEDURE dt_RM_DepositVouch
    @ftinVouchType varchar(10), @fchrStoreDefineID varchar(50), @fchrVipConsumerIDs varchar(4000), @fchrItemID varchar(50),
    @fchrCode nvarchar(50), @fchrBegin varchar(30), @fchrEnd varchar(30), @fnarConsumerName nvarchar(100),
    @fnarMobilePhone nvarchar(50), @PageSize float, @PageIndex float, @PageCount float OUTPUT, @TotalRecord float OUTPUT
AS
BEGIN
    SELECT ROW_NUMBER() OVER (ORDER BY d.fdtmDate DESC, d.fchrCode DESC) AS fintRowNo, d.*, v.fnarConsumerCode, v.fnarConsumerName, v.fnarMobilePhone
    INTO #found
    FROM DepositVouch d LEFT JOIN VIPConsumer v ON v.fchrVIPConsumerID = d.fchrVipConsumerID
    WHERE (ISNULL(@ftinVouchType, '') = '' OR d.ftinType = CONVERT(int, @ftinVouchType))
        AND (ISNULL(@fchrStoreDefineID, '') = '' OR d.fchrStoreDefineID = @fchrStoreDefineID)
        AND (ISNULL(@fchrVipConsumerIDs, '') = '' OR ',' + @fchrVipConsumerIDs + ',' LIKE '%,' + d.fchrVipConsumerID + ',%')
        AND (ISNULL(@fchrItemID, '') = '' OR EXISTS (SELECT 1 FROM DepositVouchDetail l WHERE l.fchrDepositID = d.fchrDepositID AND l.fchrItemID = @fchrItemID))
        AND (ISNULL(@fchrCode, '') = '' OR d.fchrCode = @fchrCode)
        AND (ISNULL(@fchrBegin, '') = '' OR d.fdtmDate >= CONVERT(datetime, @fchrBegin))
        AND (ISNULL(@fchrEnd, '') = '' OR d.fdtmDate < DATEADD(day, 1, CONVERT(datetime, @fchrEnd)))
        AND (ISNULL(@fnarConsumerName, '') = '' OR v.fnarConsumerName LIKE '%' + @fnarConsumerName + '%')
        AND (ISNULL(@fnarMobilePhone, '') = '' OR v.fnarMobilePhone = @fnarMobilePhone)
    EXEC dt_RM_DepositPage @PageSize, @PageIndex, @PageCount OUTPUT, @TotalRecord OUTPUT
    DROP TABLE #found
END
GO
-- The deposit adjustments of a store (handler Deposit, adjustment list): as dt_RM_DepositVouch, by
-- adjustment type instead of voucher type.
CREATE PROCEDURE dt_RM_DepositAdjust
    @fintAdjustType varchar(10), @fchrStoreDefineID varchar(50), @fchrVipConsumerIDs varchar(4000), @fchrItemID varchar(50),
    @fchrCode nvarchar(50), @fchrBegin varchar(30), @fchrEnd varchar(30), @fnarConsumerName nvarchar(100),
    @fnarMobilePhone nvarchar(50), @PageSize float, @PageIndex float, @PageCount float OUTPUT, @TotalRecord float OUTPUT
AS
BEGIN
    SELECT ROW_NUMBER() OVER (ORDER BY d.fdtmDate DESC, d.fchrCode DESC) AS fintRowNo, d.*, v.fnarConsumerCode, v.fnarConsumerName, v.fnarMobilePhone
    INTO #found
    FROM DepositAdjust d LEFT JOIN VIPConsumer v ON v.fchrVIPConsumerID = d.fchrVipConsumerID
    WHERE (ISNULL(@fintAdjustType, '') = '' OR d.fintAdjustType = CONVERT(int, @fintAdjustType))
        AND (ISNULL(@fchrStoreDefineID, '') = '' OR d.fchrStoreDefineID = @fchrStoreDefineID)
        AND (ISNULL(@fchrVipConsumerIDs, '') = '' OR ',' + @fchrVipConsumerIDs + ',' LIKE '%,' + d.fchrVipConsumerID + ',%')
        AND (ISNULL(@fchrItemID, '') = '' OR EXISTS (SELECT 1 FROM DepositAdjustDetail l WHERE l.fchrDepositAdjustID = d.fchrDepositAdjustID AND l.fchrItemID = @fchrItemID))
        AND (ISNULL(@fchrCode, '') = '' OR d.fchrCode = @fchrCode)
        AND (ISNULL(@fchrBegin, '') = '' OR d.fdtmDate >= CONVERT(datetime, @fchrBegin))
        AND (ISNULL(@fchrEnd, '') = '' OR d.fdtmDate < DATEADD(day, 1, CONVERT(datetime, @fchrEnd)))
        AND (ISNULL(@fnarConsumerName, '') = '' OR v.fnarConsumerName LIKE '%' + @fnarConsumerName + '%')
        AND (ISNULL(@fnarMobilePhone, '') = '' OR v.fnarMobilePhone = @fnarMobilePhone)
    EXEC dt_RM_DepositPage @PageSize, @PageIndex, @PageCount OUTPUT, @TotalRecord OUTPUT
    DROP TABLE #found
END
GO
-- What members keep deposited at a store (handler Deposit, fintType 3), one row a member and item
-- without the vouchers: the quantity left is what their voucher and adjustment lines changed, each
-- line from its before to its after quantity. A member ID or an item ID given narrows; the voucher
-- type the till is about to make (@ftinRetailType) leaves the quantities as they are. Paged by
-- dt_RM_DepositPage.
CREATE PROCEDURE dt_RM_GetDepositStockByStore
    @fchrStoreDefineID nvarchar(50), @fchrVipConsumerID nvarchar(50), @fchrItemID nvarchar(50), @ftinRetailType nvarchar(10),
    @PageSize float, @PageIndex float, @PageCount float OUTPUT, @TotalRecord float OUTPUT
AS
BEGIN
    SELECT d.fchrVipConsumerID, l.fchrItemID, l.fchrDepositUnitID, l.fchrDepositUnitName,
        ISNULL(l.flotAfterQuantity, 0) - ISNULL(l.flotBeforeQuantity, 0) AS flotChange
    INTO #lines
    FROM DepositVouch d INNER JOIN DepositVouchDetail l ON l.fchrDepositID = d.fchrDepositID
    WHERE d.fchrStoreDefineID = @fchrStoreDefineID
    INSERT INTO #lines (fchrVipConsumerID, fchrItemID, fchrDepositUnitID, fchrDepositUnitName, flotChange)
    SELECT d.fchrVipConsumerID, l.fchrItemID, l.fchrDepositUnitID, l.fchrDepositUnitName,
        ISNULL(l.flotAfterQuantity, 0) - ISNULL(l.flotBeforeQuantity, 0)
    FROM DepositAdjust d INNER JOIN DepositAdjustDetail l ON l.fchrDepositAdjustID = d.fchrDepositAdjustID
    WHERE d.fchrStoreDefineID = @fchrStoreDefineID
    SELECT ROW_NUMBER() OVER (ORDER BY v.fnarConsumerCode, i.fchrItemCode, s.fchrItemID) AS fintRowNo, @fchrStoreDefineID AS fchrStoreDefineID,
        s.fchrVipConsumerID, v.fnarConsumerCode, v.fnarConsumerName, v.fnarMobilePhone, s.fchrItemID, i.fchrItemCode, i.fchrItemName,
        s.fchrDepositUnitID, s.fchrDepositUnitName, s.flotQuantity
    INTO #found
    FROM (SELECT fchrVipConsumerID, fchrItemID, MAX(fchrDepositUnitID) AS fchrDepositUnitID, MAX(fchrDepositUnitName) AS fchrDepositUnitName,
            SUM(flotChange) AS flotQuantity
        FROM #lines
        WHERE (ISNULL(@fchrVipConsumerID, '') = '' OR fchrVipConsumerID = @fchrVipConsumerID)
            AND (ISNULL(@fchrItemID, '') = '' OR fchrItemID = @fchrItemID)
        GROUP BY fchrVipConsumerID, fchrItemID) s
    LEFT JOIN VIPConsumer v ON v.fchrVIPConsumerID = s.fchrVipConsumerID
    LEFT JOIN Item i ON i.fchrItemID = s.fchrItemID
    DROP TABLE #lines
    EXEC dt_RM_DepositPage @PageSize, @PageIndex, @PageCount OUTPUT, @TotalRecord OUTPUT
    DROP TABLE #found
END
GO
