-- The store database's base (part 020 and the parts of its start): the settings (Setting, the
-- parameter pages' nodes, UserSetting), the store with its department and warehouse, employees,
-- operators and their login view, shifts, the menu (Menu, viewMenu, SubMenu) and the operators'
-- menu rights (Authority), and the other tables the start reads (vipcardtype, UserDefine,
-- NoticeConfig, SalesTargetPeriod, DataExchangeStatus, HotFixList). The first rows are those of a
-- new installation: one store, the shifts, the administrator SYSTEM with an empty password (the
-- program asks for a new one at the first login). Scripts after this one add their own columns.

CREATE TABLE Setting (
    fchrCode nvarchar(60) NOT NULL PRIMARY KEY,
    fchrName nvarchar(100) NULL,
    fchrValue nvarchar(500) NULL,
    fchrValueList nvarchar(500) NULL,
    fchrType nvarchar(20) NULL,
    fchrNode nvarchar(40) NULL,
    fchrCondition nvarchar(500) NULL,
    fintOrder int NULL,
    fbitCanBeModified bit NOT NULL DEFAULT 1,
    fchrDescription nvarchar(500) NULL
)
GO
-- The pages of the parameter window.
CREATE TABLE SettingType (
    fchrNode nvarchar(40) NOT NULL PRIMARY KEY,
    fchrName nvarchar(100) NULL,
    fchrOrder int NULL
)
GO
CREATE VIEW viewsetting AS
SELECT fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fchrCondition, fintOrder, fbitCanBeModified, fchrDescription
FROM Setting
GO
CREATE VIEW viewSettingtype AS
SELECT fchrNode, fchrName, fchrOrder FROM SettingType
GO
-- Per-terminal settings the program keeps (last operator, culture, display options).
CREATE TABLE UserSetting (
    fchrItem nvarchar(100) NOT NULL PRIMARY KEY,
    fchrValue nvarchar(500) NULL
)
GO
CREATE TABLE Department (
    fchrDepartmentID varchar(40) NOT NULL PRIMARY KEY,
    fchrDepartment nvarchar(40) NULL,
    fchrDepartmentName nvarchar(100) NULL
)
GO
CREATE TABLE Warehouse (
    fchrWarehouseID varchar(40) NOT NULL PRIMARY KEY,
    fchrWhCode nvarchar(40) NULL,
    fchrWhName nvarchar(100) NULL
)
GO
CREATE TABLE StoreDefine (
    fchrStoreDefineID varchar(40) NOT NULL PRIMARY KEY,
    fchrAccountID varchar(40) NULL,
    fchrAccountCode nvarchar(40) NULL,
    fchrAccountName nvarchar(100) NULL,
    fchrStoreCode varchar(40) NULL,
    fchrStoreName nvarchar(100) NULL,
    fchrStoreType nvarchar(20) NULL,
    fchrStoreTypeCode varchar(20) NULL,
    fchrDepartmentID varchar(40) NULL,
    fchrWarehouseID varchar(40) NULL,
    fchrSendWarehouseID varchar(40) NULL,
    fchrSendOrgID varchar(40) NULL,
    fchrAddress nvarchar(200) NULL,
    fchrLinkman nvarchar(60) NULL,
    fchrPhone nvarchar(60) NULL,
    fbitManagePerson bit NOT NULL DEFAULT 0,
    flotDiscountRate float NULL,
    flotDiscountRateHighLimit float NULL,
    flotDiscount float NULL,
    fchrUseDiscount nvarchar(20) NULL,
    fchrStorePriceManage nvarchar(20) NULL,
    fbitSupportOnLine bit NOT NULL DEFAULT 0,
    fbitOnLine bit NOT NULL DEFAULT 0,
    fintIntervalTime int NOT NULL DEFAULT 0,
    fchrIpAddress varchar(40) NULL,
    fintNetStyle int NOT NULL DEFAULT 0,
    fchrDBName nvarchar(100) NULL,
    fintOperatorManage int NOT NULL DEFAULT 0,
    fbitEmployeeTransferred bit NOT NULL DEFAULT 0,
    fbitWhPos bit NOT NULL DEFAULT 0,
    fintWhPosBySelf int NOT NULL DEFAULT 0,
    fchrDefaultInPosID varchar(40) NULL,
    fchrDefaultOutPosID varchar(40) NULL,
    fchrExchangeID varchar(40) NULL,
    flotCreditValue float NULL,
    fbitPickUpSelf bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE Employee (
    fchrEmployeeID varchar(40) NOT NULL PRIMARY KEY,
    fchrEmployeeCode nvarchar(40) NULL,
    fchrEmployeeName nvarchar(60) NULL,
    fchrDepartmentID varchar(40) NULL,
    fbitNoUsed bit NOT NULL DEFAULT 0,
    fintSource int NOT NULL DEFAULT 0
)
GO
-- Where an employee comes from (fintSource; 0 the store's own), joined by the member entry's salesperson list.
CREATE TABLE EmployeeSource (
    fintSource int NOT NULL PRIMARY KEY
)
GO
INSERT INTO EmployeeSource (fintSource) VALUES (0)
GO
-- Operators: fintExpired is the password's days (-1 never expires), fchrSalt the key its
-- password is encrypted with (an empty password asks for a new one at login); fintDiscountType
-- 0 no discount, 1 by rate (fintDiscountRatio..fintDiscountRatioHighLimit, percent), 2 by amount.
CREATE TABLE Operator (
    fchrId varchar(40) NOT NULL PRIMARY KEY,
    fchrLoginName nvarchar(40) NOT NULL,
    fchrName nvarchar(60) NULL,
    fchrPassword nvarchar(200) NULL,
    fchrSalt nvarchar(100) NULL,
    fintExpired int NOT NULL DEFAULT -1,
    fdtmLastUpdated datetime NULL,
    fdtmLogoutTime datetime NULL,
    fbitEnabled bit NOT NULL DEFAULT 1,
    fbitAdmin bit NOT NULL DEFAULT 0,
    fchrEmployeeID varchar(40) NULL,
    fintDiscountType int NOT NULL DEFAULT 0,
    fintDiscountRatio int NOT NULL DEFAULT 100,
    fintDiscountRatioHighLimit int NOT NULL DEFAULT 100,
    fintDiscountSum float NOT NULL DEFAULT 0,
    flotCardDiscountDM float NOT NULL DEFAULT 0,
    flotCardDiscountUM float NOT NULL DEFAULT 100,
    fbitAllowReturn bit NOT NULL DEFAULT 0,
    fbitAllowChange bit NOT NULL DEFAULT 0,
    fbitAllowNegative bit NOT NULL DEFAULT 0,
    fbitAllowRemedy bit NOT NULL DEFAULT 0,
    fbitAllowOpenDrawer bit NOT NULL DEFAULT 0,
    fbitRetailPre bit NOT NULL DEFAULT 0,
    fbitRetailDeliver bit NOT NULL DEFAULT 0,
    fbitRetailReturn bit NOT NULL DEFAULT 0,
    fintSource int NOT NULL DEFAULT 0
)
GO
CREATE VIEW ViewOperator AS
SELECT o.fchrId, o.fchrLoginName, o.fchrName, o.fchrPassword, o.fchrSalt, o.fintExpired, o.fdtmLastUpdated, o.fdtmLogoutTime,
    o.fbitEnabled, o.fbitAdmin, o.fchrEmployeeID, o.fintDiscountType, o.fintDiscountRatio, o.fintDiscountRatioHighLimit,
    o.fintDiscountSum, o.flotCardDiscountDM, o.flotCardDiscountUM, o.fbitAllowReturn, o.fbitAllowChange, o.fbitAllowNegative,
    o.fbitAllowRemedy, o.fbitAllowOpenDrawer, o.fbitRetailPre, o.fbitRetailDeliver, o.fbitRetailReturn, o.fintSource,
    e.fchrEmployeeCode, e.fchrEmployeeName, e.fbitNoUsed
FROM Operator o LEFT JOIN Employee e ON e.fchrEmployeeID = o.fchrEmployeeID
GO
-- Shifts: the times are 'HH:mm' text, as the login compares them.
CREATE TABLE Squad (
    fchrSquadID varchar(40) NOT NULL PRIMARY KEY,
    fchrSquadCode nvarchar(20) NULL,
    fchrSquadName nvarchar(40) NOT NULL,
    fdtmBeginTime varchar(5) NOT NULL,
    fdtmEndTime varchar(5) NOT NULL
)
GO
-- The menu: fintGrade 0 is a top item (fchrSuperName empty), fbitEnd a screen; a screen names
-- the assembly, type and UI type (VOUCHER, LIST, DIALOG, CDXS or normal) it is opened with, and
-- its SubMenu row the template and the condition it is shown under.
CREATE TABLE Menu (
    fchrMenuName varchar(40) NOT NULL PRIMARY KEY,
    fchrTitle nvarchar(60) NOT NULL,
    fchrSuperName varchar(40) NULL,
    fintGrade int NOT NULL DEFAULT 0,
    fbitEnd bit NOT NULL DEFAULT 0,
    fintIndex int NOT NULL DEFAULT 0,
    fchrType varchar(20) NULL,
    fchrAssembly nvarchar(100) NULL,
    fchrClassType nvarchar(200) NULL,
    fchrUIType varchar(20) NULL,
    fchrHelpLink nvarchar(200) NULL
)
GO
CREATE VIEW viewMenu AS
SELECT fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, fchrHelpLink
FROM Menu
GO
CREATE TABLE SubMenu (
    fchrMenuName varchar(40) NOT NULL PRIMARY KEY,
    fchrTemplate nvarchar(200) NULL,
    fchrExpr nvarchar(500) NULL
)
GO
-- The menus an operator may use.
CREATE TABLE Authority (
    fintAutoid int IDENTITY(1,1) NOT NULL,
    fchrId varchar(40) NOT NULL,
    fchrMenuName varchar(40) NOT NULL,
    PRIMARY KEY (fchrId, fchrMenuName)
)
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'vipcardtype')
CREATE TABLE vipcardtype (
    fchrVipCardTypeID varchar(40) NOT NULL PRIMARY KEY
)
GO
IF COL_LENGTH('vipcardtype', 'fintVipLevel') IS NULL ALTER TABLE vipcardtype ADD fintVipLevel int NULL
IF COL_LENGTH('vipcardtype', 'fbitNoUsed') IS NULL ALTER TABLE vipcardtype ADD fbitNoUsed bit NOT NULL DEFAULT 0
GO
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'UserDefine')
CREATE TABLE UserDefine (
    fchrFieldName varchar(40) NOT NULL PRIMARY KEY,
    fchrItemName nvarchar(60) NULL
)
GO
-- The store's own items of the documents (the start reads the used ones and their decimal digits).
IF NOT EXISTS (SELECT 1 FROM sysobjects WHERE name = 'RMUserDefBase')
CREATE TABLE RMUserDefBase (
    fchrUID varchar(40) NOT NULL PRIMARY KEY
)
GO
IF COL_LENGTH('RMUserDefBase', 'fchrDicDbName') IS NULL ALTER TABLE RMUserDefBase ADD fchrDicDbName varchar(60) NULL
IF COL_LENGTH('RMUserDefBase', 'fbitUsed') IS NULL ALTER TABLE RMUserDefBase ADD fbitUsed bit NOT NULL DEFAULT 0
IF COL_LENGTH('RMUserDefBase', 'ftinDecimalDigits') IS NULL ALTER TABLE RMUserDefBase ADD ftinDecimalDigits tinyint NULL
GO
-- Reminder settings of the desk page.
CREATE TABLE NoticeConfig (
    fchrParamterCode nvarchar(60) NOT NULL PRIMARY KEY,
    fchrValue nvarchar(500) NULL
)
GO
CREATE TABLE SalesTargetPeriod (
    fchrSalesTargetPeriodID varchar(40) NOT NULL PRIMARY KEY,
    fchrYear varchar(4) NOT NULL,
    fintPeriod int NOT NULL DEFAULT 0,
    fdtmBeginDate datetime NULL,
    fdtmEndDate datetime NULL
)
GO
-- The state of each data exchange item at this store (data exchange with the head office).
CREATE TABLE DataExchangeStatus (
    fchrName nvarchar(60) NOT NULL PRIMARY KEY,
    fchrTitle nvarchar(100) NULL,
    fbitDownload bit NOT NULL DEFAULT 1,
    fintStatus int NOT NULL DEFAULT 0,
    fintSize int NOT NULL DEFAULT -1,
    fdtmLastDownLoaded datetime NULL,
    fdtmLastUploaded datetime NULL,
    fdtmLastProcessed datetime NULL
)
GO
-- Security patches of the installation.
CREATE TABLE HotFixList (
    fchrHotFixName nvarchar(100) NOT NULL PRIMARY KEY,
    fchrVersion nvarchar(40) NULL,
    fbitUpdate bit NOT NULL DEFAULT 0,
    fdtmDate datetime NULL
)
GO

