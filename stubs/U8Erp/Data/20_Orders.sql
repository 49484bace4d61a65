-- The ERP stand-in's online (O2O) orders: orders placed in the web shop for pickup in a store (cStoreCode,
-- or the store's warehouse cWhCode), with their lines; cPayMode 1 when the buyer pays in the store at pickup;
-- cStatus Effective (open), Shipped (taken in the store,
-- cOutID the store's sale, iPaid the money taken) or Closed (stopped); a placed order's time is when this
-- database was made. EbRefund: a buyer's refund of a taken order, Effective (open), Returned (cOutID the
-- store's return) or Closed.
CREATE TABLE EbTrade (
    AutoID int NOT NULL PRIMARY KEY,
    cCode nvarchar(30) NOT NULL,
    tid nvarchar(50) NOT NULL,
    cStatus nvarchar(20) NOT NULL DEFAULT 'Effective',
    dCreated datetime NOT NULL DEFAULT GETDATE(),
    cReceiverName nvarchar(50) NULL,
    cReceiverMobile nvarchar(30) NULL,
    cReceiverAddress nvarchar(200) NULL,
    cReceiverZip nvarchar(20) NULL,
    cBuyerNick nvarchar(50) NULL,
    cPickupCode nvarchar(30) NULL,
    cPayMode nvarchar(10) NULL,
    cStoreCode nvarchar(30) NULL,
    cWhCode nvarchar(30) NULL,
    cOutID nvarchar(50) NULL,
    iPaid decimal(18, 2) NULL
);

CREATE TABLE EbTradeLine (
    AutoID int NOT NULL PRIMARY KEY,
    TradeID int NOT NULL,
    cInvCode nvarchar(50) NOT NULL,
    cInvName nvarchar(100) NULL,
    iQuantity decimal(18, 4) NOT NULL,
    iPrice decimal(18, 2) NOT NULL,
    iMoney decimal(18, 2) NOT NULL
);

CREATE TABLE EbRefund (
    cCode nvarchar(30) NOT NULL PRIMARY KEY,
    TradeID int NOT NULL,
    cStatus nvarchar(20) NOT NULL DEFAULT 'Effective',
    cSid nvarchar(50) NULL,
    cOutID nvarchar(50) NULL
);
GO
INSERT INTO EbTrade (AutoID, cCode, tid, cReceiverName, cReceiverMobile, cReceiverAddress, cBuyerNick, cPickupCode, cPayMode, cStoreCode, cWhCode)
VALUES (1001, 'DS0001', 'TB20260001', N'王芳', '13900000001', N'门店自提', 'wangfang', '880001', '1', '0001', '01');
INSERT INTO EbTradeLine (AutoID, TradeID, cInvCode, cInvName, iQuantity, iPrice, iMoney) VALUES (100101, 1001, 'SP001', N'矿泉水', 2, 3.5, 7);
INSERT INTO EbTradeLine (AutoID, TradeID, cInvCode, cInvName, iQuantity, iPrice, iMoney) VALUES (100102, 1001, 'SP002', N'面包', 1, 8, 8);
INSERT INTO EbRefund (cCode, TradeID, cSid) VALUES ('TK0001', 1001, 'YD0001');
INSERT INTO EbTrade (AutoID, cCode, tid, cReceiverName, cReceiverMobile, cReceiverAddress, cBuyerNick, cPickupCode, cPayMode, cStoreCode, cWhCode)
VALUES (1002, 'DS0002', 'TB20260002', N'李强', '13900000002', N'门店自提', 'liqiang', '880002', '1', '0002', '02');
INSERT INTO EbTradeLine (AutoID, TradeID, cInvCode, cInvName, iQuantity, iPrice, iMoney) VALUES (100201, 1002, 'SP001', N'矿泉水', 6, 3.5, 21);
GO
