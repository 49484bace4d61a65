-- Head office: stored-value cards, the organizations that accept them, and their movements
-- (handler StoredCard).
CREATE TABLE StoredCard (
    fchrStoredCardID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrStoredCardCode nvarchar(50) NOT NULL,
    fchrItemID varchar(50) NULL,
    flotAmount decimal(18, 2) NOT NULL DEFAULT 0,
    flotDiscount decimal(18, 4) NULL,
    fchrPassword nvarchar(100) NULL,
    fchrCustomerName nvarchar(100) NULL,
    fchrCustomerPhone nvarchar(50) NULL,
    fchrCustomerCode nvarchar(50) NULL,
    fdtmCreatedDate datetime NULL,
    fdtmInvalidDate datetime NULL,
    fchrMemo nvarchar(200) NULL,
    fchrSCID varchar(50) NULL,
    fintState int NOT NULL DEFAULT 0,
    fbitIsStop bit NOT NULL DEFAULT 0,
    fbitNoused bit NOT NULL DEFAULT 0,
    fbitUE bit NOT NULL DEFAULT 0,
    fchrStoreDefineIDs nvarchar(4000) NULL
);

CREATE TABLE StoredCardOrg (
    fchrStoredCardID varchar(50) NOT NULL,
    fchrAccountID varchar(50) NOT NULL
);

CREATE TABLE StoredCardApply (
    fchrStoredCardID varchar(50) NOT NULL,
    fchrStoreDefineID varchar(50) NULL
);

CREATE TABLE StoredCardRecord (
    fchrStoredCardRecordID varchar(50) NOT NULL PRIMARY KEY DEFAULT (NEWID()),
    fchrStoredCardID varchar(50) NULL,
    fchrStoredCardCode nvarchar(50) NULL,
    fchrStoreDefineID varchar(50) NULL,
    fchrGatheringVouchID varchar(50) NULL,
    fchrGatheringVouchDetailID varchar(50) NULL,
    fintType int NULL,
    flotAmount decimal(18, 2) NULL,
    flotRealAmount decimal(18, 2) NULL,
    flotBalance decimal(18, 2) NULL,
    fchrOperator nvarchar(50) NULL,
    fchrComment nvarchar(200) NULL,
    fdtmDate datetime NULL
);

CREATE TABLE StoredCardException (
    fchrStoredCardExceptionID varchar(50) NOT NULL PRIMARY KEY,
    fchrStoredCardCode nvarchar(50) NULL,
    flotAmount decimal(18, 2) NULL,
    flotAmountCard decimal(18, 2) NULL,
    flotAmountDiff decimal(18, 2) NULL,
    fintState int NOT NULL DEFAULT 0,
    fchrDealMan nvarchar(50) NULL,
    fchrStoreDefineID varchar(50) NULL,
    fdtmAdd datetime NULL
);

CREATE TABLE VIPCards (
    fchrStoredCardID varchar(50) NOT NULL,
    fchrVIPConsumerID varchar(50) NULL
);
