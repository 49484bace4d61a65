/*
 * Resolves what the user typed into a receipt's referrer field into one member record and copies
 * that member's ID and name onto the form. SetVipConsumerForLeaveEvent hands the sender text box
 * to ForVip, which queries the local VipConsumer table through SelectVipConsumer and passes the
 * rows to BindVipResult. BindVipResult may fall back to an online query, validates the result, and
 * fills or clears the fields through ClearControlValue. All state lives in form controls looked up
 * by name on args.HandleEvent.SourceForm, including fchrOldElectVipID, which decides whether
 * fdtmElectCount is re-stamped. CheckElectVip separately rejects a referrer equal to the current
 * member.
 */
namespace UFIDA.Retail.VipDoWith
{
    #region using
    using System;
    using System.Text;
    using System.Windows.Forms;
    using System.Data;
    using UFIDA.Retail.Components;
    using UFIDA.Retail.Busniness.LogicLayer;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Utility;
    using UFIDA.Retail.Business.Common;
    
    #endregion
     

    /// <summary>
    /// Both public methods take (sender, ExternalMethodCallArgs). The private helpers pass the same
    /// args along, so every control lookup hits the same form.
    /// </summary>
    public class ExteriorFunctionForReceipt
    {
        /// <summary>
        /// 检查柜台电商卡和消费卡是否是同一个人
        /// </summary>
        public bool CheckElectVip(object sender, ExternalMethodCallArgs args)
        {
            ExTextBox txbVipConsumerId = HandleEvent.FindControl("fchrvipconsumerid", args.HandleEvent.SourceForm) as ExTextBox;
            ExTextBox txbElectVipID = HandleEvent.FindControl("fchrElectVipID", args.HandleEvent.SourceForm) as ExTextBox;
            // The check fails only when both values are non-empty and equal ignoring case, so
            // "v001" and "V001" count as the same member and the method returns false. A blank
            // value on either side returns true.
            if (!string.IsNullOrEmpty(txbElectVipID.ControlValue)
                && !string.IsNullOrEmpty(txbVipConsumerId.ControlValue)
                && string.Compare(txbElectVipID.ControlValue, txbVipConsumerId.ControlValue, true) == 0)
            {
                UFIDA.Retail.Common.RetailMessageBox.ShowWarning("推荐人不能是当前会员！");
                return false;
            }
            return true;
        }

        public void SetVipConsumerForLeaveEvent(object sender, ExternalMethodCallArgs args)
        {
            // The sender must be the text box holding the typed value, because ForVip reads it
            // directly.
            ForVip(sender, args, true);
        }


        /// <summary>
        /// 会员处理
        /// </summary>
        private void ForVip(object sender, ExternalMethodCallArgs args, Boolean keyDown)
        {
            try
            {
                ExTextBox textBox = sender as ExTextBox;
                // Empty input clears the referrer ID and name. If fchrOldElectVipID held a value,
                // the referrer went from someone to no one, so fdtmElectCount is stamped with the
                // current time.
                if (string.IsNullOrEmpty(textBox.ControlValue))
                {
                    ExTextBox etxb = HandleEvent.FindControl("fchrElectVipID", args.HandleEvent.SourceForm) as ExTextBox;
                    etxb.ControlValue = "";

                    etxb = HandleEvent.FindControl("fchrElectVipName", args.HandleEvent.SourceForm) as ExTextBox;
                    etxb.ControlValue = "";

                    etxb = HandleEvent.FindControl("fchrOldElectVipID", args.HandleEvent.SourceForm) as ExTextBox;
                    if (!string.IsNullOrEmpty(etxb.ControlValue))
                    {
                        ExDatePicker edp = HandleEvent.FindControl("fdtmElectCount", args.HandleEvent.SourceForm) as ExDatePicker;
                        edp.ControlValue = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                    }
                    return;
                }

                // The input is trimmed and its single quotes doubled, so " O'Neil " becomes
                // "O''Neil". That escaped text is searched both as-is and DES-encrypted, so
                // columns stored either way can match.
                string encryptValue = DESCryptoServiceHelper.Encrypt(textBox.ControlValue.Trim().Replace("'", "''"));
                string decryptValue = textBox.ControlValue.Trim().Replace("'", "''");
                DataTable table = SelectVipConsumer(encryptValue, decryptValue);
                BindVipResult(args, textBox, table, encryptValue, decryptValue);

            }
            catch (Exception exc)
            {
                // Any exception is only logged by message, including a null reference from a
                // control that cannot be found. Fields already changed before the failure stay
                // changed.
                UFIDA.Retail.Utility.Logger.WriteLine(exc.Message);
            }
        }

