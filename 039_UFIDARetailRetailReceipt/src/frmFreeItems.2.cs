/*
 * Builds the attribute panel for one receipt line from ParentRow and system parameters, and
 * returns whether the form should be shown. InitForm first removes sub-forms left by an earlier
 * call. It then places controls on a two-column grid tracked by the shared counters intTop and
 * intLeft: special-price level, batch and production date, database-defined free items, stock
 * position, process mode, memo and body user-defined fields. It may embed a stored-card,
 * serial-number or gift-token entry form below the grid, then adds buttons and fills values. It
 * narrows the batch or date picker by the chosen free items, then disables controls by return,
 * order and quantity-sign rules.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Data;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Promotion;
namespace UFIDA.Retail.RetailReceipt
{
    public partial class frmFreeItems : UFormBase
    {
        /// <summary>
        /// Each path that returns false first shows a message box, so callers only need to skip
        /// showing the form. The method can run again on the same form, which is why earlier
        /// sub-forms and panel controls are removed before anything is built.
        /// </summary>
        public bool InitForm()
        {
            this.initHeight = -99;
            this.stockQuantityPosID = Tools.GetStringColumnValue(this._parentRow["fchrPosID"]);
            // Layout of the container is suspended while many controls are added and is resumed at
            // the end of the method, so the final positions are applied together.
            this.pnContainer.SuspendLayout();
            this.isSavingCard = Tools.GetBoolColumnValue(ParentRow["fbitIsStoredCard"]);
            // A stored-card sub-form embedded by an earlier call is taken out of MainPanel and the
            // form height reduced, so calling InitForm again does not stack a second copy.
            if (this.dlgSavingCardNO != null && this.MainPanel.Controls.Contains(this.dlgSavingCardNO))
            {
                this.MainPanel.Controls.Remove(this.dlgSavingCardNO);
                this.Height -= this.dlgSavingCardNO.Height - 5;
                this.dlgSavingCardNO = null;
            }
            this.isGiftToKen = Tools.GetBoolColumnValue(ParentRow["fbitIsGiftToken"]);
            this.isElecGiftToken = Tools.GetBoolColumnValue(ParentRow["fbitElecGift"]);
            this.iPresentType = Tools.GetIntColumnValue(ParentRow["ftinPresentType"]);
            isSerialno = Tools.GetBoolColumnValue(ParentRow["fbitserialno"]);
            this.iBackRule = Tools.GetIntColumnValue(ParentRow["fintBackRule"]);
            // The same removal is done for the gift-token and serial-number sub-forms. Each field
            // is set to null so the later sections decide afresh whether to embed one.
            if (this.dlgGiftToKenNO != null && this.MainPanel.Controls.Contains(this.dlgGiftToKenNO))
            {
                this.MainPanel.Controls.Remove(this.dlgGiftToKenNO);
                this.Height -= this.dlgGiftToKenNO.Height - 5;
                this.dlgGiftToKenNO = null;
            }
            if (this.dlgSerialNo != null && this.MainPanel.Controls.Contains(this.dlgSerialNo))
            {
                this.MainPanel.Controls.Remove(this.dlgSerialNo);
                this.Height -= this.dlgSerialNo.Height - 5;
                this.dlgSerialNo = null;
            }
            // Every grid control is rebuilt below, so the previous ones are dropped first.
            pnContainer.Controls.Clear();

            string sXML = "";

            // gLot and gHasEffected mirror the item's batch and validity flags. gHasFreeEffected
            // turns true once any free item is enabled for this product. gHasIDone later records
            // whether every enabled free item has a value.
            bool gLot = false;
            bool gHasEffected = false;
            bool gHasFreeEffected = false;
            bool gHasIDone = false;

            // Set during the final scan to the batch-code and production-date pickers, so they can
            // be re-initialised through reflection afterwards.
            Control gCtrlStatus = null;
            Control gCtrlStatus1 = null;
            // sBatchFilter is reused three ways: as a SQL filter for reference controls, as the
            // user-defined-field query, and finally as the accumulated free-item clause.
            string sBatchFilter = "";
            string gRefName = "";
            // Base width. A wider embedded entry form widens the whole form later, and a narrower
            // one is stretched to 645.
            this.Width = 650;

            Type t = null;

            ProductID = Tools.GetStringColumnValue(ParentRow["fchritemid"]);


            // blnHasIDone marks a line whose attributes are locked. That happens on a negative
            // quantity (sales return or red entry) or on PresellState 1 or 2.
            bool blnHasIDone = false;
            //退货或者红字支持货价1
            bool isReferPriceOne = false;
            //销售退货和红字不允许修改做码
            double dNum = Tools.GetDblColumnValue(ParentRow["flotQuantity"]);
            // Example: a flotQuantity of -1 locks the line, while 0 or 2 does not.
            if (dNum < 0)
            {
                blnHasIDone = true;
            }
            //以单退货支持货价1
            if (Tools.GetStringColumnValue(this.ParentRow["fchrCoRetailDetailID"]).Length > 0)
                isReferPriceOne = true;
            // Presell states 1 and 2 lock the line the same way a negative quantity does.
            if (this.PresellState == 1 || this.PresellState == 2)
                blnHasIDone = true;

            // Without a product id none of the per-item queries can run, so the method warns and
            // stops. The old sub-forms have already been removed by this point.
            if (ProductID == string.Empty)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0065);
                return false;
            }

            // Grid cursor: intTop is the row and intLeft the column (0 or 1). Control tops are
            // intTop*43+10 and lefts intLeft*300+(intLeft+1)*15, so column 0 starts at 15 and
            // column 1 at 330. intRowNums counts the controls added.
            int intTop = 0;
            int intLeft = 0;
            int intRowNums = 0;
            #region 商品折扣
            // itemDiscou takes the line's fbitSpecialShow value when no promotion id is set. A
            // line with a promotion gets the literal "否" instead.
            string itemDiscou = "";
            if (Tools.GetStringColumnValue(this.ParentRow["fchrPromotionId"]) == "")
            {

                itemDiscou = Tools.GetStringColumnValue(ParentRow["fbitSpecialShow"]);

            }
            else
            {
                itemDiscou = "否";
            }
            // The special-price level picker is always added to the panel, but it is visible only
            // when the ModificationSpecial parameter is on.
            URefControl ucSpecialLevel = new URefControl();
            RetailTools.SetRefControlType(ref ucSpecialLevel);
            ucSpecialLevel.TempalteID = "Ref_SpecialLevel";
            ucSpecialLevel.Name = "fbitspecial";
            ucSpecialLevel.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0066;
            ucSpecialLevel.Width = 300;
            ucSpecialLevel.ControlValue = itemDiscou;
            // ex_FillControl handles this picker's fill event. The same handler is attached to
            // every free-item picker below.
            ucSpecialLevel.FillControl += new CustomEventHandler(ex_FillControl);
            ucSpecialLevel.Top = 5;
            // intLeft is 0 here, so the picker sits at Left 15.
            ucSpecialLevel.Left = intLeft * 300 + (intLeft + 1) * 15;
            // A hidden picker takes no tab stop, so intTabIndex only advances when it is visible.
            if (Tools.GetBoolSysPara("ModificationSpecial"))  //参数ModificationSpecial
            {
                ucSpecialLevel.Visible = true;
                ucSpecialLevel.TabIndex = this.intTabIndex;

                this.intTabIndex++;

            }
            else
            {
                ucSpecialLevel.Visible = false;
            }
            // This applies when specials may not also be discounted and the line already carries a
            // discount, meaning a local rate other than "100" or a discount card with fbitdiscount
            // set. With no promotion, the picker is enabled unless itemDiscou is "否". With a
            // promotion, it is enabled.
            if (!Tools.GetBoolSysPara("SpecicalCanBeDiscount"))
            {
                if (Tools.GetStringColumnValue(ParentRow["flotlocalediscountrate"]) != "100" || (Tools.GetStringColumnValue(this.ParentRow["fchrDiscountCardCode"]) != "" && Tools.GetBoolColumnValue(this.ParentRow["fbitdiscount"])))
                {

                    if (Tools.GetStringColumnValue(ParentRow["fchrPromotionId"]) == "")
                    {
                        if (itemDiscou == "否")
                        {
                            ucSpecialLevel.EnableControl = "false";
                        }
                        else
                        {
                            ucSpecialLevel.EnableControl = "true";
                        }
                    }

                    else
                    {
                        ucSpecialLevel.EnableControl = "true";
                    }
                }
            }
            // The picker is counted even when hidden, so intRowNums is at least one from here on.
            intRowNums++;
            // This runs after the checks above, so presell states 3 and 4 make the level read-only
            // whatever those checks decided.
            if (PresellState == 3 || PresellState == 4)
            {
                ucSpecialLevel.EnableControl = "false";
            }
            pnContainer.Controls.Add(ucSpecialLevel);
            intLeft++;

            // Only a visible picker uses up a row (its Top is fixed at 5). When it is hidden, the
            // next section starts at row 0.
            if (ucSpecialLevel.Visible)
            {
                intTop++;
            }
            #endregion
            intLeft = 0;
            #region 管理批号与生产日期
            // Batch and production-date entry exists only under the ShowBatchProductDate
            // parameter. ProductManageType then chooses between typed text boxes here and
            // reference pickers placed after the free items.
            if (Tools.GetBoolSysPara("ShowBatchProductDate"))
            {                
                //商品的启用效期，管理批号在菜单[商品->商品档案->商品信息->商品*.基本资料->零售产品信息]下面设置
                gLot = Tools.GetBoolColumnValue(ParentRow["fbitbatch"]);
                gHasEffected = Tools.GetBoolColumnValue(ParentRow["fbitvalidday"]);

           
                //销售退货和红字不允许修改并且ProductManageType
                //协同单退货可以允许修改
                if ((!Tools.GetBoolSysPara("ProductManageType")) || (blnHasIDone && !IsReferData))
                {
                    #region 批号
                    // This branch runs when ProductManageType is off, or when the line is locked
                    // and not from reference data. Values are typed in, with the batch box in
                    // column 0 and the date box in column 1 of the same row.
                    if (gLot)
                    {
                        UTextInfo ucTextInfo = new UTextInfo();
                        ucTextInfo.Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
                        ucTextInfo.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                        ucTextInfo.AutoCaptionWidth = false;
                        //特殊解决文本框的Textbox的焦点色
                        ucTextInfo.TextBox.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
                        ucTextInfo.Name = "fchrbatchcode";
                        ucTextInfo.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0067;
                        ucTextInfo.Width = 300;
                        ucTextInfo.ControlValue = Tools.GetStringColumnValue(this.ParentRow["fchrbatchcode"]);
                        ucTextInfo.Top = intTop * 43 + 10;
                        // intMaxTop follows the top of the most recently placed row.
                        intMaxTop = intTop * 43 + 10;
                        ucTextInfo.Left = 15;
                        // Batch codes typed here are limited to 20 characters.
                        ucTextInfo.TextMaxLen = "20";
                        ucTextInfo.TabIndex = this.intTabIndex;
                        this.intTabIndex++;
                        intRowNums++;
                        pnContainer.Controls.Add(ucTextInfo);
                        intLeft++;

                    }
                    #endregion
                    #region 生产日期
                    if (gHasEffected)
                    {
                        UTextInfo ucTextInfo = new UTextInfo();
                        ucTextInfo.Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
                        ucTextInfo.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                        //特殊解决文本框的Textbox的焦点色
                        ucTextInfo.TextBox.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
                        ucTextInfo.AutoCaptionWidth = false;
                        ucTextInfo.Name = "fdtmproducedate";
                        ucTextInfo.TextDataType = "date";
                        ucTextInfo.Format = "D";
                        ucTextInfo.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0068;
                        ucTextInfo.Width = 300;
                        // An empty stored date leaves the box blank. Otherwise the value is parsed
                        // and rewritten in the system date format.
                        if (ParentRow["fdtmproducedate"].ToString().Equals(""))
                        {
                            ucTextInfo.ControlValue = "";
                        }
                        else
                        {
                            ucTextInfo.ControlValue = Tools.GetDateTime(ParentRow["fdtmproducedate"].ToString()).ToString(SysPara.FormatDate());
                        }
                        ucTextInfo.Top = intTop * 43 + 10;
                        intMaxTop = intTop * 43 + 10;
                        ucTextInfo.Left = 330;
                        ucTextInfo.TextMaxLen = "30";
                        ucTextInfo.TabIndex = this.intTabIndex;
                        this.intTabIndex++;
                        intRowNums++;
                        pnContainer.Controls.Add(ucTextInfo);
                        intLeft++;

                    }
                    #endregion
                    // Both text boxes share one row, so the row advances once if either was added.
                    if (gHasEffected || gLot)
                    {
                        intTop++;
                    }
                }
            }
            #endregion
            #region 显示自由项

            // One XmlDocument is reused for every reference-control configuration below. Each
            // LoadXml replaces its previous contents.
            XmlDocument gXML = new XmlDocument();
            // The query returns two result sets. The first holds all free fields, ordered by the
            // number in characters 9-10 of fchrFieldName, so fchrFree10 casts to 10 and sorts
            // after fchrFree9. The second holds this item's fbitFree1..fbitFree10 flags, with
            // single quotes in the id doubled.
            string strSQL = string.Format(@"select Cast(SUBSTRING(fchrFieldName,9,2) as int) as ord,* from userdefine order by ord;
select fchrItemid,fbitFree1,fbitFree2,fbitFree3,fbitFree4,fbitFree5,fbitFree6,fbitFree7,fbitFree8,fbitFree9,fbitFree10 from item WITH(NOLOCK) where fchrItemID='{0}'",
                (_productID ?? string.Empty).Replace("'", "''"));
            DataSet dsFree = UFIDA.Retail.Utility.SqlAccess.ExecuteDataset(SysPara.GetSysPara("SysConn").ToString(),
                CommandType.Text, strSQL);
            // dtItem is read at Rows[0] inside the loop, so the item row must exist whenever at
            // least one free field is defined.
            DataTable dtFree = dsFree.Tables[0];
            DataTable dtItem = dsFree.Tables[1];
            intLeft = 0;
            // True when the free-field count is odd, meaning the last row is only half full and
            // needs an extra row advance after the loop.
            bool blnIsTwoAndNoTwo = dtFree.Rows.Count % 2 == 0 ? false : true;
            for (int i = 0; i < dtFree.Rows.Count; i++)
            {
                URefControl ctlFree = new URefControl();
                RetailTools.SetRefControlType(ref ctlFree);
                ctlFree.Name = Tools.GetStringColumnValue(dtFree.Rows[i]["fchrFieldName"]);
                ctlFree.Caption = Tools.GetStringColumnValue(dtFree.Rows[i]["fchrItemName"]) + ":";

                ctlFree.PageNumber = "50";
                // Template ids here are numbered by loop position (referfree1, referfree2, and so
                // on), while the XML template below uses the ord value from the query.
                ctlFree.TempalteID = "referfree" + Convert.ToString(i + 1);
                ctlFree.FillControl += new CustomEventHandler(ex_FillControl);
                // On a return against an original retail detail (negative quantity with
                // fchrCoRetailDetailID set), the picker's text part cannot be typed into.
                if (Tools.GetDblColumnValue(this._parentRow["flotQuantity"]) < 0 && Tools.GetStringColumnValue(this._parentRow["fchrCoRetailDetailID"]).Length > 0)
                {
                    ctlFree.TextBox.Enabled = false;
                }
                string strBackSystem = Tools.GetStringSysPara("BackSystem");
                string strFreeFilter = "";
                // With the DRP860 back system, free values are filtered by item id only.
                // Otherwise, if ItemAllotAnalysis has a row for this free field and item, only
                // values bound to the item are offered. If it has none, only values whose item id
                // is null are offered.
                if (strBackSystem == "DRP860")
                {
                    strFreeFilter = string.Format("fchrItemID='{0}'", ProductID);
                }
                else
                {
                    strFreeFilter = string.Format(" ( ( NOT EXISTS (SELECT fchrItemID FROM ItemAllotAnalysis WHERE fchrFieldName='fchrFree{0}' AND fchrItemID='{1}') AND  fchrItemID IS NULL) OR ( EXISTS (SELECT fchrItemID FROM ItemAllotAnalysis WHERE fchrFieldName='fchrFree{0}' AND fchrItemID='{1}') AND  fchrItemID='{1}') )", dtFree.Rows[i]["ord"], ProductID);
                }

                // The filter is placed inside a double-quoted XML attribute, which is why the SQL
                // within it uses single-quoted literals only.
                sXML = string.Format("<Data><ShowIcon Value='true'/><Template Value='referfree{0}'/><ParentCondition Value=\"{1}\"/></Data>", dtFree.Rows[i]["ord"], strFreeFilter);
                gXML.LoadXml(sXML);
                ctlFree.InitControl(gXML.DocumentElement);
                ctlFree.AutoCaptionWidth = false;
                ctlFree.Width = 300;
                ctlFree.Top = intTop * 43 + 10;
                intMaxTop = intTop * 43 + 10;
                // Column math: intLeft 0 gives 0+15 = 15, and intLeft 1 gives 300+30 = 330.
                ctlFree.Left = intLeft * ctlFree.Width + (intLeft + 1) * 15;
                // Substring(8) drops the eight-character "fchrFree" prefix, so fchrFree3 maps to
                // the item flag fbitFree3. The picker is enabled only if the item uses that free
                // item.
                ctlFree.Enabled = Tools.GetBoolColumnValue(dtItem.Rows[0]["fbitFree" + ctlFree.Name.Substring(8)]);
                // Once any free item is enabled the flag stays true. It makes the batch and date
                // pickers start disabled, to be configured only after the free values are known.
                if (!gHasFreeEffected)
                {
                    gHasFreeEffected = Tools.GetBoolColumnValue(dtItem.Rows[0]["fbitFree" + ctlFree.Name.Substring(8)]);
                }
                ctlFree.TabIndex = this.intTabIndex;
                this.intTabIndex++;
                // Presell states 3 and 4 lock the free items as well.
                if (PresellState == 3 || PresellState == 4)
                {
                    ctlFree.EnableControl = "false";
                }

                pnContainer.Controls.Add(ctlFree);
                intRowNums++;
                // The row advances after every second field: i=0 stays on the row, i=1 moves down,
                // i=2 stays, i=3 moves down.
                intTop = (i + 1) % 2 != 0 ? intTop : intTop + 1;
                intLeft++;
                // The column wraps back to 0 after column 1.
                intLeft = intLeft == 2 ? 0 : intLeft;
            }
            // With 3 fields the loop ends with the third field alone on its row, and this extra
            // step moves past that row.
            if (blnIsTwoAndNoTwo)
            {
                intTop++;
            }

            // In ProductManageType mode, batch and date become reference pickers filtered by stock
            // data. They are placed after the free items so that the free-item choice can narrow
            // them at the end of the method.
            if (Tools.GetBoolSysPara("ShowBatchProductDate") && Tools.GetBoolSysPara("ProductManageType"))
            {
                //独立模式下 退货和红字之间选取商品时，不允许修改自由项、批号、生产日期等信息
                //销售退货和红字不允许修改并且ProductManageType
                //协调单退货可以允许修改
                if (!blnHasIDone || IsReferData)
                {
                    // Reached for lines that are not locked, and also for locked lines that come
                    // from reference data.
                    if (gLot)
                    {
                        URefControl ctlBatchCode = new URefControl();
                        RetailTools.SetRefControlType(ref ctlBatchCode);
                        ctlBatchCode.Name = "fchrbatchcode";
                        ctlBatchCode.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0067;
                        ctlBatchCode.PageNumber = "50";
                        // Batch selection is handled by ex_BatchCodeFillControl rather than the
                        // free-item handler.
                        ctlBatchCode.FillControl += new CustomEventHandler(ex_BatchCodeFillControl);
                        ctlBatchCode.AutoCaptionWidth = false;
                        ctlBatchCode.Width = 300;
                        ctlBatchCode.RefElementWidth = 110;
                        ctlBatchCode.Top = intTop * 43 + 10;
                        ctlBatchCode.Left = 15;
                        // With no enabled free items, the batch picker is configured now and
                        // filtered to this item's non-empty batch codes. With enabled free items
                        // it stays disabled here and is configured after values are set.
                        if (!gHasFreeEffected)
                        {
                            ctlBatchCode.EnableControl = "true";
                            sBatchFilter = string.Format("fchrItemID='{0}' AND ISNULL(fchrBatchCode,'') !='' ", ProductID);
                            // An item with validity dates uses the Ref_BatchCode template; one
                            // without uses Ref_BatchCodeNoProduceDate.
                            if (gHasEffected)
                            {
                                sXML = string.Format("<Data><ShowIcon Value='true'/><Template Value='Ref_BatchCode'/><ParentCondition Value=\"{0}\"/></Data>", sBatchFilter);
                            }
                            else
                            {
                                sXML = string.Format("<Data><ShowIcon Value='true'/><Template Value='Ref_BatchCodeNoProduceDate'/><ParentCondition Value=\"{0}\"/></Data>", sBatchFilter);
                            }
                            gXML.LoadXml(sXML);
                            ctlBatchCode.InitControl(gXML.DocumentElement);
                        }
                        else
                        {
                            ctlBatchCode.EnableControl = "false";
                        }
                        ctlBatchCode.TabIndex = this.intTabIndex;
                        pnContainer.Controls.Add(ctlBatchCode);

                        this.intTabIndex++;
                        // The date box next to a batch picker is display-only (EnableControl
                        // "false"). It takes the current tab index without advancing the counter.
                        if (gHasEffected)
                        {
                            UTextInfo uctlProduceDate = new UTextInfo();
                            uctlProduceDate.Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
                            uctlProduceDate.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                            uctlProduceDate.AutoCaptionWidth = false;
                            uctlProduceDate.Name = "fdtmproducedate";
                            uctlProduceDate.TextDataType = "date";
                            uctlProduceDate.Format = "D";
                            uctlProduceDate.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0068;
                            uctlProduceDate.Width = 300;
                            if (ParentRow["fdtmproducedate"].ToString().Equals(""))
                            {
                                uctlProduceDate.ControlValue = "";
                            }
                            else
                            {
                                uctlProduceDate.ControlValue = Tools.GetDateTime(ParentRow["fdtmproducedate"].ToString()).ToString(SysPara.FormatDate());
                            }
                            uctlProduceDate.Top = intTop * 43 + 10;
                            intMaxTop = intTop * 43 + 10;
                            uctlProduceDate.Left = 330;
                            uctlProduceDate.TextMaxLen = "30";
                            uctlProduceDate.EnableControl = "false";
                            uctlProduceDate.TabIndex = this.intTabIndex;
                            pnContainer.Controls.Add(uctlProduceDate);

                        }

                    }
                    else if (gHasEffected)
                    {
                        // An item with validity dates but no batch gets a date picker in column 0
                        // instead. It follows the same configure-now or configure-later rule as
                        // the batch picker.
                        URefControl uctlProduceDate = new URefControl();
                        RetailTools.SetRefControlType(ref uctlProduceDate);
                        uctlProduceDate.AutoCaptionWidth = false;
                        uctlProduceDate.Name = "fdtmproducedate";
                        uctlProduceDate.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0068;
                        uctlProduceDate.Format = "D";
                        uctlProduceDate.PageNumber = "50";
                        uctlProduceDate.Width = 300;
                        uctlProduceDate.Top = intTop * 43 + 10;
                        uctlProduceDate.Left = 15;
                        if (!gHasFreeEffected)
                        {
                            uctlProduceDate.EnableControl = "true";
                            sBatchFilter = string.Format("fchrItemID='{0}'  AND ISNULL(fdtmproducedate,'') !=''", ProductID);
                            sXML = string.Format("<Data><ShowIcon Value='true'/><Template Value='Ref_ProduceDate'/><ParentCondition Value=\"{0}\"/></Data>", sBatchFilter);
                            gXML.LoadXml(sXML);
                            uctlProduceDate.InitControl(gXML.DocumentElement);
                        }
                        else
                        {
                            uctlProduceDate.EnableControl = "false";
                        }
                        uctlProduceDate.TabIndex = this.intTabIndex;
                        pnContainer.Controls.Add(uctlProduceDate);
                        this.intTabIndex++;
                    }
                    // The batch/date row, when present, uses one row.
                    if (gHasEffected || gLot)
                    {
                        intTop++;
                    }
                }
            }
            // Column reset, so the position picker starts in column 0.
            intLeft = 0;
            #endregion
            #region 显示货位
            // Stock position picker, shown under IsPosManage except for IsUniteItem lines. refPos
            // is kept in a field so a later rule can make it read-only.
            if (Tools.GetBoolSysPara("IsPosManage") && !IsUniteItem)//货位
            {
                refPos = new URefControl();
                RetailTools.SetRefControlType(ref refPos);
                refPos.Name = "fchrPosName";
                refPos.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0069;
                refPos.AutoCaptionWidth = false;
                refPos.PageNumber = "50";
                refPos.Width = 300;
                refPos.Top = intTop * 43 + 10;
                refPos.Left = intLeft * refPos.Width + (intLeft + 1) * 15;
                refPos.TabIndex = this.intTabIndex;
                // Positions are limited to this item's rows that have a non-empty fchrPosCode.
                sBatchFilter = string.Format("fchrItemID = '{0}' and isnull(fchrPosCode,'') != ''", ProductID);
                sXML = string.Format("<Data><ShowIcon Value='true'/><Template Value='Ref_Position'/><ParentCondition Value=\"{0}\"/></Data>", sBatchFilter);
                gXML.LoadXml(sXML);
                refPos.InitControl(gXML.DocumentElement);
                // refPos_FillControl and refPos_ContentClear react to choosing and clearing a
                // position.
                refPos.FillControl += new CustomEventHandler(refPos_FillControl);
                refPos.ContentClear += new CustomEventHandler(refPos_ContentClear);

                pnContainer.Controls.Add(refPos);
                this.intTabIndex++;
                // The row advances only when a control fills column 1. Example: position in column
                // 0, then process mode in column 1 with the row advancing, then memo back in
                // column 0.
                if (intLeft == 1)
                {
                    intTop++;
                }
                intLeft++;
                intLeft = intLeft == 2 ? 0 : intLeft;
            }
            #endregion
            #region 预约管理
            // The process-mode picker needs all of the following: a back system not starting with
            // "DRP", itemData.PresellState above 0, both IsPreSale and IsProcessInShop on, and the
            // line's fintProcess equal to "1".
            if (!SysPara.GetString("BackSystem").StartsWith("DRP") && itemData.PresellState > 0&& Tools.GetBoolSysPara("IsPreSale") && Tools.GetBoolSysPara("IsProcessInShop") && Tools.GetStringColumnValue(ParentRow["fintProcess"]) == "1")//预约管理
            {
                cmbProMode = new URefControl();
                RetailTools.SetRefControlType(ref cmbProMode);
                cmbProMode.Name = "fchrProMode";
                cmbProMode.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0330;
                cmbProMode.PageNumber = "50";
                cmbProMode.AutoCaptionWidth = false;
                cmbProMode.Width = 300;
                cmbProMode.Top = intTop * 43 + 10;
                cmbProMode.Left = intLeft * cmbProMode.Width + (intLeft + 1) * 15;
                cmbProMode.TabIndex = this.intTabIndex;
                // This picker uses the Ref_GHLY template with no parent condition.
                sXML = "<Data><ShowIcon Value='true'/><Template Value='Ref_GHLY'/></Data>";
                gXML.LoadXml(sXML);
                cmbProMode.InitControl(gXML.DocumentElement);
                pnContainer.Controls.Add(cmbProMode);
                this.intTabIndex++;
                if (intLeft == 1)
                {
                    intTop++;
                }
                intLeft++;
                intLeft = intLeft == 2 ? 0 : intLeft;
            }
            #endregion
            //允许弹出销货(红字)时选择商品修改备注
            txtMemo = new UTextInfo();
            // The memo box is always added and counted, in whichever column the cursor is in. The
            // row then advances and the column resets, so user-defined fields start on a fresh
            // row.
            txtMemo.Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            txtMemo.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            txtMemo.TextBox.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            txtMemo.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0071;
            txtMemo.Name = "fchrMemo";
            txtMemo.TabIndex = this.intTabIndex;
            // Memo text is capped at 200 characters on the inner text box.
            txtMemo.TextBox.TextBox.MaxLength = 200;
            txtMemo.Width = 300;
            txtMemo.Top = intTop * 43 + 10;
            txtMemo.Left = intLeft * txtMemo.Width + (intLeft + 1) * 15;
            intTabIndex++;

            pnContainer.Controls.Add(txtMemo);
            intRowNums++;
            intTop++;
            intLeft = 0;

            #region 主表自定义项(单据体)
            // Only body-level user-defined fields with fbitUsed = 1 are loaded, in fchrUID order.
            // Because of that filter, used below is "true" unless the presell state overrides it.
            sBatchFilter = "SELECT * FROM RMUserDefBase WITH(NOLOCK) WHERE fchrClass='单据体' AND fbitUsed = 1 ORDER BY fchrUID ASC";
            dsFree = UFIDA.Retail.Utility.SqlAccess.ExecuteDataset(SysPara.GetSysPara("SysConn").ToString(),
                CommandType.Text, sBatchFilter);
            dtFree = dsFree.Tables[0];
            blnIsTwoAndNoTwo = dtFree.Rows.Count % 2 == 0 ? false : true;
            for (int i = 0; i < dtFree.Rows.Count; i++)
            {
                string strtype = Tools.GetStringColumnValue(dtFree.Rows[i]["fchrType"]);
                string used = Tools.GetBoolColumnValue(dtFree.Rows[i]["fbitUsed"]) == true ? "true" : "false";
                // Here itemData.PresellState 3 or 5 makes every user-defined field read-only.
                if (itemData.PresellState == 3|| itemData.PresellState == 5)
                {
                    used = "false";
                }
                string fieldName = Tools.GetStringColumnValue(dtFree.Rows[i]["fchrDicDbName"]);
                // fbitInput decides whether input is required (Mustinput "1"). ftinDecimalDigits
                // and fintLength feed the numeric format and the text length.
                bool nullable = Tools.GetBoolColumnValue(dtFree.Rows[i]["fbitInput"]);
                int iDNum = Tools.GetIntColumnValue(dtFree.Rows[i]["ftinDecimalDigits"]);
                int iCLNum = Tools.GetIntColumnValue(dtFree.Rows[i]["fintLength"]);
                IValueControl ctlUserDefine = null;
                // fchrType picks the control: "整型" and "数字" get a numeric box, "文本" gets a
                // reference picker or text box, and "日期" gets a date picker. Any other value
                // leaves ctlUserDefine null for the shared code after the branches.
                if (strtype == "整型" || strtype == "数字")
                {
                    ctlUserDefine = new UNumbericText();
                    (ctlUserDefine as UNumbericText).Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
                    (ctlUserDefine as UNumbericText).ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                    //特殊解决文本框的Textbox的焦点色
                    (ctlUserDefine as UNumbericText).TextBox.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
                    (ctlUserDefine as UNumbericText).AutoCaptionWidth = false;
                    (ctlUserDefine as UNumbericText).EnableControl = used;
                    (ctlUserDefine as Control).Tag = strtype;
                    // "整型" is formatted as "0", with no decimals.
                    if (strtype == "整型")
                    {
                        (ctlUserDefine as UNumbericText).Format = "0";
                    }
                    if (strtype == "数字")
                    {
                        (ctlUserDefine as UNumbericText).ControlValue = "0";
                        // Example: ftinDecimalDigits 2 gives "00", so the format is "0.00". Zero
                        // digits gives an empty string, so the format is "0".
                        string strformat = new string('0', iDNum);
                        if (!string.IsNullOrEmpty(strformat))
                        {
                            (ctlUserDefine as UNumbericText).Format = "0." + strformat;
                        }
                        else
                        {
                            (ctlUserDefine as UNumbericText).Format = "0";
                        }
                    }
                }
                else if (strtype == "文本")
                {
                    #region 文本
                    string datasource = Tools.GetStringColumnValue(dtFree.Rows[i]["fintDataSource"]);//数据源 0,自定义 1,参照 2,公式
                    // fintDataSource "1" makes a reference picker. Its template id is "ref_" plus
                    // the field name without fchr/flot/fdtm/fint, upper-cased, so fchrDefine1
                    // becomes ref_DEFINE1. PresellState 3 or 5, or an order-based return
                    // (isReferPriceOne), makes it optional and disabled; otherwise fbitInput
                    // decides whether it is required.
                    if (datasource == "1")
                    {
                        ctlUserDefine = new URefControl();
                        // The control's default size is read before the fonts are set and written
                        // back afterwards, keeping it at that size.
                        int userFieldWidth = (ctlUserDefine as URefControl).Width;
                        int userFieldHeight = (ctlUserDefine as URefControl).Height;
                        (ctlUserDefine as URefControl).IsTouchPanelStyle = true;
                        (ctlUserDefine as URefControl).Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
                        (ctlUserDefine as URefControl).ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                        (ctlUserDefine as URefControl).lblCaption.Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
                        (ctlUserDefine as URefControl).lblCaption.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                        (ctlUserDefine as URefControl).Width = userFieldWidth;
                        (ctlUserDefine as URefControl).Height = userFieldHeight;
                        (ctlUserDefine as URefControl).Name = fieldName;
                        (ctlUserDefine as URefControl).Caption = Tools.GetStringColumnValue(dtFree.Rows[i]["fchrItem"]) + ":";
                        (ctlUserDefine as URefControl).UseTextValue = true;
                        (ctlUserDefine as URefControl).PageNumber = "50";
                        //参照赋值
                        (ctlUserDefine as URefControl).TempalteID = "ref_" + fieldName.ToString().Replace("fchr", "").Replace("flot", "").Replace("fdtm", "").Replace("fint", "").ToUpper();
                        //销售订单的源单销售退货单 使用表体自定义项选择后不可修改
                        //预售订单的海报销售退货单 使用表体自定义项选择后不可修改
                        if (PresellState == 3 || PresellState == 5 || isReferPriceOne)
                        {
                            (ctlUserDefine as URefControl).Mustinput = "0";
                            (ctlUserDefine as URefControl).EnableControl = "false";
                        }
                        else
                        {
                            (ctlUserDefine as URefControl).Mustinput = nullable == true ? "1" : "0";
                        }
                    }
                    else
                    {
                        // Any other data source gives a plain text box, limited to fintLength
                        // characters and editable as used allows.
                        ctlUserDefine = new UTextInfo();
                        (ctlUserDefine as UTextInfo).Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
                        (ctlUserDefine as UTextInfo).ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                        //特殊解决文本框的Textbox的焦点色
                        (ctlUserDefine as UTextInfo).TextBox.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
                        (ctlUserDefine as UTextInfo).TextMaxLen = iCLNum.ToString();
                        (ctlUserDefine as UTextInfo).EnableControl = used;
                        if (PresellState == 3 && PresellState == 5 && !isReferPriceOne)
                        {
                            (ctlUserDefine as UTextInfo).Mustinput = "0";
                        }
                        else
                        {
                            (ctlUserDefine as UTextInfo).Mustinput = nullable == true ? "1" : "0";
                        }
                    }

                    #endregion
                }
                else if (strtype == "日期")
                {
                    // Dates use yyyy-MM-dd with a check box that starts unchecked, so no date is
                    // set until the user ticks it.
                    ctlUserDefine = new ExDatePicker();
                    (ctlUserDefine as ExDatePicker).Font = new Font("宋体", 10.5f, FontStyle.Bold, GraphicsUnit.Point);
                    (ctlUserDefine as ExDatePicker).lblCaption.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
                    (ctlUserDefine as ExDatePicker).IsTouchPanelStyle = true;
                    (ctlUserDefine as ExDatePicker).EnableControl = used;
                    (ctlUserDefine as ExDatePicker).Format = "yyyy-MM-dd";
                    (ctlUserDefine as ExDatePicker).ShowCheckBox = "true";
                    (ctlUserDefine as ExDatePicker).Checked = "false";
                    if (PresellState == 3 && PresellState == 5 && !isReferPriceOne)
                    {
                        (ctlUserDefine as ExDatePicker).Mustinput = "0";
                    }
                    else
                    {
                        (ctlUserDefine as ExDatePicker).Mustinput = nullable == true ? "1" : "0";
                    }
                }

                // Shared placement for every field type: the caption comes from fchrItem, the name
                // from fchrDicDbName, and the position uses the same grid math as above.
                ctlUserDefine.Caption = Tools.GetStringColumnValue(dtFree.Rows[i]["fchrItem"]) + ":";
                (ctlUserDefine as Control).Name = Tools.GetStringColumnValue(dtFree.Rows[i]["fchrDicDbName"]);
                (ctlUserDefine as Control).Width = 300;
                (ctlUserDefine as Control).Top = intTop * 43 + 10;
                (ctlUserDefine as Control).Left = intLeft * (ctlUserDefine as Control).Width + (intLeft + 1) * 15;
                (ctlUserDefine as Control).TabIndex = this.intTabIndex;
                this.intTabIndex++;
                pnContainer.Controls.Add(ctlUserDefine as Control);
                intRowNums++;
                // Same rule as the other sections: the row advances after column 1 is filled.
                if (intLeft == 1)
                {
                    intTop++;
                }
                intLeft++;
                intLeft = intLeft == 2 ? 0 : intLeft;
            }
            // After the loop the row always advances once when any field exists. Odd counts close
            // the half-filled row, and even counts add a row below the last pair.
            if (blnIsTwoAndNoTwo)
            {
                intTop++;
            }
            else if (dtFree.Rows.Count > 0)
            {
                intTop++;
            }

            // Form height uses 40 pixels per row plus 120; for example, intTop 5 gives 320.
            // Embedded entry forms below add their own height to this value.
            this.Height = intTop * 40 + 90 + 30;
            #endregion
            #region 显示储值卡录入界面
            // The flags are read again here to select which entry sub-form, if any, is embedded
            // below the grid.
            isSN = Tools.GetBoolColumnValue(this.ParentRow["fbitSerialNo"]);
            isGiftToken = Tools.GetBoolColumnValue(this.ParentRow["fbitIsGiftToken"]);
            isElecGiftToken = Tools.GetBoolColumnValue(this.ParentRow["fbitElecGift"]);
            iPresentType = Tools.GetIntColumnValue(this.ParentRow["ftinPresentType"]);

            // Stored-card number entry needs the IsStoredCard parameter, a stored-card item and a
            // parent retail form.
            if (Tools.GetBoolSysPara("IsStoredCard") && this.isSavingCard && this.ParentFormRetail != null)
            {
                // Only PresellState 0 or 3 show any of the entry sub-forms.
                if (this.PresellState == 0 || this.PresellState == 3)
                {

                    // The card server must be reachable; otherwise the user is warned and InitForm
                    // returns false.
                    if (UFIDA.Retail.GatheringReceipt.business.InTerfaceCartSavingOperater.IsConnecttion())
                    {
                        Components.OperateType operateType = Components.OperateType.ADD;
                        // For reference data, dtOldSavingCardNO keeps the first copy of the grid's
                        // DTSavingCardNO table (copied only while it is still null).
                        // dtPreSavingCardNO is replaced on every call.
                        if (this.IsReferData)
                        {
                            DataSet dsReferData = (ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                            if (dtOldSavingCardNO == null && dsReferData != null && dsReferData.Tables.Contains("DTSavingCardNO"))
                            {
                                dtOldSavingCardNO = dsReferData.Tables["DTSavingCardNO"].Copy();
                            }
                            if (this.dtPreSavingCardNO != null)
                            {
                                this.dtPreSavingCardNO.Clear();
                            }
                            if (dsReferData.Tables.Contains("DTSavingCardNO"))
                            {
                                this.dtPreSavingCardNO = dsReferData.Tables["DTSavingCardNO"].Copy();
                            }
                        }

                        //录入储值卡做码--销售				
                        dlgSavingCardNO = new frmSavingCardNO(ParentFormRetail.myGridView, "fchrRetailVouchDetailID", false, operateType);
                        // Card lookups are delegated to CardOnLineHelper.MulCardQuery, and price
                        // recalculation to the parent form's ItemData.ChangeModelItem.
                        dlgSavingCardNO.OnLineGetMultiCardInfoHandler = new frmSavingCardNO.OnLineGetMultiCardInfoDelegate(UFIDA.Retail.Business.Common.CardOnLineHelper.MulCardQuery);
                        dlgSavingCardNO.OnlineGetMultiCardInfoExHandler = new frmSavingCardNO.OnLineGetMultiCardInfoDelegateEx(UFIDA.Retail.Business.Common.CardOnLineHelper.MulCardQuery);
                        dlgSavingCardNO.ReCalcItemPriceHandler = new frmSavingCardNO.ReCalcItemPrice(ParentFormRetail.ItemData.ChangeModelItem);
                        // SaleBack follows IsReferData, and IsSN passes on the serial flag.
                        dlgSavingCardNO.SaleBack = this.IsReferData;
                        dlgSavingCardNO.IsSN = this.isSN;
                        double quantity = 0;
                        // quantityFromUnit is set only when flotQuantity parses as a number.
                        // Otherwise the sub-form keeps its own value.
                        if (double.TryParse(Tools.GetStringColumnValue(this._parentRow["flotQuantity"]), out quantity))
                            dlgSavingCardNO.quantityFromUnit = quantity;


                        dlgSavingCardNO.DisplayBackColor = this.BackColor;
                        dlgSavingCardNO.NotDisplayButton = true;

                        // The form is made borderless and non-top-level so it can sit inside
                        // MainPanel like a control. WinForms does not accept a top-level form in a
                        // control collection.
                        dlgSavingCardNO.FormBorderStyle = FormBorderStyle.None;
                        dlgSavingCardNO.ControlBox = false;
                        dlgSavingCardNO.TopLevel = false;
                        dlgSavingCardNO.Top = intTop * 43 + 10;
                        dlgSavingCardNO.Show();
                        MainPanel.Controls.Add(dlgSavingCardNO);
                        // Focus is taken back to this form after the child is shown.
                        this.Activate();
                        this.Select();
                        // The form widens to fit a wider sub-form, and a narrower sub-form is
                        // stretched to 645.
                        if (dlgSavingCardNO.Width > this.Width)
                        {
                            this.Width = dlgSavingCardNO.Width;
                        }
                        else
                        {
                            dlgSavingCardNO.Width = 645;
                        }
                        // Height grows by the sub-form height plus 5, and iAddHeight keeps the
                        // sub-form height.
                        this.Height += dlgSavingCardNO.Height + 5;
                        iAddHeight = dlgSavingCardNO.Height;
                    }
                    else
                    {

                        RetailMessageBox.Show("无法连接到服务器，请确保网络连接正常！", "储值卡录入", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return false;
                    }
                }

            }
            #endregion

            #region 显示序列号录入界面
            // Serial-number entry runs under IsSerialNO, and only when the stored-card entry did
            // not apply to this line: either IsStoredCard is off or the item is not a stored card.
            if (Tools.GetBoolSysPara("IsSerialNO"))
            {
                if (!Tools.GetBoolSysPara("IsStoredCard") || !this.isSavingCard)
                {
                    // It also needs a serial-numbered item and a parent retail form.
                    if (this.isSN && this.ParentFormRetail != null)
                    {
                        if (this.PresellState == 0 || this.PresellState == 3)
                        {
                            //原商品对属性为礼券序列号的做码
                            if (this.isGiftToken)
                            {
                                // Serial items that are gift tokens need the server, unless they
                                // are electronic with ftinPresentType 3 or above.
                                if (!this.isElecGiftToken || this.iPresentType < 3)
                                {
                                    if (!UFIDA.Retail.GatheringReceipt.business.InTerfaceCartSavingOperater.IsConnecttion())
                                    {
                                        RetailMessageBox.Show("无法连接到服务器，请确保网络连接正常！", "礼券号录入", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                        return false;
                                    }
                                }
                            }
                            Components.OperateType operateType = Components.OperateType.ADD;//录入序列号
                            if (this.IsReferData)
                            {
                                DataSet dsReferData = (ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                                // Same snapshot rule as for stored cards, applied to the
                                // DTSerialNo table: the old copy is taken once and the previous
                                // copy is refreshed each call.
                                if (dtOldSerialNo == null && dsReferData != null && dsReferData.Tables.Contains("DTSerialNo"))
                                {
                                    dtOldSerialNo = dsReferData.Tables["DTSerialNo"].Copy();
                                }
                                if (this.dtPreSerialNo != null)
                                {
                                    this.dtPreSerialNo.Clear();
                                }
                                if (dsReferData.Tables.Contains("DTSerialNo"))
                                {
                                    this.dtPreSerialNo = dsReferData.Tables["DTSerialNo"].Copy();
                                }
                            }

                            //录入序列号做码,
                            dlgSerialNo = new frmSerialNo(ParentFormRetail.myGridView, "fchrRetailVouchDetailID", false, operateType);

                            // The serial form gets only the price-recalculation handler, with no
                            // online lookup handler.
                            dlgSerialNo.ReCalcItemPriceHandler = new frmSerialNo.ReCalcItemPrice(ParentFormRetail.ItemData.ChangeModelItem);
                            dlgSerialNo.DisplayBackColor = this.BackColor;
                            dlgSerialNo.NotDisplayButton = true;

                            dlgSerialNo.FormBorderStyle = FormBorderStyle.None;
                            dlgSerialNo.ControlBox = false;
                            dlgSerialNo.TopLevel = false;
                            dlgSerialNo.Top = intTop * 43 + 10;
                            dlgSerialNo.Show();
                            MainPanel.Controls.Add(dlgSerialNo);
                            this.Activate();
                            this.Select();
                            // Same sizing rule as the stored-card sub-form: widen the form, or
                            // stretch the sub-form to 645.
                            if (dlgSerialNo.Width > this.Width)
                            {
                                this.Width = dlgSerialNo.Width;
                            }
                            else
                            {
                                dlgSerialNo.Width = 645;
                            }
                            this.Height += dlgSerialNo.Height + 5;
                            iAddHeight = dlgSerialNo.Height;
                        }
                    }
                }
            }

            #endregion

            #region 显示礼券号录入界面(单号管理的录入界面)
            // Number entry for non-serial, non-electronic gift tokens. It needs the IsGiftToken
            // parameter, ftinPresentType of at most 4 and a parent form. Since it requires !isSN,
            // it never runs together with the serial sub-form.
            if (Tools.GetBoolSysPara("IsGiftToken") && !this.isSN && this.isGiftToken && !this.isElecGiftToken
                && this.iPresentType <= 4 && this.ParentFormRetail != null)
            {
                if (this.PresellState == 0 || this.PresellState == 3)
                {
                    // Only fintBackRule 1 uses this entry form; other rules embed nothing here.
                    if (this.iBackRule == 1)
                    {
                        //录入礼券号--销售，使用单号管理的录入条码窗口
                        if (UFIDA.Retail.GatheringReceipt.business.InTerfaceCartSavingOperater.IsConnecttion())
                        {
                            Components.OperateType operateType = Components.OperateType.ADD;//销售录礼券号
                            if (this.IsReferData)
                            {
                                DataSet dsReferData = (ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                                // Same snapshot rule as above, applied to DTGiftToKenNO.
                                if (dtOldGiftToKenNO == null && dsReferData != null && dsReferData.Tables.Contains("DTGiftToKenNO"))
                                {
                                    dtOldGiftToKenNO = dsReferData.Tables["DTGiftToKenNO"].Copy();
                                }
                                if (this.dtPreGiftToKenNO != null)
                                {
                                    this.dtPreGiftToKenNO.Clear();
                                }
                                if (dsReferData.Tables.Contains("DTGiftToKenNO"))
                                {
                                    this.dtPreGiftToKenNO = dsReferData.Tables["DTGiftToKenNO"].Copy();
                                }
                            }
                            //单号管理的录入界面
                            dlgGiftToKenNO = new frmUnSerialGiftToKenNo(ParentFormRetail.myGridView, "fchrRetailVouchDetailID", false, operateType);
                            // Token lookup goes through SNOnlineOperator.GetGiftTokenInfo, and
                            // price recalculation through the parent form's ChangeModelItem.
                            dlgGiftToKenNO.OnlineGetMultiGiftToKenExHandler = new frmUnSerialGiftToKenNo.OnLineGetMultiGiftToKenDelegateEx(UFIDA.Retail.Business.Common.SNOnlineOperator.GetGiftTokenInfo);
                            dlgGiftToKenNO.ReCalcItemPriceHandler = new frmUnSerialGiftToKenNo.ReCalcItemPrice(ParentFormRetail.ItemData.ChangeModelItem);
                            dlgGiftToKenNO.SaleBack = this.IsReferData;
                            dlgGiftToKenNO.IsSN = this.isSN;
                            double quantity = 0;
                            // As with stored cards, quantityFromUnit is only set when the quantity
                            // parses as a number.
                            if (double.TryParse(Tools.GetStringColumnValue(this._parentRow["flotQuantity"]), out quantity))
                                dlgGiftToKenNO.quantityFromUnit = quantity;
                            dlgGiftToKenNO.DisplayBackColor = this.BackColor;
                            dlgGiftToKenNO.NotDisplayButton = true;
                            dlgGiftToKenNO.FormBorderStyle = FormBorderStyle.None;
                            dlgGiftToKenNO.ControlBox = false;
                            dlgGiftToKenNO.TopLevel = false;
                            dlgGiftToKenNO.Top = intTop * 43 + 10;
                            dlgGiftToKenNO.Show();
                            MainPanel.Controls.Add(dlgGiftToKenNO);
                            this.Activate();
                            this.Select();
                            // Same width and height handling as the other embedded forms.
                            if (dlgGiftToKenNO.Width > this.Width)
                            {
                                this.Width = dlgGiftToKenNO.Width;
                            }
                            else
                            {
                                dlgGiftToKenNO.Width = 645;
                            }
                            this.Height += dlgGiftToKenNO.Height + 5;
                            iAddHeight = dlgGiftToKenNO.Height;
                        }
                        else
                        {
                            RetailMessageBox.Show("无法连接到服务器，请确保网络连接正常！", "储值卡录入", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            return false;
                        }
                    }
                }
            }
            #endregion
            #region 提供一个添加按钮的接口
            // AddButtons receives the current row and the next tab index so it can place its
            // controls after the grid. The disabling loops below exempt the names btnOk, btnCal,
            // btnLeft and btnRight.
            AddButtons(intTop, intTabIndex);
            #endregion
            //将FreeItems这个panel加入到主Panel上
            pnContainer.Top = 0;
            pnContainer.Left = 0;
            pnContainer.TabIndex = this.intTabIndex + 3;
            // The container fills MainPanel. Embedded sub-forms are added to MainPanel itself, not
            // to this container.
            pnContainer.Dock = DockStyle.Fill;
            this.MainPanel.Controls.Add(pnContainer);
            //没有可显示的控件时不显示窗体
            if (intRowNums < 1)
            {
                // Reached when no control was counted; the form is not shown.
                RetailMessageBox.Show(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0072, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0073, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }

            // Values are filled before the scan below, because the scan reads each picker's
            // RefName.
            SetControlValue();

            // gHasIDone restarts as true and turns false if any enabled free-item picker has no
            // value. sBatchFilter is cleared so it can collect AND clauses.
            gHasIDone = true;
            sBatchFilter = "";
            foreach (Control gCtrl in this.pnContainer.Controls)
            {
                // Only enabled reference pickers are examined, so free items the product does not
                // use add no clause.
                if (gCtrl.Enabled && gCtrl is URefControl)
                {
                    gRefName = Tools.GetStringColumnValue(GetControlValue(gCtrl, "RefName"));

                    if (gCtrl.Name.IndexOf("fchrFree") >= 0)
                    {
                        if (gRefName == "")
                        {
                            gHasIDone = false;
                        }
                        else
                        {
                            // Example: fchrFree1 = Red, then fchrFree2 = L, yields " AND
                            // fchrFree1='Red' AND fchrFree2='L' " (extra spaces aside). Single
                            // quotes inside values are doubled.
                            sBatchFilter = string.Format(" {0} AND {1}='{2}' ", sBatchFilter, gCtrl.Name, gRefName.Replace("'", "''"));
                        }
                    }
                    else if (gCtrl.Name.ToLower() == "fchrbatchcode")
                    {
                        // The batch and date pickers are stored so they can be configured after
                        // the scan.
                        gCtrlStatus = gCtrl;
                    }
                    else if (gCtrl.Name.ToLower() == "fdtmproducedate")
                    {
                        gCtrlStatus1 = gCtrl;
                    }
                }

            }

            // Runs only when every enabled free item has a value, ProductManageType is on and the
            // line is not locked. The picker that was created disabled is now configured with the
            // item filter plus the free-item clauses, then enabled.
            if (gHasIDone && Tools.GetBoolSysPara("ProductManageType") && !blnHasIDone)
            {
                if (gLot)
                {
                    // The batch filter keeps the non-empty batch condition and appends the
                    // collected free-item clauses.
                    sBatchFilter = string.Format("fchrItemID='{0}' AND  ISNULL(fchrBatchCode,'') !='' {1}", ProductID, sBatchFilter);
                    if (gHasEffected)
                    {
                        sXML = string.Format("<Data><ShowIcon Value='true'/><Template Value='Ref_BatchCode'/><ParentCondition Value=\"{0}\"/></Data>", sBatchFilter);
                    }
                    else
                    {
                        sXML = string.Format("<Data><ShowIcon Value='true'/><Template Value='Ref_BatchCodeNoProduceDate'/><ParentCondition Value=\"{0}\"/></Data>", sBatchFilter);
                    }
                    gXML.LoadXml(sXML);
                    // InitControl and EnableControl are reached through reflection on the stored
                    // control.
                    t = gCtrlStatus.GetType();
                    t.InvokeMember("InitControl", System.Reflection.BindingFlags.InvokeMethod
                        , null, gCtrlStatus, new object[] { gXML.DocumentElement });
                    t.InvokeMember("EnableControl", System.Reflection.BindingFlags.SetProperty
                        , null, gCtrlStatus, new object[] { "True" });
                }
                else if (gHasEffected)
                {
                    // For the date-only case, the filter is just the item id plus the free-item
                    // clauses.
                    sBatchFilter = string.Format("fchrItemID='{0}'   {1}", ProductID, sBatchFilter);
                    sXML = string.Format("<Data><ShowIcon Value='true'/><Template Value='Ref_ProduceDate'/><ParentCondition Value=\"{0}\"/></Data>", sBatchFilter);
                    gXML.LoadXml(sXML);
                    t = gCtrlStatus1.GetType();
                    t.InvokeMember("InitControl", System.Reflection.BindingFlags.InvokeMethod
                        , null, gCtrlStatus1, new object[] { gXML.DocumentElement });
                    t.InvokeMember("EnableControl", System.Reflection.BindingFlags.SetProperty
                        , null, gCtrlStatus1, new object[] { "True" });
                }

            }
            #region 独立模式红字退货回写逻辑
            //独立模式下限制修改
            if (IsReferData)
            {
                // Lines from reference data leave only the buttons and the position picker
                // editable.
                foreach (Control ctrl in pnContainer.Controls)
                {
                    if (ctrl.Name != "btnOk" && ctrl.Name != "btnCal" && ctrl.Name != "fchrPosName" && ctrl.Name != "btnLeft" && ctrl.Name != "btnRight")
                    {
                        ctrl.Enabled = false;
                    }
                }
            }
            #endregion

            #region 独立电商订单
            if (IsECOrder)
            {
                foreach (Control ctrl in pnContainer.Controls)
                {
                    // E-commerce orders lock every control whose name contains "free" in any
                    // letter case, which covers the fchrFree pickers.
                    if (ctrl.Name.IndexOf("free", StringComparison.CurrentCultureIgnoreCase) != -1)
                    {
                        ctrl.Enabled = false;
                    }
                }
            }
            #endregion


            #region 处理货位呢缺失的问题
            if (itemData != null)
            {
                // The position picker becomes read-only when PresellState is 5 or more, or when
                // state 1 ships from a store other than the StoreId parameter, or when the voucher
                // has a DeliveryWHID. Because && binds tighter than ||, the DeliveryWHID test
                // stands on its own.
                if (this.PresellState >= 5 ||
                    (this.PresellState == 1 && !string.IsNullOrEmpty(itemData.ShipementStoreDefineID) && itemData.ShipementStoreDefineID != Tools.GetStringSysPara("StoreId") ||
                    !string.IsNullOrEmpty(formRetail.ModelRetailVouch.DeliveryWHID)))
                {
                    // refPos is null when no position picker was built, so there is then nothing
                    // to lock.
                    if (refPos != null)
                        refPos.EnableControl = "false";
                }
            }
            #endregion
            #region 电子称负值时商品列表中不允许操作
            // Everything except the buttons is locked when the quantity sign disagrees with the
            // sale state: negative while selling, or positive while not. A zero quantity never
            // triggers this.
            if ((UFIDA.Retail.Discount.ItemData.IsSaleState && Tools.GetDblColumnValue(ParentRow["flotQuantity"]) < 0)
                || (!UFIDA.Retail.Discount.ItemData.IsSaleState && Tools.GetDblColumnValue(ParentRow["flotQuantity"]) > 0))
            {
                foreach (Control ctrl in pnContainer.Controls)
                {
                    if (ctrl.Name != "btnOk" && ctrl.Name != "btnCal" && ctrl.Name != "btnLeft" && ctrl.Name != "btnRight")
                    {
                        //负值时商品列表中全部禁用
                        ctrl.Enabled = false;
                    }
                }
            }      
            #endregion
            #region 修改窗体样式
            // Outside touch-panel mode the form is centred vertically on the primary screen's
            // working area, and also horizontally when its X is 0. Example: a 1040-pixel-high area
            // with a 400-pixel form gives Y 320.
            if (!SysPara.GetBoolean("IsTouchPanel"))
            {
                if (this.Location.X != 0)
                {
                    this.Location = new System.Drawing.Point(this.Location.X, (Screen.PrimaryScreen.WorkingArea.Height - this.Height) / 2);
                }
                else
                {
                    this.Location = new System.Drawing.Point((Screen.PrimaryScreen.WorkingArea.Width - this.Width) / 2, (Screen.PrimaryScreen.WorkingArea.Height - this.Height) / 2);
                }
            }
            #endregion
            // A final 5-pixel padding is added after all other size changes.
            this.Height += 5;
            // This pairs with the SuspendLayout call at the start, so the container lays out its
            // new controls once here.
            this.pnContainer.ResumeLayout();
            this.ResumeLayout();
            return true;
        }
    }

}
