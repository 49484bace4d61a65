-- Head office: the online pay accounts (handlers Alipay, Tenpay, SQBpay) and the stores they serve.
-- The shipped store (00_Base.sql of the store database) has a row in each, so its payments reach the
-- payment gateways (here their stand-ins, which answer unpaid).
CREATE TABLE AlipaySet (
    fchrId varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrAppID varchar(100) NULL,
    fchrPID varchar(100) NULL,
    fchrAlipayOpenKey nvarchar(2000) NULL,
    fchrCustmEcryKey nvarchar(4000) NULL,
    fchrCustmOpenKey nvarchar(2000) NULL,
    fintSignType int NULL,
    seller_id varchar(100) NULL
);

CREATE TABLE AlipayApply (
    fchrId varchar(50) NOT NULL,
    fchrStoreDefineID varchar(50) NOT NULL
);

-- fchrEcryKey is the program's encryption of fchrKey (the merchant's pay key), as the handler checks.
CREATE TABLE WechatSet (
    fchrId varchar(50) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(50) NULL,
    fchrWechatCode varchar(100) NULL,
    fchrKey varchar(100) NULL,
    fchrEcryKey varchar(200) NULL,
    fchrBusinesCode varchar(100) NULL,
    fchrCertificate nvarchar(500) NULL,
    fintClass int NULL,
    sub_appid varchar(100) NULL,
    sub_mch_id varchar(100) NULL,
    fchrCertificateKey varchar(100) NULL
);

CREATE TABLE WechatSetApply (
    fchrId varchar(50) NOT NULL,
    fchrStoreDefineID varchar(50) NOT NULL
);

CREATE TABLE aa_shouqianbasetting_master (
    fchrid varchar(50) NOT NULL PRIMARY KEY,
    iStoreID varchar(50) NULL,
    cActivationCode varchar(100) NULL
);

CREATE TABLE aa_terminalinfo_ofshouqianba (
    fchrdetailid varchar(50) NOT NULL PRIMARY KEY,
    shouqianbaSetting varchar(50) NULL,
    cDeviceNo varchar(100) NULL,
    dActivationDate datetime NULL,
    cTerminalSn varchar(100) NULL,
    cTerminalKey varchar(100) NULL,
    dLastSignTime datetime NULL,
    cSignState nvarchar(20) NULL
);
GO
INSERT INTO AlipaySet (fchrId, fchrAccountID, fchrAppID, fchrPID, fchrAlipayOpenKey, fchrCustmEcryKey, fchrCustmOpenKey, fintSignType, seller_id)
VALUES ('P0000000-0000-0000-0000-000000000001', 'A0000000-0000-0000-0000-000000000001', '2000000000000001', '2088000000000001', 'gateway-public-key', 'merchant-private-key', 'merchant-public-key', 1, '2088000000000001')
INSERT INTO AlipayApply (fchrId, fchrStoreDefineID) VALUES ('P0000000-0000-0000-0000-000000000001', '50000000-0000-0000-0000-000000000001')
INSERT INTO WechatSet (fchrId, fchrAccountID, fchrWechatCode, fchrKey, fchrEcryKey, fchrBusinesCode, fchrCertificate, fintClass, sub_appid, sub_mch_id, fchrCertificateKey)
VALUES ('P0000000-0000-0000-0000-000000000002', 'A0000000-0000-0000-0000-000000000001', 'wx0000000000000001', '0123456789abcdef0123456789abcdef',
    'IqQ7d6LO/aCR0/getASpDDV2b5mHs5BJz5F3NimRFH+TmrOUzXRdkQ==', '1000000001', '', 1, '', '', '')
INSERT INTO WechatSetApply (fchrId, fchrStoreDefineID) VALUES ('P0000000-0000-0000-0000-000000000002', '50000000-0000-0000-0000-000000000001')
INSERT INTO aa_shouqianbasetting_master (fchrid, iStoreID, cActivationCode) VALUES ('P0000000-0000-0000-0000-000000000003', '50000000-0000-0000-0000-000000000001', '00000001')
GO
