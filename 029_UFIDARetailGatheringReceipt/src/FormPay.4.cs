/*
 * Runs the payment screen for a chosen retail voucher, from loading it through checking, saving
 * and printing. When a voucher is picked through refRetailVouch, refRetailVouch_FillControl reads
 * its header XML and several database queries into form fields, then sets the owed total and
 * pre-fills the default settlement row of myGridView. ShowDisplay and OpenDrawer send the current
 * amounts to the customer displays and open the cash drawer. CheckTotalMoney and
 * CheckTotalMoneyOweSale check the entered amounts before saving. CreateMainTable and
 * CreateDetailTable build the "Main" and "Detail" tables from the gatheringData session, so that
 * session must already be filled, while CreateDetailTableOweSale reads the grid directly.
 * GetPrimaryKeyAndNo and PrintGatheringVouch handle the save result and the printout, and ClearVar
 * resets the screen and starts a new session.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Data;
using System.Drawing.Printing;
using System.Text;
using System.Xml;

using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.VipDoWith;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 收款单的窗口类
    /// </summary>
    public partial class FormPay : UFIDA.Retail.Components.UFormBaseNew, UFIDA.Retail.Interfaces.ICheckableForm
    {
        /// <summary>
        /// 根据引用的获取需要填充到本窗体之中的数据（谁调用发生改变事件未知）
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected virtual void refRetailVouch_FillControl(object sender, UFIDA.Retail.Components.gerenalEventAgrs e)
        {
            // Reset for each newly picked voucher; it can be set again only further down, for
            // presell states 2, 4 and 6.
            IsForOtherStore = false;
            // A saving-card form left over from the previous voucher is emptied, but only if one
            // was ever created.
            if (objSavingCardForm != null)
            {
                objSavingCardForm.Clear();
            }

            // Clears extended properties on the grid's table so metadata attached while handling
            // an earlier voucher does not carry over.
            if ((myGridView.DataSource as DataTable).ExtendedProperties != null)
            {
                (myGridView.DataSource as DataTable).ExtendedProperties.Clear();
            }

            isOpenForm = true;
            // The reference's ID becomes the key for every later query in this method; its number
            // is kept for display and saving.
            m_sRetailVouchID = this.refRetailVouch.RefID;
            m_sRetailVouchNo = this.refRetailVouch.RefNo;

            // Marks that return items exist whenever the receipt type is "退货单"; the flag is never
            // cleared here, so other code must reset it.
            if (m_sReceiptType == "退货单")
            {
                IsExistBackItem = true;
            }

            // e.Xml holds the voucher header as child elements of the root. Each element is read
            // only when present, so a missing element leaves its field holding whatever value it
            // had before.
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(e.Xml);
            // The credit-customer lookup runs only when fbitIsOwe is present and fchrOweCustID is
            // non-empty; otherwise oweCustomer keeps its previous value.
            XmlNode node = doc.DocumentElement.SelectSingleNode("fbitIsOwe");         //是否赊销单
            if (node != null)
            {
                IsOweSale = Tools.GetBoolColumnValue(node.InnerText);
                node = doc.DocumentElement.SelectSingleNode("fchrOweCustID");
                if (node != null && !string.IsNullOrEmpty(node.InnerText))
                {
                  
                    string strOweCustID = Tools.GetStringColumnValue(node.InnerText);
                    if (!String.IsNullOrEmpty(strOweCustID))
                    {
                        // The customer ID goes through EscapeSqlText, which doubles single quotes,
                        // before it is placed in the query text.
                        string strSql = "SELECT fchrOCTID,fchrOweCust,fchrOweCustName,fchrOweCustID,fbitControl " +
                          "FROM OweCustomer WITH(NOLOCK) WHERE fchrOweCustID='" + EscapeSqlText(strOweCustID) + "'";
                        DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                        // Only the first matching row is used, and oweCustomer is replaced only
                        // when at least one row comes back.
                        if (dt != null && dt.Rows.Count > 0)
                        {
                            oweCustomer = new OweCustomer();
                            oweCustomer.OweCustID = strOweCustID;    
                            oweCustomer.OCTID = dt.Rows[0]["fchrOCTID"].ToString();
                            oweCustomer.OCTCode = dt.Rows[0]["fchrOweCust"].ToString();
                            oweCustomer.OCTName = dt.Rows[0]["fchrOweCustName"].ToString();
                            oweCustomer.IsControl = Tools.GetBoolColumnValue(dt.Rows[0]["fbitControl"]);
                        }
                    }
                }
            }
            node = doc.DocumentElement.SelectSingleNode("ftinPresellType");        //预订单类型
            if (node != null)
            {
                // The presell type and state are kept as integers; missing or empty text is
                // converted by Tools.GetIntColumnValue.
                PresellType = Tools.GetIntColumnValue(node.InnerText);
            }
            node = doc.DocumentElement.SelectSingleNode("fintPresellState");      //预订单状态
            if (node != null)
            {
                PresellState = Tools.GetIntColumnValue(node.InnerText);
            }

            node = doc.DocumentElement.SelectSingleNode("ftinProfitTo");          //经营该预订单的门店类型
            if (node != null)
            {
                // iProfitTo is compared further down: 0 compares the presell store with the
                // current store, and 1 compares the shipment store.
                iProfitTo = Tools.GetIntColumnValue(node.InnerText);
            }
            node = doc.DocumentElement.SelectSingleNode("fchrPresellStoreID");    //预订门店
            if (node != null)
            {
                strPresellStoreID = Tools.GetStringColumnValue(node.InnerText);
            }
            node = doc.DocumentElement.SelectSingleNode("fchrShipmentStoreID");  //预约提货门店
            if (node != null)
            {
                strShipmentStoreID = Tools.GetStringColumnValue(node.InnerText);
            }
            node = doc.DocumentElement.SelectSingleNode("fchrDiscountCardNo");   //优惠券卡号
            if (node != null)
            {
                DiscountCardNo = Tools.GetStringColumnValue(node.InnerText);
            }
            node = doc.DocumentElement.SelectSingleNode("fchrDiscountCardCode");   //优惠券卡号
            if (node != null)
            {
                DiscountCardCode = Tools.GetStringColumnValue(node.InnerText);
            }
            node = doc.DocumentElement.SelectSingleNode("fchrVipConsumerID");   //会员卡主键
            if (node != null)
            {
                VipConsumerID = Tools.GetStringColumnValue(node.InnerText);
            }
            node = doc.DocumentElement.SelectSingleNode("单据日期");
            if (node != null)
            {
                // DateTime.Parse throws a FormatException when the element's text is not a date it
                // can read, and this method does not catch it.
                retailVouchDate = DateTime.Parse(node.InnerText);
            }
            node = doc.DocumentElement.SelectSingleNode("fnarVipCardCode"); 
            if (node != null)
            {
                VipCardCode = Tools.GetStringColumnValue(node.InnerText);
            }
            // Read after fnarVipCardCode and only when non-empty, so a stored-card code replaces
            // the VIP card code whenever both are given.
            node = doc.DocumentElement.SelectSingleNode("fchrYLStoredCardCode");
            if (node != null && !string.IsNullOrEmpty(node.InnerText))
            {
                VipCardCode = Tools.GetStringColumnValue(node.InnerText);
            }
            // An element that is present but empty counts as 1. Non-empty text is read as a
            // boolean and then turned into an int. An absent element leaves iOfflinePointed
            // unchanged.
            node = doc.DocumentElement.SelectSingleNode("fbitOfflinePointed");
            if (node != null)
            {
                if (!string.IsNullOrEmpty(node.InnerText))
                {
                    iOfflinePointed = Tools.GetIntColumnValue(Tools.GetBoolColumnValue(node.InnerText));
                }
                else
                {
                    iOfflinePointed = 1;
                }
            }
            node = doc.DocumentElement.SelectSingleNode("fintWechatID");
            if (node != null && !string.IsNullOrEmpty(node.InnerText))
            {
                WechatID = Tools.GetStringColumnValue(node.InnerText);
            }
            node = doc.DocumentElement.SelectSingleNode("fbitECOrder");
            if (node != null && !string.IsNullOrEmpty(node.InnerText))
            {
                this.isECOrder = Tools.GetBoolColumnValue(node.InnerText);
            }

            // The detail-line query uses the "SysConn" system parameter as its connection string,
            // while the other queries use SysPara.ConnectionString.
            StringBuilder strSelCmd = new StringBuilder();
            string strCmd = Tools.GetStringSysPara("SysConn");
            strSelCmd.Append(@"Select fchrItemType,fchrRetailVouchID,fchrRetailVouchDetailId, RetailVouchDetail.fchrItemID ,flotQuantity,flotMoney,ftinOrder,ftinItemType,flotApportion from RetailVouchDetail WITH(NOLOCK) 
                            LEFT JOIN  Item  WITH(NOLOCK) ON RetailVouchDetail.fchrItemID = Item.fchrItemID 
                            LEFT JOIN  ItemType WITH(NOLOCK) ON Item.fchrItemTypeID = ItemType.fchrItemTypeID ");
            strSelCmd.AppendFormat(" WHERE fchrRetailVouchID='{0}' ", EscapeSqlText(m_sRetailVouchID));

            DataTable dtItem = SqlAccess.ExecuteDataTable(strCmd, strSelCmd.ToString());
            // RetailItemData is replaced only when the voucher has detail lines; an empty result
            // keeps the previous table.
            if (dtItem != null && dtItem.Rows.Count > 0)
            {
                RetailItemData = dtItem;
            }

            // Setting Length to 0 empties the builder so it can be reused for the next query.
            strSelCmd.Length = 0;
            // The summed quantity is kept in oQuantity, and ShowDisplay later sends it as
            // TotalQuantity.
            strSelCmd.Append("SELECT SUM(flotMoney) AS money,SUM(flotQuantity) AS quantity FROM RetailVouchDetail ");
            strSelCmd.AppendFormat(" WITH(NOLOCK) WHERE fchrRetailVouchID='{0}' ", EscapeSqlText(m_sRetailVouchID));
            DataTable dtMemo = SqlAccess.ExecuteDataTable(strCmd, strSelCmd.ToString());

            // When the sum query returns nothing, the method stops here. Gift tokens, the allow
            // flags, the refer-back data and the touch keyboard are then not set up.
            if (dtMemo == null || dtMemo.Rows.Count == 0)
            {
                return;
            }
         
            object oSumSaleMoney = dtMemo.Rows[0]["money"];
            oQuantity = dtMemo.Rows[0]["quantity"];
            if (oSumSaleMoney != null)
            {
                myGridView.ClearAll();
                TotalOweMoney = Convert.ToDouble(oSumSaleMoney);
                // A credit sale asks for what it still owes: its lines less what was collected on it before.
                if (IsOweSale)
                {
                    // Worked example: detail lines summing to 500 with 200 already recorded in
                    // flotGatheringMoney leave TotalOweMoney at 300.
                    TotalOweMoney -= Tools.GetDblColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,
                        "SELECT flotGatheringMoney FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID=@fchrRetailVouchID",
                        new UFParameter("@fchrRetailVouchID", DbType.AnsiString, m_sRetailVouchID)));
                }
                // PresellBillState is parsed from the reference's RefNo text, not from its ID.
                PresellBillState = Tools.GetIntColumnValue(this.refRetailVouch.RefNo);
                // PresellBillPay is given this form only after the grid is cleared and
                // TotalOweMoney is set, and before the default settlement row is chosen.
                PresellBillPay presell = new PresellBillPay();
                presell.FormPay = this;
                presell.Initialize();
                myGridView.Select();
                string strSelectSettleID = "";		//默认结算方式ID
                // Picks a settlement flagged as default and not disabled. If there is none,
                // strSelectSettleID stays empty and the loop below normally falls through to row
                // 0.
                string strCmd1 = "SELECT fchrSettleID FROM SettleStyle WITH(NOLOCK) WHERE fbitdefault=1 AND fbitNoUsed=0 ";
                object oSettleID = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, strCmd1);
                if (oSettleID != null)
                {
                    strSelectSettleID = oSettleID.ToString();

                }
                bool isFind = false;
                // Looks for the grid row of the default settlement. When found, its amount cell is
                // focused and, except in presell states 5 and 6, filled with the owed label text
                // with commas removed, e.g. "1,234.50" becomes "1234.50".
                for (int i = 0; i < myGridView.Rows.Count; i++)
                {
                    if (myGridView["colSettleID", i].Value.ToString().Equals(strSelectSettleID))
                    {
                        myGridView.CurrentCell = myGridView["flotMoney", i];
                        myGridView["flotMoney", i].Selected = true;
                        if (PresellBillState != 5 && PresellBillState != 6)
                        {
                            Tools.GetBoolColumnValue(myGridView["fbitIsGiftToken", i].Value);
                            Tools.GetBoolColumnValue(myGridView["fbitIsStoredCard", i].Value);
                            myGridView["flotMoney", i].Value = this.labOwnMoneyValue.Text.Replace(",", "");
                        }

                        isFind = true;
                        break;
                    }
                }
                // This fallback uses row 0, so the grid is expected to hold at least one
                // settlement row at this point.
                if (!isFind)
                {
                    myGridView.CurrentCell = myGridView["flotMoney", 0];
                    myGridView["flotMoney", 0].Selected = true;
                    if (PresellBillState != 5 && PresellBillState != 6)
                    {
                        Tools.GetBoolColumnValue(myGridView["fbitIsGiftToken", 0].Value);
                        Tools.GetBoolColumnValue(myGridView["fbitIsStoredCard", 0].Value);
                        myGridView["flotMoney", 0].Value = this.labOwnMoneyValue.Text.Replace(",", "");
                    }

                }
              


                // A voucher counts as another store's only in presell states 2, 4 or 6 and when
                // the reference text contains "_". Example: with iProfitTo 1 and a shipment store
                // equal to the current StoreId, IsForOtherStore goes back to false.
                if (PresellBillState == 2 || PresellBillState == 4 || PresellBillState == 6)
                {
                    //查看是否异店
                    if (this.refRetailVouch.TextBox.Text.Trim().IndexOf("_") != -1)
                    {
                        IsForOtherStore = true;
                        if ((iProfitTo == 0 && strPresellStoreID == Tools.GetStringSysPara("StoreId")) ||
                            (iProfitTo == 1 && strShipmentStoreID == Tools.GetStringSysPara("StoreId")))
                        {
                            IsForOtherStore = false;
                        }
                    }
                }

                //设置备注
                LoadMemo();

                // TotalRealMoney starts equal to the owed amount, so a payment the cashier leaves
                // unchanged passes the equality checks in CheckTotalMoney.
                myGridView.OweMoney = TotalOweMoney;
                TotalRealMoney = TotalOweMoney;

                // Ending and then restarting the edit puts the focused amount cell into edit mode
                // straight away.
                if (myGridView.Rows.Count > 0)
                {
                    myGridView.Focus();
                    myGridView.EndEdit();

                    myGridView.BeginEdit(true);
                }
                // Set only on this path, after the sums were read and the grid was filled.
                isFillControl = true;
            }
            //设置赠券
            GiftTokenOperate giftToken =new GiftTokenOperate();
            giftToken.FormPay = this;
            giftToken.Initialize();
            giftToken.SetGiftTokeyItem();

            //查询当前单据是否允许使用储值卡和赠券
            strSelCmd.Length = 0;
            // Whether stored cards and gift tokens are allowed is read per voucher as integer
            // flags; if no row is found, the previous values stay.
            strSelCmd.Append("SELECT fbitAllowStoreCard,fbitAllowGiftToken FROM RetailVouch ");
            strSelCmd.AppendFormat(" WITH(NOLOCK) WHERE fchrRetailVouchID='{0}' ", EscapeSqlText(m_sRetailVouchID));
            DataTable dtIsAllow = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSelCmd.ToString());
            if (dtIsAllow != null && dtIsAllow.Rows.Count > 0)
            {
                isAllowGiftToken = Tools.GetIntColumnValue(dtIsAllow.Rows[0]["fbitAllowGiftToken"]);
                isAllowStoreCard = Tools.GetIntColumnValue(dtIsAllow.Rows[0]["fbitAllowStoreCard"]);
            }

            //如果是先发后结零售有配置：有退有补
            if (Tools.GetIntSysPara("ReceiveMethod") == 1)
            {
                strSelCmd.Length = 0;
                strSelCmd.AppendFormat(@"SELECT a.fchrCoRetailVouchID,b.flotGatheringMoney FROM RetailVouch a LEFT JOIN RetailVouch b
                                      ON a.fchrCoRetailVouchID = b.fchrRetailVouchID WHERE a.fchrRetailVouchID ='{0}'", EscapeSqlText(m_sRetailVouchID));

                IDataReader dtr = SqlAccess.ExecuteReader(SysPara.ConnectionString, CommandType.Text, strSelCmd.ToString());
                if (dtr != null && dtr.Read())
                {
                    object obj = dtr["fchrCoRetailVouchID"];
                    if (obj != null && obj.ToString().Length > 0)
                    {
                        // For a non-empty linked ID, IsAllBack comes from GetAllBackFlag and then
                        // SetReferBackData is called, which fills referBackTable for
                        // CheckTotalMoneyOweSale.
                        CoRetailVouchID = obj.ToString();
                        if (!string.IsNullOrEmpty(CoRetailVouchID))
                        {
                            bool isAllBack = false;
                            isAllBack = GetAllBackFlag(m_sRetailVouchID);
                            IsAllBack = isAllBack;
                        }
                        this.SetReferBackData();
                    }

                    dtr.Close();
                }
            }

            // On touch panels the numeric keyboard opens below the current row, 28 pixels per row
            // with the row index capped at 6. Example: row 3 gives Y + 84 + Height/2, and row 9 is
            // treated as 6, giving Y + 168 + Height/2.
            if (Common.SysPara.GetBoolean("IsTouchPanel"))
            {
                int line = myGridView.CurrentCell.RowIndex;
                if (line > 6)
                {
                    line = 6;
                }
                Point p = this.Location;
                UFIDA.Retail.TouchKeys.KeyboardControl.OpenKeyboard(p.X, this.Location.Y + line * 28 + this.Height / 2, true, 
                    UFIDA.Retail.TouchKeys.InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
                UFIDA.Retail.TouchKeys.KeyboardControl.AddParentHandle(this.Handle);
            }
        }

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        private static string EscapeSqlText(string value)
        {
            // Doubles every single quote so the value can sit inside a quoted SQL literal, e.g.
            // a'b becomes a''b; null is returned as null.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Sends the amounts to the line display and to the second screen. State 2 clears both by
        /// passing null. Any other state writes the real, owed and change labels, and the device is
        /// looked up only the first time it is needed.
        /// </summary>
        private void ShowDisplay(int state)
        {
            if (this.disPlayControl == null)
            {
                disPlayControl = UFIDA.Retail.NPos.DeviceManager.getLineDisplayExt();
            }

            if (state != 2)
            {
                Hashtable htDisPlay = new Hashtable();
                // The three label texts joined together, e.g. "100.00" + "100.00" + "0.00", act as
                // a key. An unchanged key skips the update unless the state is 6, which always
                // redraws.
                string strDis = labRealMoneyValue.Text.Trim() + labOwnMoneyValue.Text.Trim() + labEffectMoneyValue.Text.Trim();
                if (strDis.Equals(isExistShow) && state != 6)
                {
                    return;
                }
                else
                {
                    isExistShow = strDis;
                }

                htDisPlay.Add("Amount", this.labRealMoneyValue.Text.Trim());
                htDisPlay.Add("OwnAmount", this.labOwnMoneyValue.Text.Trim());
                htDisPlay.Add("EffectMoney", this.labEffectMoneyValue.Text.Trim());
                htDisPlay.Add("DisQuantity", "0.00");
                htDisPlay.Add("SettleStyle", strSettleName);
                if (disPlayControl != null)
                {
                    disPlayControl.DisplayFormatedText(htDisPlay, state);
                }

                Dictionary<string, object> dicResult = new Dictionary<string, object>();
                dicResult.Add("Amount", this.labRealMoneyValue.Text.Trim().ToString());
                dicResult.Add("OwnAmount", this.labOwnMoneyValue.Text.Trim().ToString());
                dicResult.Add("EffectMoney", this.labEffectMoneyValue.Text.Trim().ToString());
                // Without a summed quantity the second screen shows "0.00"; otherwise the quantity
                // is formatted with the system quantity format.
                string strQuantity = oQuantity == null ? "0.00" : Tools.GetDblColumnValue(oQuantity).ToString(SysPara.FormatQuantity());
                dicResult.Add("TotalQuantity", strQuantity.ToString());

                Tools.DisplayDoubleScreen(dicResult);
                return;
            }

            if (disPlayControl != null)
            {
                disPlayControl.DisplayFormatedText(null, state);
            }

            Tools.DisplayDoubleScreen(null);

        }

        /// <summary>
        /// 打开钱箱
        /// </summary>
        private void OpenDrawer()
        {
            // The drawer opens unless a credit customer is set and nothing was actually collected
            // (TotalRealMoney of 0). Device exceptions are swallowed so a drawer fault cannot stop
            // the flow.
            if (this.oweCustomer == null || string.IsNullOrEmpty(oweCustomer.OweCustID) || TotalRealMoney != 0)
            {
                try
                {
                    UFIDA.Retail.NPos.ICashDrawerControl drawer = UFIDA.Retail.NPos.DeviceManager.getCashDrawer();
                    if (drawer != null)
                    {
                        drawer.openDrawer();
                    }
                }
                catch
                {
                }
            }

        }

        /// <summary>
        /// 检查收款金额
        /// </summary>
        /// <returns></returns>
        private bool CheckTotalMoney()
        {
            // For returns, or whenever the owed total is negative, the collected amount must equal
            // the owed amount exactly. The warning text depends on whether PayString is "退".
            if (TotalOweMoney != TotalRealMoney)
            {
                if (m_sReceiptType == "退货单" || TotalOweMoney < 0)
                {
                    if (PayString.Equals("退"))
                    {
                        RetailMessageBox.ShowWarning(this, string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0233));
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning(this, string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0113));
                    }
                    myGridView.Select();
                    myGridView.BeginEdit(true);
                    return false;
                }
            }

            // For positive owed amounts with the presellBillState field at 0, owed must equal real
            // minus change, rounded to 2 decimals. Example: owed 100, real 120 and change 20
            // passes, while real 110 fails.
            if (Math.Round(TotalOweMoney, 2) != Math.Round(TotalRealMoney - EffectMoneyValue, 2) && TotalOweMoney > 0 && presellBillState == 0)
            {
                RetailMessageBox.ShowWarning(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0113);
                myGridView.Select();
                myGridView.BeginEdit(true);
                return false;
            }

            // On a "零售单" a negative change amount is rejected. The label text is parsed, so this
            // depends on the label being up to date.
            if (Tools.GetDblColumnValue(labEffectMoneyValue.Text) < 0 && m_sReceiptType == "零售单")
            {
                RetailMessageBox.ShowExclamation(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0114);
                myGridView.Select();
                myGridView.BeginEdit(true);
                return false;
            }

            // Runs last, so the voucher check happens only after every amount rule has passed.
            // Each failure puts the grid back into edit mode.
            if (!CheckRetailVouch())
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0115);
                myGridView.Select();
                myGridView.BeginEdit(true);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 检查赊销收款金额
        /// </summary>
        /// <returns></returns>
        private bool CheckTotalMoneyOweSale()
        {
            // The ReceiveMethod parameter is compared as the string "1" here. Under that setting a
            // credit-sale receipt may not collect zero.
            if (Tools.GetStringSysPara("ReceiveMethod") == "1" && TotalRealMoney == 0)
            {
                RetailMessageBox.ShowWarning(this, "已经选择非全额赊销，不允许收零元！");
                return false;
            }

            // In presell states 5 and 6 the collected and owed amounts must match in absolute
            // value, with separate messages for too much and too little.
            if (PresellBillState == 5 || PresellBillState == 6)
            {
                if (Math.Abs(TotalRealMoney) > Math.Abs(TotalOweMoney))
                {
                    RetailMessageBox.ShowWarning(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0116);
                    myGridView.Select();
                    myGridView.BeginEdit(true);
                    return false;
                }
                if (Math.Abs(TotalRealMoney) < Math.Abs(TotalOweMoney))
                {
                    RetailMessageBox.ShowWarning(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0117);
                    myGridView.Select();
                    myGridView.BeginEdit(true);
                    return false;
                }
            }

            // For refunds the refund may not exceed what is owed in absolute value. Example: owed
            // -80 and real -100 is rejected, while real -60 passes this check.
            if (TotalOweMoney < 0 && Math.Abs(TotalRealMoney) > Math.Abs(TotalOweMoney))
            {
                RetailMessageBox.ShowWarning(this, "实退金额大于应退金额，不能保存！");
                myGridView.Select();
                myGridView.BeginEdit(true);
                return false;
            }

            if (referBackTable != null)
            {
                // The refund is also capped by the sum of flotMoney over the refer-back rows
                // loaded for a linked voucher.
                double referBackMoney = Tools.GetDblColumnValue(referBackTable.Compute("SUM(flotMoney)", null));
                if (TotalOweMoney < 0 && Math.Abs(TotalRealMoney) > Math.Abs(referBackMoney))
                {
                    RetailMessageBox.ShowWarning(this, "实退金额大于应退金额，不能保存！");
                    myGridView.Select();
                    myGridView.BeginEdit(true);
                    return false;
                }
            }

            if (!CheckRetailVouch())
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0115);
                myGridView.Select();
                myGridView.BeginEdit(true);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 从保存结果中取得收款单主键和单号
        /// </summary>
        /// <param name="sResultXML"></param>
        /// <param name="fchrGatheringVouchID"></param>
        /// <param name="fchrCode"></param>
        /// <returns></returns>
        private bool GetPrimaryKeyAndNo(string sResultXML, ref string fchrGatheringVouchID, ref string fchrCode)
        {
            // Both values come from the "Value" attribute of their elements in the save result. An
            // empty ID, or any exception while parsing or reading, shows a warning and returns
            // false; the exception message is logged.
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(sResultXML);
                XmlNode node = doc.DocumentElement.SelectSingleNode("fchrGatheringVouchID");
                fchrGatheringVouchID = Tools.GetStringAttribute((XmlElement)node, "Value");
                node = doc.DocumentElement.SelectSingleNode("fchrCode");
                fchrCode = Tools.GetStringAttribute((XmlElement)node, "Value");
                if (fchrGatheringVouchID == "")
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0086);
                    return false;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0002);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 根据收款单生成收款单详细数据
        /// </summary>
        /// <param name="dsMain"></param>
        private void CreateDetailTableOweSale(DataSet dsMain)
        {

            // Builds the detail rows straight from the grid's table, whose Clone copies only the
            // schema. TotalRealMoney is recalculated from the grid first.
            DataTable dtGridView = myGridView.DataSource as DataTable;

            DataTable dtDetail = dtGridView.Clone();

            TotalRealMoney = myGridView.GetSumMoney();

            for (int i = 0; i < dtGridView.Rows.Count; i++)
            {
                DataRow row = dtGridView.Rows[i];
                double dt = Tools.GetDblColumnValue(row["flotMoney"]);
                // In saving-card mode the amount is made positive in the grid row itself as well
                // as in the copy.
                if (IsSavingCardMath)
                {
                    dt = Math.Abs(dt);
                    row["flotMoney"] = dt;
                }
                // Settlement rows with a zero amount are left out of the detail.
                if (dt != 0)
                {
                    DataRow newRow = dtDetail.NewRow();
                    newRow.ItemArray = row.ItemArray;
                    dtDetail.Rows.Add(newRow);
                }

            }

            // A change amount becomes an extra cash row with the opposite sign, e.g. change 5
            // gives a cash row of -5.
            double sKind = Tools.GetDblColumnValue(this.labEffectMoneyValue.Text);
            if (sKind != 0)
            {
                DataRow newRow = dtDetail.NewRow();
                newRow["fchrSettleID"] = m_sCashID;
                newRow["flotMoney"] = (-1) * sKind;
                dtDetail.Rows.Add(newRow);
            }
            // When nothing else was added, a single zero cash row keeps the detail from being
            // empty. This happens when there are no return items, or when every item is returned.
            if ((dtDetail.Rows.Count == 0 && !isExistBackItem) || (dtDetail.Rows.Count == 0 && IsAllBackItem))
            {
                DataRow newRow = dtDetail.NewRow();
                newRow["fchrSettleID"] = m_sCashID;
                newRow["flotMoney"] = 0;
                dtDetail.Rows.Add(newRow);
            }

            // Presell states 5 and 6 store every amount as positive, since the main row marks the
            // voucher as negative instead.
            if (PresellBillState == 5 || PresellBillState == 6)
            {
                for (int i = 0; i < dtDetail.Rows.Count; i++)
                {
                    dtDetail.Rows[i]["flotMoney"] = Math.Abs(Tools.GetDblColumnValue(dtDetail.Rows[i]["flotMoney"]));
                }
            }

            dtDetail.TableName = "Detail";

            // Each detail row gets a new GUID key here, and overflow amounts are stored as
            // positive.
            for (int i = 0; i < dtDetail.Rows.Count; i++)
            {
                dtDetail.Rows[i]["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();
                dtDetail.Rows[i]["flotOverflowMoney"] = Math.Abs(Tools.GetDblColumnValue(dtDetail.Rows[i]["flotOverflowMoney"]));
            }

            dsMain.Tables.Add(dtDetail);
        }

        /// <summary>
        /// 根据收款单生成收款单详细数据
        /// </summary>
        /// <param name="dsMain"></param>
        private bool CreateDetailTable(DataSet dsMain)
        {

            // Same construction as CreateDetailTableOweSale, but it reads the gatheringData
            // session instead of the live grid and can fail. The session's TotalRealMoney is
            // recomputed from the sum of its flotMoney column.
            System.Data.DataTable dtGridView = gatheringData.dtGridView;

            DataTable dtDetail = dtGridView.Clone();

            gatheringData.TotalRealMoney = Tools.GetDblColumnValue(gatheringData.dtGridView.Compute("SUM(flotMoney)", ""));

            for (int i = 0; i < dtGridView.Rows.Count; i++)
            {
                DataRow row = dtGridView.Rows[i];
                double dt = Tools.GetDblColumnValue(row["flotMoney"]);
                if (gatheringData.isSavingCardMath)
                {
                    dt = Math.Abs(dt);
                    row["flotMoney"] = dt;
                }
                if (dt != 0)
                {
                    DataRow newRow = dtDetail.NewRow();
                    newRow.ItemArray = row.ItemArray;
                    dtDetail.Rows.Add(newRow);
                }
            }

            double sKind = Tools.GetDblColumnValue(gatheringData.EffectMoney);
            if (sKind != 0)
            {
                DataRow newRow = dtDetail.NewRow();
                newRow["fchrSettleID"] = gatheringData.cashSettleID;
                newRow["flotMoney"] = (-1) * sKind;
                dtDetail.Rows.Add(newRow);
            }
            // The zero cash placeholder is allowed only when RealMoney minus EffectMoney is zero.
            // Example: 50 - 0 means money would be saved with no detail rows, so the method warns
            // and returns false.
            if ((dtDetail.Rows.Count == 0 && !gatheringData.isExistBackItem) || (dtDetail.Rows.Count == 0 && gatheringData.IsAllBackItem))
            {
                if (gatheringData.RealMoney - gatheringData.EffectMoney != 0)
                {
                    RetailMessageBox.ShowWarning("此次保存提交失败，请重新保存！");
                    return false;
                }
                DataRow newRow = dtDetail.NewRow();
                newRow["fchrSettleID"] = gatheringData.cashSettleID;
                newRow["flotMoney"] = 0;
                dtDetail.Rows.Add(newRow);
            }

            if (gatheringData.PresellBillState == 5 || gatheringData.PresellBillState == 6)
            {
                for (int i = 0; i < dtDetail.Rows.Count; i++)
                {
                    dtDetail.Rows[i]["flotMoney"] = Math.Abs(Tools.GetDblColumnValue(dtDetail.Rows[i]["flotMoney"]));
                }
            }

            dtDetail.TableName = "Detail";

            for (int i = 0; i < dtDetail.Rows.Count; i++)
            {
                // The overflow amount is forced to be positive in the same pass.
                dtDetail.Rows[i]["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();//该表主键修改成由程序生成，以便减少时间
                dtDetail.Rows[i]["flotOverflowMoney"] = Math.Abs(
                    Tools.GetDblColumnValue(dtDetail.Rows[i]["flotOverflowMoney"]));
            }

            dsMain.Tables.Add(dtDetail);
            return true;
        }

        /// <summary>
        /// 根据收款单生成收款单的框架主表
        /// </summary>
        /// <param name="dsMain"></param>
        private void CreateMainTable(DataSet dsMain)
        {
            // The "1=2" condition returns no rows, so FillDataset only brings in the
            // GatheringVouch schema as the "Main" table. Exactly one row is then added.
            SqlAccess.FillDataset(Tools.GetStringSysPara("SysConn"),
                CommandType.Text, "Select * from GatheringVouch WITH(NOLOCK) where 1=2",
                dsMain, "Main");
            DataTable dtMain = dsMain.Tables["Main"];

            DataRow row = dtMain.NewRow();
            dtMain.Rows.Add(row);

            // The gathering voucher ID and code are left empty here; GetPrimaryKeyAndNo reads them
            // back from the save result.
            row["fchrGatheringVouchID"] = DBNull.Value;
            row["fchrCode"] = "";
            row["fchrRetailVouchID"] = gatheringData.retailVouchID;
            row["fdtmDate"] = BillDate;
            row["ftinOffLine"] = OffLine;
            string strSquadID = Tools.GetStringSysPara("班次ID");
            // The shift ID is written only when the system parameter is non-empty; otherwise the
            // column keeps its default.
            if (strSquadID.Length != 0)
            {
                row["fchrSquadID"] = strSquadID;
            }

            row["fchrMaker"] = Tools.GetStringSysPara("操作员名称");
            // The amount collected is the real amount less the change, e.g. 120 - 20 = 100, and
            // the change itself goes into flotChangeMoney.
            row["flotGatheringMoney"] = gatheringData.RealMoney - gatheringData.EffectMoney;
            row["flotChangeMoney"] = gatheringData.EffectMoney;//优惠总额
            row["ftinPresellEnum"] = gatheringData.PresellBillState;
            if (gatheringData.PresellBillState == 2)//本店已完成提货的预订单
            {
                row["ftinPresellEnum"] = 0;
            }
            row["ftinPresellTypeEnum"] = PresellType;

            // The voucher is marked negative for "退货单" and for presell states 5 and 6. This
            // matches the detail tables, which store those amounts as positive values.
            if (gatheringData.receiptType == "退货单" || gatheringData.PresellBillState == 5 || gatheringData.PresellBillState == 6)
            {
                row["fbitNegative"] = true;
            }
            else
            {
                row["fbitNegative"] = false;
            }
            // With no credit customer in the session, the owe columns are not touched. With a
            // customer but an empty ID, only the customer column is set to DBNull.
            if (gatheringData.oweCustomer != null)
            {
                if (!String.IsNullOrEmpty(gatheringData.oweCustomer.OweCustID))
                {
                    row["fchrOweCustID"] = gatheringData.oweCustomer.OweCustID;
                    row["fbitIsOwe"] = 1;
                }
                else
                {
                    row["fchrOweCustID"] = DBNull.Value;
                }
            }
            row["fchrMemo"] = gatheringData.commentText;
        }

        /// <summary>
        /// 打印收款单
        /// </summary>
        private void PrintGatheringVouch()
        {
            // Checks the form's oweCustomer field but the session's total, so a credit receipt
            // that collected nothing returns before any template is chosen.
            if (oweCustomer != null && this.gatheringData.TotalRealMoney == 0)
            {//赊销客户如果没有付款，则不需要打印
                return;
            }
            string sPrinterType = Tools.GetStringSysPara("PrinterType");
            string sReportFormFileName = "";
            // Old-bill returns use the receipt template and print by retail voucher ID; all other
            // receipts print by the new gathering voucher ID.
            if (IsOldBillOrNotOldBillBack)
            {
                sReportFormFileName = "LSDBackPrintReceipt";
            }
            else
            {
                sReportFormFileName = m_sReceiptType == "零售单" ? "LSDPrintPayment" : "LSDBackPrintPayment";
                //虚拟预订退虚拟预订时，追加退款金额，特殊打印。
                if (gatheringData.isVirtualPresellBack)
                {
                    sReportFormFileName = "LSDBackPrintPayment";
                }
            }

            // When the PrinterType parameter is "1", "_C" is added to the chosen template name.
            if (sPrinterType == "1")
            { //特殊票据打印模板名处理
                sReportFormFileName = sReportFormFileName + "_C";
            }
            // Print errors are logged and shown to the cashier but not rethrown, so a failed print
            // does not undo the save.
            try
            {
                if (IsOldBillOrNotOldBillBack)
                {//旧单退单打印按零售单的凭条模式处理
                    PrintReceipt.SaleBillPrint(sReportFormFileName, gatheringData.retailVouchID, true);
                }
                else
                {
                    PrintReceipt.SaleBillPrint(sReportFormFileName, gatheringData.gatheringVouchID, true);
                }
            }
            catch (Exception printErr)
            {
                Logger.WriteLine("打印失败:" + printErr.Message);
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0087 + printErr.Message);
            }
            // The virtual-presell flag is reset after every print attempt, but not on the early
            // return above.
            gatheringData.isVirtualPresellBack = false;
        }

        /// <summary>
        /// 清空界面上的数据，以及相关的成员变量
        /// </summary>
        public void ClearVar()
        {
            // Clears the voucher reference, sets the totals and money labels to zero, and empties
            // the grid and the gift-token form.
            this.m_sRetailVouchID = "";
            this.refRetailVouch.ControlValue = "";
            this.refRetailVouch.RefID = "";
            this.refRetailVouch.RefName = "";
            this.refRetailVouch.SelectedDataSet = null;
            this.refRetailVouch.Clear();

            this.labEffectMoneyValue.Text = (0).ToString(SysPara.FormatMoney());
            labOwnMoneyValue.Text = (0).ToString(SysPara.FormatMoney());
            labRealMoneyValue.Text = (0).ToString(SysPara.FormatMoney());
            txtMemo.ControlValue = "";

            this.m_dblTotalOweMoney = 0;
            this.m_dblTotalRealMoney = 0;

            this.txtPlanShipmentDateTiem.ControlValue = "";
            this.txtShipmentDate.ControlValue = "";
            this.txtAllFactSellMoney.ControlValue = (0).ToString(SysPara.FormatMoney());
            this.txtGatheringMoney.ControlValue = (0).ToString(SysPara.FormatMoney());
            this.ClearGridValue();

            objGiftTokenCodeForm.Clear();

            // A fresh GatheringSession ensures CreateMainTable and CreateDetailTable cannot reuse
            // values from the previous receipt.
            gatheringData = new GatheringSession();
        }
    }
}
