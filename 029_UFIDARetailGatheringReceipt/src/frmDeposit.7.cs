/*
 * Sets localized captions for the deposit form, looks up a member from the text typed into the
 * member box, and works out stored-value card recharge promotions. Member lookup runs from the
 * leave handler through ForVip: SelectVipConsumer queries the local database, and BindVipResult
 * validates the result. When nothing is found locally, BindVipResult can fall back to an online
 * query, then caches the member fields and may pick a stored card through CardLeaveMothod. The
 * promotion handlers share dtPromo, bHasPromo, strRechargePloyDetailID, bEnjoyPromo and
 * formLargess. Settlement amounts are mapped to recharge tiers through procGetDepositPromo mode 0,
 * and the gift item query is narrowed with mode 1.
 */
namespace UFIDA.Retail.GatheringReceipt
{
	using System;
	using System.Collections;
	using System.ComponentModel;
	using System.Data;
	using System.Windows.Forms;
	using System.Threading;
	using System.Xml;
	using UFIDA.Retail.Components;
	using UFIDA.Retail.Business.Common;
	using UFIDA.Retail.Common;
	using UFIDA.Retail.Utility;
	using System.Text;
	using UFIDA.Retail.ReadCardEquipment;
	using UFIDA.Retail.GatheringReceipt.business;

	public partial class frmDeposit : System.Windows.Forms.Form
    {
        #region 代码生成

        /// <summary>
        /// Copies every caption, tooltip, grid header and the window title from the resource class;
        /// value labels such as labRealMoneyValue and lblBalanceSum also get their Text replaced,
        /// so calling this after amounts are shown overwrites them with the resource text.
        /// </summary>
        private void ApplyUIText()
        {
            refEmployee.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_refEmployee_Caption;
            refEmployee.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_refEmployee_ToolTips;
            labRealMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_labRealMoneyValue_Text;
            labRealMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_labRealMoneyText_Text;
            labEffectMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_labEffectMoneyValue_Text;
            label4.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_label4_Text;
            lblBalanceSum.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_lblBalanceSum_Text;
            lblRechargeAmount.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_lblRechargeAmount_Text;
            label2.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_label2_Text;
            lblBeforBalanceMoney.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_lblBeforBalanceMoney_Text;
            label3.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_label3_Text;
            labOwnMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_labOwnMoneyText_Text;
            myStatus.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_myStatus_Text;
            staSquad.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_staSquad_Text;
            staOpertor.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_staOpertor_Text;
            staStoreType.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_staStoreType_Text;
            staNetwork.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_staNetwork_Text;
            btnClose.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_btnClose_Text;
            btnOK.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_btnOK_Text;
            txtBalance.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_txtBalance_Caption;
            txtBalance.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_txtBalance_ToolTips;
            txtRechargeAmount.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_txtRechargeAmount_Caption;
            txtRechargeAmount.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_txtRechargeAmount_ToolTips;
            txtSettlementAmount.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_txtSettlementAmount_Caption;
            txtSettlementAmount.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_txtSettlementAmount_ToolTips;
            txt_cardcode.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_txt_cardcode_Caption;
            txt_cardcode.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_txt_cardcode_ToolTips;
            label1.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_label1_Text;
            refPos.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_refPos_Caption;
            refPos.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_refPos_ToolTips;
            txtComment.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_txtComment_Caption;
            txtComment.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_txtComment_ToolTips;
            btnLargess.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_btnLargess_Text;
            label6.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_label6_Text;
            btnAdd.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_btnAdd_Text;
            btnDelete.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_btnDelete_Text;
            itemID.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_itemID_HeaderText;
            storedCardCode.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_storedCardCode_HeaderText;
            rechargeMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_rechargeMoney_HeaderText;
            beforeBalanceMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_beforeBalanceMoney_HeaderText;
            settlementAmount.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_settlementAmount_HeaderText;
            employeeID.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_employeeID_HeaderText;
            employee.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_employee_HeaderText;
            isSell.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_isSell_HeaderText;
            positionID.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_positionID_HeaderText;
            position.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_position_HeaderText;
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_Text;
        }

        #endregion


