-- Head office (back office) database: organizations, stores, warehouses and the settings the
-- head office web service reads (part 001).
CREATE TABLE Organization (
    fchrOrgID varchar(50) NULL,
    fchrAccountID varchar(50) NOT NULL PRIMARY KEY,
    fchrOrgCode nvarchar(50) NULL,
    fchrOrgName nvarchar(100) NULL,
    fchrU8EAICode nvarchar(50) NULL,
    fchrSupportSystem varchar(20) NULL,
    fbitUseUE bit NOT NULL DEFAULT 0
);

CREATE TABLE Warehouse (
    fchrWarehouseID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrWhCode nvarchar(50) NULL,
    fchrWhName nvarchar(100) NULL,
    fdtmlastmodifytime datetime NULL
);

CREATE TABLE StoreDefine (
    fchrStoreDefineID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrStoreCode nvarchar(50) NULL,
    fchrStoreName nvarchar(100) NULL,
    fchrWarehouseID varchar(50) NULL,
    fchrIpAddress varchar(50) NULL,
    fchrStoreType varchar(10) NULL,
    fbitSupportOnline bit NULL,
    fbitOnline bit NULL,
    fbitUsed bit NOT NULL DEFAULT 1
);

CREATE TABLE AdjacentStore (
    fchrStoreID varchar(50) NOT NULL,
    fchrAdjacentStoreID varchar(50) NOT NULL,
    fchrAccountID varchar(50) NULL,
    fchrStoreType nvarchar(20) NULL
);

CREATE TABLE Setting (
    fchrAccountID varchar(50) NOT NULL,
    fchrParamterCode varchar(100) NOT NULL,
    fchrValue nvarchar(500) NULL
);

CREATE TABLE Sys_StoreDataBase (
    fchrStoreDefineID varchar(50) NOT NULL,
    fchrServerName varchar(100) NULL,
    fchrDatabaseName varchar(100) NULL,
    fchrDBuserName varchar(100) NULL,
    fchrDBpassword varchar(100) NULL
);

CREATE TABLE InterconvertList (
    fchrAccountID varchar(50) NOT NULL,
    fchrRecordName varchar(50) NOT NULL,
    fchrCodeValue nvarchar(100) NULL,
    fchrIDValue varchar(50) NULL
);

GO
-- The stores around a store.
CREATE PROCEDURE procGetAdjacentStore @StoreID varchar(50)
AS
SELECT s.fchrStoreDefineID, s.fchrStoreCode, s.fchrStoreName
FROM AdjacentStore a INNER JOIN StoreDefine s ON s.fchrStoreDefineID = a.fchrAdjacentStoreID
WHERE a.fchrStoreID = @StoreID AND s.fbitUsed = 1
GO
