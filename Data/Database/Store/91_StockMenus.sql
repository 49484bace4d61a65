-- The menu rows of the stock documents of UFIDA.Retail.InputData that 90_Menus.sql does not list, under its 库存
-- folder (04): the requisition, the shelf-position adjustment and the competitor-brand survey, each a template
-- screen (frmMain, whose callbacks find their grid and controls on it), and the administrator's rights to them.
INSERT INTO Menu (fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, fchrHelpLink) VALUES (N'0411', N'要货申请单', N'04', 1, 1, 11, 'item', N'UFIDA.Retail.Components', N'UFIDA.Retail.Components.frmMain', N'VOUCHER', NULL)
INSERT INTO Menu (fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, fchrHelpLink) VALUES (N'0412', N'货位调整单', N'04', 1, 1, 12, 'item', N'UFIDA.Retail.Components', N'UFIDA.Retail.Components.frmMain', N'VOUCHER', NULL)
INSERT INTO Menu (fchrMenuName, fchrTitle, fchrSuperName, fintGrade, fbitEnd, fintIndex, fchrType, fchrAssembly, fchrClassType, fchrUIType, fchrHelpLink) VALUES (N'0413', N'竞品调查单', N'04', 1, 1, 13, 'item', N'UFIDA.Retail.Components', N'UFIDA.Retail.Components.frmMain', N'VOUCHER', NULL)
GO
INSERT INTO SubMenu (fchrMenuName, fchrTemplate, fchrExpr) VALUES (N'0411', N'单据_要货申请单', NULL)
INSERT INTO SubMenu (fchrMenuName, fchrTemplate, fchrExpr) VALUES (N'0412', N'单据_货位调整单', NULL)
INSERT INTO SubMenu (fchrMenuName, fchrTemplate, fchrExpr) VALUES (N'0413', N'单据_竞品调查单', NULL)
GO
INSERT INTO Authority (fchrId, fchrMenuName) SELECT o.fchrId, m.fchrMenuName FROM Operator o, Menu m WHERE o.fchrLoginName = 'SYSTEM' AND m.fchrMenuName IN (N'0411', N'0412', N'0413')
GO
