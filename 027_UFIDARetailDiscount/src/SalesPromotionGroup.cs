/*
 * Runs the "促销组合" step of retail checkout, in which a customer buys a set of items at set prices.
 * The first ItemDiscount overload reads the "促销组合" node of ModelDiscountInfo and acts as a switch.
 * It can cancel the group, or check with ExecuteDistinguish whether a group may start and then
 * open a selector to choose one. For a static group it also inserts the member rows at once. If
 * neither applies, it hands off to the ItemData overload, which validates and closes the open
 * group. The node's "促销组合ID", "是启用组合", "折扣状态" and "撤消折扣" attributes carry the state between calls:
 * the selector sets the ID and "是启用组合"=False, and closing or cancelling clears the ID and sets
 * "是启用组合" back to True.
 */
using System;
using System.Text;
using System.Xml;
using System.Data;
using System.IO;
using UFIDA.Retail.Components;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Data.SqlClient;
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// Implements IDiscount for promotion groups. It reads and writes the shared "促销组合" node and
    /// the sale's ItemData, and it shows message boxes and selector forms, so it must run on the UI
    /// thread.
    /// </summary>
    public class SalesPromotionGroup : IDiscount
    {
        private string promotionCode = string.Empty;
        private string addCode = string.Empty;
        /// <summary>
        /// Static, so one value is shared by every instance. The quick-query selector sets it to
        /// true when it ends with DialogResult.None and sets it back to false when it ends with OK.
        /// </summary>
        public static bool IsQueryNoData = false;
        /// <summary>
        /// Static and shared, like IsQueryNoData. Each selector method sets it to true after a
        /// group has been chosen and the item reference control has been pointed at that group's
        /// members.
        /// </summary>
        public static bool IsQueryData = false;
        #region  构造函数

        public SalesPromotionGroup()
        {
        }
        #endregion

        #region IDiscount 成员

        /// <summary>
        /// Entry point for one group action on the current item. It returns the result of the
        /// selection dialog, of cancelling, or of closing the group. The shared objMdlDisInfo is
        /// changed in place, so the next call sees the new state.
        /// </summary>
        public bool ItemDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {

            // "是启用组合" True means no group is open and a new one may be chosen. False means a group
            // was chosen on an earlier call and is still open.
            bool IsStartGroup = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "是启用组合"));
            bool IsCancelDiscount = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "撤消折扣"));
            // Cancelling comes first, so it is not blocked by the conflict checks in
            // ExecuteDistinguish.
            if (IsCancelDiscount)
            {
                return CancelDiscount(ref objModelItem, ref objMdlDisInfo);
            }

            // ExecuteDistinguish shows its own messages and may reset the node, so a false result
            // needs no further handling here.
            if (!ExecuteDistinguish(ref objModelItem, ref objMdlDisInfo))
            {
                return false;
            }
            if (IsStartGroup)
            {
                ItemData dgTempObj = objModelItem.ItemData;
                bool bl = false;
                // The quick path looks up a static group by code or add code. The full path lets
                // the user pick any group that is valid at the bill date.
                if (dgTempObj.IsQuikeQueryStaticPG)
                {

                    // Both selector methods write the chosen ID into objMdlDisInfo and may set
                    // dgTempObj.IsDynamic and ProGroupNum. The static block below reads all three.
                    bl = GetQuikeQueryStaticPGParam(ref objMdlDisInfo, ref  dgTempObj);
                }
                else
                {
                    bl = GetPromotionGroupDiscountParameter(ref objMdlDisInfo, ref  dgTempObj);
                }
                // Built from the assembly and type names at run time. It is used only to reapply
                // VIP discount to each inserted member row.
                DiscountCreate dc = System.Activator.CreateInstance("UFIDA.Retail.Discount", "UFIDA.Retail.Discount.DiscountCreate").Unwrap() as DiscountCreate;
                IDiscount obj = dc.CreateDiscount();

                // Only static groups insert their members here. A dynamic group is left open so
                // the cashier scans its items through the reference control.
                if (!dgTempObj.IsDynamic)
                {
                    try
                    {
                        XmlDocument doc = new XmlDocument();
                        #region Xml与填充SQL语句加载

                        string sTableName = "单据_零售单模板";
                        // The template file name comes from the "单据_零售单模板" entry. If the file is
                        // absent the document stays empty, so xnPopulateEvent below is null.
                        string sFilePath = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), Tools.GetTemplateFile(sTableName));
                        if (File.Exists(sFilePath))
                            doc.Load(sFilePath);

                        // Reads the ID that the selector just wrote. When the dialog was cancelled
                        // it is normally still empty and nothing is inserted.
                        string fchrPromotionID = objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID").ToString();
                        if (!string.IsNullOrEmpty(fchrPromotionID))
                        {

                            XmlNode xnPopulateEvent = doc.SelectSingleNode("Root/录入区/商品填充事件");
                            StringBuilder sbVouchsql = new StringBuilder();
                            sbVouchsql.Append("SELECT fchritemid AS 存货id,fchrbarcode AS 条码,fbitfree1 AS 启用自由项1,fbitfree2 AS 启用自由项2,fbitfree3 AS 启用自由项3,fbitfree4 AS 启用自由项4,fbitfree5 AS 启用自由项5,fbitfree6 AS 启用自由项6,fbitfree7 AS 启用自由项7,fbitfree8 AS 启用自由项8,fbitfree9 AS 启用自由项9,fbitfree10 AS 启用自由项10,fchritemcode AS 存货编码,fchritemname AS 存货名称,fchrunitname AS 计量单位,fchrlevel AS 药品等级,fchrproducingarea AS 产地," +
                                "fbitotc AS 是否非处方药,fintSerialNoLen AS 序列号长度,fbitbatch AS 是否批次管理,flotquoteprice AS 零售价,fbitserialno AS 是否序列号管理,fintvaliddays AS 有效天数,fbitspecial AS 是否特殊商品,fbitvalidday AS 是否有效期管理," +
                                "fchraddcode AS 助记码,flotrealprice AS 分摊价格,fchrPromotionID AS 促销ID,fbitFitWholeFavorable AS 是否适用整单折,fintTeamNum AS 成员项,fbitDiscount AS 是否适用折扣卡,ftinPromotionType AS 促销类型,ftinItemModel AS 商品模式,ftinCounterId AS 联营专柜ID," +
                                "isnull(fbitUse,0) AS 是否被引用,fchrSpec AS 规格型号,fchrItemCDef1 AS fchrItemCDef1,fchrItemCDef2 AS fchrItemCDef2,fchrItemCDef3 AS fchrItemCDef3,fchrItemCDef4 AS fchrItemCDef4,fchrItemCDef5 AS fchrItemCDef5,fchrItemCDef6 AS fchrItemCDef6,fchrItemCDef7 AS fchrItemCDef7,fchrItemCDef8 AS fchrItemCDef8,fchrItemCDef9 AS fchrItemCDef9,fchrItemCDef10 AS fchrItemCDef10," +
                                "fchrItemCDef11 AS fchrItemCDef11,fchrItemCDef12 AS fchrItemCDef12,fchrItemCDef13 AS fchrItemCDef13,fchrItemCDef14 AS fchrItemCDef14,fchrItemCDef15 AS fchrItemCDef15,fchrItemCDef16 AS fchrItemCDef16,fchrItemTypeName AS fchrItemTypeName,fchrItemType AS 商品类别编码, " +
                                " dbo.f_GetOutPosName(fchritemid) AS 货位名称,dbo.f_GetOutPosID(fchritemid) AS 货位ID," +
                                "fbitIsGiftToken,fintProcess,isnull(fbitVIP,0) AS 是否适用VIP卡,fbitIsStoredCard,fintBackRule,fbitInstantSale,fbitIngredient,fchrPrinterName,fchrTemplateName,0 AS fbitIsPrint,floatSaleTax,fbitInstantSale ");
                            // Members are ordered by team number, then item code, so the rows are
                            // inserted in that order. The ID goes through EscapeSql because it is
                            // placed inside quotes.
                            sbVouchsql.Append(string.Format(@"FROM ViewItemForPromotion WHERE fchrpromotionID='{0}' ORDER BY fintTeamNum,fchritemcode ", EscapeSql(fchrPromotionID)));

                            DataTable dt = new DataTable();
                            dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sbVouchsql.ToString());

                            #endregion 更新数据

                            // A group with no member rows inserts nothing, and the method still
                            // returns the dialog result in bl.
                            if (dt != null && dt.Rows.Count > 0)
                            {

                                // iRow starts at the index of the current last row and goes up by
                                // one for each insert, so each member is placed after the one
                                // before it.
                                int iRow = dgTempObj.Rows.Count - 1;
                                foreach (DataRow dr in dt.Rows)
                                {

                                    // InsertByRow fills the new row from the view row, using the
                                    // template's fill event node.
                                    ModelItem dgItem = dgTempObj.InsertByRow(iRow, dr, xnPopulateEvent);
                                    string sItemID = dgItem.ItemID;
                                    if (!fchrPromotionID.Equals(""))
                                    {
                                        string TeamNum = dgItem.TeamNum;
                                        // Gets the group price data for this item at this team
                                        // position. An empty table means no match was found or the
                                        // query failed.
                                        DataTable dtPGResult = GetPromotionGroupInfo(sItemID, fchrPromotionID, TeamNum);

                                        if (dtPGResult.Rows.Count <= 0)
                                        {
                                            // Returns false at once. Rows inserted on earlier
                                            // passes of this loop are not removed here.
                                            return false;
                                        }
                                        if (!dgTempObj.IsDynamic)
                                        {
                                            // Per-group quantity times the number of groups
                                            // entered in the input box. For example, 2 per group
                                            // with ProGroupNum 3 gives Quantity 6, and
                                            // AccountReceivable is QuotePrice × 6.
                                            dgItem.Quantity = Tools.GetDblColumnValue(dtPGResult.Rows[0]["fintQuantity"]) * dgTempObj.ProGroupNum;
                                            dgItem.AccountReceivable = dgItem.QuotePrice * dgItem.Quantity;
                                        }
                                        dgItem.ItemName = dtPGResult.Rows[0]["fchrItemName"].ToString();
                                        dgItem.PromotionGroupId = fchrPromotionID;
                                        dgItem.ItemRow["flotrealprice"] = dtPGResult.Rows[0]["flotrealprice"];
                                        dgItem.ItemRow["flotQuotePrice"] = dtPGResult.Rows[0]["flotQuotePrice"];
                                        // The group's flotQuotePrice becomes the promotion price,
                                        // the discounted unit price and the basis of
                                        // FactSellMoney. For example, 5 × 6 gives 30 against the
                                        // receivable at list price.
                                        dgItem.SalesPromotionPrice = Tools.GetDblColumnValue(dtPGResult.Rows[0]["flotQuotePrice"]);
                                        dgItem.DisUnitPrice = Tools.GetDblColumnValue(dtPGResult.Rows[0]["flotQuotePrice"]);
                                        dgItem.FactSellMoney = Tools.GetDblColumnValue(dtPGResult.Rows[0]["flotQuotePrice"]) * dgItem.Quantity;
                                        dgItem.Special = dtPGResult.Rows[0]["fbitSpecial"].ToString();
                                        dgItem.ItemRow["fbitDiscount"] = dtPGResult.Rows[0]["fbitDiscount"];
                                        dgItem.ItemRow["ftinPromotionType"] = dtPGResult.Rows[0]["ftinPromotionType"];
                                        dgItem.ItemRow["fintTeamNum"] = dtPGResult.Rows[0]["fintTeamNum"];
                                        // Applies only to a presale bill (PresellState 1) when
                                        // presale and in-shop processing are both on and the item
                                        // is marked fintProcess "1". The row then gets the
                                        // configured "ProMode", or a resource default if that is
                                        // empty.
                                        if (dgTempObj.PresellState == 1
                                            && Tools.GetBoolSysPara("IsPreSale")
                                            && Tools.GetBoolSysPara("IsProcessInShop")
                                            && dgTempObj.Columns.Contains("fintProcess") == true
                                                      && Tools.GetStringColumnValue(dgItem.ItemRow["fintProcess"]) == "1")//加工模式
                                        {
                                            if (SysPara.GetString("ProMode") != null && !SysPara.GetString("ProMode").Equals(""))
                                            {
                                                dgItem.ItemRow["fchrProMode"] = SysPara.GetString("ProMode");
                                            }
                                            else
                                            {
                                                dgItem.ItemRow["fchrProMode"] = UFIDA_Retail_Discount.RES_STR_INFO_0032;
                                            }

                                        }

                                        // If VIP discount is already active on the sale, the new
                                        // row is flagged "是新商品" and passed through the VIP
                                        // discount object, so it gets the same treatment as rows
                                        // that are already in the sale.
                                        if (Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态")))
                                        {
                                            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "是新商品", "True");
                                            objMdlDisInfo.DiscountName = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "名称"));
                                            obj.ItemDiscount(ref dgItem, ref objMdlDisInfo);

                                        }



                                    }
                                    // Links each inserted row to the sale's main retail voucher.
                                    dgItem.modelRetailVouch = dgTempObj.mainRetailVouch;
                                    iRow++;
                                }
                            }

                        }

                    }
                    catch (Exception ex)
                    {
                        // Any failure while loading or inserting is logged, and the call reports
                        // false instead of the dialog result.
                        Logger.Write("PromotionGroup" + ex.Message);
                        bl = false;
                    }
                }
                return bl;
            }

            else
            {
                ItemData objTempItemData = objModelItem.ItemData;
                // A group is open, so this call closes it through the ItemData overload, which
                // validates the whole sale against the group's rule.
                return this.ItemDiscount(ref objTempItemData, ref objMdlDisInfo);
            }
        }

        /// <summary>
        /// Returns the ViewItemForPromotion rows for one item, group and team number, read
        /// WITH(NOLOCK) on a new connection built from the "SysConn" parameter. An empty DataTable
        /// comes back when the query returns no tables or throws.
        /// </summary>
        private DataTable GetPromotionGroupInfo(string fchrItemID, string promotionGroupID, string fintTeamNum)
        {
            #region 获取促销商品信息
            SqlConnection Conn = new SqlConnection();
            Conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
            DataTable resultTb = new DataTable();
            // All three values are escaped because they go inside quoted literals. fintTeamNum is
            // compared as quoted text.
            String SQLString = string.Format("SELECT * FROM ViewItemForPromotion WITH(NOLOCK) WHERE fchrItemID='{0}' AND fchrPromotionID='{1}' AND fintTeamNum='{2}';", EscapeSql(fchrItemID), EscapeSql(promotionGroupID), EscapeSql(fintTeamNum));
            try
            {
                DataSet rtDs = SqlAccess.ExecuteDataset(Conn, CommandType.Text, SQLString);
                if (rtDs.Tables.Count > 0)
                {
                    resultTb = rtDs.Tables[0];
                }
            }
            catch
            {
                // Failures are swallowed, so the caller sees the same empty table as for "no
                // match".
                resultTb = new DataTable();
            }
            return resultTb;
            #endregion
        }
        #endregion

        #region Sale Promotion Group

        /// <summary>
        /// Closes the open group. It checks the sale's rows against the promotion rule, replaces
        /// the sale's table with the validated copy, and for dynamic groups resets the group rows
        /// to their real price. It then points the reference control back at plain barcode sale and
        /// marks the node ready for a new group.
        /// </summary>
        public bool ItemDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            // An empty sale has nothing to validate, so the user gets message "CXCH0007".
            if (objItemData.Count <= 0)
            {
                ItemData.MessageBox("促销组合", "CXCH0007");
                return false;
            }
            // ValidatePromotionRule works on a WinForms DataGrid, so a copy of the item table is
            // wrapped in a DataSet and bound to a throwaway grid. The live ItemData is changed
            // only when validation passes.
            DataGrid dgTempObj = new DataGrid();
            DataSet dst = new DataSet();
            dst.Tables.Add(objItemData.Copy());
            dgTempObj.DataSource = dst;
            // 折扣操作 表示
            string promotionID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID"));

            string strPromotionType = string.Empty;

            UFIDA.Retail.Promotion.Promotion objPromotion = new UFIDA.Retail.Promotion.Promotion();
            // Serial-number, saving-card, gift-token and ingredient tables on the sale's DataSet
            // are handed to the promotion object when they exist, so its rule check can see them.
            if (objItemData.DataSet != null && objItemData.DataSet.Tables.Contains("DTSerialNo"))
            {
                objPromotion.SerialNOTable = objItemData.DataSet.Tables["DTSerialNo"];
            }
            if (objItemData.DataSet != null && objItemData.DataSet.Tables.Contains("DTSavingCardNO"))
            {
                objPromotion.SavingCardNOTable = objItemData.DataSet.Tables["DTSavingCardNO"];
            }
            if (objItemData.DataSet != null && objItemData.DataSet.Tables.Contains("DTGiftToKenNO"))
            {
                objPromotion.GiftTokenNOTable = objItemData.DataSet.Tables["DTGiftToKenNO"];
            }
            if (objItemData.DataSet != null && objItemData.DataSet.Tables.Contains("RetailVouchIngredient"))
            {
                objPromotion.Ingredirent = objItemData.DataSet.Tables["RetailVouchIngredient"];
            }

            try
            {
                if (objPromotion.ValidatePromotionRule(promotionID, ref dgTempObj))
                {
                    // Whether the group is dynamic is read from the promotion table here, not from
                    // ItemData.IsDynamic. GetBoolColumnValue turns the scalar into the flag.
                    strPromotionType = "SELECT fbitIsDynamic FROM promotion WITH(NOLOCK) WHERE fchrPromotionID='" + EscapeSql(promotionID) + "'";
                    object valType = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strPromotionType);
                    bool isDynamicType = Tools.GetBoolColumnValue(valType);
                    // The grid's DataSource is read back after validation, because the rule check
                    // received the grid by ref and may have changed its data.
                    dst = (DataSet)dgTempObj.DataSource; //存放数组的地方				
                    objItemData.Table = (dst.Tables[0]);

                    ModelItem ItemData = new ModelItem();
                    // Walks backwards from the last row over rows with PromotionGroupType 0 and
                    // stops at the first such row that has no group ID. For rows A (no group), B
                    // and C (group): C and B are reset, then A stops the loop.
                    for (int i = objItemData.Count - 1; i >= 0; i--)
                    {
                        ItemData = objItemData[i];
                        if (ItemData.PromotionGroupType.Equals(0))
                        {
                            // A row that ends a group does not stop the walk, so the rows before
                            // it are still visited.
                            if (ItemData.IsEndPromotionGroup)
                            {
                                if (isDynamicType)
                                {
                                    // For a dynamic group every price field becomes RealPrice and
                                    // both money fields become price × quantity. For example,
                                    // RealPrice 8 × Quantity 3 gives 24, with DiscountRate 100 and
                                    // DiscountMoney 0.
                                    ItemData.SalesPromotionPrice = ItemData.DisUnitPrice = ItemData.QuotePrice = ItemData.RealPrice;
                                    ItemData.AccountReceivable = ItemData.FactSellMoney = ItemData.QuotePrice * ItemData.Quantity;
                                    ItemData.DiscountRate = 100;
                                    ItemData.DiscountMoney = 0;
                                    objItemData.Update(ItemData, i);
                                }
                            }
                            else
                            {
                                if (ItemData.PromotionGroupId.Equals(""))
                                {
                                    break;
                                }
                                if (isDynamicType)
                                {
                                    ItemData.SalesPromotionPrice = ItemData.DisUnitPrice = ItemData.QuotePrice = ItemData.RealPrice;
                                    ItemData.AccountReceivable = ItemData.FactSellMoney = ItemData.QuotePrice * ItemData.Quantity;
                                    ItemData.DiscountRate = 100;
                                    ItemData.DiscountMoney = 0;
                                    objItemData.Update(ItemData, i);
                                }
                            }
                        }

                    }

                    // Points the item reference back at the barcode sale template, limited to
                    // sellable items, so the next scan is an ordinary sale.
                    objItemData.RefControl.RefName = "";
                    objItemData.RefControl.BackText = "";
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<Data><ShowIcon Value='true'/><Template Value='Ref_BarCodeForSale'/><ParentCondition Value=' (fbitCanSale=1) '/></Data>");
                    objItemData.RefControl.InitControl(xmlDoc.DocumentElement);
                    objItemData.RefControl.ShowIcon = true;
                    objItemData.RefControl.ShowBtnClear = false;
                    objItemData.RefControl.Focus();


                    // Clears the ID and sets "是启用组合" True so the next call starts a new group.
                    // "折扣状态" stays True because the sale now holds group rows.
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "促销组合ID", "");
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "折扣状态", "True");
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "是启用组合", "True");
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "撤消折扣", "False");
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Errors from the rule check or the updates are shown to the cashier, and the
                // sale's table may already have been replaced.
                RetailMessageBox.Show(ex.Message, "错误", System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return false;
            }
            return true;
        }
        /// <summary>
        /// Gate run before any group starts. It rejects some presale states and conflicting
        /// discounts, and it handles the case where an ID is still set but the last group is
        /// finished. Every rejection returns false, and most of them show a message.
        /// </summary>
        public bool ExecuteDistinguish(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            ItemData objItemData = objModelItem.ItemData;
            // PresellState 3 and 4 give message "YD0019", and 5 and 6 give "YD0020".
            if (objItemData.PresellState == 4 || objItemData.PresellState == 3)
            {
                ItemData.MessageBox("预订", "YD0019");
                return false;
            }
            if (objItemData.PresellState == 5 || objItemData.PresellState == 6)
            {
                ItemData.MessageBox("预订", "YD0020");
                return false;
            }
            String promotionID = "";
            bool fbitTranslate = false;
            bool fbitSalePrice = false;
            bool fbitStoredCard = false;
            bool fbitStartGroup = true;
            fbitTranslate = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            fbitSalePrice = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣状态"));
            fbitStoredCard = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣状态"));
            fbitStartGroup = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "是启用组合"));
            promotionID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID"));
            bool bl = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            //销售状态
            if (!ItemData.IsSaleState)
            {
                ItemData.MessageBox("促销组合", "CXCH0009");
                return false;
            }
            //促销活动、现场折扣、折扣卡不能共存
            if (fbitTranslate)
            {
                SalesPromotion.AutoCancelSalePromotion(ref objItemData, ref objMdlDisInfo);
                return false;
            }
            //折扣卡中已经有了促销组合
            if (fbitStoredCard)
            {
                ItemData.MessageBox("促销组合", "CXCH0002");
                return false;
            }
            if (fbitSalePrice)
            {
                ItemData.MessageBox("促销组合", "CXCH0003");
                return false;
            }
            // "是启用组合" False with an empty ID is a state no group can come from, so it is rejected
            // with "CXCH0004".
            if (!fbitStartGroup && promotionID.Equals(""))
            {
                ItemData.MessageBox("促销组合", "CXCH0004");
                return false;
            }
            // An ID is still set but the sale is empty. If the user answers Yes to "CXCH0008", the
            // reference control and the node are reset so a fresh group can be chosen. Either way
            // this call returns false.
            if (!promotionID.Equals("") && objModelItem.ItemData.Count <= 0)
            {

                if (ItemData.MessageBox("促销组合", "CXCH0008").Equals(DialogResult.Yes))
                {
                    objModelItem.ItemData.RefControl.RefName = "";
                    objModelItem.ItemData.RefControl.BackText = "";
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<Data><ShowIcon Value='true'/><Template Value='Ref_BarCodeForSale'/><ParentCondition Value=' (fbitCanSale=1) '/></Data>");
                    objModelItem.ItemData.RefControl.InitControl(xmlDoc.DocumentElement);
                    objModelItem.ItemData.RefControl.ShowIcon = true;
                    objModelItem.ItemData.RefControl.ShowBtnClear = false;
                    objModelItem.ItemData.RefControl.Focus();

                    bool bl1 = false;
                    // This is the empty-sale branch, so no rows are found and "折扣状态" is always set
                    // to False here.
                    for (int i = 0; i < objModelItem.ItemData.Count; i++)
                    {
                        if (objModelItem.ItemData[i].IsPromotionGroup)
                        {
                            bl1 = true; break;
                        }
                    }
                    if (bl1)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "折扣状态", "True");
                    }
                    else
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "折扣状态", "False");
                    }
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "促销组合ID", "");
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "是启用组合", "True");

                }

                return false;
            }
            // An ID is set and the last row is outside any group or closes one, so the chosen
            // group has no open members. The same Yes prompt and reset apply.
            if (!promotionID.Equals("") && objModelItem.ItemData.Count > 0)
            {
                if (!objModelItem.ItemData[objModelItem.ItemData.Count - 1].IsPromotionGroup
                    || objModelItem.ItemData.IsEndPromotionGroup(objModelItem.ItemData.Count - 1))
                {
                    if (ItemData.MessageBox("促销组合", "CXCH0008").Equals(DialogResult.Yes))
                    {
                        objModelItem.ItemData.RefControl.RefName = "";
                        objModelItem.ItemData.RefControl.BackText = "";
                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.LoadXml("<Data><ShowIcon Value='true'/><Template Value='Ref_BarCodeForSale'/><ParentCondition Value=' (fbitCanSale=1) '/></Data>");
                        objModelItem.ItemData.RefControl.InitControl(xmlDoc.DocumentElement);
                        objModelItem.ItemData.RefControl.ShowIcon = true;
                        objModelItem.ItemData.RefControl.ShowBtnClear = false;
                        objModelItem.ItemData.RefControl.Focus();

                        bool bl1 = false;
                        // Scans the whole sale so "折扣状态" stays True if any row still belongs to a
                        // group.
                        for (int i = 0; i < objModelItem.ItemData.Count; i++)
                        {
                            if (objModelItem.ItemData[i].IsPromotionGroup)
                            {
                                bl1 = true; break;
                            }
                        }
                        if (bl1)
                        {
                            objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "折扣状态", "True");
                        }
                        else
                        {
                            objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "折扣状态", "False");
                        }
                        objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "促销组合ID", "");
                        objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "是启用组合", "True");

                    }

                    return false;

                }

            }
            // Final check on the group's free items before a new group may start.
            if (!objModelItem.ItemData.CheckPromotionGroupFreeSuccee())
            {
                return false;
            }

            return true;
        }
        #endregion

        #region GetParameter

        /// <summary>
        /// Full selector for a promotion group. It shows ref_Promotion (MustShowForm "1") for
        /// groups that are valid at the bill date and time, writes the chosen ID into the node with
        /// "是启用组合" False, and copies the group's code, name and dynamic flag into objItemData. For
        /// a static group it also asks how many sets to sell, and then limits item lookup to the
        /// group's members.
        /// </summary>
        private bool GetPromotionGroupDiscountParameter(ref ModelDiscountInfo objMdlDisInfo, ref ItemData objItemData)
        {
            String promotionId = "";
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml("<Data TemplateID='ref_Promotion'  PageSize='50'  PageNumber='1' KeyValue=''></Data>");
            xmlDoc.DocumentElement.SetAttribute("KeyValue", "");
            xmlDoc.DocumentElement.SetAttribute("MustShowForm", "1");
            // {0} is the bill date, checked against the start and end dates. {1} is the time of
            // day, which must fall in one of the PromotionPloyPeriod windows when fbitMultiPeriod
            // is set.
            String condition = @"'{0}' >= dbo.f_GetDateByDateTime(fdtmStartDate,0) AND 
                                               '{0}' <= dbo.f_GetDateByDateTime(fdtmInvalidDate,1) AND 
                                               (ISNULL(fbitMultiPeriod,0)=0 OR fchrPromotionID in (
	                                             SELECT fchrPromotionPloyID FROM PromotionPloyPeriod  WHERE 
	                                            (fdtmStartTime <= '{1}') AND 
	                                            (fdtmEndTime >= '{1}'))) ";
            condition = String.Format(condition, objItemData.RepairBillDate.ToString("yyyy-MM-dd"), objItemData.RepairBillDate.ToString("hh:mm:ss:fff"));
            xmlDoc.DocumentElement.SetAttribute("ParentCondition", condition);
            frmSelect frmSelectObj = new frmSelect(xmlDoc);
            // The selector's DialogResult and RowCount are read right after it is built. No
            // ShowDialog call is made here.
            if (frmSelectObj.DialogResult == DialogResult.OK)
            {
                if (frmSelectObj.RowCount >= 1)
                {
                    XmlDocument doc = new XmlDocument();
                    doc.LoadXml(frmSelectObj.ResultXml);
                    XmlElement xe = (XmlElement)doc.DocumentElement.SelectSingleNode("促销组合ID");
                    promotionId = xe.InnerText;
                    // A blank ID in the result counts as no choice, and the node is left
                    // unchanged.
                    if (promotionId.Trim().Equals(""))
                    {
                        frmSelectObj.Dispose();
                        return false;
                    }
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "促销组合ID", promotionId);
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "折扣状态", "True");
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "是启用组合", "False");
                    xe = (XmlElement)doc.DocumentElement.SelectSingleNode("促销组合编码");
                    objItemData.CurrentPromotionCode = xe.InnerText;
                    xe = (XmlElement)doc.DocumentElement.SelectSingleNode("促销组合名称");
                    objItemData.CurrentPromotionName = xe.InnerText;
                    xe = (XmlElement)doc.DocumentElement.SelectSingleNode("是否动态促销");
                    // Convert.ToBoolean accepts only "True" or "False" text in any case. Other
                    // text throws.
                    objItemData.IsDynamic = Convert.ToBoolean(xe.InnerText);
                    if (!objItemData.IsDynamic)
                    {
                        string ShellPath = global::System.Windows.Forms.Application.StartupPath;
                        string RetailReceiptAssemblyName = "UFIDA.Retail.RetailReceipt.dll";
                        string RetailReceiptInputBoxFormName = "UFIDA.Retail.RetailReceipt.frmInputBox";
                        StringBuilder inputSQL = new StringBuilder();
                        double minNum = 1.0;
                        double maxNum = 99999999999.0;
                        // The input box is loaded from the RetailReceipt assembly in the startup
                        // folder. Data goes through its Tag: the input XML goes in, and the
                        // entered value comes out.
                        System.Reflection.Assembly myDLL = System.Reflection.Assembly.LoadFile(ShellPath + "\\" + RetailReceiptAssemblyName);
                        //通过dll文件生成myObj对象
                        object myObj = myDLL.CreateInstance(RetailReceiptInputBoxFormName);
                        Form inputboxfrom = (Form)myObj;
                        StringBuilder sb = new StringBuilder();
                        sb.Append(UFIDA_Retail_Discount.RES_STR_INFO_0043);
                        sb.Append(" OldValue ='1' ");
                        sb.Append(" DataType ='n' ");
                        sb.Append(" Format ='" + SysPara.FormatQuantity() + "' ");
                        sb.Append(" MaxValue ='" + maxNum.ToString() + "' ");
                        // The input is limited to numbers from 1 to 99999999999 in the quantity
                        // format, starting at 1.
                        sb.Append(" MinValue ='" + minNum.ToString() + "' >");
                        sb.Append(" </Data>");
                        inputboxfrom.Tag = sb.ToString();
                        inputboxfrom.ShowDialog();
                        // If the box leaves Tag null or an empty string, ProGroupNum keeps the
                        // value it had before.
                        if (inputboxfrom.Tag != null && !inputboxfrom.Tag.Equals(""))
                        {
                            objItemData.ProGroupNum = Convert.ToDouble(inputboxfrom.Tag);
                        }
                    }

                    objItemData.RefControl.BackText = UFIDA_Retail_Discount.RES_STR_INFO_0031;
                    objItemData.RefControl.RefName = "";
                    // The item reference is limited to rows of Ref_ItemForPromotion for this
                    // promotion, so only its members can be scanned next.
                    String strRefXml = "<Data><ShowIcon Value=\"true\"/><Template Value=\"Ref_ItemForPromotion\"/><ParentCondition Value=\"fchrpromotionID='" + promotionId + "'\"/></Data>";
                    objItemData.RefControl.ShowIcon = true;
                    objItemData.RefControl.ShowBtnClear = false;
                    String sqlString = "SELECT fchrItemID FROM PromotionDetail WITH(NOLOCK) WHERE fchrPromotionID='" + EscapeSql(promotionId) + "'";
                    DataTable dtParame = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlString);
                    if (dtParame != null && dtParame.Rows.Count > 0)
                    {
                        condition = "";
                        // Builds an OR list of the group's item IDs and skips blank IDs. For I1
                        // and I2 it gives " (fchrItemID='I1' OR fchrItemID='I2')". With no detail
                        // rows LargessAreaSQL is left as it was.
                        foreach (DataRow dr in dtParame.Rows)
                        {
                            if (dr["fchrItemID"].ToString().Length > 0)
                            {
                                if (condition.Length > 0)
                                {
                                    condition = condition + " OR fchrItemID='" + dr["fchrItemID"] + "'";
                                }
                                else
                                {
                                    condition = "fchrItemID='" + dr["fchrItemID"] + "'";
                                }
                            }
                        }
                        if (condition.Length > 0)
                        {
                            condition = " (" + condition + ")";
                        }
                        objItemData.LargessAreaSQL = condition;
                    }
                    XmlDocument xmlRefDoc = new XmlDocument();

                    xmlRefDoc.LoadXml(strRefXml);
                    objItemData.RefControl.InitControl(xmlRefDoc.DocumentElement);
                    objItemData.RefControl.ShowBtnClear = false;
                    objItemData.RefControl.Focus();
                    IsQueryData = true;
                    frmSelectObj.Dispose();
                    return true;
                }
                else
                {
                    frmSelectObj.Dispose();
                    return false;
                }
            }
            else
            {
                frmSelectObj.Dispose();
                return false;
            }
        }
        /// <summary>
        /// Quick lookup of a static group by the code in GroupOrAddCode, with MustShowForm "0". It
        /// also filters on date, time period and fbitIsDynamic = 0. A match is handled the same way
        /// as in the full selector.
        /// </summary>
        private bool GetQuikeQueryStaticPGParam(ref ModelDiscountInfo objMdlDisInfo, ref ItemData objItemData)
        {

            string b1 = string.Empty;
            // The only caller in this file reaches this method when IsQuikeQueryStaticPG is true,
            // so b1 is "1" there.
            if (objItemData.IsQuikeQueryStaticPG)
            {
                b1 = "1"; //true
            }
            else
            {
                b1 = "0"; //false
            }
            String promotionId = "";
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml("<Data TemplateID='ref_Promotion'  PageSize='50'  PageNumber='1' KeyValue=''></Data>");
            xmlDoc.DocumentElement.SetAttribute("KeyValue", "");
            xmlDoc.DocumentElement.SetAttribute("MustShowForm", "0");
            xmlDoc.DocumentElement.SetAttribute("IsQuikeQueryPromotionGroup", b1);
            String condition = @"'{0}' >= dbo.f_GetDateByDateTime(fdtmStartDate,0) AND 
                                               '{0}' <= dbo.f_GetDateByDateTime(fdtmInvalidDate,1) and 
                                                fbitIsDynamic = 0 AND (fchrPromotionCode = '{2}' or fchrAddCode = '{3}') and
                                               (ISNULL(fbitMultiPeriod,0)=0 OR fchrPromotionID in (
	                                             SELECT fchrPromotionPloyID FROM PromotionPloyPeriod  WHERE 
	                                            (fdtmStartTime <= '{1}') AND 
	                                            (fdtmEndTime >= '{1}'))) ";
            // {2} and {3} both receive the same escaped GroupOrAddCode, which is matched against
            // either the promotion code or the add code.
            condition = String.Format(condition, objItemData.RepairBillDate.ToString("yyyy-MM-dd"), objItemData.RepairBillDate.ToString("hh:mm:ss:fff"), EscapeSql(objItemData.GroupOrAddCode), EscapeSql(objItemData.GroupOrAddCode));
            xmlDoc.DocumentElement.SetAttribute("ParentCondition", condition);
            frmSelect frmSelectObj = new frmSelect(xmlDoc);
            if (frmSelectObj.DialogResult == DialogResult.OK)
            {
                // Clears the shared no-data flag on a successful selection. Only the None outcome
                // below sets it.
                IsQueryNoData = false;
                if (frmSelectObj.RowCount >= 1)
                {
                    XmlDocument doc = new XmlDocument();
                    doc.LoadXml(frmSelectObj.ResultXml);
                    XmlElement xe = (XmlElement)doc.DocumentElement.SelectSingleNode("促销组合ID");
                    promotionId = xe.InnerText;
                    if (promotionId.Trim().Equals(""))
                    {
                        frmSelectObj.Dispose();
                        return false;
                    }
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "促销组合ID", promotionId);
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "折扣状态", "True");
                    objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "是启用组合", "False");
                    xe = (XmlElement)doc.DocumentElement.SelectSingleNode("促销组合编码");
                    objItemData.CurrentPromotionCode = xe.InnerText;
                    xe = (XmlElement)doc.DocumentElement.SelectSingleNode("促销组合名称");
                    objItemData.CurrentPromotionName = xe.InnerText;
                    xe = (XmlElement)doc.DocumentElement.SelectSingleNode("是否动态促销");
                    objItemData.IsDynamic = Convert.ToBoolean(xe.InnerText);
                    if (!objItemData.IsDynamic)
                    {
                        string ShellPath = global::System.Windows.Forms.Application.StartupPath;
                        string RetailReceiptAssemblyName = "UFIDA.Retail.RetailReceipt.dll";
                        string RetailReceiptInputBoxFormName = "UFIDA.Retail.RetailReceipt.frmInputBox";
                        StringBuilder inputSQL = new StringBuilder();
                        double minNum = 1.0;
                        double maxNum = 99999999999.0;
                        System.Reflection.Assembly myDLL = System.Reflection.Assembly.LoadFile(ShellPath + "\\" + RetailReceiptAssemblyName);
                        //通过dll文件生成myObj对象
                        object myObj = myDLL.CreateInstance(RetailReceiptInputBoxFormName);
                        Form inputboxfrom = (Form)myObj;
                        StringBuilder sb = new StringBuilder();
                        sb.Append(UFIDA_Retail_Discount.RES_STR_INFO_0043);
                        sb.Append(" OldValue ='1' ");
                        sb.Append(" DataType ='n' ");
                        sb.Append(" Format ='" + SysPara.FormatQuantity() + "' ");
                        sb.Append(" MaxValue ='" + maxNum.ToString() + "' ");
                        sb.Append(" MinValue ='" + minNum.ToString() + "' >");
                        sb.Append(" </Data>");
                        inputboxfrom.Tag = sb.ToString();
                        inputboxfrom.ShowDialog();
                        if (inputboxfrom.Tag != null && !inputboxfrom.Tag.Equals(""))
                        {
                            objItemData.ProGroupNum = Convert.ToDouble(inputboxfrom.Tag);
                        }
                    }

                    objItemData.RefControl.BackText = UFIDA_Retail_Discount.RES_STR_INFO_0031;
                    objItemData.RefControl.RefName = "";
                    String strRefXml = "<Data><ShowIcon Value=\"true\"/><Template Value=\"Ref_ItemForPromotion\"/><ParentCondition Value=\"fchrpromotionID='" + promotionId + "'\"/></Data>";
                    objItemData.RefControl.ShowIcon = true;
                    objItemData.RefControl.ShowBtnClear = false;
                    String sqlString = "SELECT fchrItemID FROM PromotionDetail WITH(NOLOCK) WHERE fchrPromotionID='" + EscapeSql(promotionId) + "'";
                    DataTable dtParame = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlString);
                    if (dtParame != null && dtParame.Rows.Count > 0)
                    {
                        condition = "";
                        foreach (DataRow dr in dtParame.Rows)
                        {
                            if (dr["fchrItemID"].ToString().Length > 0)
                            {
                                if (condition.Length > 0)
                                {
                                    condition = condition + " OR fchrItemID='" + dr["fchrItemID"] + "'";
                                }
                                else
                                {
                                    condition = "fchrItemID='" + dr["fchrItemID"] + "'";
                                }
                            }
                        }
                        if (condition.Length > 0)
                        {
                            condition = " (" + condition + ")";
                        }
                        objItemData.LargessAreaSQL = condition;
                    }
                    XmlDocument xmlRefDoc = new XmlDocument();

                    xmlRefDoc.LoadXml(strRefXml);
                    objItemData.RefControl.InitControl(xmlRefDoc.DocumentElement);
                    objItemData.RefControl.ShowBtnClear = false;
                    objItemData.RefControl.Focus();
                    IsQueryData = true;
                    frmSelectObj.Dispose();
                    return true;
                }
                else
                {
                    frmSelectObj.Dispose();
                    return false;
                }
            }
            else if (frmSelectObj.DialogResult == DialogResult.None)
            {
                // DialogResult.None sets the static IsQueryNoData flag so callers can tell this
                // outcome apart from a cancel.
                IsQueryNoData = true; frmSelectObj.Dispose();
                return false;
            }
            else
            {
                frmSelectObj.Dispose();
                return false;
            }
        }
        #endregion

        #region functions

        /// <summary>
        /// Removes every row that has a non-empty fchrPromotionID, across all groups in the sale.
        /// It then resets the node to no group: ID cleared, "折扣状态" False, "是启用组合" True and "撤消折扣"
        /// False. It always returns true.
        /// </summary>
        public bool CancelDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            ModelItem dgItemTemp = new ModelItem();
            // The filter runs on a copy, so deleting rows from the live ItemData does not change
            // the list being looped over.
            DataTable objItemtable = objItemData.Copy();
            DataView dataView = objItemtable.DefaultView;
            String BarRow = "";
            dataView.RowFilter = "fchrPromotionID<>''";
            objItemtable = dataView.ToTable();
            for (int i = 0; i < objItemtable.Rows.Count; i++)
            {
                // Each matching row is deleted by its Guid column, and Delete finds the live row
                // by that value.
                BarRow = objItemtable.Rows[i]["Guid"].ToString();
                objItemData.Delete(BarRow);
            }
            objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "促销组合ID", "");
            objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "折扣状态", "False");
            objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "是启用组合", "True");
            objMdlDisInfo.SetDisNodeAttributeValue("促销组合", "撤消折扣", "False");
            return true;
        }
        /// <summary>
        /// ModelItem wrapper used by the cancel branch of ItemDiscount. It takes the sale's
        /// ItemData and passes it on.
        /// </summary>
        public bool CancelDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            ItemData objItemData = objModelItem.ItemData;

            return CancelDiscount(ref  objItemData, ref objMdlDisInfo);
        }

        /// <summary>
        /// Doubles single quotes for values placed inside quoted SQL literals, so O'Neil becomes
        /// O''Neil. A null value becomes the empty string.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? string.Empty : value.Replace("'", "''");
        }
        #endregion


    }
}
