-- Head office: items and the stocks of the stores that upload them (handler StoreStocks).
CREATE TABLE Item (
    fchrItemID varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrItemCode nvarchar(50) NULL,
    fchrItemName nvarchar(100) NULL
);

CREATE TABLE StoreStocks (
    fchrStoreDefineID varchar(50) NOT NULL,
    fchrItemID varchar(50) NOT NULL,
    fchrFree1 nvarchar(50) NULL,
    fchrFree2 nvarchar(50) NULL,
    fchrPosition nvarchar(50) NULL,
    flotQuantity decimal(18, 4) NOT NULL DEFAULT 0
);

GO
-- The stocks of the given stores (@StoreIDs: quoted IDs, comma separated) in the given items
-- (@ItemID: quoted IDs); without @isZero = '1' the empty ones are left out.
CREATE PROCEDURE procGetStoreStocks
    @StoreIDs varchar(8000), @ItemID varchar(8000), @fchrStoreDefineID varchar(50),
    @isZero varchar(10) = '0', @fchrItemCDef varchar(4000) = ''
AS
SELECT s.fchrStoreDefineID, s.fchrStoreCode, s.fchrStoreName, i.fchrItemID, i.fchrItemCode, i.fchrItemName,
    k.fchrFree1, k.fchrFree2, k.fchrPosition, k.flotQuantity
FROM StoreStocks k
INNER JOIN StoreDefine s ON s.fchrStoreDefineID = k.fchrStoreDefineID
INNER JOIN Item i ON i.fchrItemID = k.fchrItemID
WHERE CHARINDEX('''' + k.fchrStoreDefineID + '''', @StoreIDs) > 0
    AND CHARINDEX('''' + k.fchrItemID + '''', @ItemID) > 0
    AND (@isZero = '1' OR k.flotQuantity <> 0)
GO
