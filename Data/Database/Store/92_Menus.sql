-- The menu rows of the screens that 90_Menus.sql and 91_StockMenus.sql do not list: the cash desk's payment of a
-- sale saved unpaid and the refund of a return saved unrefunded (FormPay, 选单收款 on a 零售单 or a 退货单), the
-- payment of an owing customer's sales (FormOWEPay) and the stored-value card change (FormCardChange), each a
-- dialog of part 029 made with (main window, start settings) or with no argument, and the administrator's rights
-- to them. Then the data source of the member list (会员资料, frmList with template 档案_VIP客户管理_R).
INSERT INTO Menu (fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, fchrHelpLink) VALUES (N'0104', N'收款', N'01', 1, 1, 4, 'item', N'UFIDA.Retail.GatheringReceipt', N'UFIDA.Retail.GatheringReceipt.FormPay', N'DIALOG', NULL)
INSERT INTO Menu (fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, fchrHelpLink) VALUES (N'0105', N'赊销收款', N'01', 1, 1, 5, 'item', N'UFIDA.Retail.GatheringReceipt', N'UFIDA.Retail.GatheringReceipt.FormOWEPay', N'DIALOG', NULL)
INSERT INTO Menu (fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, fchrHelpLink) VALUES (N'0106', N'退款', N'01', 1, 1, 6, 'item', N'UFIDA.Retail.GatheringReceipt', N'UFIDA.Retail.GatheringReceipt.FormPay', N'DIALOG', NULL)
INSERT INTO Menu (fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, fchrHelpLink) VALUES (N'0205', N'储值卡换卡', N'02', 1, 1, 5, 'item', N'UFIDA.Retail.GatheringReceipt', N'UFIDA.Retail.GatheringReceipt.FormCardChange', N'DIALOG', NULL)
GO
INSERT INTO SubMenu (fchrMenuName, fchrTemplate, fchrExpr) VALUES (N'0104', N'<Root 单据类型="零售单" 收款类型="选单收款"/>', NULL)
INSERT INTO SubMenu (fchrMenuName, fchrTemplate, fchrExpr) VALUES (N'0105', N'<Root 单据类型="零售单" 收款类型="选单收款"/>', NULL)
INSERT INTO SubMenu (fchrMenuName, fchrTemplate, fchrExpr) VALUES (N'0106', N'<Root 单据类型="退货单" 收款类型="选单收款"/>', NULL)
INSERT INTO SubMenu (fchrMenuName, fchrTemplate, fchrExpr) VALUES (N'0205', NULL, NULL)
GO
INSERT INTO Authority (fchrId, fchrMenuName) SELECT o.fchrId, m.fchrMenuName FROM Operator o, Menu m WHERE o.fchrLoginName = 'SYSTEM' AND m.fchrMenuName IN (N'0104', N'0105', N'0106', N'0205')
GO
-- Rights that the sale screen and the member screens check, with no screen of their own (no SubMenu row):
-- RM0200 adding and editing a member, RM0316 changing a member's data in the member's information.
INSERT INTO Menu (fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, fchrHelpLink) VALUES (N'RM0200', N'会员新增修改', N'03', 1, 0, 20, NULL, NULL, NULL, NULL, NULL)
INSERT INTO Menu (fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, fchrHelpLink) VALUES (N'RM0316', N'会员信息修改', N'03', 1, 0, 21, NULL, NULL, NULL, NULL, NULL)
GO
INSERT INTO Authority (fchrId, fchrMenuName) SELECT o.fchrId, m.fchrMenuName FROM Operator o, Menu m WHERE o.fchrLoginName = 'SYSTEM' AND m.fchrMenuName IN (N'RM0200', N'RM0316')
GO
DELETE FROM ReferSet WHERE fchrReferName = N'档案_VIP客户管理_R'
DELETE FROM ReferSets WHERE fchrReferName = N'档案_VIP客户管理_R'
GO
INSERT INTO ReferSet (fchrReferName, fchrTableName, fchrWhere, fchrGroupBy, fchrOrderBy, fintFilterType, fbitPaging, fchrPrimaryKey)
VALUES (N'档案_VIP客户管理_R', 'VipConsumer', '', '', 'fnarConsumerName', 0, 0, 'fchrVipConsumerID')
GO
INSERT INTO ReferSets (fchrReferName, fchrFieldName, fchrDescription, fbitFilter, fchrOperator, fchrLMark, fchrRMark, fintOrder)
VALUES (N'档案_VIP客户管理_R', 'fchrVipConsumerID', 'fchrVipConsumerID', 0, '=', '''', '''', 1),
       (N'档案_VIP客户管理_R', 'fchrVipCards', 'fchrVipCode', 0, '=', '''', '''', 2),
       (N'档案_VIP客户管理_R', 'fnarConsumerName', 'fnarConsumerName', 0, 'LIKE', '''%', '%''', 3),
       (N'档案_VIP客户管理_R', 'fnarSex', 'fnarSex', 0, '=', '''', '''', 4),
       (N'档案_VIP客户管理_R', 'fnarMobilePhone', 'fnarmobilephone', 0, '=', '''', '''', 5),
       (N'档案_VIP客户管理_R', 'fdtmBirthday', 'fdtmBirthday', 0, '=', '''', '''', 6),
       (N'档案_VIP客户管理_R', 'fdtmDate', 'fdtmDate', 0, '=', '''', '''', 7),
       (N'档案_VIP客户管理_R', 'fchrVipCards', 'fchrVipCards', 0, '=', '''', '''', 8)
GO