        #region 获取VipConsumer
        private DataTable SelectVipConsumer(string encryptValue, string decryptValue)
        {
            // LIKE wildcards are bracketed so they match literally, for example "A_1" becomes
            // "A[_]1". "[" is replaced first so the brackets added afterwards are not escaped
            // again.
            string likeValue = decryptValue.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]");
            StringBuilder sqlWhere = new StringBuilder();
            // Commas are wrapped around the card list so a card only matches a whole entry:
            // ",C1,C2," matches "%,C2,%", but a bare "C" does not. A null fbitNoUsed counts as 0,
            // so those rows are kept.
            sqlWhere.AppendFormat(@" ISNULL(vipconsumer.fbitNoUsed,0) = 0 and ((','+VipConsumer.fchrVipCards+',' like '%,{0},%') or ", likeValue);
            // The name is compared only with the plain value, while phone, mobile and certificate
            // code are compared with both the plain and the encrypted value.
            sqlWhere.AppendFormat(" (VipConsumer.fnarconsumername='{0}') or ", decryptValue);
            sqlWhere.AppendFormat(" (fnarPhone='{0}') or (fnarPhone='{1}') or ", decryptValue, encryptValue);
            sqlWhere.AppendFormat(" (fnarMobilePhone='{0}') or (fnarMobilePhone='{1}') or ", decryptValue, encryptValue);
            sqlWhere.AppendFormat(" (fnarcertificatecode='{0}') or (fnarcertificatecode='{1}'))", decryptValue, encryptValue);
            StringBuilder selectComm = new StringBuilder();
            selectComm.Append("SELECT VipConsumer.fnarconsumername, VipConsumer.fchrvipconsumerid, VipConsumer.fchrVIPCardClassID ");
            selectComm.Append("FROM VipConsumer  ");
            selectComm.AppendFormat("WHERE {0}", sqlWhere);
            return SqlAccess.ExecuteDataTable(SysPara.ConnectionString, selectComm.ToString());
        }
        #endregion