-- ---------------------------------------------------------------- first rows
INSERT INTO SettingType (fchrNode, fchrName, fchrOrder) VALUES ('Retail', N'零售', 3)
INSERT INTO SettingType (fchrNode, fchrName, fchrOrder) VALUES ('Exchange', N'数据交换', 2)
INSERT INTO SettingType (fchrNode, fchrName, fchrOrder) VALUES ('System', N'系统', 1)
GO
-- InnerVersion must be the program's (ProductInformation.InnerVersion); a patch raises both.
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder, fbitCanBeModified) VALUES ('InnerVersion', N'数据库版本', '13.0.0', NULL, NULL, 1, 0)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder, fbitCanBeModified) VALUES ('SysVersion', N'系统版本', '13.0.0', NULL, NULL, 2, 0)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder, fbitCanBeModified) VALUES ('BackSystem', N'后台系统', 'U8SCM', 'U8SCM:U8供应链;DRP860:DRP;NC5X:NC', 'string', 'System', 3, 0)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsTouchPanel', N'使用触摸屏', '0', 'bool', 'System', 10)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IspopVirtkeyboard', N'弹出屏幕键盘', '0', 'bool', 'System', 11)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsSupportDualview', N'使用客户显示屏', '0', 'bool', 'System', 12)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsAutoBackup', N'定时自动备份数据库', '0', 'bool', 'System', 20)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('AutoBackupTime', N'自动备份时间', '23:00', 'text,00:00', 'text', 'System', 21)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('AutoBackupRemainDays', N'备份保留天数', '7', 'int,999', 'int', 'System', 22)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('ExitStoreAutoBackupDB', N'退出时备份数据库', '0', 'bool', 'System', 23)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('ReLoginAutoBackupDB', N'重新登录时备份数据库', '0', 'bool', 'System', 24)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('VoucherSaveDays', N'单据保留天数', '60', 'int,9999', 'int', 'System', 25)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('MessageBoxAutoCloseTime', N'提示自动关闭秒数', '0', 'int,99', 'int', 'System', 26)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('ShutdownAutoUpload', N'退出时上传数据', '0', 'bool', 'Exchange', 1)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('ReLoginAutoUpload', N'重新登录时上传数据', '0', 'bool', 'Exchange', 2)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('CheckAutoDownload', N'盘点前自动下载库存', '0', 'bool', 'Exchange', 3)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('MoneyDecimalDigits', N'金额小数位数', '2', '0:0;1:1;2:2;3:3;4:4', 'string', 'Retail', 1)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('PriceDecimalDigits', N'单价小数位数', '2', '0:0;1:1;2:2;3:3;4:4', 'string', 'Retail', 1)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('QuantityDecimalDigits', N'数量小数位数', '2', '0:0;1:1;2:2;3:3;4:4', 'string', 'Retail', 1)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsCheckItemStocks', N'销售时检查库存', '0', 'bool', 'Retail', 2)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('RetailSuspendAllowPrint', N'挂单允许打印', '0', 'bool', 'Retail', 3)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsStoredCard', N'使用储值卡', '0', 'bool', 'Retail', 4)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsGiftToken', N'使用赠品券', '0', 'bool', 'Retail', 5)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsSerialNO', N'使用序列号', '0', 'bool', 'Retail', 6)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsOweSale', N'允许赊销', '0', 'bool', 'Retail', 7)
-- Switches that the sale, payment and member screens read (SysPara), at the value the code takes when none is set.
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsPreSale', N'启用预订销售', '0', 'bool', 'Retail', 8)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('IsPreSaleMode', N'预订模式', '0', N'0:本店;1:跨门店;2:跨账套', 'string', 'Retail', 9)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsProcessInShop', N'门店加工', '0', 'bool', 'Retail', 10)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('CenterDelivery', N'总部配送', '0', 'bool', 'Retail', 11)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('StoredCardConsumeNeedPwd', N'储值卡消费需要密码', '0', 'bool', 'Retail', 12)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('UsePwdToStoredCard', N'储值卡使用密码', '0', 'bool', 'Retail', 13)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('VipPointOnLine', N'会员积分联网', '0', 'bool', 'Retail', 14)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('VIPMinusAllowInsertItem', N'VIP减账允许录入商品', '0', 'bool', 'Retail', 15)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsCreditManage', N'启用信用额度', '0', 'bool', 'Retail', 16)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('QuantityWithFraction', N'数量允许小数', '0', 'bool', 'Retail', 17)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IseInvoice', N'开电子发票', '1', 'bool', 'Retail', 18)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('ShowOTC', N'启用OTC', '0', 'bool', 'Retail', 19)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('IsPhysic', N'行业', '0', N'0:标准版;1:医药食品版;2:三级组织版', 'string', 'System', 4)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('DateFromat', N'日期格式', 'yyyy-MM-dd', 'text,yyyy-MM-dd', 'text', 'System', 5)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrValueList, fchrType, fchrNode, fintOrder) VALUES ('DateTimeFromat', N'日期时间格式', 'yyyy-MM-dd HH:mm:ss', 'text,yyyy-MM-dd HH:mm:ss', 'text', 'System', 6)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('ShowBatchProductDate', N'显示生产日期', '0', 'bool', 'System', 7)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('PurchaseDirectDeliver', N'采购直流', '0', 'bool', 'System', 8)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('IsPlanCount', N'器材管理', '0', 'bool', 'System', 9)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('InOutVouchCtrlSN_Status', N'出入库单控制序列号状态', '0', 'bool', 'System', 13)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('InOutVouchCtrlSN_Quantity', N'出入库单控制序列号数量', '0', 'bool', 'System', 14)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fchrType, fchrNode, fintOrder) VALUES ('DownloadRequireBackProcessState', N'下载要货申请的处理状态', '0', 'bool', 'Exchange', 4)
-- Kept by the program itself: how many data exchanges run, the last one, the data status.
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fbitCanBeModified) VALUES ('DataExchangeRunning', N'正在数据交换', '0', 0)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fbitCanBeModified) VALUES ('LastDataExchangeDate', N'最后数据交换时间', NULL, 0)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fbitCanBeModified) VALUES ('DataStatus', N'数据状态', '0', 0)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fbitCanBeModified) VALUES ('LastSysInitDateTime', N'最后初始化时间', NULL, 0)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fbitCanBeModified) VALUES ('CloseOffDate', N'结账日期', NULL, 0)
INSERT INTO Setting (fchrCode, fchrName, fchrValue, fbitCanBeModified) VALUES ('DataBaseDateTime', N'数据库补丁时间', '2010-06-30 00:00:00', 0)
GO
INSERT INTO Department (fchrDepartmentID, fchrDepartment, fchrDepartmentName) VALUES ('D0000000-0000-0000-0000-000000000001', '01', N'门店部')
INSERT INTO Warehouse (fchrWarehouseID, fchrWhCode, fchrWhName) VALUES ('W0000000-0000-0000-0000-000000000001', '01', N'门店仓库')
INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrAccountCode, fchrAccountName, fchrStoreCode, fchrStoreName, fchrStoreType,
    fchrDepartmentID, fchrWarehouseID, flotDiscountRate, flotDiscountRateHighLimit, flotDiscount, fchrUseDiscount, fintIntervalTime, fchrIpAddress)