		/// <summary>
		/// Drops the grid selection whenever focus moves away, so no detail row stays highlighted
		/// while the user works in other controls.
		/// </summary>
		private void dgDetail_Leave(object sender, EventArgs e)
		{
			this.dgDetail.ClearSelection();
		}
        #region 会员处理
        /// <summary>
        /// Runs the member lookup only when VipChange is set, then clears VipChange and CardChange
        /// so leaving the box again without editing does not query again; the flags are cleared
        /// after ForVip returns, which matters because BindVipResult reads VipChange while it is
        /// still true.
        /// </summary>
        public void SetVipConsumerForLeaveEvent(object sender, gerenalEventAgrs e)
	    {
            if (this.VipChange)
            {
                this.ForVip(sender, e);
                this.VipChange = false;
                this.CardChange = false;
            }
	    }

        private void ForVip(object sender, gerenalEventAgrs args)
        {
            // The sender is cast with as, so a sender that is not an ExTextBox gives null; reading
            // ControlValue then throws inside the try and ends in the catch block below.
            ExTextBox txtControl = sender as ExTextBox;
            try
            {
                // An empty box means no member: every cached member field is cleared and no query
                // is run.
                if (string.IsNullOrEmpty(txtControl.ControlValue))
                {
                    this.vipName = "";
                    this.vipConsumerID = "";
                    this.vipCardCode = "";
                    this.vipCardClassID = "";
                    this.vipAddPointRuleID = "";
                    this.vipOpenid = string.Empty;
                    this.vipWechatID = string.Empty;
                    this.vipMobilephone = "";
                    return;
                }

                // Single quotes are doubled because the value is placed inside SQL literals; both
                // the plain and the encrypted form are built because phone, mobile and certificate
                // columns are compared against either form in SelectVipConsumer.
                var encryptValue = DESCryptoServiceHelper.Encrypt(txtControl.ControlValue.Trim().Replace("'", "''"));
                var decryptValue = txtControl.ControlValue.Trim().Replace("'", "''");

                // The table is handed to BindVipResult even when it is null, since that method
                // reports the null case itself.
                DataTable dataTable = this.SelectVipConsumer(encryptValue, decryptValue);
                this.BindVipResult(args, txtControl, dataTable, encryptValue, decryptValue);
            }
            catch (Exception ex)
            {
                // Any failure in the lookup or binding shows the message, clears all cached member
                // fields and the box, returns focus to the box and logs the full exception text.
                RetailMessageBox.ShowException(ex.Message);
                this.vipName = "";
                this.vipConsumerID = "";
                this.vipCardCode = "";
                this.vipCardClassID = "";
                this.vipAddPointRuleID = "";
                this.vipOpenid = string.Empty;
                this.vipWechatID = string.Empty;
                this.vipMobilephone = "";
                this.txtVip.ControlValue = "";
                this.txtVip.TextBox.Text = "";
                this.txtVip.TextBox.Focus();
                Logger.WriteLine("frmDeposit.ForVip " + ex.ToString());
            }
        }

        /// <summary>
        /// Joins VipConsumer to VIPCardClass and keeps only members whose fbitNoUsed is 0 or null;
        /// the typed text matches if it equals any card in the comma-separated fchrVipCards list,
        /// the name, or the plain or encrypted phone, mobile or certificate code.
        /// </summary>
        private DataTable SelectVipConsumer(string encryptValue, string decryptValue)
        {
            var strWhere = new StringBuilder();
            // Wrapping both sides in commas makes the card match whole entries only: with
            // fchrVipCards "A1,B2" the pattern becomes ",A1,B2," like '%,B2,%', which matches
            // input "B2" but not "B".
            strWhere.AppendFormat(" VipConsumer.fchrVIPCardClassID = VIPCardClass.fchrVIPCardClassID and ISNULL(vipconsumer.fbitNoUsed,0) = 0 and ((','+VipConsumer.fchrVipCards+',' like '%,{0},%') or ", decryptValue);
            strWhere.AppendFormat(" (VipConsumer.fnarconsumername='{0}') or ", decryptValue);
            strWhere.AppendFormat(" (fnarPhone='{0}') or (fnarPhone='{1}') or ", decryptValue, encryptValue);
            strWhere.AppendFormat(" (fnarMobilePhone='{0}') or (fnarMobilePhone='{1}') or ", decryptValue, encryptValue);
            strWhere.AppendFormat(" (fnarcertificatecode='{0}') or (fnarcertificatecode='{1}'))", decryptValue, encryptValue);

            var sql = new StringBuilder();
            sql.Append("SELECT VipConsumer.fnarconsumername, VipConsumer.fchrvipconsumerid, VipConsumer.fchrVIPCardClassID, VIPCardClass.fchrAddPointRuleID, VipConsumer.fnarmobilephone, VipConsumer.fchrVipCards, VipConsumer.fchrOpenID, ");
            // Casting fintWechatID to NVARCHAR makes it a string column in the returned table,
            // which fits the string that BindVipResult writes into it when copying an online
            // result.
            sql.Append("VipConsumer.fbitNoUsed,VipConsumer.fdtmEnd,VipConsumer.fdtmStop, VipConsumer.fchrOpenID, CAST(VipConsumer.fintWechatID AS NVARCHAR(100)) AS fintWechatID ");
            sql.Append("FROM VipConsumer,VIPCardClass  ");
            sql.AppendFormat("WHERE {0}", strWhere);
            return SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql.ToString());
        }