        #region 填充VipConsumer的值给界面
        private void BindVipResult(ExternalMethodCallArgs args, ExTextBox textBox, DataTable table, string encryptValue, string decryptValue)
        {
            #region 本地表没找到时从服务器下载
            // A null table is treated as "member not found" and clears the referrer fields.
            if (table == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0032); //"该会员不存在！"
                ClearControlValue(args);
                return;
            }
            if (table.Rows.Count == 0)
            {
                // If the user declines the download, the table stays empty, no branch below runs,
                // and the fields keep their earlier values.
                DialogResult dr = RetailMessageBox.ShowQuestion(UFIDA_Retail_VipDoWith.RES_STR_INFO_0033); //"本地不存在会员信息，是否从服务器下载？"
                if (DialogResult.Yes == dr)
                {
                    CursorHelper.SetCursorWaiting();
                    DataSet vipConsumerSet = new DataSet();
                    string errorMsg = "";
                    // The plain input is passed as the first two arguments, and errorMsg and
                    // vipConsumerSet come back by ref. A -1 result with an empty message shows
                    // nothing and leaves the form unchanged.
                    int resultState = VIPOnlineOperater.QueryVIPConsumer(decryptValue, decryptValue, "", ref errorMsg, ref vipConsumerSet);
                    if (resultState == -1)
                    {
                        if (!string.IsNullOrEmpty(errorMsg))
                        {
                            RetailMessageBox.ShowExclamation(errorMsg);
                            ClearControlValue(args);
                            return;
                        }
                    }
                    else if (vipConsumerSet.Tables[0].Rows.Count == 1)
                    {
                        // A single server row is checked in this order: stopped flag, then end
                        // date before today (expired), then stop date today or later (stopped). A
                        // failed TryParse yields DateTime.MinValue, which counts as expired in the
                        // end-date check but passes the stop-date check.
                        bool isStop = Tools.GetBoolColumnValue(vipConsumerSet.Tables[0].Rows[0]["fbitNoUsed"]);
                        DateTime fdtmEnd = DateTime.MaxValue;
                        if (isStop)
                        {
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0034);  //"会员已停用！"
                            ClearControlValue(args);
                            return;
                        }
                        if (Tools.GetStringColumnValue(vipConsumerSet.Tables[0].Rows[0]["fdtmEnd"]).Length > 0)
                        {
                            DateTime.TryParse(Tools.GetStringColumnValue(vipConsumerSet.Tables[0].Rows[0]["fdtmEnd"]), out fdtmEnd);
                            if (fdtmEnd.Date < DateTime.Now.Date)
                            {
                                RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0035);  //"会员已过期！"
                                ClearControlValue(args);
                                return;
                            }
                        }
                        if (Tools.GetStringColumnValue(vipConsumerSet.Tables[0].Rows[0]["fdtmStop"]).Length > 0)
                        {
                            DateTime.TryParse(Tools.GetStringColumnValue(vipConsumerSet.Tables[0].Rows[0]["fdtmStop"]), out fdtmEnd);
                            if (fdtmEnd.Date >= DateTime.Now.Date)
                            {
                                RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0034);  //"会员已停用！"
                                ClearControlValue(args);
                                return;
                            }
                        }
                        // Only name and ID are copied into the in-memory table, so the single-row
                        // branch below handles the downloaded member like a local one.
                        DataRow newRow = table.NewRow();
                        newRow["fnarconsumername"] = vipConsumerSet.Tables[0].Rows[0]["fnarconsumername"];
                        newRow["fchrvipconsumerid"] = vipConsumerSet.Tables[0].Rows[0]["fchrvipconsumerid"];
                        table.Rows.Add(newRow);
                    }
                    else if (vipConsumerSet.Tables[0].Rows.Count > 1)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0037); //"查询出现多行记录，请检查"
                        // An ambiguous server result empties the typed text and returns focus to
                        // the box for re-entry.
                        textBox.TextBox.Text = string.Empty;
                        textBox.TextBox.Focus();
                        ClearControlValue(args);
                        CursorHelper.RestoreCursor();
                        return;
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0032); //"该会员不存在！"
                        ClearControlValue(args);
                        CursorHelper.RestoreCursor();
                        return;
                    }
                }
            }
            #endregion
            // One match fills the ID and name. The date is stamped only when the ID differs,
            // ignoring case, from fchrOldElectVipID: an old "V01" with a new "v01" keeps the
            // existing date.
            if (table.Rows.Count == 1)
            {
                ExTextBox etxb = HandleEvent.FindControl("fchrElectVipID", args.HandleEvent.SourceForm) as ExTextBox;
                etxb.ControlValue = Tools.GetStringColumnValue(table.Rows[0]["fchrvipconsumerid"]);
                
                etxb = HandleEvent.FindControl("fchrElectVipName", args.HandleEvent.SourceForm) as ExTextBox;
                etxb.ControlValue = Tools.GetStringColumnValue(table.Rows[0]["fnarconsumername"]);

                etxb = HandleEvent.FindControl("fchrOldElectVipID", args.HandleEvent.SourceForm) as ExTextBox;
                if (string.Compare(Tools.GetStringColumnValue(table.Rows[0]["fchrvipconsumerid"]), etxb.ControlValue, true) != 0)
                {
                    ExDatePicker edp = HandleEvent.FindControl("fdtmElectCount", args.HandleEvent.SourceForm) as ExDatePicker;
                    edp.ControlValue = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                }
            }
            else if (table.Rows.Count > 1)
            {
                // Several local rows, such as two members sharing a phone number, empty the input
                // and the referrer fields instead of picking one.
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0037); //"查询出现多行记录，请检查"
                textBox.TextBox.Text = string.Empty;
                textBox.TextBox.Focus();
                ClearControlValue(args);
            }
        }
        /// <summary>
        /// Only the referrer ID and name are cleared; fchrOldElectVipID and fdtmElectCount are left
        /// untouched.
        /// </summary>
        private void ClearControlValue(ExternalMethodCallArgs args)
        {
            ExTextBox exTextBox = HandleEvent.FindControl("fchrElectVipID", args.HandleEvent.SourceForm) as ExTextBox;
            exTextBox.ControlValue = string.Empty;
            exTextBox = HandleEvent.FindControl("fchrElectVipName", args.HandleEvent.SourceForm) as ExTextBox;
            exTextBox.ControlValue = string.Empty;
        }
        #endregion
    }
}