VALUES ('50000000-0000-0000-0000-000000000001', 'A0000000-0000-0000-0000-000000000001', '001', N'零售账套', '0001', N'门店', N'直营店',
    'D0000000-0000-0000-0000-000000000001', 'W0000000-0000-0000-0000-000000000001', 0, 100, 0, 'true', 0, '127.0.0.1')
GO
INSERT INTO Squad (fchrSquadID, fchrSquadCode, fchrSquadName, fdtmBeginTime, fdtmEndTime) VALUES ('Q0000000-0000-0000-0000-000000000001', '01', N'早班', '00:00', '11:59')
INSERT INTO Squad (fchrSquadID, fchrSquadCode, fchrSquadName, fdtmBeginTime, fdtmEndTime) VALUES ('Q0000000-0000-0000-0000-000000000002', '02', N'晚班', '12:00', '23:59')
GO
-- The administrator: an empty password with no salt, so the first login asks for a new one; it may give
-- any discount rate (down to 0%).
INSERT INTO Operator (fchrId, fchrLoginName, fchrName, fchrPassword, fchrSalt, fintExpired, fdtmLastUpdated, fbitEnabled, fbitAdmin,
    fintDiscountType, fintDiscountRatio, fbitAllowReturn, fbitAllowChange, fbitAllowNegative, fbitAllowRemedy, fbitAllowOpenDrawer, fbitRetailPre, fbitRetailDeliver, fbitRetailReturn)
VALUES ('00000000-0000-0000-0000-000000000001', 'SYSTEM', N'系统管理员', '', '', -1, GETDATE(), 1, 1,
    1, 0, 1, 1, 1, 1, 1, 1, 1, 1)
GO
