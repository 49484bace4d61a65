/*
 * Event handlers for a VIP point-redemption voucher form. They look up a VIP consumer by card
 * number, name, phone, mobile or certificate code, bind the consumer's name, ID and available
 * point total into the form, and turn chosen redemption steps into a summed point figure. They
 * also validate and save the voucher in one SQL transaction, and delete saved vouchers. The
 * handlers share no fields; their shared state is the form's named controls (fnarConsumerName,
 * fchrVipConsumerID, fintMinusTotal, fintMinus, fintStandard, fchrDescription,
 * fchrVipMinusRecordsID, fchrInOutVouchID). Saving moves points between VipMinusRecordsDetail and
 * VipConsumer, then pushes gift-token, serial and stored-card changes online, committing only when
 * those online steps report success.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using UFIDA.Retail.Components;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using System.Data;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Common;
using System.Drawing;
using UFIDA.Retail.DataAccess;
using System.Data.SqlClient;
using System.Reflection;



namespace UFIDA.Retail.VipDoWith
{
    /// <summary>
    /// 说明：VIP积分兑换单事件处理类
    /// </summary>
    public class VipPointCash
    {
        /// <summary>
        /// Shows or hides a hint tooltip under the sender text box, driven by the Show attribute of
        /// the config node; only the value "true", in any letter case, shows it. A disabled control
        /// (EnableControl "false") gets no tooltip.
        /// </summary>
        public void ShowToolTip(object sender, ExternalMethodCallArgs args)
        {
            ExTextBox Source = sender as ExTextBox;
            Form sourceForm = args.HandleEvent.SourceForm;
            bool isShow = false;
            // The attribute's presence is checked first; only after that is its value read and
            // lower-cased.
            if (((XmlElement)args.ConfigNode).HasAttribute("Show"))
            {
                if (args.ConfigNode.Attributes["Show"].Value.ToLower() == "true")
                {
                    isShow = true;
                }
            }

            if (isShow)
            {
                if (Source.EnableControl.ToLower() == "false")
                    return;
                ToolTip toolTip = new ToolTip();
                // The ToolTip is kept in the inner TextBox.Tag so that a later call without
                // Show="true" can find this same instance and hide it. A new ToolTip is created on
                // every show.
                Source.TextBox.Tag = toolTip;
                Point fLocation = Source.Location;
                // Places the tip three control heights below the text box, in form coordinates.
                // Example: Y 100 and height 20 give 100 + 60 = 160.
                Point toolLocation = new Point(fLocation.X, Source.Location.Y + Source.Height * 3);
                // On an owned form the offset grows to 4.5 heights and is truncated to int.
                // Example: Y 100 and height 20 give (int)(100 + 90) = 190.
                if (sourceForm.Owner != null)
                {
                    Point inPoint = Source.Location;
                    toolLocation = new Point(inPoint.X, (int)(Source.Location.Y + Source.Height * 4.5f));
                }
                toolTip.Show(UFIDA_Retail_VipDoWith.RES_STR_INFO_0030, sourceForm, toolLocation);
            }
            else
            {
                // Hiding needs a ToolTip stored by an earlier show; with no Tag set, nothing
                // happens.
                if (Source.TextBox.Tag != null)
                {
                    ToolTip t = Source.TextBox.Tag as ToolTip;
                    t.Hide(sourceForm);
                }
            }
        }

        #region 用于VIP消费功能

        /// <summary>
        /// 说明：查询事件，查询满足条件的VIP积分记录
        /// </summary>
        /// <param name="sender">事件发生的源控件</param>
        /// <param name="args">包含详细信息的事件参数</param>
        public void DoSomething(object sender, ExternalMethodCallArgs args)
        {
            // Query entry point; the lookup and the binding of the result are done by ForVip.
            ForVip(sender, args, false);
        }

        /// <summary>
        /// Key handler for the consumer box: key value 13 (Enter) moves focus to the standard-point
        /// reference fintStandard. All other keys are ignored.
        /// </summary>
        public void SetVipConsumer(object sender, ExternalMethodCallArgs args)
        {
            // Expects the source event arguments to be KeyEventArgs.
            KeyEventArgs e = args.HandleEvent.SourceArgs as KeyEventArgs;
            switch (e.KeyValue)
            {
                case 13:
                    RefControl standardRefControl = HandleEvent.FindControl("fintStandard", args.HandleEvent.SourceForm) as RefControl;
                    standardRefControl.TextBox.Focus();
                    break;
            }
        }

        /// <summary>
        /// Runs the same consumer lookup as DoSomething when the consumer box fires its leave
        /// event.
        /// </summary>
        public void SetVipConsumerForLeaveEvent(object sender, ExternalMethodCallArgs args)
        {
            ForVip(sender, args, true);
        }

        /// <summary>
        /// Checks the inputs and runs the two-stage lookup: SelectVipConsumer queries the local
        /// database, and BindVipResult binds its result or falls back to the online query.
        /// </summary>
        private void ForVip(object sender, ExternalMethodCallArgs args, bool keyDown)
        {
            Form vipFrmMain = args.HandleEvent.SourceForm;
            ExTextBox textBox = sender as ExTextBox;
            ExLabel minusRecordLabel = HandleEvent.FindControl("fchrVipMinusRecordsID", vipFrmMain) as ExLabel;
            // Empty input ends the lookup without clearing any field.
            if (textBox.ControlValue == "") return;
            RefControl refcDescription = HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm) as RefControl;
            // A redemption record must be chosen first. Without one, the consumer and point fields
            // are cleared so that no consumer stays bound with no record.
            if (refcDescription.ControlValue.Trim() == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0031);
                ClearControlValue(args);
                return;
            }

            // Phone, mobile and certificate columns are matched against both the encrypted and the
            // plain key. Quotes are doubled before encryption, so the encrypted value is computed
            // from the escaped text.
            string encryptValue = DESCryptoServiceHelper.Encrypt(textBox.ControlValue.Trim().Replace("'", "''"));
            string decryptValue = textBox.ControlValue.Trim().Replace("'", "''");

            // minusRecordLabel holds the chosen redemption record ID. The query joins on it to
            // fetch the consumer's available total for that record.
            DataTable vipConsumerTable = SelectVipConsumer(textBox.ControlValue, minusRecordLabel.ControlValue, encryptValue, decryptValue);
            BindVipResult(args, textBox, vipConsumerTable, minusRecordLabel.ControlValue, encryptValue, decryptValue);
        }

       
        /// <summary>
        /// 根据查询条件，返回查询结果
        /// </summary>
        /// <param name="vipKey">查询条件</param>
        /// <param name="vipminusrecordsId">积分兑换单ID</param>
        /// <param name="encryptValue">加密后的查询值</param>
        /// <param name="decryptValue">明文查询值</param>
        private DataTable SelectVipConsumer(string vipKey, string vipminusrecordsId, string encryptValue, string decryptValue)
        {
            #region 查询本地数据库
            ////过滤该积分兑换ID下的VIP积分记录
            StringBuilder subQuery = new StringBuilder();
            // Matches a consumer whose fbitNoUsed is 0 or NULL when the key equals one of the
            // consumer's card numbers, the name, or the plain or encrypted phone, mobile or
            // certificate code. Wrapping the card list in commas makes matching exact per item.
            // Example: key A2 turns "A1,A2,A3" into ",A1,A2,A3,", which matches like '%,A2,%',
            // while a card A22 would not match.
            subQuery.AppendFormat(" ISNULL(vipconsumer.fbitNoUsed,0) = 0 and ((','+VipConsumer.fchrVipCards+',' like '%,{0},%') OR ", decryptValue);
            subQuery.AppendFormat(" (VipConsumer.fnarconsumername='{0}') OR ", decryptValue);
            subQuery.AppendFormat(" (fnarPhone='{0}') OR (fnarPhone='{1}') OR ", decryptValue, encryptValue);
            subQuery.AppendFormat(" (fnarMobilePhone='{0}') OR (fnarMobilePhone='{1}') OR ", decryptValue, encryptValue);
            subQuery.AppendFormat(" (fnarcertificatecode='{0}') OR (fnarcertificatecode='{1}'))  ", decryptValue, encryptValue);

            StringBuilder queryBuilder = new StringBuilder();
            // DISTINCT collapses identical rows the join can yield for the same consumer and
            // total.
            queryBuilder.Append("SELECT distinct vipminusrecordsDetail.fintMinusTotal, VipConsumer.fnarconsumername, VipConsumer.fchrvipconsumerid ");
            queryBuilder.Append("FROM VipConsumer  ");
            // A LEFT JOIN keeps consumers who have no detail row for this record. Their
            // fintMinusTotal comes back NULL, and BindVipResult rejects that consumer for this
            // record.
            queryBuilder.AppendFormat("LEFT JOIN vipminusrecordsDetail ON (VipConsumer.fchrvipconsumerid = vipminusrecordsDetail.fchrvipconsumerid AND vipminusrecordsDetail.fchrvipminusrecordsid='{0}')", SqlText(vipminusrecordsId));
            queryBuilder.AppendFormat("WHERE {0}", subQuery);

            // BindVipResult treats a null table as a failed query.
            return SqlAccess.ExecuteDataTable(SysPara.ConnectionString, queryBuilder.ToString());
            #endregion
        }

        /// <summary>
        /// Interprets the lookup result. A null table is a failure, zero rows offers an online
        /// lookup, and one row is checked against the current voucher and bound into the form. More
        /// than one row asks for a more specific key. The online path appends its consumer to this
        /// same table, so the single-row binding below serves both paths.
        /// </summary>
        private void BindVipResult(ExternalMethodCallArgs args, ExTextBox textBox, DataTable table, string vipminusrecordsId, string encryptValue, string decryptValue)
        {
            #region 绑定结果
            ////查询失败，返回
            if (table == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0032);
                ClearControlValue(args);
                return;
            }
            if (table.Rows.Count == 0)
            {
                // Only a Yes answer runs the online query. On No, the table stays empty, both
                // row-count checks below fail, and nothing is bound.
                DialogResult result = RetailMessageBox.ShowQuestion(UFIDA_Retail_VipDoWith.RES_STR_INFO_0033);
                if (DialogResult.Yes == result)
                {
                    CursorHelper.SetCursorWaiting();
                    DataSet dsresult = new DataSet();
                    string errMessage = "";
                    // The plain key is passed as both of the first two arguments, and the result
                    // comes back in dsresult.
                    int reint = VIPOnlineOperater.QueryVIPConsumer(decryptValue, decryptValue, "", ref errMessage, ref dsresult);
                    // A -1 return with an empty error message shows nothing. Control reaches
                    // RestoreCursor with the table still empty, so nothing is bound.
                    if (reint == -1)
                    {
                        if (!string.IsNullOrEmpty(errMessage))
                        {
                            RetailMessageBox.ShowExclamation(errMessage);
                            ClearControlValue(args);
                            return;
                        }
                    }
                    else if (dsresult.Tables[0].Rows.Count == 1)
                    {
                        // The end date defaults to MinValue and the stop date to MaxValue; each is
                        // replaced only when the online row has a non-empty value.
                        bool fbitNoUsed;
                        DateTime fdtmEnd = DateTime.MinValue;
                        DateTime fdtmStop = DateTime.MaxValue;
                        fbitNoUsed = Tools.GetBoolColumnValue(dsresult.Tables[0].Rows[0]["fbitNoUsed"]);
                        // A consumer flagged fbitNoUsed in the online data is rejected.
                        if (fbitNoUsed)
                        {
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0034);
                            ClearControlValue(args);
                            return;
                        }
                        // An end date before today rejects the card, while a card ending today is
                        // still accepted. If TryParse fails, fdtmEnd becomes DateTime.MinValue and
                        // the card is rejected.
                        if (Tools.GetStringColumnValue(dsresult.Tables[0].Rows[0]["fdtmEnd"]).Length > 0)
                        {
                            DateTime.TryParse(Tools.GetStringColumnValue(dsresult.Tables[0].Rows[0]["fdtmEnd"]), out fdtmEnd);
                            if (fdtmEnd.Date < DateTime.Now.Date)
                            {
                                RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0035);
                                ClearControlValue(args);
                                return;
                            }
                        }
                        // A stop date of today or later rejects the card with the same message as
                        // the fbitNoUsed flag; a stop date before today passes. Example: tomorrow
                        // is rejected and yesterday passes. If TryParse fails, the value is
                        // MinValue and the card passes.
                        if (Tools.GetStringColumnValue(dsresult.Tables[0].Rows[0]["fdtmStop"]).Length > 0)
                        {
                            DateTime.TryParse(Tools.GetStringColumnValue(dsresult.Tables[0].Rows[0]["fdtmStop"]), out fdtmStop);
                            if (fdtmStop.Date >= DateTime.Now.Date)
                            {
                                RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0034);
                                ClearControlValue(args);
                                return;
                            }
                        }

                        // NewRow uses the local query's schema, so the online consumer takes the
                        // shape of a local result.
                        DataRow resultRow = table.NewRow();
                        string consumerId = Tools.GetStringColumnValue(dsresult.Tables[0].Rows[0]["fchrvipconsumerid"]);
                        // The online consumer must still have a local detail row on the chosen
                        // record. Its available total is read from that row, not from the online
                        // data.
                        string querySql = string.Format("SELECT top 1 fintMinusTotal FROM vipminusrecordsDetail WHERE fchrvipconsumerid = '{0}' AND fchrvipminusrecordsid='{1}'", SqlText(consumerId), SqlText(vipminusrecordsId));
                        object objMinus = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, querySql);

                        // No detail row means this consumer is not on the record, so the form is
                        // cleared and the lookup ends.
                        if (objMinus != null && objMinus != DBNull.Value)
                        {
                            resultRow["fintMinusTotal"] = Tools.GetDblColumnValue(objMinus);
                            resultRow["fnarconsumername"] = dsresult.Tables[0].Rows[0]["fnarconsumername"];
                            resultRow["fchrvipconsumerid"] = dsresult.Tables[0].Rows[0]["fchrvipconsumerid"];
                            table.Rows.Add(resultRow);
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0036);
                            ClearControlValue(args);
                            CursorHelper.RestoreCursor();
                            return;
                        }
                    }
                    else if (dsresult.Tables[0].Rows.Count > 1)
                    {
                        // Several online matches are ambiguous: the typed key is erased and focus
                        // returns to the box for a more specific entry.
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0037);
                        textBox.TextBox.Text = string.Empty;
                        textBox.TextBox.Focus();
                        ClearControlValue(args);
                        CursorHelper.RestoreCursor();
                        return;
                    }
                    else
                    {
                        // Zero online rows with a return other than -1 shows the same failure
                        // message as a null local result.
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0032);
                        ClearControlValue(args);
                        return;
                    }
                        
                    // The cursor is restored here only on the paths that fall through; each branch
                    // that returns early with RestoreCursor does its own restore.
                    CursorHelper.RestoreCursor();
                }
            }

            // Reached with one local match, or with one online consumer appended above.
            if (table.Rows.Count == 1)
            {
                // A NULL total from the LEFT JOIN means the consumer has no detail row on the
                // chosen record.
                if (table.Rows[0]["fintMinusTotal"] == null || table.Rows[0]["fintMinusTotal"] == System.DBNull.Value)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0036);
                    ClearControlValue(args);
                    CursorHelper.RestoreCursor();
                    return;
                }

                // The current voucher ID is passed so that CheckReceipt can tell the voucher being
                // edited apart from other vouchers.
                ExLabel fchrInOutVouchID = HandleEventHelper.FindControl("fchrInOutVouchID", args.HandleEvent.SourceForm) as ExLabel;

                //一张积分兑换查询单只能操作同一VIP
                int result = CheckReceipt(fchrInOutVouchID.ControlValue, vipminusrecordsId, table.Rows[0]["fchrvipconsumerid"].ToString(),args);
                // Codes 2 and 4 stop here because CheckReceipt has already warned and cleared the
                // form. Codes 0, 1 and 3 go on to bind. Codes 1 and 3 have also cleared the actual
                // points and the standard-point selection, while 0 keeps them.
                switch (result)
                {
                    case 0: break;//已选中同一VIP
                    case 1: break;//数据库有相同记录
                    case 2: return;//数据库有不相同记录
                    case 3: break;//数据库无记录
                    case 4: return;
                }

                // The text box now shows the consumer's name in place of the typed key.
                textBox.ControlValue = table.Rows[0]["fnarconsumername"].ToString();
                ExLabel vipConsumerID = HandleEvent.FindControl("fchrVipConsumerID", args.HandleEvent.SourceForm) as ExLabel;
                vipConsumerID.ControlValue = table.Rows[0]["fchrvipconsumerid"].ToString();
                ExNumbericText txtMinusTotal = HandleEvent.FindControl("fintMinusTotal", args.HandleEvent.SourceForm) as ExNumbericText;
                txtMinusTotal.ControlValue = table.Rows[0]["fintMinusTotal"].ToString();
                return;
            }
            // Several local matches, for example one name shared by two consumers, make the user
            // retype a more specific key.
            if (table.Rows.Count > 1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0037);
                textBox.TextBox.Text = "";
                textBox.TextBox.Focus();
                ClearControlValue(args);
            }
            #endregion
        }

        /// <summary>
        /// Decides whether the found consumer may be used on the current voucher. It returns 0 when
        /// the form already holds this consumer and 1 when the first voucher using the consumer's
        /// detail row is the current voucher. It returns 2 when another voucher uses that row, 3
        /// when no voucher does, and 4 when the query fails. Codes 1 and 3 clear the point fields;
        /// codes 2 and 4 warn, clear and focus the consumer box.
        /// </summary>
        private int CheckReceipt(string currentReceiptId, string minusRecordsId, string consumerId, ExternalMethodCallArgs args)
        {
            ExLabel pVipConsumerID = HandleEventHelper.FindControl("fchrVipConsumerID", args.HandleEvent.SourceForm) as ExLabel;
            // The same consumer is already bound, so the method returns early without clearing the
            // entered points or steps.
            if (pVipConsumerID.ControlValue == consumerId) { return 0; }

            // Lists vouchers already linked to this consumer's detail row on the redemption
            // record.
            string sql = string.Format("SELECT fchrInOutVouchID FROM inoutvouch WHERE fchrVipMinusRecordsDetailID IN (SELECT fchrVipMinusRecordsDetailID FROM VipMinusRecordsDetail WHERE fchrVipMinusRecordsID='{0}' AND fchrVIPConsumerID='{1}')", SqlText(minusRecordsId), SqlText(consumerId));
            DataTable tb = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            if (tb == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0032);
                if (args != null)
                {
                    ClearControlValue(args);
                    ExTextBox pVIPConsumer = HandleEvent.FindControl("fnarConsumerName", args.HandleEvent.SourceForm) as ExTextBox;
                    pVIPConsumer.Focus();
                }
                return 4;
            }
            if (tb.Rows.Count > 0)
            {
                // Only the first voucher returned is compared. If it is the voucher in the form,
                // reuse is allowed.
                if (tb.Rows[0][0].ToString() == currentReceiptId)
                {
                    ClearControlValue(args);
                    return 1;
                }

                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0038);
                if (args != null)
                {
                    ClearControlValue(args);
                    ExTextBox pVIPConsumer = HandleEvent.FindControl("fnarConsumerName", args.HandleEvent.SourceForm) as ExTextBox;
                    pVIPConsumer.Focus();
                }
                return 2;
            }
            // No voucher uses the detail row yet, so the consumer is free for this voucher.
            ClearControlValue(args);
            return 3;
        }

        /// <summary>
        /// Save-time version of CheckReceipt that changes no control. It returns true when no
        /// voucher uses the consumer's detail row, or when the first one found is the current
        /// voucher. It returns false with a warning when another voucher uses the row or the query
        /// fails.
        /// </summary>
        private bool CheckVipCash(string currentReceiptId, string minusRecordsId, string consumerId)
        {
            string sql = string.Format("SELECT fchrInOutVouchID FROM inoutvouch WHERE fchrVipMinusRecordsDetailID IN (SELECT fchrVipMinusRecordsDetailID FROM VipMinusRecordsDetail WHERE fchrVipMinusRecordsID='{0}' AND fchrVIPConsumerID='{1}')", SqlText(minusRecordsId), SqlText(consumerId));
            DataTable tb = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            if (tb == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0032);
                return false;
            }
            if (tb.Rows.Count > 0)
            {
                // As in CheckReceipt, only the first returned voucher ID is compared.
                if (tb.Rows[0][0].ToString() == currentReceiptId)
                {
                    return true;
                }

                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0038);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Resets the consumer binding and the point inputs: name, consumer ID, available total,
        /// actual points, and the standard-point reference with its IDs, text and selected data
        /// set. The redemption record and the voucher ID are left as they are.
        /// </summary>
        private void ClearControlValue(ExternalMethodCallArgs args)
        {
            ExTextBox txtVip = HandleEvent.FindControl("fnarConsumerName", args.HandleEvent.SourceForm) as ExTextBox;
            txtVip.ControlValue = string.Empty;
            ExLabel vipConsumerID = HandleEvent.FindControl("fchrVipConsumerID", args.HandleEvent.SourceForm) as ExLabel;
            vipConsumerID.ControlValue = string.Empty;
            ExNumbericText txtMinusTotal = HandleEvent.FindControl("fintMinusTotal", args.HandleEvent.SourceForm) as ExNumbericText;
            txtMinusTotal.ControlValue = string.Empty;
            ExNumbericText fintMinus = HandleEvent.FindControl("fintMinus", args.HandleEvent.SourceForm) as ExNumbericText;
            fintMinus.ControlValue = string.Empty;

            RefControl standardRefControl = HandleEvent.FindControl("fintStandard", args.HandleEvent.SourceForm) as RefControl;
            standardRefControl.SelectedDataSet = null;
            standardRefControl.RefID = string.Empty;
            standardRefControl.RefName = string.Empty;
            standardRefControl.RefNo = string.Empty;
            standardRefControl.TextBox.Text = string.Empty;
        }
        /// <summary>
        /// Full reset used after a successful save: it also empties the voucher ID label and the
        /// memo box.
        /// </summary>
        private void ClearAll(ExternalMethodCallArgs args)
        {
            ClearControlValue(args);
            ExLabel vipID = HandleEvent.FindControl("fchrInOutVouchID", args.HandleEvent.SourceForm) as ExLabel;
            vipID.ControlValue = "";

            ExTextBox memo = HandleEvent.FindControl("fchrMemo", args.HandleEvent.SourceForm) as ExTextBox;
            memo.ControlValue = "";
        }

        /// <summary>
        /// 根据主表ID,查询记录
        /// </summary>      
        public void ControlValueChanged(object sender, ExternalMethodCallArgs args)
        {
            // Handles a change of the redemption record. If the hidden record ID already equals
            // the chosen record, it only re-applies the read-only state of the standard-point box.
            // Otherwise it clears the consumer and point fields, stores the new ID, filters the
            // step reference to that record, and copies the record's end date as formatted text.
            // Any exception is swallowed.
            try
            {
                ExLabel minusRecordLabel = HandleEvent.FindControl("fchrVipMinusRecordsID", args.HandleEvent.SourceForm) as ExLabel;
                RefControl refcDescription = HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm) as RefControl;

                // Equal values mean the event fired without a real change, so the bound consumer
                // is kept.
                if (refcDescription.ControlValue == minusRecordLabel.ControlValue)
                {
                    SetControlState(args.HandleEvent.SourceForm);//设置标准积分带出方式
                    return;
                }
                ClearControlValue(args);
                // The hidden ID is updated before anything else reads it, because later lookups
                // join the consumer's total on this record ID.
                minusRecordLabel.ControlValue = refcDescription.ControlValue;
                RefControl refcSetp = HandleEvent.FindControl("fintStandard", args.HandleEvent.SourceForm) as RefControl;
                // ParentCondition limits the step reference to steps belonging to this record.
                refcSetp.ParentCondition = string.Format(" fchrvipminusrecordsid='{0}' ", SqlText(refcDescription.ControlValue));
                 SetControlState(args.HandleEvent.SourceForm);//设置标准积分带出方式
                ExTextBox fdtmMinusEndDateValue = HandleEventHelper.FindControl("fdtmMinusEndDateValue", args.HandleEvent.SourceForm) as ExTextBox;
                ExDatePicker fdtmMinusEndDate = HandleEventHelper.FindControl("fdtmMinusEndDate", args.HandleEvent.SourceForm) as ExDatePicker;
                string endDate = string.Empty;
                // An empty end date gives empty text rather than a formatted default date.
                if (!string.IsNullOrEmpty(fdtmMinusEndDate.ControlValue))
                {
                    endDate = Tools.GetDateTime(fdtmMinusEndDate.ControlValue).ToString(SysPara.FormatDate());
                }
                fdtmMinusEndDateValue.ControlValue = endDate;
            }
            catch { }
        }

        /// <summary>
        /// 设置标准积分
        /// </summary>
        public void SetThisPoint(object sender, ExternalMethodCallArgs args)
        {
            // Runs after standard-point steps are chosen. It sums the step points into the
            // actual-points box, and a sum above the available total reopens the selector. The
            // record and consumer checks run only when fchrDescription is not an ExLabel. Any
            // exception only re-applies the read-only state of the standard-point box.
            try
            {
                //给文本框赋值时触发此方法，清空操作不做检查
                Control c=HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm) ;
                // The full type name is compared as text, so any other control type takes the
                // reference-control path.
                if (c.GetType().ToString () != "UFIDA.Retail.Components.ExLabel")
                {
                    RefControl refcDescription = HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm) as RefControl;
                    // Without a record, the entered points and chosen steps are discarded and
                    // focus returns to the record box.
                    if (refcDescription.ControlValue.Trim() == "")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0039);
                        ExNumbericText fintMinus = HandleEvent.FindControl("fintMinus", args.HandleEvent.SourceForm) as ExNumbericText;
                        fintMinus.ControlValue = "";
                        RefControl standardRefControl = HandleEvent.FindControl("fintStandard", args.HandleEvent.SourceForm) as RefControl;
                        standardRefControl.SelectedDataSet = null;
                        standardRefControl.RefID = string.Empty;
                        standardRefControl.RefName = string.Empty;
                        standardRefControl.RefNo = string.Empty;
                        standardRefControl.TextBox.Text = string.Empty;
                        SetControlState(args.HandleEvent.SourceForm);//设置标准积分带出方式
                        refcDescription.TextBox.Focus();
                        return;
                    }
                    ExTextBox refcCustCardCode = HandleEvent.FindControl("fnarConsumerName", args.HandleEvent.SourceForm) as ExTextBox;
                    // Without a bound consumer, the same reset happens and focus goes to the
                    // consumer box.
                    if (refcCustCardCode.ControlValue.Trim() == "")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0040);
                        ExNumbericText fintMinus = HandleEvent.FindControl("fintMinus", args.HandleEvent.SourceForm) as ExNumbericText;
                        fintMinus.ControlValue = "";
                        RefControl standardRefControl = HandleEvent.FindControl("fintStandard", args.HandleEvent.SourceForm) as RefControl;
                        standardRefControl.SelectedDataSet = null;
                        standardRefControl.RefID = string.Empty;
                        standardRefControl.RefName = string.Empty;
                        standardRefControl.RefNo = string.Empty;
                        standardRefControl.TextBox.Text = string.Empty;
                        SetControlState(args.HandleEvent.SourceForm);//设置标准积分带出方式
                        refcCustCardCode.TextBox.Focus();
                        return;
                    }
                }
                // Points are re-read from VIPMinusRecordsStep using the stored step IDs instead of
                // parsing the box text.
                RefControl standardControl = HandleEvent.FindControl("fintStandard", args.HandleEvent.SourceForm) as RefControl;
                string setPoint = GetStandardPoint(standardControl.ControlValue);
                //标准积分有可能已经变更，用取出标准积分计算积分
                string[] strPoints = setPoint.Split('+');
                double nPoint = 0;
                foreach (string strPoint in strPoints)
                {
                    nPoint += double.Parse(strPoint);
                }
                double maxValue = 0;
                ExNumbericText fintMinusTotal = HandleEvent.FindControl("fintMinusTotal", args.HandleEvent.SourceForm) as ExNumbericText;
                ExNumbericText fintMinusText = HandleEvent.FindControl("fintMinus", args.HandleEvent.SourceForm) as ExNumbericText;
                // An empty available total leaves maxValue at 0, so any positive sum counts as
                // over the limit.
                if (fintMinusTotal.ControlValue != "")
                {
                    maxValue = double.Parse(fintMinusTotal.ControlValue);
                }
                // IgnoreTextChange is on only while the '+'-joined text is written and is switched
                // off right after, the same pattern SetState uses.
                standardControl.IgnoreTextChange = true;
                standardControl.TextBox.Text = setPoint;
                standardControl.IgnoreTextChange = false;
                fintMinusText.ControlValue = nPoint.ToString();
                SetControlState(args.HandleEvent.SourceForm);//设置标准积分带出方式
                // Example: with an available total of 120, steps 100+50 give 150 > 120. The button
                // Tag is set to false and the selector reopens. If that dialog is cancelled,
                // SetFilterClosed reads the false Tag and wipes the points and selection.
                if (nPoint > maxValue)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0041);
                    standardControl.SelectButton.Tag = false;
                    standardControl.SelectButton.PerformClick();
                }
                else
                {
                    // Tag true tells SetFilterClosed to keep the current selection if the selector
                    // is later cancelled.
                    standardControl.SelectButton.Tag = true;
                }
            }
            catch
            {
                //报异常后  设置控件状态
                SetControlState(args.HandleEvent.SourceForm);
            }
        }

        /// <summary>
        /// 加载存货规格型号
        /// </summary>
        public void FillVaule(object sender, ExternalMethodCallArgs args)
        {
            // Fills the item model box from the Item table when the chosen item name and the label
            // found by the name 存货编码 both have values. Controls are looked up on the reference
            // control's parent form, not on the event's source form.
            RefControl fchrItemCode = sender as RefControl;
            string fchrItemName = fchrItemCode.RefName;
            ExLabel fchrItemNameLabel = HandleEvent.FindControl("存货编码", fchrItemCode.ParentForm) as ExLabel;
            string fchrinvCodeLabel = fchrItemNameLabel.ControlValue;
            ExTextBox itemModel = HandleEvent.FindControl("ftinItemModel", fchrItemCode.ParentForm) as ExTextBox;
            // Both values are quote-escaped and matched exactly against fchrItemCode and
            // fchrItemName.
            if (!string.IsNullOrEmpty(fchrItemName) && !string.IsNullOrEmpty(fchrinvCodeLabel))
            {
                string queryString = string.Format("SELECT ftinItemModel FROM Item WHERE Item.fchrItemCode = '{0}' AND Item.fchrItemName = '{1}' ", fchrinvCodeLabel.Replace("'", "''"), fchrItemName.Replace("'", "''"));
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, queryString);
                // No match or a failed query leaves the model box unchanged.
                if (dt != null && dt.Rows.Count > 0)
                {
                    itemModel.ControlValue = Tools.GetStringColumnValue(dt.Rows[0][0]);
                }
            }
        }

        /// <summary>
        /// 保存积分兑换单之前的检查，如果出现问题则返回false
        /// </summary>
        /// <param name="sender">事件发生的源控件</param>
        /// <param name="args">包含详细信息的事件参数</param>
        /// <returns>返回检查结果</returns>
        public bool CheckBeforeSave(object sender, ExternalMethodCallArgs args)
        {
            // Pre-save validation; each failure shows a warning, focuses the failing field where
            // there is one, and returns false. It requires a record, a bound consumer whose detail
            // row no other voucher uses, chosen standard points, and actual points above 0 but not
            // above the available total. The grid must also hold a DTDetail table. Any exception,
            // such as a non-numeric points box, is shown as an error and blocks the save.
            try
            {
                Control c = HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm);
                // The record, consumer and reuse checks apply only when fchrDescription is not an
                // ExLabel.
                if (c.GetType().ToString() != "UFIDA.Retail.Components.ExLabel")
                {
                    RefControl refcDescription = HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm) as RefControl;
                    if (refcDescription.ControlValue.Trim() == "")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0039);
                        refcDescription.TextBox.Focus();
                        return false;
                    }
                    ExTextBox refcCustCardCode = HandleEvent.FindControl("fnarConsumerName", args.HandleEvent.SourceForm) as ExTextBox;
                    if (refcCustCardCode.ControlValue.Trim() == "")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0040);
                        refcCustCardCode.TextBox.Focus();
                        return false;
                    }

                    ExLabel fchrVipMinusRecordsID = HandleEvent.FindControl("fchrVipMinusRecordsID", args.HandleEvent.SourceForm) as ExLabel;
                    ExLabel fchrVipConsumerID = HandleEvent.FindControl("fchrVipConsumerID", args.HandleEvent.SourceForm) as ExLabel;
                    ExLabel fchrInOutVouchID = HandleEventHelper.FindControl("fchrInOutVouchID", args.HandleEvent.SourceForm) as ExLabel;
                    // CheckVipCash shows its own warning, so a false result here only stops the
                    // save.
                    if (!CheckVipCash(fchrInOutVouchID.ControlValue, fchrVipMinusRecordsID.ControlValue, fchrVipConsumerID.ControlValue))
                    {
                        return false;
                    }
                }

                RefControl standard = HandleEvent.FindControl("fintStandard", args.HandleEvent.SourceForm) as RefControl;
                // Both the stored step IDs and the display text must be non-empty.
                if (string.IsNullOrEmpty(standard.ControlValue) || string.IsNullOrEmpty(standard.TextBox.Text))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0042);
                    standard.TextBox.Focus();
                    return false;
                }

                ExNumbericText fintMinusTotal = HandleEvent.FindControl("fintMinusTotal", args.HandleEvent.SourceForm) as ExNumbericText;
                ExNumbericText fintMinus = HandleEvent.FindControl("fintMinus", args.HandleEvent.SourceForm) as ExNumbericText;


                /*若实际消费积分为0，则提示用户*/
                double point = double.Parse(fintMinus.ControlValue);
                // Example: a total of 120 with 150 points gives -30 and is rejected, while 120
                // points gives 0 and passes. Points of 0 or less are rejected before this check.
                double totalPoint = double.Parse(fintMinusTotal.ControlValue);
                if (point <= 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0043);
                    fintMinus.TextBox.Focus();
                    return false;
                }

                if ((totalPoint - point) < 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0044);
                    fintMinus.TextBox.Focus();
                    return false;
                }

                HandleEvent handleEvent = args.HandleEvent;
                // The grid comes from GetDataGrid here, whereas SaveReceipt looks it up by the
                // control name NAME382.
                ExUltraGrid gridMain = (ExUltraGrid)handleEvent.GetDataGrid();
                DataSet dataSet = (DataSet)gridMain.DataSource;
                DataTable tbDTDetail = dataSet.Tables["DTDetail"];

                if (tbDTDetail == null)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0045);
                    return false;
                }
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 保存积分兑付单
        /// </summary>
        /// <param name="sender">保存按钮</param>
        /// <param name="args">包含详细信息的事件参数</param>
        /// <returns>保存是否成功</returns>
        public bool SaveReceipt(object sender, ExternalMethodCallArgs args)
        {
            // Saves the voucher. It first checks that each detail row has as many serial,
            // gift-token or stored-card numbers as its quantity. Then it saves the main data on a
            // transaction, moves points between VipMinusRecordsDetail and VipConsumer, and pushes
            // number and card changes online. It commits only when those online steps succeed. It
            // returns true only after a commit, followed by an optional print and a full form
            // clear.
            HandleEvent handleEvent = args.HandleEvent;
            Control control = sender as Control;

            ExLabel fchrVipMinusRecordsID = HandleEvent.FindControl("fchrVipMinusRecordsID", args.HandleEvent.SourceForm) as ExLabel;
            ExLabel fchrVipConsumerID = HandleEvent.FindControl("fchrVipConsumerID", args.HandleEvent.SourceForm) as ExLabel;
            ExNumbericText fintMinus = HandleEvent.FindControl("fintMinus", args.HandleEvent.SourceForm) as ExNumbericText;
            RefControl fintStandard = HandleEventHelper.FindControl("fintStandard", args.HandleEvent.SourceForm) as RefControl;
            //前面控件清空后标准积分字段可能已更改，保存时取字段值
            string fintStandardvalue = fintStandard.ControlValue;//直接取字段值
            // The record, consumer and points values are captured here and used for every update
            // below, whatever happens to the controls during the save.
            string fchrVipMinusRecordsIDValue = fchrVipMinusRecordsID.ControlValue;
            string fchrVipConsumerIDValue = fchrVipConsumerID.ControlValue;
            string fintMinusValue = fintMinus.ControlValue;


            string inBaseID = string.Empty;
            // The grid's DataSet supplies DTDetail and the per-row number tables DTGiftToKenNO,
            // DTSavingCardNO and DTSerialNo, any of which may be absent.
            ExUltraGrid gridMain = (ExUltraGrid)HandleEventHelper.FindControl("NAME382", handleEvent.SourceForm);
            HandleEvent.FindControl("fdtmDate", handleEvent.SourceForm);
            HandleEvent.FindControl("fchrVIPCardClassID", args.HandleEvent.SourceForm);
            
            DataSet ds = (DataSet)gridMain.DataSource;
            DataTable dt = ds.Tables["DTDetail"];
            DataTable dtGT = ds.Tables["DTGiftToKenNO"];
            DataTable dtSVC = ds.Tables["DTSavingCardNO"];
            DataTable dtSN = ds.Tables["DTSerialNo"];
            DataSet dsSave = new DataSet();
            bool isEdit = false;
            XmlElement config = (XmlElement)args.ConfigNode;
            string errorString = string.Empty;

            #region 礼券号检查
            int i;
            // Each detail row still present must have exactly as many number rows as its quantity,
            // matched by fchrReceiptDetailID against the row's detail ID. Example: quantity 3 with
            // two stored-card numbers fails with a count mismatch. The first failing row breaks
            // the loop, and its message is shown once after the loop.
            for (i = 0; i < dt.Rows.Count; i++)
            {
                // Rows marked Deleted or Detached are skipped.
                if (dt.Rows[i].RowState == DataRowState.Deleted || dt.Rows[i].RowState == DataRowState.Detached)
                {
                    continue;
                }
                HandleEvent objHandleEvent = new HandleEvent();
                DataRow drDetail = dt.Rows[i];
                bool isserialNo = Tools.GetBoolColumnValue(drDetail["fbitserialno"]);
                bool IsStoredCard = Tools.GetBoolColumnValue(drDetail["fbitIsStoredCard"]);
                bool isGiftToken = Tools.GetBoolColumnValue(drDetail["fbitIsGiftToken"]);
                double num1 = Tools.GetDblColumnValue(drDetail["flotQuantity"]);
                bool backRule = Tools.GetBoolColumnValue(drDetail["fintBackRule"]);

                // Stored-card rows are checked first. Gift tokens without serial numbers need
                // token numbers only when fintBackRule reads true. Serial-numbered gift tokens
                // need serial numbers.
                if (IsStoredCard == true)
                {
                    if (dtSVC == null)
                    {
                        errorString = string.Format("第【{0}】行数据没有输入储值卡号！", i + 1);
                        break;
                    }
                    DataRow[] dr = dtSVC.Select(string.Format("fchrReceiptDetailID='{0}'", drDetail["fchrInOutVouchDetailID"]));
                    if (dr == null || dr.Length == 0)
                    {
                        errorString = string.Format("第【{0}】行数据没有输入储值卡号！", i + 1);
                        break;
                    }
                    else
                    {
                        // The row count is compared with the quantity as a double, so a fractional
                        // quantity such as 2.5 never matches.
                        if (dr.Length != num1)
                        {
                            errorString = string.Format("第【{0}】行输入的数量与储值卡号数量不一致！\n\n输入的数量为：{1},储值卡号数量为：{2}", i + 1, num1.ToString(), dr.Length.ToString());
                            break;
                        }
                    }

                    // Card and token rows need a server connection. Without one the save stops at
                    // once, before any connection or transaction is opened.
                    if (!BusinessHelper.IsConnecttion())
                    {
                        RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                        return false;
                    }
                }
                else if (isGiftToken == true && isserialNo == false && backRule != false)
                {
                    // A gift-token row needs the DTGiftToKenNO table to exist at all.
                    if (dtGT == null)
                    {
                        errorString = string.Format("第【{0}】行数据没有输入礼券号！", i + 1);
                        break;
                    }
                    DataRow[] dr = dtGT.Select(string.Format("fchrReceiptDetailID='{0}'", drDetail["fchrInOutVouchDetailID"]));
                    if (dr == null || dr.Length == 0)
                    {
                        errorString = string.Format("第【{0}】行数据没有输入礼券号！", i + 1);
                        break;
                    }
                    else
                    {
                        if (dr.Length != num1)
                        {
                            errorString = string.Format("第【{0}】行输入的数量与礼券号数量不一致！\n\n输入的数量为：{1},礼券号数量为：{2}", i + 1, num1.ToString(), dr.Length.ToString());
                            break;
                        }
                    }
                    if (!BusinessHelper.IsConnecttion())
                    {
                        RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                        return false;
                    }
                }
                else if (isGiftToken == true)
                {
                    // Serial-numbered gift tokens are counted against DTSerialNo. A gift token
                    // without serial numbers whose back rule is false needs no numbers.
                    if (isserialNo == true)
                    {
                        if (dtSN == null)
                        {
                            errorString = string.Format("第【{0}】行数据没有输入序列号！", i + 1);
                            break;
                        }
                        DataRow[] dr = dtSN.Select(string.Format("fchrReceiptDetailID='{0}'", drDetail["fchrInOutVouchDetailID"]));
                        if (dr == null || dr.Length == 0)
                        {
                            errorString = string.Format("第【{0}】行数据没有输入序列号！", i + 1);
                            break;
                        }
                        else
                        {
                            if (dr.Length != num1)
                            {
                                errorString = string.Format("第【{0}】行输入的数量与序列号数量不一致！\n\n输入的数量为：{1},序列号数量为：{2}", i + 1, num1.ToString(), dr.Length.ToString());
                                break;
                            }
                        }

                        if (!BusinessHelper.IsConnecttion())
                        {
                            RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                            return false;
                        }
                    }
                }
            }
            // Only the first row's problem is shown, and nothing has been written yet.
            if (!string.IsNullOrEmpty(errorString))
            {
                RetailMessageBox.ShowWarning(errorString);
                return false;
            }
            #endregion

            #region SN操作

            bool result = true;
            // The save counts as an edit only when the config node has SaveEdit set to true. The
            // existing voucher, its details and its serial rows are then loaded into dsSave by the
            // ID in fchrInOutVouchID.
            if (config.HasAttribute("SaveEdit"))
            {
                isEdit = Tools.GetBoolAttribute(config, "SaveEdit");
                if (isEdit)
                {
                    ExLabel inBaseLabel = (ExLabel)HandleEvent.FindControl("fchrInOutVouchID", handleEvent.SourceForm);
                    inBaseID = inBaseLabel.ControlValue;
                    SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text,
                        "SELECT * FROM dbo.InOutVouch WHERE fchrInOutVouchID = '" + SqlText(inBaseID) + "'", dsSave, "InOutVouch");


                    SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text,
                        "SELECT * FROM dbo.InOutVouchDetail WHERE fchrInOutVouchID = '" + SqlText(inBaseID) + "'", dsSave, "InOutVouchDetail");

                    // 存货序列号
                    SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text,
                        "SELECT * FROM dbo.InOutSerialNO WHERE fchrReceiptID = '" + SqlText(inBaseID) + "'", dsSave, "InOutSerialNO");

                }
            }
            #endregion

            // One connection is opened for the transaction, and the finally block below closes it.
            // Reads through ExecuteDataTable and ExecuteScalar use the connection string, not tx.
            SqlConnection conn = new SqlConnection(SysPara.ConnectionString);
            if (conn.State != ConnectionState.Open)
            {
                SqlAccess.Open(conn);
            }
            // tx carries the main save, the point updates and the local number writes below, so a
            // rollback undoes all of them together.
            IDbTransaction tx = SqlAccess.BeginTransaction(conn);

            string strFalselyNo = "";
            VipPointCashOnline vpco = new VipPointCashOnline();
            // Collects the detail IDs of rows that are both stored cards and serial-numbered as a
            // quoted, comma-separated list. Example: IDs a and b give 'a','b'.
            DataRow[] drTemp = dt.Select("fbitIsStoredCard=1 AND fbitSerialNo=1");

            #region 加载礼券号

            //加载礼券号
            if (drTemp.Length > 0)
            {
                foreach (DataRow dr1 in drTemp)
                {
                    if (strFalselyNo.Length == 0)
                    {
                        if (string.IsNullOrEmpty(inBaseID))
                        { strFalselyNo = "'" + SqlText(Tools.GetStringColumnValue(dr1["fchrInOutVouchDetailID"])) + "'"; }
                        else
                        {
                            strFalselyNo = "'" + SqlText(Tools.GetStringColumnValue(dr1["fchrInOutVouchDetailID"])) + "'";
                        }
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(inBaseID))
                        { strFalselyNo = strFalselyNo + ",'" + SqlText(Tools.GetStringColumnValue(dr1["fchrInOutVouchDetailID"])) + "'"; }
                        else
                        {
                            strFalselyNo = strFalselyNo + ",'" + SqlText(Tools.GetStringColumnValue(dr1["fchrInOutVouchDetailID"])) + "'";
                        }
                    }
                }
                // Passes the grid data and that list to VipPointCashOnline.SyncSerialNoData before
                // the main save runs.
                vpco.SyncSerialNoData(ds, strFalselyNo);

            }
            #endregion

            // Saves the form's main data on tx and returns an XML result; an empty result ends the
            // save with false.
            String inBaseIDCode = handleEvent.SaveMainWithTransaction((XmlElement)args.ConfigNode, control, tx);
            if (string.IsNullOrEmpty(inBaseIDCode))
            {
                return false;
            }
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(inBaseIDCode);
                // Reads the saved voucher's ID from the Value attribute of Data/fchrInOutVouchID,
                // and its code from Data/fchrCode.
                string vipminusrecordsId = doc.SelectSingleNode("Data/fchrInOutVouchID").Attributes["Value"].Value;
                string receiptCode = doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;
                #region 更新积分

                /******取出部门和仓库*****/
                string sql = string.Format("SELECT fchrDepartmentID ,fchrWarehouseID FROM storedefine");
                // Department and warehouse come from the first storedefine row. Empty values are
                // left out of the voucher update below.
                DataTable table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                string fchrDepartmentID = string.Empty;
                string fchrWarehouseID = string.Empty;
                if (table != null && table.Rows.Count > 0)
                {
                    fchrDepartmentID = table.Rows[0]["fchrDepartmentID"].ToString();
                    fchrWarehouseID = table.Rows[0]["fchrWarehouseID"].ToString();
                }

                // When editing, the amount already stored on the voucher is reversed first.
                // Example: if the voucher held 80, the detail row's fintMinus drops by 80 and the
                // consumer's fintMinusTotal rises by 80, and then the new amount is applied below.
                // This must run before the InOutVouch update, which overwrites the voucher's
                // fintMinus.
                if (isEdit) //如果是编辑
                {
                    StringBuilder sqlold = new StringBuilder();
                    //先取出原来的积分数值，然后更新单据行中的积分数
                    sqlold.Append("declare @fintPoint as DECIMAL(28,6) \n");
                    sqlold.Append("declare @fchrVipMinusRecordsDetailID as uniqueidentifier \n");
                    sqlold.AppendFormat("SELECT @fchrVipMinusRecordsDetailID =fchrVipMinusRecordsDetailID,@fintPoint=fintminus FROM inoutvouch WHERE fchrinoutvouchid='{0}'\t\n", SqlText(vipminusrecordsId));
                    sqlold.Append("UPDATE VipMinusRecordsDetail SET fintMinus=fintMinus-@fintPoint WHERE fchrVipMinusRecordsDetailID=@fchrVipMinusRecordsDetailID \n");

                    SqlAccess.ExecuteNonQuery(tx, CommandType.Text, sqlold.ToString());

                    //再更新VIPConsumer中的积分
                    sqlold = new StringBuilder();
                    sqlold.Append("declare @fintPoint as DECIMAL(28,6) \n");
                    sqlold.Append("declare @fchrVipMinusRecordsDetailID as uniqueidentifier \n");
                    sqlold.Append("declare @fchrVIPConsumerID as uniqueidentifier \n");
                    sqlold.AppendFormat("SELECT @fchrVipMinusRecordsDetailID =fchrVipMinusRecordsDetailID,@fintPoint=fintminus FROM inoutvouch WHERE fchrinoutvouchid='{0}'\t\n", SqlText(vipminusrecordsId));
                    // The consumer is found through the detail row the voucher currently points
                    // to.
                    sqlold.Append("SELECT @fchrVIPConsumerID =fchrVIPConsumerID FROM VipMinusRecordsDetail WHERE fchrVipMinusRecordsDetailID=@fchrVipMinusRecordsDetailID \n");
                    sqlold.Append("UPDATE VipConsumer SET fintMinusTotal=fintMinusTotal+@fintPoint WHERE fchrVIPConsumerID=@fchrVIPConsumerID \n");

                    SqlAccess.ExecuteNonQuery(tx, CommandType.Text, sqlold.ToString());
                }
                else
                {
                    /*检查是否被使用*/
                    StringBuilder subQuery = new StringBuilder();
                    // For a new voucher, this counts other vouchers already using this consumer's
                    // detail row on the record, leaving out the voucher just saved.
                    subQuery.AppendFormat("SELECT count(*) FROM inoutvouch WITH(noLock) WHERE fchrVipMinusRecordsDetailID IN (SELECT fchrVipMinusRecordsDetailID FROM VipMinusRecordsDetail WHERE fchrVipMinusRecordsID='{0}' AND fchrVIPConsumerID='{1}') AND fchrinoutvouchid not IN ('{2}') ", SqlText(fchrVipMinusRecordsIDValue), SqlText(fchrVipConsumerIDValue), SqlText(vipminusrecordsId));
                    DataTable checktb = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, subQuery.ToString());
                    // A failed check query ends the save with false.
                    if (checktb == null) return false;
                    if (checktb.Rows.Count > 0)
                    {
                        // If another voucher already uses the row, the just-saved voucher, its
                        // details and serial rows are deleted on tx, and stock is recalculated
                        // through sp_ModifyItemStocks. The save then reports the conflict and
                        // returns false.
                        if (checktb.Rows[0][0].ToString() != "0")
                        {
                            string sqlDel = string.Format("DELETE FROM inoutvouch WITH(TabLockX) WHERE fchrinoutvouchid='{0}' \n", SqlText(vipminusrecordsId));
                            sqlDel += string.Format("DELETE FROM inoutvouchdetail WITH(TabLockX) WHERE fchrinoutvouchid='{0}' \n", SqlText(vipminusrecordsId));
                            sqlDel += string.Format("DELETE InOutSerialNO WHERE fchrReceiptID='{0}' \n", SqlText(vipminusrecordsId));
                            sqlDel += string.Format("exec dbo.sp_ModifyItemStocks {0},'InOutVouch',0 ", SqlText(vipminusrecordsId));
                            SqlAccess.ExecuteNonQuery(tx, CommandType.Text, sqlDel);
                            RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0038);
                            return false;
                        }
                    }
                }

                string queryBuilder = string.Empty;
                // Each non-empty storedefine value adds its own ", column='value'" assignment to
                // the SET list below.
                if (!string.IsNullOrEmpty(fchrDepartmentID))
                {
                    queryBuilder += string.Format(",fchrDepartmentID='{0}'", SqlText(fchrDepartmentID));
                }
                if (!string.IsNullOrEmpty(fchrWarehouseID))
                {
                    queryBuilder += string.Format(",fchrWarehouseID='{0}'", SqlText(fchrWarehouseID));
                }

                // Links the voucher to the consumer's detail row on the record, stores the points
                // and the step IDs, and sets the voucher type to 0. SqlNumber parses in the
                // current culture and writes in the invariant one. Example: under a comma-decimal
                // culture, 12,5 is written as 12.5.
                queryBuilder = string.Format("UPDATE InOutVouch SET ftinOutVouchType=0, fchrvipminusrecordsdetailid=(SELECT top 1 fchrvipminusrecordsdetailid FROM VipMinusRecordsDetail WHERE fchrVipMinusRecordsID='{0}' AND fchrVIPConsumerID='{1}'),fintMinus={2},fchrVIPMinusRecordsStepID='{4}' {5} WHERE fchrInOutVouchID='{3}'", SqlText(fchrVipMinusRecordsIDValue), SqlText(fchrVipConsumerIDValue), SqlNumber(fintMinusValue), SqlText(vipminusrecordsId), SqlText(fintStandardvalue), queryBuilder);
                SqlAccess.ExecuteNonQuery(tx, CommandType.Text, queryBuilder);

                
                // Adds the spent points to the detail row's running total for this record and
                // consumer.
                queryBuilder = string.Format("UPDATE VipMinusRecordsDetail SET fintMinus=isnull(fintMinus,0)+{2} WHERE fchrVipMinusRecordsID='{0}' AND fchrVIPConsumerID='{1}'",
                    SqlText(fchrVipMinusRecordsIDValue), SqlText(fchrVipConsumerIDValue), SqlNumber(fintMinusValue));//加上isnull防止在线兑付时候的null操作
                SqlAccess.ExecuteNonQuery(tx, CommandType.Text, queryBuilder);

                // Takes the same amount off the consumer's available total. Example: a total of
                // 500 with 150 spent leaves 350.
                queryBuilder = string.Format("UPDATE VipConsumer SET fintMinusTotal=isnull(fintMinusTotal,0)-{1} WHERE  fchrVIPConsumerID='{0}'",
                    SqlText(fchrVipConsumerIDValue), SqlNumber(fintMinusValue));
                SqlAccess.ExecuteNonQuery(tx, CommandType.Text, queryBuilder);
                #endregion
                bool isOffLine = false;

                /********** 积分兑换回写序列号（GiftToken）*********/
                bool saleResult = true;
                DataTable snTable = new DataTable();

                bool Gresult = true;
                bool Vresult = true;

                bool productTokenResult = false;
                bool SN_GiftToken_Result = false;
                snTable = new DataTable();
                // For a new voucher: gift-token info is saved on tx, the saved serial and token
                // numbers are re-queried, and they are marked sold online. Stored-card info is
                // then saved and checked online, but only while errorString is still empty.
                if (!isEdit) //如果是新增
                {
                    #region ===添加线下礼券支持===

                    Gresult = vpco.SaveGiftToKenInfo(tx, ds, vipminusrecordsId, ref errorString);
                    SN_GiftToken_Result = Gresult;
                    //序列号字段：SN
                    string qSN = string.Format(@"SELECT dbo.Item.fchrItemID, fchrSN, '0' AS flotRate,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO
                                                    FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                    INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                    INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                    WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'
                                                    union all
                                                    SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, '0' AS flotRate,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO
                                                    FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                    INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                    INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                    WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'", SqlText(vipminusrecordsId), SqlText(receiptCode));

                    // The union returns serial numbers (fbitSN 1) and gift-token numbers (fbitSN
                    // 0) of gift-token detail rows in one column layout for the online call. It
                    // runs through the connection string, not on tx.
                    snTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, qSN);
                    int wayoffline = 0;
                    // isOffLine and wayoffline are passed by reference and set by the call.
                    saleResult = vpco.AddSerialNo(snTable, ref isOffLine, ref errorString, ref wayoffline);

                    if (errorString == "")
                    {
                        Vresult = vpco.SaveStoredCardInfo(tx, ds, vipminusrecordsId, ref errorString);

                        if (Vresult)
                        {
                            Vresult = vpco.CheckAndSaveSavingCardInfo(ds, true, ref productTokenResult, ref errorString);
                        }
                    }
                    #endregion
                }
                else
                {
                    #region ===添加线下礼券支持===

                    // For an edit, the Edit variants take the same steps. The serial query is
                    // keyed by the original voucher ID inBaseID, and its rows are typed 'saled'.
                    Gresult = vpco.EditGiftToKenInfo(tx, ds, vipminusrecordsId, ref errorString);
                    SN_GiftToken_Result = Gresult;
                    //序列号字段：SN
                    string qSN = string.Format(@"SELECT dbo.Item.fchrItemID, fchrSN, 'saled' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                    FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                    INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                    INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                    WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'
                                                    union all
                                                    SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, 'saled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                    FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                    INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                    INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                    WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'", SqlText(inBaseID), SqlText(receiptCode));
                    snTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, qSN);
                   
                    // Any message left in errorString skips the stored-card steps below.
                    saleResult = vpco.EditSerialNo(snTable, ref errorString);

                    if (errorString == "")
                    {
                        Vresult = vpco.EditStoredCardInfo(tx, ds, vipminusrecordsId, ref errorString);
                        if (Vresult)
                        {
                            Vresult = vpco.EditSavingCardInfo(ds, true, ref productTokenResult, ref errorString);
                            // In the edit path, productTokenResult is overwritten with the online
                            // card result.
                            productTokenResult = Vresult;
                        }
                    }
                    #endregion
                }

                // Commits only when the serial, card and gift-token results are all true.
                // Otherwise online serial changes are reverted, the transaction is rolled back,
                // and false is returned.
                if (saleResult && Vresult && Gresult)
                {
                    #region 清除同步失败记录
                    // After a successful online card step, the OnLineFailedRecord rows of this
                    // voucher are deleted on tx. The new voucher ID is used, or inBaseID when
                    // editing.
                    if (productTokenResult)
                    {
                        string strFalselyNos = "";

                        if (string.IsNullOrEmpty(inBaseID))
                        {
                            strFalselyNos = vipminusrecordsId;
                        }
                        else
                        {
                            strFalselyNos = inBaseID;
                        }
                        string strClean = string.Format("DELETE FROM OnLineFailedRecord WHERE fchrMainID = '{0}'", SqlText(strFalselyNos));
                        SqlAccess.ExecuteNonQuery(tx, CommandType.Text, strClean);
                    }
                    #endregion
                    // Commit happens only after every local write and online step above has
                    // reported success.
                    tx.Commit();


                    // After commit, the stored-card and gift-token number tables are removed from
                    // the grid's DataSet.
                    if (ds.Tables.Contains("DTSavingCardNO"))
                    {
                        ds.Tables.Remove("DTSavingCardNO");
                    }
                    if (ds.Tables.Contains("DTGiftToKenNO"))
                    {
                        ds.Tables.Remove("DTGiftToKenNO");
                    }
                    // errorString can still hold a message after a successful commit; it is only
                    // logged.
                    if (!string.IsNullOrEmpty(errorString))
                    {
                        Logger.WriteLine(errorString);
                    }
                }
                else
                {
                    //还原礼券号码
                    bool result1 = false;
                    string errror = "";
                    DataTable dttTemp_s = new DataTable();
                    DataTable dttTemp_u = new DataTable();
                    DataTable dttTempBack = new DataTable();

                    // Sold-state rows are read before the rollback and unsold-state rows after it.
                    // The two are merged on detail ID and number, then sent to CancelSerialNo,
                    // which flips each row's type before calling the service.
                    if (result)
                    {
                        dttTemp_s=vpco.RollbackSN(vipminusrecordsId, receiptCode, SN_GiftToken_Result, "saled", ref errror);
                    }
                    // The rollback comes between the two reads, so each RollbackSN call sees the
                    // database on its own side of the rollback.
                    tx.Rollback();
                    if (result)
                    {
                        dttTemp_u = vpco.RollbackSN(vipminusrecordsId, receiptCode, SN_GiftToken_Result, "unsaled", ref errror);
                    }
                    if (result)
                    {
                        if (dttTemp_s == null || dttTemp_u == null)
                        {
                            Logger.WriteLine("在线回滚礼券号码出错：" + errror);
                        }
                        else
                        {
                            // Any null table from the RollbackSN calls skips the merge and logs
                            // the rollback error instead.
                            dttTempBack=vpco.MergeDataTable(dttTemp_s, dttTemp_u, "fchrReceiptDetailID", "fchrSN");
                            if (dttTempBack != null && dttTempBack.Rows.Count != 0)
                            {
                                result1 = CancelSerialNo(dttTempBack, ref errror);
                                if (!result1 && !string.IsNullOrEmpty(errror))
                                {
                                    Logger.WriteLine("在线回滚礼券号码出错：" + errror);
                                }
                            }
                        }
                    }

                    // The failure message includes errorString when there is one, and uses a
                    // generic message otherwise.
                    if (!string.IsNullOrEmpty(errorString))
                    {
                        Logger.WriteLine(errorString);
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0046 + errorString);
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0047);
                    }
                    return false;
                }



                #region 提示单据号
                // Shows the new voucher code after a successful save.
                RetailMessageBox.ShowInformation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0048 + receiptCode);
                #endregion

                bool showPrint = false;
                try
                {
                    // A missing or non-boolean NeedPrint attribute throws, and that is treated as
                    // no print.
                    showPrint = Convert.ToBoolean(args.ConfigNode.Attributes["NeedPrint"].Value);
                }
                catch { showPrint = false; }

                if (showPrint)
                {
                    string temPrintID = string.Empty;
                    string templateControl = Tools.GetStringSysPara("PrinterType");

                    // System parameter PrinterType "1" selects the _C template and "0" the plain
                    // one. Any other value leaves the template ID empty.
                    switch (templateControl)
                    {
                        case "1":
                            temPrintID = "LSDVIPMinusVouch_C";
                            break;
                        case "0":
                            temPrintID = "LSDVIPMinusVouch";
                            break;
                    }

                    PrintReceipt.Print(temPrintID, vipminusrecordsId);
                }

                #region 清空控件
                // Clearing happens only after commit, so a failed save leaves the entered data in
                // place.
                ClearAll(args);
                handleEvent.ClearClick((XmlElement)config, control);
                #endregion
                return true;
            }
            catch (Exception e)
            {
                // Any exception after the main save rolls back tx and is only logged; the user
                // sees no message.
                tx.Rollback();
                Logger.WriteLine(e.Message);
                return false;
            }
            finally
            {
                // The connection is closed only if it is still open.
                if (conn.State == ConnectionState.Open)
                {
                    SqlAccess.Close(conn);
                }
            }
        }

        /// <summary>
        /// 设置ＳＮ为已售状态
        /// </summary>
        /// <param name="dtSN"></param>
        /// <param name="errorString"></param>
        /// <param name="offLine"></param>
        /// <returns></returns>     
        private bool AddSerialNo(DataTable dtSN, ref string errorString, ref int offLine)
        {
            // Marks serial rows as sold through SNOnlineOperator. A disconnect message with system
            // parameter GiftTokenOffLine on counts as success and sets offLine to 1. Any other
            // failure with a message returns false and passes the message on. A failure with an
            // empty message returns true. A null or empty table returns true without a call.
            if (dtSN != null && dtSN.Rows.Count > 0)
            {
                SNOperationType type = SNOperationType.GiftTokenSaleOperate;
                string errMsg = string.Empty;
                bool result = SNOnlineOperator.SetSNStatus(type, Tools.GetStringSysPara("AccountId"), Tools.GetStringSysPara("StoreId"), DateTime.Now, dtSN, ref errMsg, null);
                if (!result && !string.IsNullOrEmpty(errMsg))
                {
                    // Offline acceptance needs both the exact disconnect message and the
                    // GiftTokenOffLine setting.
                    if (errMsg == WSOnlineAgent.DisConnectMsg && Tools.GetBoolSysPara("GiftTokenOffLine"))
                    {
                        offLine = 1;
                        return true;
                    }
                    errorString = errMsg;
                    return false;
                }
            }
            return true;
        }

        private bool DeleteSerialNo(DataTable dtSN, ref string errorString, bool isOffLine)
        {
            // A null or empty table succeeds without calling the service; otherwise
            // SNUpdateAndDelete does the work.
            if (dtSN != null && dtSN.Rows.Count > 0)
            {
                if (!SNUpdateAndDelete(ref errorString, dtSN, isOffLine))
                {
                    return false;
                }
            }
            return true;
        }

        private bool CancelSerialNo(DataTable dtSN, ref string errorString)
        {
            // Flips each row's fchrType: 'unsaled' becomes 'saled', and anything else becomes
            // 'unsaled'. The table is then sent to SetVIPSNBack as a GiftTokenSaleBack. Any
            // failure returns false, and a disconnect is reported with a fixed connection message.
            // Example: a row typed 'saled' is sent as 'unsaled'.
            if (dtSN != null && dtSN.Rows.Count > 0)
            {
                foreach (DataRow dr in dtSN.Rows)
                {
                    if (Tools.GetStringColumnValue(dr["fchrType"]) == "unsaled")
                    {
                        dr["fchrType"] = "saled";
                    }
                    else
                    {
                        dr["fchrType"] = "unsaled";
                    }
                }
                // AcceptChanges makes the flipped values the rows' current, unchanged state before
                // the table is sent.
                dtSN.AcceptChanges();

                SNOperationType type = SNOperationType.GiftTokenSaleBack;
                string errMsg = string.Empty;
                bool success = false;
                // The success flag passed by reference is not read afterwards; only the return
                // value decides the result.
                bool result = SNOnlineOperator.SetVIPSNBack(type, Tools.GetStringSysPara("AccountId"), Tools.GetStringSysPara("StoreId"), DateTime.Now, 0, dtSN, ref success, ref errMsg);
                if (!result)
                {
                    if (!string.IsNullOrEmpty(errMsg))
                    {
                        if (errMsg == WSOnlineAgent.DisConnectMsg)
                        {
                            errorString = "无法连接到服务器，请确保网络连接正常！";
                        }
                        else
                        {
                            errorString = errMsg;
                        }
                        return false;
                    }
                    return false;
                }
            }
            return true;
        }

        private bool SNUpdateAndDelete(ref string errorString, DataTable dt, bool isOffLine)
        {
            // Sends the rows as GiftTokenSaleOperate through SetVIPSNBack. A disconnect is
            // accepted for an offline voucher and reported with resource message 0050 otherwise.
            // Other messages are passed through, and a failure without a message counts as
            // success.
            SNOperationType type = SNOperationType.GiftTokenSaleOperate;
            string errMsg = string.Empty;
            bool success = false;
            bool result = SNOnlineOperator.SetVIPSNBack(type, Tools.GetStringSysPara("AccountId"), Tools.GetStringSysPara("StoreId"), DateTime.Now, 0, dt, ref success, ref errMsg);
            if (!result && !string.IsNullOrEmpty(errMsg))
            {
                // Offline vouchers tolerate losing the server while their numbers are released.
                if (errMsg == WSOnlineAgent.DisConnectMsg)
                {
                    if (isOffLine)
                    {
                        return true;
                    }
                }

                if (errMsg == WSOnlineAgent.DisConnectMsg && !isOffLine)
                {
                    errorString = UFIDA_Retail_VipDoWith.RES_STR_INFO_0050;
                }
                else
                {
                    errorString = errMsg;
                }
                return false;
            }
            return true;
        }
        #endregion

        /// <summary>
        /// 删除积分兑换单
        /// </summary>
        /// <param name="sender">删除按钮</param>
        /// <param name="args">包含详细信息的事件参数</param>
        public void DeleteReceipt(object sender, ExternalMethodCallArgs args)
        {
            // 删除礼券号
            //  (1)调服务删除线上礼券表SN,SN订单关联和门店SN收集表中的数据
            string errMessage = string.Empty;         
            // Deletes the grid's current voucher. Vouchers already exported are refused, and the
            // user must confirm. Gift-token and serial numbers are then released online, and the
            // local token and stored-card number rows are deleted on a transaction. Stored cards
            // are reset to unsold online, and finally the voucher is deleted through the
            // Delete_VipMinusRecord template before commit. An online failure reverts a completed
            // release and rolls back.
            HandleEvent handleEvent = args.HandleEvent;
            ExPageGrid receiptGrid = (ExPageGrid)HandleEventHelper.FindControl("MainDataGrid", args.HandleEvent.SourceForm);
            Form frmMain = args.HandleEvent.SourceForm;


            string str = string.Empty;
            string deleteTemplateID = "Delete_VipMinusRecord";//未加前缀前的模板号
            Type typeGrid = receiptGrid.GetType();

            PropertyInfo propInfoDataSource = handleEvent.GetPropertyInfo(receiptGrid, "DataSource");
            DataSet dsDataSource = (DataSet)propInfoDataSource.GetValue(receiptGrid, null);
            // Needs a data source that contains the detail table; the next check requires at least
            // one row.
            if (dsDataSource == null || dsDataSource.Tables.Count <= 0 || !dsDataSource.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0051);
                return;
            }
            DataTable dtDataSource = dsDataSource.Tables[ApplicationConstraints.DetailTableName];
            if (dsDataSource.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0052);
                return;
            }

            // CurrentRowIndex is read by reflection as an object array, and its first element is
            // parsed as the row index.
            Object[] objCurrentRow = (Object[])typeGrid.InvokeMember("CurrentRowIndex", BindingFlags.GetProperty,
                       null, receiptGrid, null);
            if (objCurrentRow.Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0053);
                return;
            }

            int rowIndex = int.Parse(objCurrentRow[0].ToString());
            propInfoDataSource = handleEvent.GetPropertyInfo(frmMain, "PrimaryKey");
            // The form's PrimaryKey property names the ID column; an empty name stops the delete.
            string pkName = propInfoDataSource.GetValue(frmMain, null).ToString();
            if (string.IsNullOrEmpty(pkName))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0054);
                return;
            }

            // The voucher code comes from the grid column named 单据号 and is used to tag the numbers
            // sent online.
            string invouchID = dtDataSource.Rows[rowIndex][pkName].ToString();
            string billCode = dtDataSource.Rows[rowIndex]["单据号"].ToString();

            /*校验是否已经上传*/
            str = string.Format("SELECT fbitExport, ftinOffLine FROM InOutVouch WITH(NOLOCK) WHERE fchrInOutVouchID = '{0}'", SqlText(invouchID));


            DataTable dtCheck = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, str);
            if (dtCheck == null || dtCheck.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0055);
                return;
            }
            // A true fbitExport in the first column means the voucher was already uploaded, so it
            // cannot be deleted.
            if (Tools.GetBoolColumnValue(dtCheck.Rows[0][0]))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0056);
                return;
            }

            // The second button is the default, and a No answer ends the delete.
            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_VipDoWith.RES_STR_INFO_0057, MessageBoxDefaultButton.Button2) == DialogResult.No)
            {
                return;
            }
            // The data access Delete call receives a one-row copy of the selected row, in a
            // DataSet and table both named Main, tagged with the TemplateID.
            DataRow dr = dtDataSource.Rows[rowIndex];
            DataSet dsInfo = new DataSet("Main");
            DataTable dtTemp = dtDataSource.Clone();
            dsInfo.Tables.Add(dtTemp);
            DataRow rowTemp = dtTemp.NewRow();
            rowTemp.ItemArray = dr.ItemArray;
            dtTemp.Rows.Add(rowTemp);
            dtTemp.TableName = "Main";

            dsInfo.ExtendedProperties.Add("TemplateID", deleteTemplateID);

            bool isOffLine = false;
            // ftinOffLine equal to 2 marks an offline voucher, for which a disconnect while
            // releasing numbers is accepted.
            if (Tools.GetIntColumnValue(dtCheck.Rows[0][1]) == 2)
            {
                isOffLine = true;
            }

            SqlConnection conn = new SqlConnection(SysPara.ConnectionString);
            if (conn.State != ConnectionState.Open)
            {
                SqlAccess.Open(conn);
            }
            // tx covers only the local number-table deletes below.
            IDbTransaction tx = SqlAccess.BeginTransaction(conn);


            #region 删除礼券号
            /*在线处理SN*/
            string detailStr = string.Format(@"SELECT dbo.Item.fchrItemID, fchrSN, '0' AS flotRate,'unsaled' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                        FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                        INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                        INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                        WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'
                                                        union all
                                                        SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, '0' AS flotRate,'unsaled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                        FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                        INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                        INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                        WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'", SqlText(invouchID), SqlText(billCode));
            // Same union of serial and gift-token numbers as the save, with every row typed
            // 'unsaled' so the service releases them.
            DataTable dtH = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, detailStr);

            if (dtH != null && dtH.Rows.Count > 0)
            {
                // When there are numbers to release, a server connection is required; without one
                // the transaction is rolled back and the delete ends.
                if (!BusinessHelper.IsConnecttion())
                {
                    tx.Rollback();
                    RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                    return;
                }
            }

            // Numbers are released online before any local delete. resultRollbackSN records
            // whether that release succeeded, so only a completed release is reverted later.
            bool resultSN = DeleteSerialNo(dtH, ref errMessage, isOffLine);
            bool resultRollbackSN = resultSN;


            #region 删除促销品记录

            string proStr = "";

            // Gift-token number rows are deleted on tx whatever the release result; a failure
            // below rolls this back.
            proStr = string.Format("DELETE FROM ReceiptGiftTokenNO WHERE fchrReceiptID = '{0}'", SqlText(invouchID));
            SqlAccess.ExecuteNonQuery(tx, CommandType.Text, proStr);

            #endregion
            if (resultSN)
            {
                // The voucher's stored-card numbers, together with each detail row's item ID, are
                // read before their rows are deleted on tx.
                str = string.Format(@"select ReceiptSavingCardNO.*,InOutVouchDetail.fchrItemID from InOutVouchDetail WITH(NOLOCK) INNER JOIN ReceiptSavingCardNO WITH(NOLOCK) ON ReceiptSavingCardNO.fchrReceiptDetailID = InOutVouchDetail.fchrInOutVouchDetailID WHERE ReceiptSavingCardNO.fchrReceiptID = '{0}'", SqlText(invouchID));
                DataTable thDt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, str);
                thDt.TableName = "DelReceiptSavingCardNO";

                proStr = string.Format("DELETE FROM ReceiptSavingCardNO WHERE fchrReceiptID = '{0}'", SqlText(invouchID));
                SqlAccess.ExecuteNonQuery(tx, CommandType.Text, proStr);
                #region 发放储值卡
                if (thDt != null && thDt.Rows.Count > 0)
                {
                    if (!BusinessHelper.IsConnecttion())
                    {
                        tx.Rollback();
                        RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                        return;
                    }

                    // Columns are added only when missing.
                    if (!thDt.Columns.Contains("fbitSaled"))
                    {
                        thDt.Columns.Add("fbitSaled", typeof(string));
                    }
                    if (!thDt.Columns.Contains("fbitIsGift"))
                    {
                        thDt.Columns.Add("fbitIsGift", typeof(string));
                    }
                    if (!thDt.Columns.Contains("flotAmount"))
                    {
                        thDt.Columns.Add("flotAmount", typeof(string));
                    }
                    if (!thDt.Columns.Contains("flotDisAmount"))
                    {
                        thDt.Columns.Add("flotDisAmount", typeof(string));
                    }
                    if (!thDt.Columns.Contains("fchrItemID"))
                    {
                        thDt.Columns.Add("fchrItemID", typeof(string));
                    }
                    if (!thDt.Columns.Contains("flotRealAmount"))
                    {
                        thDt.Columns.Add("flotRealAmount", typeof(string));
                    }


                    // Every card row gets '0' for sold, gift and all three amount columns before
                    // it is sent online.
                    foreach (DataRow dr2 in thDt.Rows)
                    {
                        dr2["fbitSaled"] = "0";
                        dr2["fbitIsGift"] = "0";
                        dr2["flotAmount"] = System.Convert.ToString(0);
                        dr2["flotRealAmount"] = System.Convert.ToString(0);
                        dr2["flotDisAmount"] = System.Convert.ToString(0);

                    }
                    // The card service's result replaces resultSN, and any message lands in
                    // errMessage.
                    resultSN = CardOnLineHelper.SetCardSaleStatus(thDt, ref errMessage);
                }
                #endregion
            }
            // A failed step, or any leftover message, ends the delete: the online release is
            // reverted if it completed, the transaction is rolled back, and the error is shown and
            // logged.
            if (!resultSN || !string.IsNullOrEmpty(errMessage))
            {
                // CancelSerialNo flips the 'unsaled' rows back to 'saled'; its own failure is only
                // logged.
                if (resultRollbackSN)
                {
                    string errMessagetemp = string.Empty;
                    bool resulttemp = true;
                    resulttemp = CancelSerialNo(dtH, ref errMessagetemp);
                    if (!resulttemp && !string.IsNullOrEmpty(errMessagetemp))
                    {
                        Logger.WriteLine(errMessagetemp);
                    }
                }
                tx.Rollback();
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0058 + errMessage);
                Logger.WriteLine(errMessage);
                return;
            }
            #endregion

            ///****删除单据****///
            DataAccess.Data access = new DataAccess.Data();
            // str, which held the last SQL text, now receives the Delete call's output, and
            // errMessage its error.
            access.Delete("<Data/>", dsInfo, ref str, ref errMessage);

            if (!string.IsNullOrEmpty(errMessage))
            {
                tx.Rollback();
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0058 + errMessage);
                Logger.WriteLine(errMessage);
                return;
            }
            // After commit, the row leaves the grid's table and the grid is re-bound by reflection
            // through DataSource and DataBind.
            tx.Commit();
            RetailMessageBox.ShowInformation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0059);
            dtDataSource.Rows.Remove(dr);
            typeGrid.InvokeMember("DataSource", BindingFlags.SetProperty, null, receiptGrid, new object[] { dsDataSource });
            typeGrid.InvokeMember("DataBind", BindingFlags.InvokeMethod, null, receiptGrid, null);
            dtDataSource.Dispose();
            access = null;
            dsInfo.Dispose();
        }
        /// <summary>
        /// 设置积分兑换规则
        /// </summary>
        public void SetVipStepCondition(object sender, ExternalMethodCallArgs args)
        {
            //common base for 标准积分和实际积分
            Form f = sender as Form;
            // Defers setup to the form's Shown event. Each call attaches one more fatherForm_Shown
            // handler.
            f.Shown += new EventHandler(fatherForm_Shown);
        }
        void fatherForm_Shown(object sender, EventArgs e)
        {
            // On the form titled VIP积分兑付单查看, it fills the standard-point text and the end-date
            // text once, if empty. On any other form, it stores the voucher's serial and
            // gift-token numbers as system parameter VIPPointSN. Then, if the step reference has
            // no filter yet, it sets one, loads the steps as a preselected data set with
            // '+'-joined text, and sets the end date. Errors are logged.
            try
            {
                // The form is identified by its window title text.
                if ((sender as Form).Text == "VIP积分兑付单查看")
                {
                    //由积分兑换规则进行积分值设置
                    ExLabel fStandardValue = HandleEvent.FindControl("fintStandard", sender as Form) as ExLabel;
                    ExTextBox fControlValue = HandleEvent.FindControl("fintStandardValue", sender as Form) as ExTextBox;
                    // Filled only when empty, so an existing value is kept. HasChanged is then
                    // reset so these filled values do not leave the form marked as changed.
                    if (string.IsNullOrEmpty(fControlValue.ControlValue))
                    {
                        string pointValue = GetStandardPoint(fStandardValue.ControlValue);
                        fControlValue.ControlValue = pointValue;
                        ExTextBox fdtmMinusEndDateValue = HandleEventHelper.FindControl("fdtmMinusEndDateValue", sender as Form) as ExTextBox;
                        ExDatePicker fdtmMinusEndDate = HandleEventHelper.FindControl("fdtmMinusEndDate", sender as Form) as ExDatePicker;
                        string strNow = string.Empty;
                        if (!string.IsNullOrEmpty(fdtmMinusEndDate.ControlValue))
                        {
                            strNow = Tools.GetDateTime(fdtmMinusEndDate.ControlValue).ToString(SysPara.FormatDate());
                        }
                        fdtmMinusEndDateValue.ControlValue = strNow;
                        (sender as frmMain).HasChanged = false;
                    }
                    return;
                }
                // The voucher ID and code key the number query, whose rows are all typed
                // 'unsaled'.
                ExLabel fMainID = HandleEvent.FindControl("fchrInOutVouchID", sender as Form) as ExLabel;
                ExLabel fchrCode = HandleEvent.FindControl("fchrCode", sender as Form) as ExLabel;
                string sql = string.Format(@"SELECT dbo.Item.fchrItemID, fchrSN, 'unsaled' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                        FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                        INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                        INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                        WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'
                                                        union all
                                                        SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, 'unsaled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                        FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                        INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                        INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                        WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'", SqlText(fMainID.ControlValue), SqlText(fchrCode.ControlValue));
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                // The numbers are stored under a system parameter rather than on the form.
                SysPara.AddSysPara("VIPPointSN", dt);
                RefControl standardControl = HandleEvent.FindControl("fintStandard", sender as Form) as RefControl;
                // An empty ParentCondition means the reference has not been set up on this form
                // yet, so setup runs only once per form.
                if (string.IsNullOrEmpty(standardControl.ParentCondition))
                {
                    ExLabel refcMinusRecordCode = HandleEvent.FindControl("fchrVipMinusRecordsID", sender as Form) as ExLabel;
                    RefControl refcDescription = HandleEvent.FindControl("fchrDescription", sender as Form) as RefControl;
                    standardControl.ParentCondition = string.Format(" fchrvipminusrecordsid='{0}' ", SqlText(refcMinusRecordCode.ControlValue));
                    //加载项目积分规则
                    string setPoint = GetStandardPoint(standardControl.ControlValue);
                    DataSet ds1 = new DataSet();
                    // The step rows for the stored IDs become the reference's selected data set,
                    // named as the detail table.
                    DataTable stt = GetStandardPointTable(standardControl.ControlValue);
                    // A boolean select column with default true is added, so every loaded step
                    // starts out marked as selected.
                    DataColumn dc1 = new DataColumn();
                    dc1.DataType = Type.GetType("System.Boolean");
                    dc1.ColumnName = ApplicationConstraints.SelectColumnName;
                    dc1.DefaultValue = true;
                    stt.Columns.Add(dc1);
                    stt.TableName = ApplicationConstraints.DetailTableName;
                    ds1.Tables.Add(stt);
                    // The flag is on only while the text is written and the selection set.
                    standardControl.IgnoreTextChange = true;
                    standardControl.TextBox.Text = setPoint;
                    standardControl.SelectedDataSet = ds1;
                    standardControl.IgnoreTextChange = false;

                    //初始化设置标准积分参照的只读属性
                    SetControlState((Form)(sender));
                    ExTextBox fdtmMinusEndDateValue = HandleEventHelper.FindControl("fdtmMinusEndDateValue", sender as Form) as ExTextBox;
                    ExDatePicker fdtmMinusEndDate = HandleEventHelper.FindControl("fdtmMinusEndDate", sender as Form) as ExDatePicker;
                    string strNow = string.Empty;
                    if (!string.IsNullOrEmpty(fdtmMinusEndDate.ControlValue))
                    {
                        strNow = Tools.GetDateTime(fdtmMinusEndDate.ControlValue).ToString(SysPara.FormatDate());
                    }
                    fdtmMinusEndDateValue.ControlValue = strNow;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("[VipDoWith.VipPointCash][fatherForm_Shown]" + ex.Message);
            }
        }
        private string GetStandardPoint(string controlValue)
        {
            // Joins each step row's fintStandard with '+' in query order. Example: rows 100 and 50
            // give "100+50". A null table gives "", and so does any exception, which is logged.
            try
            {
                DataTable tb = GetStandardPointTable(controlValue);
                string fstr = "";
                if (tb != null)
                {
                    // No '+' is placed before the first value, so one row gives just its number.
                    foreach (DataRow dr in tb.Rows)
                    {
                        if (fstr != "")
                        {
                            fstr += "+";
                        }
                        fstr += dr["fintStandard"].ToString();
                    }
                }
                return fstr;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("[VipDoWith.VipPointCash][GetStandPoint]" + ex.Message);
                return "";
            }
        }

        private DataTable GetStandardPointTable(string stepId)
        {
            // Takes a comma-separated ID list. When it has no quote, each item is wrapped in
            // quotes: a,b becomes 'a','b'. A value that already contains a quote is placed inside
            // IN (...) unchanged.
            if (stepId.IndexOf('\'') < 0)
            {
                string[] spr = stepId.Split(',');
                stepId = "";
                foreach (string strp in spr)
                {
                    if (stepId != "")
                    {
                        stepId += ",";
                    }
                    stepId = stepId + "'" + strp + "'";
                }
            }
            // The query returns at most one row per distinct ID in the IN list.
            string strSql = string.Format("SELECT fchrVIPMinusRecordsStepID,fintStandard,fchrRemark FROM dbo.VIPMinusRecordsStep WHERE fchrVIPMinusRecordsStepID IN ({0})", stepId);
            DataTable tb = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            return tb;
        }

        /// <summary>
        /// 添加基础检索条件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SetFilter(object sender, ExternalMethodCallArgs args)
        {
            // Runs as the step selector opens: the '+' separators in the box become commas via
            // SetState(true), and then the box is made read-only again.
            RefControl refControlStandardPoint = HandleEvent.FindControl("fintStandard", args.HandleEvent.SourceForm) as RefControl;
            ////SelectButton的value，表示了参照控件选择按钮的打开和关闭状态
            ////状态为True时则表示是按钮被使用
            ////状态为False时，表示点击了取消按钮，此时之前的内容不变动

            SetState(true, refControlStandardPoint);

            SetControlState(args.HandleEvent.SourceForm);//设置标准积分带出方式
        }


        public void SetFilterClosed(object sender, ExternalMethodCallArgs args)
        {

            // Runs when the step selector closes. If the dialog was not confirmed and SetThisPoint
            // had set the button Tag to false, the actual points and the whole selection are
            // wiped. Either way, a cancelled dialog gets its text switched back to '+' separators.
            // A confirmed dialog leaves the text unchanged.
            RefControl refControlStandardPoint = HandleEvent.FindControl("fintStandard", args.HandleEvent.SourceForm) as RefControl;
            if (((Form)(refControlStandardPoint.SelectForm)).DialogResult != DialogResult.OK)
            {
                // A null Tag means SetThisPoint has not judged the sum yet, so the selection is
                // kept.
                if (refControlStandardPoint.SelectButton.Tag != null)
                {
                    bool selectorTag = (bool)(refControlStandardPoint.SelectButton.Tag);
                    ////被使用，实际积分重置
                    if (!selectorTag)
                    {
                        ExNumbericText fintMinus = HandleEvent.FindControl("fintMinus", args.HandleEvent.SourceForm) as ExNumbericText;
                        fintMinus.ControlValue = string.Empty;
                        refControlStandardPoint.SelectedDataSet = null;
                        refControlStandardPoint.RefID = string.Empty;
                        refControlStandardPoint.RefName = string.Empty;
                        refControlStandardPoint.RefNo = string.Empty;
                        refControlStandardPoint.TextBox.Text = string.Empty;
                    }

                }
                // Restores '+' separators after a cancel, e.g. "100,50" becomes "100+50".
                SetState(false, refControlStandardPoint);
            }

            SetControlState(args.HandleEvent.SourceForm);//设置标准积分带出方式

        }

        private void SetState(bool selecting, RefControl refc)
        {
            // Switches separators with IgnoreTextChange on during the write: '+' becomes ',' while
            // selecting, and ',' becomes '+' afterwards. Example: "100+50" and "100,50" map to
            // each other.
            refc.IgnoreTextChange = true;
            if (selecting)
            {
                refc.TextBox.Text = refc.TextBox.Text.Replace("+", ",");
            }
            else
            {
                refc.TextBox.Text = refc.TextBox.Text.Replace(",", "+");
            }
            refc.IgnoreTextChange = false;
        }
        /// <summary>
        /// 设置来源积分参照状态--不能被手工修改
        /// </summary>
        public void SetControl(object sender, ExternalMethodCallArgs args)
        {
            Form f = sender as Form;
            // Attaches fatherForm_Shown1 so that the standard-point box is made read-only once the
            // form is shown.
            f.Shown += new EventHandler(fatherForm_Shown1);
        }
        void fatherForm_Shown1(object sender, EventArgs e)
        {
            // Called from the Shown event, so the form's controls can be found by name at that
            // point.
            SetControlState(sender as Form);
        }
        private void SetControlState(Form f)
        {
            // The text box is made read-only but keeps the normal window background, so it looks
            // like an input while its text can't be typed.
            RefControl standardControl = HandleEvent.FindControl("fintStandard", f) as RefControl;
            standardControl.TextBox.ReadOnly = true;
            standardControl.TextBox.BackColor = System.Drawing.SystemColors.Window;
        }

        private static string SqlText(object value)
        {
            // Converts the value to a string and doubles single quotes for use inside a quoted SQL
            // literal; null becomes an empty string. Example: O'Neil becomes O''Neil.
            return Convert.ToString(value).Replace("'", "''");
        }

        private static string SqlNumber(string value)
        {
            // Parses in the current culture and writes in the invariant one, so the SQL always
            // uses a dot as the decimal separator. Empty or non-numeric text throws a
            // FormatException.
            return double.Parse(value).ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