        /// <summary>
        /// Handles four outcomes of the local query: null table gives a failure warning; one row is
        /// checked for stop and expiry; zero rows may lead to an online lookup whose single result
        /// is appended to the same table; more than one row gives a not-unique warning; only a
        /// table that ends with exactly one row is bound to the member fields.
        /// </summary>
        private void BindVipResult(gerenalEventAgrs args, UFIDA.Retail.Components.ExTextBox textBox, DataTable table, string encryptValue, string decryptValue)
        {
            if (table == null)
            {
                RetailMessageBox.ShowWarning("检索会员失败！");
                this.txtVip.ControlValue = "";
                this.txtVip.TextBox.Text = "";
                this.txtVip.TextBox.Focus();
                CursorHelper.RestoreCursor();
                return;
            }
            if (table.Rows.Count == 1)
            {
                // A single local row is rejected when fbitNoUsed is true, when fdtmEnd is before
                // the server date, or when fdtmStop is on or after the server date; every
                // rejection clears the box and refocuses it.
                bool blNoUsed = Tools.GetBoolColumnValue(table.Rows[0]["fbitNoUsed"]);
                DateTime dtEnd = DateTime.MaxValue;
                if (blNoUsed)
                {
                    RetailMessageBox.ShowExclamation("会员已停用！");
                    this.txtVip.ControlValue = "";
                    this.txtVip.TextBox.Text = "";
                    this.txtVip.TextBox.Focus();
                    return;
                }
                if (Tools.GetStringColumnValue(table.Rows[0]["fdtmEnd"]).Length > 0)
                {
                    // If the end date text cannot be parsed, TryParse sets dtEnd to
                    // DateTime.MinValue, which is before any server date, so such a row is treated
                    // as expired.
                    DateTime.TryParse(Tools.GetStringColumnValue(table.Rows[0]["fdtmEnd"]), out dtEnd);
                    if (dtEnd.Date < SystemService.ServerNow.Date)
                    {
                        RetailMessageBox.ShowExclamation("会员已不在有效期内！");
                        this.txtVip.ControlValue = "";
                        this.txtVip.TextBox.Text = "";
                        this.txtVip.TextBox.Focus();
                        return;
                    }
                }
                if (Tools.GetStringColumnValue(table.Rows[0]["fdtmStop"]).Length > 0)
                {
                    // The same variable is reused for the stop date; an unparsable stop date
                    // becomes DateTime.MinValue and so never blocks, while a stop date equal to
                    // today's server date does block.
                    DateTime.TryParse(Tools.GetStringColumnValue(table.Rows[0]["fdtmStop"]), out dtEnd);
                    if (dtEnd.Date >= SystemService.ServerNow.Date)
                    {
                        RetailMessageBox.ShowExclamation("会员已停用！");
                        this.txtVip.ControlValue = "";
                        this.txtVip.TextBox.Text = "";
                        this.txtVip.TextBox.Focus();
                        return;
                    }
                }
            }
            else if (table.Rows.Count == 0)
            {
                // With no online member service available the search ends here with a warning;
                // otherwise the user is asked whether to search the server.
                if (!VIPOnlineOperater.IsVIPOnline())
                {
                    RetailMessageBox.ShowWarning("本地没有找到符合的会员！");
                    this.txtVip.ControlValue = "";
                    this.txtVip.TextBox.Text = "";
                    this.txtVip.TextBox.Focus();
                    CursorHelper.RestoreCursor();
                    return;
                }
                // Answering No leaves the table with zero rows, so neither final branch matches
                // and the method ends without binding or a message.
                if (DialogResult.Yes == RetailMessageBox.ShowQuestion("本地没有找到符合适用机构、品牌、有效期和已启用的会员，是否在线到服务器上查找？"))
                {
                    CursorHelper.SetCursorWaiting();
                    DataSet dsVipConsumer = new DataSet();
                    string strMsg = "";
                    // An exact query is sent with the typed text passed as both search values.
                    int res = VIPOnlineOperater.QueryVIPConsumer((int)QueryType.qtExact, decryptValue, decryptValue, "", ref strMsg, ref dsVipConsumer);
                    // A result of -1 only stops with a message when strMsg is filled; with an
                    // empty message the table stays empty and nothing is bound.
                    if (res == -1) //调用远程方法出错
                    {
                        if (!string.IsNullOrEmpty(strMsg))
                        {
                            RetailMessageBox.ShowExclamation(strMsg);
                            this.txtVip.ControlValue = "";
                            this.txtVip.TextBox.Text = "";
                            this.txtVip.TextBox.Focus();
                            return;
                        }
                    }
                    else if (dsVipConsumer.Tables[0].Rows.Count == 1)
                    {
                        // The online row goes through the same stop, expiry and stop-date rules as
                        // a local row before it is accepted.
                        bool blNoUsed = Tools.GetBoolColumnValue(dsVipConsumer.Tables[0].Rows[0]["fbitNoUsed"]);
                        DateTime dtEnd = DateTime.MaxValue;
                        if (blNoUsed)
                        {
                            RetailMessageBox.ShowExclamation("会员已停用！");
                            this.txtVip.ControlValue = "";
                            this.txtVip.TextBox.Text = "";
                            this.txtVip.TextBox.Focus();
                            return;
                        }
                        if (Tools.GetStringColumnValue(dsVipConsumer.Tables[0].Rows[0]["fdtmEnd"]).Length > 0)
                        {
                            DateTime.TryParse(Tools.GetStringColumnValue(dsVipConsumer.Tables[0].Rows[0]["fdtmEnd"]), out dtEnd);
                            if (dtEnd.Date < SystemService.ServerNow.Date)
                            {
                                RetailMessageBox.ShowExclamation("会员已不在有效期内！");
                                this.txtVip.ControlValue = "";
                                this.txtVip.TextBox.Text = "";
                                this.txtVip.TextBox.Focus();
                                return;
                            }
                        }
                        if (Tools.GetStringColumnValue(dsVipConsumer.Tables[0].Rows[0]["fdtmStop"]).Length > 0)
                        {
                            DateTime.TryParse(Tools.GetStringColumnValue(dsVipConsumer.Tables[0].Rows[0]["fdtmStop"]), out dtEnd);
                            if (dtEnd.Date >= SystemService.ServerNow.Date)
                            {
                                RetailMessageBox.ShowExclamation("会员已停用！");
                                this.txtVip.ControlValue = "";
                                this.txtVip.TextBox.Text = "";
                                this.txtVip.TextBox.Focus();
                                return;
                            }
                        }
                        // The online member is copied into the local table, so the binding code
                        // below treats it like a local hit; the columns come from the schema built
                        // by SelectVipConsumer's query.
                        DataRow row = table.NewRow();
                        row["fnarconsumername"] = dsVipConsumer.Tables[0].Rows[0]["fnarconsumername"].ToString();
                        row["fchrvipconsumerid"] = dsVipConsumer.Tables[0].Rows[0]["fchrvipconsumerid"].ToString();
                        row["fchrVIPCardClassID"] = dsVipConsumer.Tables[0].Rows[0]["fchrVIPCardClassID"].ToString();
                        row["fchrAddPointRuleID"] = dsVipConsumer.Tables[0].Rows[0]["fchrAddPointRuleID"].ToString();
                        row["fnarmobilephone"] = dsVipConsumer.Tables[0].Rows[0]["fnarmobilephone"].ToString();
                        row["fchrVipCards"] = dsVipConsumer.Tables[0].Rows[0]["fchrVipCards"].ToString();
                        row["fchrOpenID"] = dsVipConsumer.Tables[0].Rows[0]["fchrOpenID"].ToString();
                        row["fintWechatID"] = dsVipConsumer.Tables[0].Rows[0]["fintWechatID"].ToString();

                        table.Rows.Add(row);
                    }
                    else
                    {
                        // More than one online match gives the not-unique warning, and zero
                        // matches give the failure warning; both clear the box and restore the
                        // cursor.
                        if (dsVipConsumer.Tables[0].Rows.Count > 1)
                        {
                            RetailMessageBox.ShowWarning("检索到的会员不唯一！");
                            this.txtVip.ControlValue = "";
                            this.txtVip.TextBox.Text = "";
                            this.txtVip.TextBox.Focus();
                            CursorHelper.RestoreCursor();
                            return;
                        }
                        RetailMessageBox.ShowWarning("检索会员失败！");
                        this.txtVip.ControlValue = "";
                        this.txtVip.TextBox.Text = "";
                        this.txtVip.TextBox.Focus();
                        CursorHelper.RestoreCursor();
                        return;
                    }
                }
            }
            // Reached with one row either from the local query or from the appended online row,
            // and fills the cached member fields from it.
            if (table.Rows.Count == 1)
            {
                this.vipName = Tools.GetStringColumnValue(table.Rows[0]["fnarconsumername"]);
                this.vipConsumerID = Tools.GetStringColumnValue(table.Rows[0]["fchrvipconsumerid"]);
                // The column name here is lower case, unlike the query's fchrVIPCardClassID;
                // DataRow lookup by name falls back to a case-insensitive match, so the same
                // column is read.
                this.vipCardClassID = Tools.GetStringColumnValue(table.Rows[0]["fchrvipcardclassid"]);
                this.vipAddPointRuleID = Tools.GetStringColumnValue(table.Rows[0]["fchrAddPointRuleID"]);
                this.vipOpenid = Tools.GetStringColumnValue(table.Rows[0]["fchrOpenID"]);
                this.vipWechatID = Tools.GetStringColumnValue(table.Rows[0]["fintWechatID"]);
                // The mobile number is decrypted before caching, and the decrypted value is what
                // the stored card lookup below receives.
                this.vipMobilephone = DESCryptoServiceHelper.Decrypt(Tools.GetStringColumnValue(table.Rows[0]["fnarmobilephone"]));
                // vipCardCode first holds the whole comma-separated card list; it is replaced by a
                // single stored card code if one is chosen below.
                this.vipCardCode = Tools.GetStringColumnValue(table.Rows[0]["fchrVipCards"]);
                // Stored cards are looked up only during a lookup started by an edit, where
                // VipChange is still true, and only when the StoredCardAsVIPCard system parameter
                // is on.
                if (this.VipChange && SysPara.GetBoolean("StoredCardAsVIPCard"))
                {
                    string sMsg = string.Empty;
                    DataTable dtCard = UFIDA.Retail.GatheringReceipt.business.InTerfaceCartSavingOperater.GetStoredCardList(this.vipConsumerID, this.vipName, this.vipMobilephone, ref sMsg);
                    // Any returned message is treated as an error, whatever the table holds, and
                    // clears the member box.
                    if (!string.IsNullOrEmpty(sMsg))
                    {
                        RetailMessageBox.ShowWarning("根据会员信息查找储值卡出错！\r\n" + sMsg);
                        txtVip.ControlValue = "";
                        txtVip.TextBox.Text = "";
                        txtVip.TextBox.Focus();
                        CursorHelper.RestoreCursor();
                        return;
                    }
                    if (dtCard != null && dtCard.Rows.Count > 0)
                    {
                        // A single card is filled in without asking; CardLeaveMothod then
                        // validates it, and on success focus goes to the recharge box, or to the
                        // settlement box when recharge is disabled by a promotion, while on
                        // failure the card fields are cleared and the card box gets focus.
                        if (dtCard.Rows.Count == 1)
                        {
                            this.txt_cardcode.TextBox.Text = Tools.GetStringColumnValue(dtCard.Rows[0]["fchrStoredCardCode"]);
                            this.vipCardCode = this.txt_cardcode.TextBox.Text.Trim();
                            bool bNeedClearValue = false;
                            if (this.CardLeaveMothod(ref bNeedClearValue))
                            {
                                if (this.txtRechargeAmount.Enabled)
                                { this.txtRechargeAmount.TextBox.Focus(); }
                                else
                                { this.txtSettlementAmount.TextBox.Focus(); }
                            }
                            else
                            {
                                this.ClearValue();
                                this.txt_cardcode.TextBox.Focus();
                            }
                        }
                        else
                        {
                            // Several cards open a picker whose iSelectedIndex is used as a row
                            // index into dtCard; cancelling leaves the card box as it was.
                            FormStoredCardList frm = new FormStoredCardList(dtCard);
                            DialogResult rltSelect = frm.ShowDialog(this);
                            Thread.Sleep(200);
                            if (rltSelect == DialogResult.OK)
                            {
                                this.txt_cardcode.TextBox.Text = Tools.GetStringColumnValue(dtCard.Rows[frm.iSelectedIndex]["fchrStoredCardCode"]);
                                this.vipCardCode = this.txt_cardcode.TextBox.Text.Trim();
                                bool bNeedClearValue = false;
                                if (this.CardLeaveMothod(ref bNeedClearValue))
                                {
                                    if (this.txtRechargeAmount.Enabled)
                                    { this.txtRechargeAmount.TextBox.Focus(); }
                                    else
                                    { this.txtSettlementAmount.TextBox.Focus(); }
                                }
                                else
                                {
                                    this.ClearValue();
                                    this.txt_cardcode.TextBox.Focus();
                                }
                            }
                        }
                    }
                }
                // The box shows "name,mobile" with the mobile decrypted, or just the name when no
                // mobile is stored.
                if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(table.Rows[0]["fnarmobilephone"])))
                {
                    this.txtVip.TextBox.Text = vipName + ',' + DESCryptoServiceHelper.Decrypt(Tools.GetStringColumnValue(table.Rows[0]["fnarmobilephone"]));
                }
                else
                {
                    this.txtVip.TextBox.Text = vipName;
                }
                return;
            }
            // Several local matches are rejected, and no member field is set.
            if (table.Rows.Count > 1)
            {
                RetailMessageBox.ShowWarning("检索到的会员不唯一！");
                this.txtVip.ControlValue = "";
                this.txtVip.TextBox.Text = "";
                this.txtVip.TextBox.Focus();
            }
        }
        #endregion

        #region 储值卡充值促销处理

        /// <summary>
        /// Opens the promotion dialog only when exactly one recharge promotion row is loaded; none
        /// or several give a message and stop, and the dialog receives that row's ID, code, name
        /// and title.
        /// </summary>
        private void btnPromo_Click(object sender, EventArgs e)
        {
            if (dtPromo == null || dtPromo.Rows.Count <= 0)
            {
                RetailMessageBox.ShowExclamation("当前没有有效的储值卡充值活动。");
                return;
            }
            else if (dtPromo.Rows.Count >1)
            {
                RetailMessageBox.ShowExclamation("当前有多个有效的储值卡充值活动。");
                return;
            }
            UFIDA.Retail.Promotion.FrmPromotion frm = new UFIDA.Retail.Promotion.FrmPromotion(dtPromo.Rows[0]["fchrRechargePloyID"].ToString(),
                dtPromo.Rows[0]["fchrRechargeCode"].ToString(), dtPromo.Rows[0]["fchrRechargeName"].ToString(),dtPromo.Rows[0]["fchrRechargeTitle"].ToString());
            frm.ShowDialog();
        }

        /// <summary>
        /// 充值金额失去焦点后触发判断结算金额是否满足充值促销
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void txtRechargeAmountLeaveEvent(object sender, gerenalEventAgrs e)
        {
            // While a recharge promotion exists, a positive recharge amount may not be typed
            // directly: recharge, settlement and give points reset to 0 and the recharge box is
            // disabled, so the user enters the settlement amount and the recharge is derived from
            // it.
            if (bHasPromo && txtRechargeAmount.ControlValue.Length > 0 &&
                Convert.ToDecimal(Tools.GetDblColumnValue(txtRechargeAmount.ControlValue)) > 0)
            {
                RetailMessageBox.ShowExclamation("当前有储值卡充值促销活动，请输入结算金额。");
                txtRechargeAmount.ControlValue = "0";
                txtSettlementAmount.ControlValue = "0";
                txtGivePoint.ControlValue = "0";

                txtRechargeAmount.SetFocus();
                txtRechargeAmount.Enabled = false;
            }
        }

        /// <summary>
        /// 结算金额失去焦点后触发判断是否满足充值促销
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void CheckPromoForLeaveEvent(object sender, gerenalEventAgrs e)
        {
            //无活动则直接跳出
            if (!bHasPromo)
            { return; }
            // A positive settlement amount locks the recharge box and asks procGetDepositPromo in
            // mode 0 for the matching tier; a single result row carries the recharge amount, the
            // tier detail ID and the give points in columns 0, 1 and 2.
            if (txtSettlementAmount.ControlValue.Length > 0 &&
                Convert.ToDecimal(Tools.GetDblColumnValue(txtSettlementAmount.ControlValue)) > 0)
            {
                txtRechargeAmount.Enabled = false;
                string sql = string.Format("exec procGetDepositPromo 0,'{0}',{1}", dtPromo.Rows[0]["fchrRechargePloyID"].ToString().Replace("'", "''"),
                Convert.ToDecimal(Tools.GetDblColumnValue(txtSettlementAmount.ControlValue)));
                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql);
                // A null dataset leaves the amounts untouched and keeps the recharge box disabled.
                if (ds != null)
                {
                    int i = 0;
                    // Counts the gift rows already entered in the gift form; the count only
                    // decides whether the user is warned before the gifts are discarded.
                    if (formLargess != null)
                    {
                        DataSet dsLargess = formLargess.init.DGrid.DataSource as DataSet;
                        if (dsLargess != null && dsLargess.Tables[ApplicationConstraints.DetailTableName] != null)
                        {
                            i = dsLargess.Tables[ApplicationConstraints.DetailTableName].Rows.Count;
                        }
                    }
                    DataTable dt = ds.Tables[0];
                    if (dt != null && dt.Rows.Count == 1)
                    {
                        #region 如果修改充值金额需重新配送赠品
                        // In single recharge mode, gifts belong to one tier: if the new tier ID
                        // differs from the stored one, or no tier was stored yet, the gift form is
                        // dropped; a warning appears only when gift rows existed.
                        if (rechargeOperator == OperateType.SingleRecharge)
                        {
                            if (!string.IsNullOrEmpty(strRechargePloyDetailID) && 
                                strRechargePloyDetailID.ToUpper() != dt.Rows[0][1].ToString().Trim().ToUpper())
                            {
                                if (i > 0)
                                {
                                    RetailMessageBox.ShowExclamation("储值卡充值金额发生变化，赠品将清除，请重新添加赠品。");
                                }
                                formLargess = null;
                            }
                            else if (string.IsNullOrEmpty(strRechargePloyDetailID))
                            {
                                formLargess = null;
                            }
                        }
                        #endregion
                        // Applies the tier; for example a settlement of 500 that the procedure
                        // maps to a tier returns that tier's recharge amount and points, and
                        // bEnjoyPromo marks the deposit as promoted.
                        txtRechargeAmount.ControlValue = Tools.GetStringColumnValue(dt.Rows[0][0]);
                        strRechargePloyDetailID = Tools.GetStringColumnValue(dt.Rows[0][1]);
                        txtGivePoint.ControlValue = Tools.GetStringColumnValue(dt.Rows[0][2]);
                        bEnjoyPromo = true;
                        return;
                    }
                    // No single matching tier: any gifts attached to a previous tier in single
                    // recharge mode are discarded with a warning when rows existed.
                    if (rechargeOperator == OperateType.SingleRecharge && 
						!string.IsNullOrEmpty(strRechargePloyDetailID))
                    {
                        if(i > 0)
                        {
                            RetailMessageBox.ShowExclamation("储值卡充值金额发生变化，赠品将清除，请重新添加赠品。");
                        }
                        formLargess = null;

                    }
                    // Without a tier the recharge equals the settlement amount, for example
                    // settlement 300 gives recharge 300, the points go back to DefaultValue and
                    // the tier ID is cleared.
                    txtRechargeAmount.ControlValue = txtSettlementAmount.ControlValue;
                    strRechargePloyDetailID = "";
                    txtGivePoint.ControlValue = DefaultValue;
                    bEnjoyPromo = false;
                    return;
                }
            }
            else
            {
                // An empty or zero settlement keeps the recharge box disabled; only a negative
                // settlement re-enables both the recharge and give point boxes; either way the
                // deposit is marked as not promoted.
                if (txtSettlementAmount.ControlValue.Length > 0 &&
                Convert.ToDecimal(Tools.GetDblColumnValue(txtSettlementAmount.ControlValue)) < 0)
                {
                    txtRechargeAmount.Enabled = true;
                    txtGivePoint.Enabled = true;
                }
                bEnjoyPromo = false;
                return;
            }
        }

        /// <summary>
        /// 点击赠品按钮时检查赠品配送的合法性
        /// 1. 是否有充值促销活动。
        /// 2. 是否满足多个重复充值条件。
        /// </summary>
        private void GetDepositPromo(ref string sItem, ref string sRechargePloyDetailID)
        {
            // Queries procGetDepositPromo in mode 1 only when dcmPromoAmountTotal is positive; a
            // single result row yields the item condition, the number of gifts allowed (stored in
            // intGiveNumber) and the tier detail ID, and otherwise the ref values keep what the
            // caller passed.
            if (dcmPromoAmountTotal > 0)
            {
                string sql = string.Format("exec procGetDepositPromo 1,'{0}',{1}",
                    dtPromo.Rows[0]["fchrRechargePloyID"].ToString().Replace("'", "''"), dcmPromoAmountTotal);
                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql);
                if (ds != null)
                {
                    DataTable dt = ds.Tables[0];
                    if (dt != null && dt.Rows.Count == 1)
                    {
                        sItem = Tools.GetStringColumnValue(dt.Rows[0][0]);
                        intGiveNumber = Tools.GetIntColumnValue(dt.Rows[0][1]);
                        sRechargePloyDetailID = Tools.GetStringColumnValue(dt.Rows[0][2]);
                    }
                }
            }
        }

        /// <summary>
        /// 添加充值赠品的条件
        /// </summary>
        /// <param name="dom"></param>
        /// <returns></returns>
        public XmlDocument GetPromoItems(XmlDocument dom)
        {
            // Without a promotion the gift query definition is returned unchanged.
            if (!bHasPromo)
            {
                return dom;
            }
            string sItem = "", sDetailID = "";
            GetDepositPromo(ref sItem, ref sDetailID);
            // An empty condition is replaced by the always-false predicate 1=2, so the gift item
            // search returns no items instead of every item.
            if (string.IsNullOrEmpty(sItem))
            {
                sItem = "1=2";
            }
            //添加商品查询条件
            XmlNode rootNode = dom.SelectSingleNode("//Data/DetailControl");
            //所有构造参数节点
            System.Collections.IEnumerator rootEnum = rootNode.ChildNodes.GetEnumerator();
            // Walks the children of //Data/DetailControl looking for nodes marked SelectItem="1";
            // if that path is missing, rootNode is null and the enumeration throws.
            while (rootEnum.MoveNext())
            {
                XmlNode node = (XmlNode)rootEnum.Current;
                //查询商品节点
                if (node.Attributes["SelectItem"] != null && node.Attributes["SelectItem"].Value == "1")
                {
                    //商品查询节点的InitParams子节点
                    System.Collections.IEnumerator nodeEnum = node.ChildNodes.GetEnumerator();
                    while (nodeEnum.MoveNext())
                    {
                        XmlNode iNode = (XmlNode)nodeEnum.Current;
                        // Only InitParams children of the item selector carry the query parameters
                        // to change.
                        if (iNode.Name == "InitParams")
                        {
                            foreach (XmlNode nd in iNode.ChildNodes)
                            {
                                if (nd.Name == "ParentCondition")
                                {
                                    // Replaces the first ParentCondition value with the model
                                    // filter joined to the promotion condition, so a condition X
                                    // becomes " ftinItemModel!=0 and X".
                                    nd.Attributes["Value"].InnerText = " ftinItemModel!=0 and " + sItem;
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            // The same XmlDocument instance is returned after being edited in place.
            return dom;
        }

        #endregion
 	}
}
