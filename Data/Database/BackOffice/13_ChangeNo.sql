-- Head office: change numbers (pick-up vouchers) and their groups (handler ChangeNo).
CREATE TABLE ChangeNo (
    fchrChangeNoID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrChangeNo nvarchar(50) NOT NULL,
    fchrItemID varchar(50) NULL,
    flotPrice decimal(18, 2) NULL,
    fdtmStartDate datetime NULL,
    fdtmEndDate datetime NULL,
    fintState int NOT NULL DEFAULT 0,
    fbitStop bit NOT NULL DEFAULT 0,
    fchrStoreDefineID varchar(50) NULL,
    fdtmUsedDate datetime NULL,
    fchrRetailVouchID varchar(50) NULL
);

CREATE TABLE ChangeGroup (
    fchrGroupID varchar(50) NOT NULL PRIMARY KEY,
    fchrGroupCode nvarchar(50) NULL,
    fchrGroupName nvarchar(100) NULL
);

CREATE TABLE ChangeNoGroup (
    fchrChangeNoID varchar(50) NOT NULL,
    fchrGroupID varchar(50) NOT NULL
);
