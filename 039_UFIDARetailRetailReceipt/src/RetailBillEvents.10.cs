/*
 * Holds the return checks and two cashier commands for the retail receipt form: credit sale and
 * paying with VIP points. The private helpers check a return against the original bill: card
 * balances fetched online, and whether every row is selected when the original bill was paid with
 * a flagged payment type, used a promotion, or was an exchange bill. OweCustomer and
 * DoSaleByVipPoint each run a chain of guards that show a message and return early. They then
 * change the voucher, discount and item state on the shared objFormRetail. That state includes
 * ItemData, whose ModelItem objects are matched to DataTable rows by row index.
 */
using System;
using System.Data;
using System.Xml;
using System.Windows.Forms;

using UFIDA.Retail.RetailReceipt;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    // 销售单的各种内部程序

    public partial class RetailBillEvents
    {
        #region 退货时,联网判断卡余额减少和将卡余额赋值
        /// <summary>
        /// 判断退货时储值卡是否满足要求
        /// 如果线上查询中找不到卡则返回错误
        /// 如果线上的卡余额与RetailVochDetail中原单的退货金额不等，则返回错误
        /// </summary>
        /// <param name="drRetailVouchDetail"></param>
        /// <param name="dtSavingCard"></param>
        /// <param name="errorString">出现错误时，错误信息</param>
        /// <returns></returns>
        private bool OnLineUpdateCardAmount(DataRow drRetailVouchDetail, ref DataTable dtSavingCard,ref string errorString )
        {
            // Stays null when dtSavingCard is null or empty; in that case nothing is checked and
            // the method returns true with errorString cleared.
            DataTable dtOnLineCard = null;

            //保存当前商品名和零售价
            string fchrItemName = "";
            // The item name is used only in the mismatch message. The quote price is the value
            // each card's online balance must equal.
            double flotQuotePrice = 0;
            fchrItemName = Tools.GetStringColumnValue(drRetailVouchDetail["fchrItemName"]);
            flotQuotePrice = Tools.GetDblColumnValue(drRetailVouchDetail["flotQuotePrice"]);
            // Cleared first because MulCardQuery reports failure by leaving text in this same
            // string, which is tested right after the query.
            errorString ="";
            if (dtSavingCard != null && dtSavingCard.Rows.Count > 0)
            {

                // The columns are added only when missing, so calling again with the same table
                // does not throw on a duplicate column name; flotAmount must exist before the
                // balance is written below.
                if (!dtSavingCard.Columns.Contains("flotAmount"))
                {
                    dtSavingCard.Columns.Add("flotAmount", typeof(double));
                }
                if (!dtSavingCard.Columns.Contains("fchrErrorInfo"))
                {
                    dtSavingCard.Columns.Add("fchrErrorInfo",typeof(string));
                }
                // Looks up all cards in one call, using the card numbers held in the fchrSCNO
                // column.
                dtOnLineCard = CardOnLineHelper.MulCardQuery(dtSavingCard, "fchrSCNO",ref errorString);
              
                //判断查询是否出错
                if (errorString!="")
                {
                    return false;
                }

                //判断查询结果是否有结果返回
                if (dtOnLineCard == null || dtOnLineCard.Rows.Count < 1)
                {
                    //查询对象未找到
                    errorString = "原单退货时，在线取卡信息出错！";
                    return false;
                }
               
                // Reset again so the per-card loop starts from an empty message.
                errorString = "";
                //判断退货时储值卡中卡的余额和原零售单中卡中的余额是否相同
                foreach (DataRow r in dtOnLineCard.Rows)
                {
                    // Finds the local rows for each card returned online by matching the card
                    // code. A code with no local row gives an empty array, so nothing is checked
                    // for that card.
                    DataRow[] rows = dtSavingCard.Select("fchrSCNO='" + r["fchrStoredCardCode"].ToString() + "'");

                    foreach (DataRow drow in rows)
                    {
                        // Exact double comparison: an online balance of 100 with a quote price of
                        // 100 passes, while 99.99 fails. The first mismatch returns false, and
                        // rows already handled keep the balance written to them.
                        if (Tools.GetDblColumnValue(r["flotAmount"]) == flotQuotePrice)
                        {
                            // 将卡余额赋值
                            drow["flotAmount"] = Tools.GetDblColumnValue(r["flotAmount"]);
                        }
                        else
                        {
                            errorString = string.Format("商品【{0}】卡号{1}的卡余额与原单零售价不一致！", fchrItemName, r["fchrStoredCardCode"].ToString());
                            return false;
                        }
                    }
                }
                // Commits the balance writes so the rows read as unchanged to later change
                // tracking on this table.
                dtSavingCard.AcceptChanges();
            }
            return true;
        }
        #endregion

        #region 退货时，对微信付款的验证
        /// <summary>
        /// 判断退货时是否验证微信付款
        /// 如果原单中有商品使用微信付款，则必须原单上的所有商品才能退货
        /// </summary>
        /// <returns></returns>
        private bool ValidateRetailForWXPay(DataTable dtTable, ref bool isExistWXPay)
        {
            //select列名
            string selectColumnName = ApplicationConstraints.SelectColumnName;
            // Reads the voucher id from the first row, so dtTable must hold at least one row or
            // indexing Rows[0] throws.
            string fchrRetailVouchID = Tools.GetStringColumnValue(dtTable.Rows[0]["fchrRetailVouchID"]);

            // Looks for any settlement line on the gathering voucher of this retail voucher whose
            // settle style is flagged fbitWXPay or fbitPaypal. Single quotes in the id are doubled
            // so it stays one SQL literal.
            string strSqlExistWXPay = string.Format("SELECT 1 FROM SettleStyle WITH(NOLOCK) INNER JOIN GatheringVouchDetail  WITH(NOLOCK) ON SettleStyle.fchrSettleID=GatheringVouchDetail.fchrSettleID WHERE (SettleStyle.fbitWXPay=1 OR SettleStyle.fbitPaypal=1) AND GatheringVouchDetail.fchrGatheringVouchID = (SELECT TOP 1 fchrGatheringVouchID FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID = '{0}')", fchrRetailVouchID.Replace("'", "''"));
            // ExecuteScalar returns the first column of the first row, or null when the query
            // returns no rows, so a non-empty result means such a payment exists.
            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSqlExistWXPay);
            if (o != null && Tools.GetStringColumnValue(o).Length > 0)
            {
                // The flag is only ever set here and never cleared, so the caller must initialise
                // it to false.
                isExistWXPay = true;
                // ISNULL makes an unset selection count as 0, so only rows ticked with 1 are
                // counted.
                String expression = string.Format("ISNULL({0},0)=1", selectColumnName);

                DataRow[] drWXPays = dtTable.Select(expression);
                // Passes only when every row is selected. For example, three rows with two
                // selected give 2 ≠ 3, so the method returns false.
                if (drWXPays != null && drWXPays.Length == dtTable.Rows.Count)
                {
                    return true;
                }
                return false;
            }
            // When no such payment is found, any selection passes.
            return true;
        }
        #endregion

        #region 退货时，对促销活动的验证
        /// <summary>
        /// 判断退货时是否验证促销和POS兑换
        /// 如果原单中有商品使用促销活动，则必须原单上的所有商品才能退货
        /// </summary>
        /// <returns></returns>
        private bool ValidateRetailForPromotion(DataTable dtTable)
        {
            //select列名
            string selectColumnName = ApplicationConstraints.SelectColumnName;
            // The check runs only when both the promotion column and the selection column exist;
            // otherwise the return is allowed.
            if (dtTable.Columns.IndexOf("fchrPromotionID") != -1 && dtTable.Columns.IndexOf(selectColumnName) != -1)
            {
                // Collects the rows that belong to a promotion but are not selected for return.
                string expression = string.Format("fchrPromotionID IS NOT NULL AND ISNULL({0},0)=0", selectColumnName);
                DataRow[] drPromotionIDs = dtTable.Select(expression);
                //如果没有参加POS兑换，则直接返回
                if (drPromotionIDs.Length == 0)
                {
                    return true;
                }

                // Rejects a partial selection within one promotion. With rows A (selected) and B
                // (unselected) in promotion P, B's loop finds A and returns false. If both are
                // unselected or both are selected, nothing matches and the method returns true.
                foreach (DataRow drPromotion in drPromotionIDs)
                {
                    string fchrPromotionID = Tools.GetStringColumnValue(drPromotion["fchrPromotionID"]);
                    // The promotion id is placed into the filter as-is.
                    expression = string.Format("fchrPromotionID = '{0}' AND {1}=1", fchrPromotionID, selectColumnName);
                    if (dtTable.Select(expression).Length > 0)
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        #endregion

        #region 退货时，对换货的验证
        /// <summary>
        /// 判断退货时是否验证换货
        /// 如果原单中有商品参加了换货，则必须全单换货
        /// </summary>
        /// <returns></returns>
        private bool ValidateRetailForChangeNo(DataTable dtTable)
        {
            //select列名
            string selectColumnName = ApplicationConstraints.SelectColumnName;
            //是否是换货单
            if (dtTable.Columns.IndexOf("fbitChangeNo") != -1 && dtTable.Columns.IndexOf(selectColumnName) != -1 && Tools.GetBoolColumnValue(dtTable.Rows[0]["fbitChangeNo"]))
            {
                // fbitChangeNo is read only from the first row, so the table must have at least
                // one row once both columns exist. Any unselected row then means the exchange bill
                // is not being returned whole.
                string expression = string.Format("ISNULL({0},0)=0", selectColumnName);
                DataRow[] drOrigins = dtTable.Select(expression);
                // One unselected row is enough to reject, for example 4 rows with 3 selected.
                if (drOrigins.Length > 0)
                {
                    return false;
                }
            }
            return true;
        }

        #endregion

        #region 退货时，对领用类二次付款（电商礼品劵,礼品劵付款,平台第三方领用类）

        /// <summary>
        /// 退货时，验证领用类付款
        /// </summary>
        /// <param name="dtTable"></param>
        /// <param name="isExistGiftToken">原单是否存在电商礼品卡</param>
        /// <returns></returns>
        private bool ValidateRetailForGiftToken(DataTable dtTable, ref bool isExistGiftToken)
        {
            //select列名
            string selectColumnName = ApplicationConstraints.SelectColumnName;
            // The same shape as the WeChat check, but it tests fbitIsGiftToken settle styles. The
            // voucher id again comes from Rows[0], so an empty table throws.
            string fchrRetailVouchID = Tools.GetStringColumnValue(dtTable.Rows[0]["fchrRetailVouchID"]);

            string strSqlExistGiftToken = string.Format("SELECT 1 FROM SettleStyle WITH(NOLOCK) INNER JOIN GatheringVouchDetail  WITH(NOLOCK) ON SettleStyle.fchrSettleID=GatheringVouchDetail.fchrSettleID WHERE (SettleStyle.fbitIsGiftToken=1) AND GatheringVouchDetail.fchrGatheringVouchID = (SELECT TOP 1 fchrGatheringVouchID FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID = '{0}')", fchrRetailVouchID.Replace("'", "''"));
            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSqlExistGiftToken);
            if (o != null && Tools.GetStringColumnValue(o).Length > 0)
            {
                // Set only to true here; the caller supplies the false default.
                isExistGiftToken = true;
                String expression = string.Format("ISNULL({0},0)=1", selectColumnName);

                DataRow[] drWXPays = dtTable.Select(expression);
                // All rows must be selected when the original bill was paid with a gift-token
                // style.
                if (drWXPays != null && drWXPays.Length == dtTable.Rows.Count)
                {
                    return true;
                }
                return false;
            }
            return true;
        }
        #endregion
     

       // 场景方法：不走销售模式时，不允许进行赊销 一些促销活动在检查及提示方面用到了
        private bool PassItemCheck()
        {
            // Any current item whose ftinItemModel is 0 blocks the credit sale, so one such row
            // among many is enough to fail.
            DataRow[] rows = ((DataTable)objFormRetail.ItemData).Select("ftinItemModel = " + "0"); // 该类型的商品不能进行赊销
            if (rows != null && rows.Length > 0)
            {
                return false;
            }

            return true;
        }

        public void OweCustomer()
        {
            // The guards below each show a message and return before the voucher is touched, so
            // their order decides which message a cashier sees first.
            if (!PassItemCheck())
            {
               RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0184);
               
                return;
            }
            
            //积分抵款超过时间顺延到设定的日期也不可以做积分抵款，如果对应的销售单存在积分抵款的部分则不允许这样操作
            if (IsPointPayExecuted())
            {
                // A bill that already carries a point payment cannot be switched to credit.
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0009");
                return;
            }

            if (objFormRetail.isSaleBack) //若为退货，不允许赊销
            {
               RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0185);
               
                return;
            }
           
          
   
            #region 预购不能赊销
            // Substring test against "3,4": state 3 or 4 is found and rejected with one message,
            // and 5 or 6 is caught by the next test with another.
            string presellState = "3,4";
            if (presellState.IndexOf(objFormRetail.ItemData.PresellState.ToString()) != -1)
            {
               RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0186);
                
                return;
            }
            presellState = "5,6";
            if (presellState.IndexOf(objFormRetail.ItemData.PresellState.ToString()) != -1)
            {
               RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0187);
                
                return;
            }
            #endregion
            
            #region 在送货出来下赊销的情况进行提示
            // The message code depends on the current return type: SSKH0003 for Integrate,
            // SSKH0001 otherwise.
            if (this.objFormRetail.PickUpSelfDoing)
            {
                if (UFIDA.Retail.Discount.ItemData.CurReturnType == UFIDA.Retail.Discount.ReturnType.Integrate)
                    UFIDA.Retail.Discount.ItemData.MessageBox("赊销客户", "SSKH0003");
                else
                    UFIDA.Retail.Discount.ItemData.MessageBox("赊销客户", "SSKH0001");

                return;
            }

            // A positive presell type or a center delivery of 1 also blocks credit, each with its
            // own resource message.
            if (objFormRetail.ModelRetailVouch.PreSellType > 0)
            {
               RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0188);
                
                return;
            }
            if (objFormRetail.ModelRetailVouch.CenterDelivery == 1)
            {
               RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0189);
                
                return;
            }
            #endregion

            #region 换货不允许赊销
            if (objFormRetail.ChangeNoDoing)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("赊销客户", "SSKH0002");
                return;
            }
            #endregion

            // The VIP id comes from the VipConsumerID attribute of the "VIP折扣" discount node.
            VipCustomer vc = new VipCustomer();
            vc.VipID = objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("VIP折扣", "VipConsumerID").ToString();
            OweCustomer owe;

            #region 通过Vip信息查找对应的赊销客户信息

            // When no credit customer is set yet and a VIP is present, the credit customer bound
            // to that VIP is used directly.
            if (!objFormRetail.ModelRetailVouch.HasOweCustomer && !string.IsNullOrEmpty(vc.VipID))
            {
                owe = BusinessHelper.GetOweCustomerByVip(vc);
                if (owe != null)
                {
                    //找到赊销客户信息，并赋值
                    objFormRetail.ModelRetailVouch.oweCustomer = owe;
                    // This early return also skips SetBillHead and ShowCursorLocation at the end
                    // of the method.
                    return;
                }
            }

            #endregion

            #region 呼出选择赊销信息的窗口

            XmlDocument xmlDoc = new XmlDocument();
            // Builds the request for the selection form: the reference template, page size 50,
            // first page, and a key value filled in below.
            xmlDoc.LoadXml("<Data TemplateID='Ref_OweCustomer'  PageSize='50'  PageNumber='1' KeyValue=''></Data>");
            // Pre-fills the search key with the current credit customer's name when one is already
            // set.
            xmlDoc.DocumentElement.SetAttribute("KeyValue", !objFormRetail.ModelRetailVouch.HasOweCustomer ? "" : ((OweCustomer)objFormRetail.ModelRetailVouch.oweCustomer).OCTName);
            xmlDoc.DocumentElement.SetAttribute("MustShowForm", "1");
            // MustShowForm forces the form to appear, and the parent condition leaves out
            // customers whose fbitNoUsed is 1.
            xmlDoc.DocumentElement.SetAttribute("ParentCondition", "ISNULL(fbitNoUsed,0)=0");
            // DialogResult is read straight after construction; there is no ShowDialog call here.
            UFIDA.Retail.Components.frmSelect f = new UFIDA.Retail.Components.frmSelect(xmlDoc);
            // A choice is applied only when it is confirmed, not empty, and different from the
            // current customer, so picking the same customer again changes nothing.
            if (f.DialogResult == DialogResult.OK && ((OweCustomer)objFormRetail.ModelRetailVouch.oweCustomer).OweCustID != f.RefID && !string.IsNullOrEmpty(f.RefID))
            {
                objFormRetail.ModelRetailVouch.oweCustomer.OweCustID = f.RefID;
                objFormRetail.ModelRetailVouch.oweCustomer.OCTCode = f.RefNo;
                objFormRetail.ModelRetailVouch.oweCustomer.OCTName = f.RefName;
                objFormRetail.ModelRetailVouch.IsOwe = 1;

                // Presell states 1 and 2 also take the delivery address and contact from the
                // chosen customer and lock the voucher.
                if (objFormRetail.ItemData.PresellState == 1 || objFormRetail.ItemData.PresellState == 2)   //如果是预售小票
                {
                    objFormRetail.ModelRetailVouch.CanModify = 0;
                    if (objFormRetail.ModelRetailVouch.oweCustomer.OweCustID != null && !objFormRetail.ModelRetailVouch.oweCustomer.OweCustID.Equals(""))
                    {
                        // Reads the chosen customer's address and contact; the id's quotes are
                        // doubled for the SQL literal.
                        string strSql = string.Format("SELECT fchrAddress,fchrLinkman FROM OweCustomer oc WITH(NOLOCK) WHERE oc.fchrOweCustID='{0}'", objFormRetail.ModelRetailVouch.oweCustomer.OweCustID.Replace("'", "''"));
                        DataTable dt = Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                        if (dt != null && dt.Rows.Count > 0)
                        {
                            // The address is overwritten when it is empty or when its type is 1 or
                            // 2, and the type is then set to 2. A later change of customer
                            // therefore replaces an address that came from an earlier customer.
                            if (objFormRetail.ModelRetailVouch.DELIVERADD == null || objFormRetail.ModelRetailVouch.DELIVERADD.Equals("") ||
                                objFormRetail.ModelRetailVouch.PreSellDeliverType == 1 || objFormRetail.ModelRetailVouch.PreSellDeliverType == 2)
                            {
                                objFormRetail.ModelRetailVouch.DELIVERADD = dt.Rows[0]["fchrAddress"].ToString();
                                objFormRetail.ModelRetailVouch.PreSellDeliverType = 2;
                            }
                            // The contact person follows the same rule as the address, using its
                            // own type field.
                            if (objFormRetail.ModelRetailVouch.CUSPERSON == null || objFormRetail.ModelRetailVouch.CUSPERSON.Equals("") ||
                                objFormRetail.ModelRetailVouch.PreSellCusPersonType == 1 || objFormRetail.ModelRetailVouch.PreSellCusPersonType == 2)
                            {
                                objFormRetail.ModelRetailVouch.CUSPERSON = dt.Rows[0]["fchrLinkman"].ToString();
                                objFormRetail.ModelRetailVouch.PreSellCusPersonType = 2;
                            }
                        }
                    }
                }

                // Parsing the result XML is best effort: any failure is swallowed, and the id,
                // code and name already copied stay in place.
                try
                {
                    xmlDoc.LoadXml(f.ResultXml);

                    //是否控制信用额度
                    XmlNode n = xmlDoc.DocumentElement.SelectSingleNode("是否控制信用额度");
                    // Elements with these Chinese names supply the credit-control flag and the
                    // customer row id; a missing element leaves the current value unchanged.
                    if (n != null)
                        objFormRetail.ModelRetailVouch.oweCustomer.IsControl = Tools.GetBoolColumnValue(n.InnerText);

                    //赊销客户行ID
                    n = xmlDoc.DocumentElement.SelectSingleNode("赊销客户行ID");
                    if (n != null)
                        objFormRetail.ModelRetailVouch.oweCustomer.OCTID = Tools.GetStringColumnValue(n.InnerText);
                }
                catch
                {
                }

                //查找该赊销客户是否设定了对几会员做赊销
                vipCustomer = BusinessHelper.GetVipByOweCustomer((OweCustomer)objFormRetail.ModelRetailVouch.oweCustomer, objFormRetail.ItemData.RepairBillDate);

                // The VIP linked to the credit customer, as of the repair bill date, is applied
                // only when the discount info has no VIP yet.
                if (vipCustomer != null && !string.IsNullOrEmpty(vipCustomer.VipID) && !objFormRetail.ModelDisInfo.HasVipCustomer)
                {
                    // These markers are set only for the duration of the VIP discount call below
                    // and are reset right after it.
                    OwerVipID = vipCustomer.VipID;
                    objFormRetail.ModelDisInfo.SetVipCustomer(vipCustomer.VipCode);
                    objFormRetail.ModelDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipFromOwe", "1");
                    objFormRetail.ModelDisInfo.VipIDFromOweCustomer = vipCustomer.VipID;

                    if (!string.IsNullOrEmpty(vipCustomer.VipID) && string.IsNullOrEmpty(this.FormRetail.VIPCustNameLab.Value))
                    {
                        FormRetail.vipSearchCode = vipCustomer.VipName;
                        // Removing the handler before adding it keeps a single VipConfirmBtn
                        // subscription however often this runs.
                        VIPDiscount.DealVipParamHandle -= new VIPDiscount.DealVipParamDelegate(this.FormRetail.VipConfirmBtn);
                        VIPDiscount.DealVipParamHandle += new VIPDiscount.DealVipParamDelegate(this.FormRetail.VipConfirmBtn);
                        ItemDiscount("VIPDiscount");
                    }

                    // Clears the temporary markers once ItemDiscount has run.
                    OwerVipID = "";
                    objFormRetail.ModelDisInfo.VipIDFromOweCustomer = "";
                    objFormRetail.ModelDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipFromOwe", "0");
                }

                // Once a customer is applied, the voucher becomes non-modifiable whether or not a
                // VIP was found.
                objFormRetail.ModelRetailVouch.CanModify = 0;
            }
            xmlDoc = null;
            // Refreshes the bill header and the cursor even when the dialog was cancelled.
            objFormRetail.SetBillHead(false);

            this.FormRetail.ShowCursorLocation(true, true);
            #endregion
        }

        /// <summary>
        /// 积分抵扣
        /// </summary>
        public void DoSaleByVipPoint()
        {
            // Exchange bills and pick-up flows are refused first; in pick-up the message depends
            // on the return type.
            if (objFormRetail.ModelRetailVouch.IsChangeNo == 1)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0015");
                return;
            }
            if (objFormRetail.PickUpSelfDoing)
            {
                if (UFIDA.Retail.Discount.ItemData.CurReturnType == UFIDA.Retail.Discount.ReturnType.Integrate)
                {
                    UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0017");
                    return;
                }
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0016");
                return;
            }

            // Filled by CheckFreeSuccee through ref; its value is not used afterwards in this
            // method.
            int cnt = -1;
            // 此处写这个，是为了解决积分兑换如果第二次再沙，吧第一次的删除掉
            string cs = "";
            // Earlier failed online point records are cancelled before a new point payment; any
            // message returned in cs aborts.
            UFIDA.Retail.Utility.CursorHelper.SetCursorWaiting();
            VIPOnlineOperater.CancelFailedRecord(ref cs);
            UFIDA.Retail.Utility.CursorHelper.RestoreCursor();
            if (!string.IsNullOrEmpty(cs))
            {
               RetailMessageBox.ShowError(cs);
                return;
            }
            #region 判断积分抵扣是否被特殊促销所限制

            // Builds a quoted, comma-separated list of promotion group ids, and k counts the ids
            // added. Rows in groups A, B, A give "'A','B'" with k = 2. An id whose text already
            // appears in the list is skipped.
            string promotionGroupIDs = "";
            int k = 0;
            for (int i = 0; i < objFormRetail.ItemData.Count; i++)
            {
                UFIDA.Retail.Discount.ModelItem item = objFormRetail.ItemData[i];
                if (!item.PromotionGroupId.Equals("") && promotionGroupIDs.IndexOf(item.PromotionGroupId) == -1)
                {
                    if (promotionGroupIDs.Equals(""))
                    {
                        promotionGroupIDs += "'" + item.PromotionGroupId.Replace("'", "''") + "'";
                        k++;
                    }
                    else
                    {
                        promotionGroupIDs += ",'" + item.PromotionGroupId.Replace("'", "''") + "'";
                        k++;
                    }
                }
            }
            if (!promotionGroupIDs.Equals(""))
            {
                // Adds up fbitAllowPointPay over the listed promotions. If the sum differs from k,
                // for example 2 groups with a sum of 1, at least one group does not count as
                // allowing points.
                string strCmd = string.Format(@"SELECT SUM(Convert( DECIMAL, fbitAllowPointPay)) FROM Promotion p WHERE p.fchrPromotionID in({0})", promotionGroupIDs);
                object counts = Retail.Utility.SqlAccess.ExecuteScalar(Retail.Common.SysPara.ConnectionString, CommandType.Text, strCmd);
                if (counts != null && Convert.ToInt16(counts) != k)
                {
                    // Fetches the name of one promotion that disallows point pay to show in the
                    // message.
                    strCmd = string.Format("select top 1 fchrPromotionName from Promotion p where fbitAllowPointPay=0 and  p.fchrPromotionID in ({0})", promotionGroupIDs);
                    counts = Retail.Utility.SqlAccess.ExecuteScalar(Retail.Common.SysPara.ConnectionString, CommandType.Text, strCmd);
                    UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0013", counts.ToString());
                    return;
                }
            }

            // Activity ids are stored as one comma-separated string; "a,b" becomes "'a','b'" for
            // the IN list.
            string promotionPloyIDs = Tools.GetStringColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "活动ID"));
            Logger.WriteLine("促销活动ID：" + promotionPloyIDs);
            if (!promotionPloyIDs.Equals(""))
            {
                string strSql = string.Format("SELECT fchrPromotionPloyName,fbitAllowPointPay FROM PromotionPloy WHERE fchrPromotionPloyID IN({0})", "'" + promotionPloyIDs.Replace("'", "''").Replace(",", "','") + "'");
                DataTable temp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                if (temp != null)
                {
                    foreach (DataRow dr in temp.Rows)
                    {
                        // The first activity that does not allow point pay stops the command.
                        if (!Tools.GetBoolColumnValue(dr["fbitAllowPointPay"]))
                        {
                            UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0014", Tools.GetStringColumnValue(dr["fchrPromotionPloyName"]));
                            return;
                        }
                    }
                }
            }
            #endregion

            //正在进行积分抵款的客户反悔了，可直接点积分抵扣
            if (objFormRetail.IsSaleByVipPoint)
            {
                // When a point payment is already applied, running the command again offers to
                // undo it instead.
                if (DialogResult.Yes == UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0007"))
                {
                    //积分抵款反悔时，如果行上有赠送积分，则金额清零
                    DataRow[] drPoint = ((DataTable)this.FormRetail.ItemData).Select(" flotPointPayMoney > 0");
                    if (drPoint != null)
                    {
                        int removePointCount = 0;
                        foreach (DataRow dr in drPoint)
                        {
                            // Rows with a non-zero present type only have their point money
                            // cleared. Type 0 rows get the point money added back to
                            // FactSellMoney, with receivable, unit price, rate and discount
                            // recomputed.
                            if (dr["ftinPresentType"] == null || Tools.GetIntColumnValue(dr["ftinPresentType"]) != 0)
                            {
                                dr["flotPointPayMoney"] = 0;
                            }
                            else
                            {
                                // Maps the DataRow to its ModelItem by row index, so the item list
                                // and the table rows must be in the same order.
                                UFIDA.Retail.Discount.ModelItem item = this.FormRetail.ItemData[((DataTable)this.FormRetail.ItemData).Rows.IndexOf(dr)];
                                // Receivable is rebuilt as quantity × quote price; for example 2 ×
                                // 50 = 100, and the rate is then FactSellMoney over 100 × 100.
                                item.AccountReceivable = item.Quantity * item.QuotePrice;
                                item.FactSellMoney += Tools.GetDblColumnValue(dr["flotPointPayMoney"]);
                                item.DisUnitPrice = ItemData.Mod(item.FactSellMoney, item.Quantity);
                                item.DiscountRate = ItemData.Mod(item.FactSellMoney, item.AccountReceivable) * 100;
                                item.DiscountMoney = item.AccountReceivable - item.FactSellMoney;
                                //更新销售价格
                                item.SalesPromotionPrice = item.DisUnitPrice;
                                item.ItemData.Update(item, ((DataTable)this.FormRetail.ItemData).Rows.IndexOf(dr));
                            }
                        }

                        // Select returns an array rather than null, so these resets run even when
                        // no row held point money.
                        objFormRetail.IsSaleByVipPoint = false;
                        FormRetail.ModelRetailVouch.PointPay = 0;
                        FormRetail.ModelRetailVouch.PointPayMoney = 0;

                    }

                    //更新销售价格
                    this.FormRetail.ItemData.computeSumOutSide = false;
                }
                // Returns after the undo prompt whether or not it was confirmed.
                return;
            }

            // Point payment needs sale state, a non-repair bill, no presell state 3 to 6, a VIP,
            // and the back system online.
            if (!ItemData.IsSaleState)
            {
               UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0001");
                return;
            }
            //不能修理单销售
            if (objFormRetail.ItemData.IsRepairBill)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0002");
                return;
            }

            #region 不支持原单为预购单、定金单、约期补款单
            //预约单、定金单、约期补款单都是与教学的预购定金模式不相关.
            if (objFormRetail.ItemData.PresellState == 3 || objFormRetail.ItemData.PresellState == 4)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0018");
                return;
            }

            if (objFormRetail.ItemData.PresellState == 5 || objFormRetail.ItemData.PresellState == 6)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0019");
                return;
            }
            #endregion

            if (string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.vipConsumerID))
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0004");
                return;
            }

            // 这里判断是否有联网，没有联网则不能积分抵扣
            if (!BusinessHelper.IsBackSystemOnLine())
            {
               UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0005");
                return;
            }
            string queryErr = "";
            DataTable gatherTable = new DataTable();

            // The balance is queried online; any error text stops the command before the points
            // are used.
            double queryPoint = VIPOnlineOperater.QueryPoint((objFormRetail.ModelDisInfo).VipConsumerID, ref queryErr, ref gatherTable);
            // The integer part is taken by splitting the text, so 123.7 points become 123.
            int VipPoint = Tools.GetIntColumnValue(queryPoint.ToString().Split('.')[0]);//解决积分抵款最大可用积分时前台可能显示小数的问题

            if (!string.IsNullOrEmpty(queryErr))
            {
                RetailMessageBox.ShowExclamation(queryErr);
                return;
            }

            #region 检验积分抵款规则是否符合要求
            // A point-payment rule id must be set on the discount info and the bill must have
            // items.
            if (string.IsNullOrEmpty((this.FormRetail.ModelDisInfo).VIPPointPayRuleID))
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0008");
                return;
            }

            if (objFormRetail.ItemData.Count <= 0)                   // 在无商品销售时，就不允许打开积分抵款项
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0010");
                return;
            }

            #region 重新赋值积分数值，与下面的不符合积分抵款规则的金额满足一定联动关系
            // A false result from CheckFreeSuccee stops the command without a message here.
            if (!objFormRetail.ItemData.CheckFreeSuccee(false, ref cnt))
            {
                return;
            }
            #endregion
            //积分抵款规则
            string strSQL = @"SELECT flotPoint,flotMoney,fchrItemSql FROM VIPPointPayRule WITH(NOLOCK) WHERE fchrVIPPointPayRuleID='" + this.FormRetail.ModelDisInfo.VIPPointPayRuleID.Replace("'", "''") + "'";
            DataTable dtVipPointPay = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
            if (dtVipPointPay == null || dtVipPointPay.Rows.Count == 0)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0008");
                return;
            }

            // The rule's filter is extended so only rows with positive quantity and money qualify,
            // giving, for example, "<rule filter> AND flotQuantity > 0 AND flotMoney > 0".
            string sqlString = dtVipPointPay.Rows[0]["fchrItemSql"].ToString();
            if (sqlString.Length > 0)
            {
                sqlString += " AND flotQuantity > 0 AND flotMoney > 0";
            }
            else
            {
                sqlString = "flotQuantity > 0 AND flotMoney > 0";
            }



            // Rows whose GUID is listed in DoneSale are left out of the eligible set.
            string guids = "";
            for (int i = 0; i < this.objFormRetail.DoneSale.Rows.Count; i++)
            {
                if (guids.Equals(""))
                {
                    guids += "'" + objFormRetail.DoneSale.Rows[i]["GUID"].ToString() + "'";
                }
                else
                {
                    guids += ",'" + objFormRetail.DoneSale.Rows[i]["GUID"].ToString() + "'";
                }
            }

            if (!guids.Equals(""))
            {
                sqlString += string.Format(" And GUID not in ({0})", guids);
            }

            // 计算积分价款金额
            object obj = ((DataTable)this.FormRetail.ItemData).Compute("SUM(flotMoney)", sqlString);
            decimal ShouldUseMoney = Convert.ToDecimal(Tools.GetDblColumnValue(obj).ToString(SysPara.FormatMoney()));

            if (ShouldUseMoney == 0)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0011");
                return;
            }

            // Zero points stops here, so only a negative balance reaches the check after the form
            // is set up.
            if (VipPoint == 0)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0012");
                return;
            }

            // The input form is bounded by the available points and the eligible money, and
            // converts using M points per N money.
            FormInputVipPoint f = new FormInputVipPoint();
            f.MaxPoint = VipPoint;
            f.MaxMoney = ShouldUseMoney;

            // M and N come from the first row of the rule table.
            f.M = Convert.ToInt32(dtVipPointPay.Rows[0]["flotPoint"]);
            f.N = Convert.ToDecimal(dtVipPointPay.Rows[0]["flotMoney"]);

            if (VipPoint < 0)//当在输入积分框输入有问题的积分，只在输入框提示
            {
                UFIDA.Retail.Common.RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0367);
                return;
            }


            #endregion

            //存贮积分消费的记录
            if (f.ShowDialog(objFormRetail) == DialogResult.OK && f.UsePoint > 0)
            {
                // The same filter is applied again to get the rows that share the deduction.
                DataRow[] rows = ((DataTable)this.FormRetail.ItemData).Select(sqlString);
                if (rows != null && rows.Length > 0)
                {

                    double max = 0;
                    int itemIndex = 0;
                    double total = 0;
                    double oriMoney = 0;
                    double factMoney = 0;
                    // lastMoney is the money the cashier chose to cover with points.
                    double lastMoney = Tools.GetDblColumnValue(f.UseMoney);
                    foreach (DataRow r in rows)
                    {
                        ModelItem item = this.FormRetail.ItemData[((DataTable)this.FormRetail.ItemData).Rows.IndexOf(r)];
                        oriMoney = item.FactSellMoney;
                        // Each row takes a share of lastMoney in proportion to its FactSellMoney
                        // over ShouldUseMoney. With rows of 60 and 40, a total of 100 and 10 used,
                        // the shares are 6 and 4, leaving 54 and 36.
                        factMoney = oriMoney / Tools.GetDblColumnValue(ShouldUseMoney) * lastMoney;
                        // The share is rounded to the money format before being subtracted.
                        factMoney = Tools.GetDblColumnValue(factMoney.ToString(SysPara.FormatMoney()));
                        factMoney = oriMoney - factMoney;

                        // The unit price is the remaining money over quantity, and the stored
                        // deduction is recomputed from that unit price.
                        double fact = factMoney / item.Quantity;

                        item.DisUnitPrice = (fact);
                        factMoney = oriMoney - fact * item.Quantity;
                        item.FactSellMoney = (fact * item.Quantity);

                        item.DiscountMoney = (item.AccountReceivable - item.FactSellMoney);
                        item.DiscountRate = (ItemData.Mod(item.FactSellMoney, item.AccountReceivable) * 100);

                        //更新销售价格
                        item.SalesPromotionPrice = item.DisUnitPrice;

                        //记录行上的积分抵款金额
                        r["flotPointPayMoney"] = factMoney;
                        // total collects the row deductions so the rounding remainder can be found
                        // below.
                        total += factMoney;

                        // Tracks the row with the largest remaining FactSellMoney; itemIndex stays
                        // 0 if no row exceeds 0.
                        if (item.FactSellMoney > max)
                        {
                            max = item.FactSellMoney;
                            itemIndex = ((DataTable)this.FormRetail.ItemData).Rows.IndexOf(r);
                        }
                    }

                    // The remainder is the used money minus the rounded total. Splitting 10 over
                    // three equal rows gives 3.33 each, a total of 9.99, and a remainder of 0.01.
                    double diff1 = lastMoney - Math.Round(total, Tools.GetIntSysPara("MoneyDecimalDigits"));

                    if (diff1 != 0)
                    {
                        // The remainder is taken from the largest row and added to its point
                        // money, so the row deductions add up to lastMoney.
                        ModelItem item = this.FormRetail.ItemData[itemIndex];
                        item.IsSceneDiscount = (true);
                        item.FactSellMoney -= (diff1);
                        item.DiscountMoney = (item.AccountReceivable - item.FactSellMoney);
                        item.DisUnitPrice = ItemData.Mod(item.FactSellMoney, item.Quantity);
                        item.DiscountRate = (ItemData.Mod(item.FactSellMoney, item.AccountReceivable) * 100);

                        //记录行上的积分抵款金额
                        ((DataTable)this.FormRetail.ItemData).Rows[itemIndex]["flotPointPayMoney"] = Tools.GetDblColumnValue(((DataTable)this.FormRetail.ItemData).Rows[itemIndex]["flotPointPayMoney"]) + diff1;

                        //更新销售价格
                        item.SalesPromotionPrice = item.DisUnitPrice;
                    }


                    // Records the points, money and local time of the payment; the undo path above
                    // clears PointPay and PointPayMoney again.
                    objFormRetail.IsSaleByVipPoint = true;
                    FormRetail.ModelRetailVouch.PointPay = f.UsePoint;
                    FormRetail.ModelRetailVouch.PointPayMoney = Convert.ToDouble(f.UseMoney);
                    FormRetail.ModelRetailVouch.DatePointPay = System.DateTime.Now;
                    //更新销售价格
                    this.FormRetail.ItemData.computeSumOutSide = true;
                }
            }
            // Item info is refreshed whether the point dialog was accepted or cancelled, but not
            // after the early returns.
            objFormRetail.ShowItemInfo(false);
        }
        
    }
}
