-- Head office: the stores as the back system's jobs find them by their data-exchange ID (ExchangeID, the
-- store's registration in DataConsumer): the store's account (AccountID), its organization's code at the
-- back system (EAICode), the store's ID and code; the online orders' stylesheets take them as parameters.
CREATE VIEW vw_RM_StoreInfo AS
SELECT c.id AS ExchangeID, s.fchrAccountID AS AccountID, o.fchrOrgCode AS EAICode, s.fchrStoreDefineID AS StoreDefineID, s.fchrStoreCode AS StoreCode
FROM DataConsumer c
INNER JOIN StoreDefine s ON s.fchrStoreDefineID = c.fchrStoreDefineID
LEFT JOIN Organization o ON o.fchrAccountID = s.fchrAccountID
GO
