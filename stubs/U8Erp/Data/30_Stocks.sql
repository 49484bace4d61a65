-- The ERP stand-in's stocks, as the head office's store stock query (SQLEXE proc Stock) reads them:
-- warehouses (bWhPos 1 keeps its stock by position), items with their units, the current stock and
-- the stock by position.
CREATE TABLE Warehouse (
    cWhCode nvarchar(20) NOT NULL PRIMARY KEY,
    cWhName nvarchar(100) NULL,
    bWhPos bit NOT NULL DEFAULT 0
);

CREATE TABLE ComputationUnit (
    cComunitCode nvarchar(20) NOT NULL PRIMARY KEY,
    cComUnitName nvarchar(40) NULL,
    iChangRate decimal(18, 4) NULL
);

CREATE TABLE Inventory (
    cInvCode nvarchar(60) NOT NULL PRIMARY KEY,
    cInvName nvarchar(100) NULL,
    cInvStd nvarchar(100) NULL,
    cComUnitCode nvarchar(20) NULL,
    cShopUnit nvarchar(20) NULL,
    iGroupType int NOT NULL DEFAULT 0,
    cAddress nvarchar(100) NULL,
    iRecipeBatch int NULL,
    cInvDefine1 nvarchar(60) NULL, cInvDefine2 nvarchar(60) NULL, cInvDefine3 nvarchar(60) NULL, cInvDefine4 nvarchar(60) NULL,
    cInvDefine5 nvarchar(60) NULL, cInvDefine6 nvarchar(60) NULL, cInvDefine7 nvarchar(60) NULL, cInvDefine8 nvarchar(60) NULL,
    cInvDefine9 nvarchar(60) NULL, cInvDefine10 nvarchar(60) NULL, cInvDefine11 nvarchar(60) NULL, cInvDefine12 nvarchar(60) NULL,
    cInvDefine13 nvarchar(60) NULL, cInvDefine14 nvarchar(60) NULL, cInvDefine15 nvarchar(60) NULL, cInvDefine16 nvarchar(60) NULL
);

CREATE TABLE CurrentStock (
    cWhCode nvarchar(20) NOT NULL,
    cInvCode nvarchar(60) NOT NULL,
    iQuantity decimal(18, 4) NULL,
    iNum decimal(18, 4) NULL,
    fStopQuantity decimal(18, 4) NULL,
    fStopNum decimal(18, 4) NULL,
    cFree1 nvarchar(60) NULL, cFree2 nvarchar(60) NULL, cFree3 nvarchar(60) NULL, cFree4 nvarchar(60) NULL, cFree5 nvarchar(60) NULL,
    cFree6 nvarchar(60) NULL, cFree7 nvarchar(60) NULL, cFree8 nvarchar(60) NULL, cFree9 nvarchar(60) NULL, cFree10 nvarchar(60) NULL,
    cBatch nvarchar(60) NULL,
    dVDate datetime NULL
);

CREATE TABLE Position (
    cPosCode nvarchar(30) NOT NULL PRIMARY KEY,
    cPosName nvarchar(60) NULL
);

CREATE TABLE InvPositionSum (
    cWhCode nvarchar(20) NOT NULL,
    cPosCode nvarchar(30) NULL,
    cInvCode nvarchar(60) NOT NULL,
    iQuantity decimal(18, 4) NULL,
    iNum decimal(18, 4) NULL,
    cFree1 nvarchar(60) NULL, cFree2 nvarchar(60) NULL, cFree3 nvarchar(60) NULL, cFree4 nvarchar(60) NULL, cFree5 nvarchar(60) NULL,
    cFree6 nvarchar(60) NULL, cFree7 nvarchar(60) NULL, cFree8 nvarchar(60) NULL, cFree9 nvarchar(60) NULL, cFree10 nvarchar(60) NULL,
    cBatch nvarchar(60) NULL,
    dVDate datetime NULL
);
GO
CREATE VIEW v_CurrentStock AS SELECT * FROM CurrentStock
GO
INSERT INTO Warehouse (cWhCode, cWhName, bWhPos) VALUES ('WH01', N'总仓', 0);
INSERT INTO ComputationUnit (cComunitCode, cComUnitName, iChangRate) VALUES ('01', N'个', 1);
INSERT INTO Inventory (cInvCode, cInvName, cComUnitCode, cShopUnit, iGroupType) VALUES ('INV01', N'总仓商品', '01', '01', 0);
INSERT INTO CurrentStock (cWhCode, cInvCode, iQuantity, iNum, fStopQuantity) VALUES ('WH01', 'INV01', 20, 20, 2);
GO
