/*
 * Looks up VIP members for a points-redemption receipt, fills the receipt's item grid with
 * redeemable items, and saves or deletes the receipt both locally and on an online points
 * platform. A member lookup searches the local VipConsumer table by card, name, phone or
 * certificate, and can fall back to an online query; the current balance always comes from
 * VIPOnlineOperater. Saving writes the receipt, detail and balance rows in one SQL transaction,
 * posts the record online, then marks gift-token, serial and stored-card numbers online, undoing
 * those online states when any step fails. State is shared through form controls found by name,
 * the grid's DataSet and the "VIPPointSN" system parameter. On edit forms, fatherForm_Shown must
 * run before SaveReceipt so that the before-edit amount, the before-edit member and the number
 * snapshot exist.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using UFIDA.Retail.Components;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using System.Drawing;
using System.Collections;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

using System.Data.SqlClient;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Busniness.LogicLayer;

namespace UFIDA.Retail.VipDoWith
{
    /// <summary>
    /// Holds no fields: every handler reads and writes named form controls, the grid DataSet or
    /// SysPara, so any instance can serve any form.
    /// </summary>
    public class VipPointCashOnline
    {
        #region 兑付时会员信息处理

        /// <summary>
        /// Shows or hides a hint tooltip next to an ExTextBox, depending on the config node's Show
        /// attribute. The ToolTip created on show is kept in the inner TextBox.Tag, so that a later
        /// call without Show="true" can find the same instance and hide it.
        /// </summary>
        public void ShowToolTip(object sender, ExternalMethodCallArgs args)
        {
            ExTextBox control = sender as ExTextBox;
            Form frm = args.HandleEvent.SourceForm;
            bool showTip = false;
            XmlElement configNode = args.ConfigNode as XmlElement;
            // A missing Show attribute, or any value other than "true" in any case, takes the hide
            // branch.
            if (configNode.HasAttribute("Show"))
            {
                if (args.ConfigNode.Attributes["Show"].Value.ToLower() == "true")
                {
                    showTip = true;
                }
            }

            if (showTip)
            {
                // A disabled control (EnableControl "false", any case) gets no tooltip at all.
                if (control.EnableControl.ToLower() == "false") return;
                ToolTip toolTip = new ToolTip();
                control.TextBox.Tag = toolTip;
                Point pt = control.Location;
                // Position is in the form's client coordinates, three control heights below the
                // control's top. For example, Y=100 and Height=20 give Y=160.
                Point p = new Point(pt.X, control.Location.Y + control.Height * 3);
                // A form with an owner places the tip 4.5 heights down instead. Y=100 and
                // Height=20 give 190, and the int cast drops any fraction.
                if (frm.Owner != null)
                {
                    Point paramPoint = control.Location;
                    p = new Point(paramPoint.X, (int)(control.Location.Y + control.Height * 4.5f));
                }
                toolTip.Show(UFIDA_Retail_VipDoWith.RES_STR_INFO_0030, frm, p);
            }
            else
            {
                // Hides only if an earlier show stored a ToolTip. Tag is left set, so repeated
                // show/hide cycles keep replacing or reusing that slot.
                if (control.TextBox.Tag != null)
                {
                    ToolTip toolTip = control.TextBox.Tag as ToolTip;
                    toolTip.Hide(frm);
                }
            }
        }

        /// <summary>
        /// Entry point that runs the member lookup and binding in ForVip.
        /// </summary>
        public void DoSomething(object sender, ExternalMethodCallArgs args)
        {
            ForVip(sender, args, false);
        }

        /// <summary>
        /// Key handler: on Return it sends a Tab keystroke so focus leaves the field. Any
        /// leave-bound lookup handler then fires; every other key is ignored.
        /// </summary>
        public void SetVipConsumer(object sender, ExternalMethodCallArgs args)
        {
            // SourceArgs must be a KeyEventArgs; anything else yields null, and reading KeyValue
            // then throws.
            KeyEventArgs e = args.HandleEvent.SourceArgs as KeyEventArgs;
            int val = e.KeyValue;
            if (val != (int)Keys.Return) return;
            SendKeys.Send("{Tab}");
        }

        /// <summary>
        /// Same lookup as DoSomething, passing keyDown true.
        /// </summary>
        public void SetVipConsumerForLeaveEvent(object sender, ExternalMethodCallArgs args)
        {
            ForVip(sender, args, true);
        }

        /// <summary>
        /// Resolves the text typed into the member box to one VIP member, then fills name, ID, card
        /// class and available points. A redemption rule (fchrDescription) must already be chosen.
        /// Any exception is only written to the log, so the user sees no message on that path.
        /// </summary>
        private void ForVip(object sender, ExternalMethodCallArgs args, bool keyDown)
        {
            try
            {
                string Carderror = string.Empty;
                // Retries cached online records that failed earlier. A non-empty error string
                // stops the lookup before anything is read.
                VIPOnlineOperater.CancelFailedRecord(ref Carderror);
                if (!string.IsNullOrEmpty(Carderror))
                {
                    RetailMessageBox.ShowError(Carderror);
                    return;
                }
                Form frm = args.HandleEvent.SourceForm;
                ExTextBox textBox = sender as ExTextBox;
                HandleEvent.FindControl("fchrVipMinusRecordsID", frm);
                // An empty member box exits quietly, without clearing the other fields.
                if (string.IsNullOrEmpty(textBox.ControlValue)) return;
                RefControl description = HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm) as RefControl;
                // Without a selected redemption rule the member fields are cleared. This way a
                // member is never bound before the rule that decides the redeemable items.
                if (string.IsNullOrEmpty(description.ControlValue.Trim()))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0031);
                    ClearControlValue(args);
                    return;
                }
                // Quotes are doubled before encryption, so the encrypted form is of the escaped
                // text: O'Neil is encrypted as O''Neil. Both forms are passed on because phone,
                // mobile and certificate columns are matched against either form.
                string encryptValue = DESCryptoServiceHelper.Encrypt(textBox.ControlValue.Trim().Replace("'", "''"));
                string decryptValue = textBox.ControlValue.Trim().Replace("'", "''");
                // The label holds the card-class IDs allowed for this rule. BindVipResult uses it
                // to reject members of other classes.
                ExLabel classIDsConsume = HandleEvent.FindControl("fchrVIPCardClassIDs", frm) as ExLabel;
                DataTable table = SelectVipConsumer(encryptValue, decryptValue, classIDsConsume.ControlValue);
                BindVipResult(args, textBox, table, encryptValue, decryptValue, classIDsConsume.ControlValue);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Builds and runs a query for active members, where fbitNoUsed is null or 0. A member
        /// matches on card number, name, phone, mobile or certificate code. The returned name, ID
        /// and card-class columns also serve as the row template that BindVipResult fills from
        /// online data.
        /// </summary>
        private DataTable SelectVipConsumer(string encryptValue, string decryptValue, string vipCardClassIDs)
        {
            StringBuilder condiction = new StringBuilder();
            // Wrapping both the card list and the value in commas matches whole list entries only.
            // Value 123 matches ",100,123," but not ",1234,".
            condiction.AppendFormat(" ISNULL(vipconsumer.fbitNoUsed,0) = 0 and ((','+VipConsumer.fchrVipCards+',' like '%,{0},%') or ", decryptValue);
            condiction.AppendFormat(" (VipConsumer.fnarconsumername='{0}') or ", decryptValue);
            // Phone, mobile and certificate are compared with both the plain and the encrypted
            // input, so either storage form is found. The name and card list are compared only
            // with the plain text.
            condiction.AppendFormat(" (fnarPhone='{0}') or (fnarPhone='{1}') or ", decryptValue, encryptValue);
            condiction.AppendFormat(" (fnarMobilePhone='{0}') or (fnarMobilePhone='{1}') or ", decryptValue, encryptValue);
            condiction.AppendFormat(" (fnarcertificatecode='{0}') or (fnarcertificatecode='{1}'))", decryptValue, encryptValue);

            StringBuilder sql = new StringBuilder();

            sql.Append("SELECT VipConsumer.fnarconsumername, VipConsumer.fchrvipconsumerid, VipConsumer.fchrVIPCardClassID ");
            sql.Append("FROM VipConsumer  ");
            sql.AppendFormat("WHERE {0}", condiction);

            return SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql.ToString());
        }

        /// <summary>
        /// Decides among four outcomes by row count. A null table gets a "not found" warning. Zero
        /// rows lead to an online lookup if the user agrees. One row is class-checked and bound,
        /// and its balance loaded. Several rows are ambiguous: the input is cleared and refocused.
        /// </summary>
        private void BindVipResult(ExternalMethodCallArgs args, ExTextBox textBox, DataTable table, string encryptValue, string decryptValue, string vipCardClassIDs)
        {
            if (table == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0032);
                ClearControlValue(args);
                return;
            }
            // No local match, so the user is asked whether to search online. The plain text is
            // sent as both online search keys.
            if (table.Rows.Count == 0)
            {
                DialogResult result = RetailMessageBox.ShowQuestion(UFIDA_Retail_VipDoWith.RES_STR_INFO_0033);
                if (DialogResult.Yes == result)
                {
                    CursorHelper.SetCursorWaiting();
                    DataSet ds = new DataSet();
                    string extenErrorString = "";
                    int iRet = VIPOnlineOperater.QueryVIPConsumer(decryptValue, decryptValue, "", ref extenErrorString, ref ds);
                    // A -1 result with an error message shows it and clears. A -1 with an empty
                    // message falls through with the table still empty, so neither binding branch
                    // below runs.
                    if (iRet == -1)
                    {
                        if (!string.IsNullOrEmpty(extenErrorString))
                        {
                            RetailMessageBox.ShowExclamation(extenErrorString);
                            ClearControlValue(args);
                            return;
                        }

                    }
                    else
                    {
                        // Exactly one online match is validated before use: the disabled flag,
                        // then the end date, then the stop date.
                        if (ds.Tables[0].Rows.Count == 1)
                        {
                            bool bNoUsed = Tools.GetBoolColumnValue(ds.Tables[0].Rows[0]["fbitNoUsed"]);
                            DateTime fdtmEnd = DateTime.MinValue;
                            DateTime fdtmStop = DateTime.MaxValue;
                            if (bNoUsed)
                            {
                                RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0034);
                                ClearControlValue(args);
                            }
                            else
                            {
                                // Dates compare by day only: an end date of yesterday rejects, an
                                // end date of today is accepted. If parsing fails, fdtmEnd becomes
                                // DateTime.MinValue, which is before today, so the member is
                                // rejected.
                                if (Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmEnd"]).Length > 0)
                                {
                                    DateTime.TryParse(Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmEnd"]), out fdtmEnd);
                                    if (fdtmEnd.Date < DateTime.Now.Date)
                                    {
                                        RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0035);
                                        ClearControlValue(args);
                                        return;
                                    }
                                }
                                // A stop date of today or later is rejected with the same message
                                // as a disabled card. An unparsable stop date leaves
                                // DateTime.MinValue, which passes.
                                if (Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmStop"]).Length > 0)
                                {
                                    DateTime.TryParse(Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmStop"]), out fdtmStop);
                                    if (fdtmStop.Date >= DateTime.Now.Date)
                                    {
                                        RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0034);
                                        ClearControlValue(args);
                                        return;
                                    }
                                }

                                // The online row is copied into the local result table. The
                                // single-row branch below then treats it exactly like a local
                                // match.
                                DataRow dr = table.NewRow();
                                dr["fnarconsumername"] = ds.Tables[0].Rows[0]["fnarconsumername"];
                                dr["fchrvipconsumerid"] = ds.Tables[0].Rows[0]["fchrvipconsumerid"];
                                dr["fchrVIPCardClassID"] = ds.Tables[0].Rows[0]["fchrVIPCardClassID"];
                                table.Rows.Add(dr);
                            }
                        }
                        else if (ds.Tables[0].Rows.Count > 1)
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0037);
                            textBox.TextBox.Text = string.Empty;
                            textBox.TextBox.Focus();
                            ClearControlValue(args);
                            CursorHelper.RestoreCursor();
                            return;
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0032);
                            ClearControlValue(args);
                            CursorHelper.RestoreCursor();
                            return;
                        }
                    }
                }
            }
            // One member, from the database or from online, is bound from here on.
            if (table.Rows.Count == 1)
            {
                // The allowed list is matched as a case-insensitive substring, and an empty list
                // allows every class. With "A1,B2", class b2 passes and C3 is rejected.
                if (!String.IsNullOrEmpty(vipCardClassIDs) && !vipCardClassIDs.ToUpper().Contains(table.Rows[0]["fchrVIPCardClassID"].ToString().ToUpper()))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0060);
                    ClearControlValue(args);
                    CursorHelper.RestoreCursor();
                    return;
                }

                ExLabel id = HandleEvent.FindControl("fchrVipConsumerID", args.HandleEvent.SourceForm) as ExLabel;
                ExLabel classID = HandleEvent.FindControl("fchrVIPCardClassID", args.HandleEvent.SourceForm) as ExLabel;
                //设置会员卡类型
                classID.ControlValue = table.Rows[0]["fchrVIPCardClassID"].ToString();
                string strID = Tools.GetStringColumnValue(table.Rows[0]["fchrvipconsumerid"]);
                // The box then shows the member's name instead of the card number or phone that
                // was typed.
                textBox.ControlValue = table.Rows[0]["fnarconsumername"].ToString();
                id.ControlValue = strID;
                ExNumbericText minusTotal = HandleEvent.FindControl("fintMinusTotal", args.HandleEvent.SourceForm) as ExNumbericText;
                string errorString = string.Empty; 
                
                DataTable dt = new DataTable();
                // The balance always comes from the online platform. If that query fails, a
                // warning is shown, but the name and ID already set stay filled.
                double vipPoint = VIPOnlineOperater.QueryPoint(strID, ref errorString, ref dt);
                if (!string.IsNullOrEmpty(errorString))
                {
                    RetailMessageBox.ShowWarning(errorString);
                    return;
                }
                // The Edit attribute on the config node marks the edit form. There, points already
                // redeemed by this receipt count as available again.
                bool bWithEdit = false;
                XmlElement currentNode = (XmlElement)args.ConfigNode;
                if (currentNode.HasAttribute("Edit"))
                {
                    bWithEdit = Tools.GetBoolAttribute(currentNode, "Edit");
                }
                if (bWithEdit)
                {
                    ExLabel labelID = HandleEvent.FindControl("fchrVipConsumerIDBeforeEdit", args.HandleEvent.SourceForm) as ExLabel;
                    string strPreVipConsumerID = labelID.ControlValue;

                    // Editing for the same member adds the receipt's earlier redemption back. An
                    // online balance of 500 with 200 before edit shows 700. A different member
                    // just shows 500.
                    if (strPreVipConsumerID == strID)
                    {
                        ExNumbericText labelBeforeEditPoint = HandleEvent.FindControl("fintMinusBeforeEdit", args.HandleEvent.SourceForm) as ExNumbericText;
                        minusTotal.ControlValue = (vipPoint + Tools.GetDblColumnValue(labelBeforeEditPoint.ControlValue)).ToString();
                    }
                    else
                    {
                        minusTotal.ControlValue = vipPoint.ToString();
                    }
                }
                else
                {
                    minusTotal.ControlValue = vipPoint.ToString();
                }
                // Asks the platform to refresh this member's points. Its error output is not
                // inspected here.
                VIPOnlineOperater.RefreshVipPoint(null, strID, ref errorString);
            }
            else if (table.Rows.Count > 1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0037);
                textBox.TextBox.Text = string.Empty;
                textBox.TextBox.Focus();
                ClearControlValue(args);
            }
        }

        /// <summary>
        /// On the item detail form, looks up the points per unit and the item model for the chosen
        /// item. The item is looked up under the redemption rule selected on the parent form, and
        /// flotPoint and ftinItemModel are filled from the first match.
        /// </summary>
        public void FillVaule(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                RefControl nameControl = sender as RefControl;
                string fchrItemName = nameControl.RefName;
                ExLabel labitem = HandleEvent.FindControl("存货编码", nameControl.ParentForm) as ExLabel;
                string fchrItemCode = labitem.ControlValue;
                // The rule ID is taken from the parent form's fchrDescription RefID, so ParentForm
                // must be a frmDetail with MyParent set.
                RefControl discriptionControl = HandleEvent.FindControl("fchrDescription", (nameControl.ParentForm as frmDetail).MyParent) as RefControl;
                string fchrVipMinusRecordsID = discriptionControl.RefID;
                ExNumbericText point = HandleEvent.FindControl("flotPoint", nameControl.ParentForm) as ExNumbericText;
                ExTextBox model = HandleEvent.FindControl("ftinItemModel", nameControl.ParentForm) as ExTextBox;
                // Nothing is queried unless both the item name and the code are set. When no row
                // matches, the two fields keep their previous values.
                if (!string.IsNullOrEmpty(fchrItemName) && !string.IsNullOrEmpty(fchrItemCode))
                {
                    // The join requires code and name to agree in both VIPMinusItem and Item. Only
                    // rows of the selected rule are returned, and only the first row is used.
                    string strSql = string.Format("SELECT flotPoint, ftinItemModel FROM VIPMinusItem , Item WHERE VIPMinusItem.fchrItem = Item.fchrItemCode AND VIPMinusItem.fchrItemName = Item.fchrItemName AND VIPMinusItem.fchrItem = '{0}' AND VIPMinusItem.fchrItemName = '{1}' AND VIPMinusItem.fchrvipminusrecordsid = '{2}' ", fchrItemCode.Replace("'", "''"), fchrItemName.Replace("'", "''"), (fchrVipMinusRecordsID ?? string.Empty).Replace("'", "''"));
                    DataTable tableVips = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    if (tableVips != null && tableVips.Rows.Count > 0)
                    {
                        point.ControlValue = Tools.GetStringColumnValue(tableVips.Rows[0][0]);
                        model.ControlValue = Tools.GetStringColumnValue(tableVips.Rows[0][1]);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Recomputes flotTotalPoint = quantity × points per unit on every live grid row that has
        /// both values. Rows marked Deleted, or with either value empty, are skipped.
        /// </summary>
        public void CountDataGridFlotTotalPoint(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Control o = sender as Control;
                Form currFrm = null;
                // When called from a CommandButton, two Parent steps up reach the detail form,
                // whose MyParent is the main form holding the grid. Otherwise the event's source
                // form holds it.
                if (sender.GetType().ToString() == "UFIDA.Retail.Components.CommandButton")
                {
                    currFrm = (o.Parent.Parent as frmDetail).MyParent;
                }
                else
                {
                    currFrm = args.HandleEvent.SourceForm;
                }
                ExUltraGrid grid = HandleEventHelper.FindControl("NAME382", currFrm) as ExUltraGrid;
                DataSet ds = (DataSet)grid.DataSource;
                DataTable detailTable = ds.Tables["DTDetail"];
                string flotPoint = "";
                // The points column may be named flotPoint or carry the Chinese "points" caption.
                // flotPoint wins when both exist.
                if (detailTable.Columns.Contains("flotPoint"))
                {
                    flotPoint = "flotPoint";
                }
                else if (detailTable.Columns.Contains("积分"))
                {
                    flotPoint = "积分";
                }
                // Any of the three required columns missing means nothing is recomputed.
                if (!detailTable.Columns.Contains("flotTotalPoint") || !detailTable.Columns.Contains("flotQuantity") || flotPoint == "")
                {
                    return;
                }
                foreach (DataRow dr in detailTable.Rows)
                {
                    if (dr.RowState != DataRowState.Deleted && dr["flotQuantity"].ToString() != "" && dr[flotPoint].ToString() != "")
                    {
                        // Quantity 3 with 50 points per unit stores 150.
                        dr["flotTotalPoint"] = (Convert.ToSingle(dr["flotQuantity"])) * Convert.ToDouble(dr[flotPoint]);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Same formula as CountDataGridFlotTotalPoint, applied only to the grid's current row. The
        /// form is found from the sender control itself.
        /// </summary>
        public void UpDateDataGridFlotTotalPoint(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Control o = sender as Control;
                Form currFrm = o.FindForm();
                ExUltraGrid grid = HandleEventHelper.FindControl("NAME382", currFrm) as ExUltraGrid;
                DataSet ds = (DataSet)grid.DataSource;
                DataTable detailTable = ds.Tables["DTDetail"];
                string flotPoint = string.Empty;
                if (detailTable.Columns.Contains("flotPoint"))
                {
                    flotPoint = "flotPoint";
                }
                else if (detailTable.Columns.Contains("积分"))
                {
                    flotPoint = "积分";
                }
                if (!detailTable.Columns.Contains("flotTotalPoint") || !detailTable.Columns.Contains("flotQuantity") || string.IsNullOrEmpty(flotPoint))
                {
                    return;
                }
                // The grid index counts visible rows, while Rows still holds rows marked Deleted.
                // The deleted count is therefore added to map the index. Two deleted rows with
                // grid index 3 give table row 5.
                int iDeleted = 0;
                foreach (DataRow r in detailTable.Rows)
                {
                    if (r.RowState == DataRowState.Deleted)
                    {
                        iDeleted++;
                    }
                }
                int currRowIndex = grid.CurrentRowIndex + iDeleted;
                if (detailTable.Rows[currRowIndex]["flotQuantity"].ToString() != "" && detailTable.Rows[currRowIndex][flotPoint].ToString() != "")
                {
                    detailTable.Rows[currRowIndex]["flotTotalPoint"] = (Convert.ToSingle(detailTable.Rows[currRowIndex]["flotQuantity"])) * Tools.GetDblColumnValue(detailTable.Rows[currRowIndex][flotPoint]);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Sums flotTotalPoint over live rows into fintMinus, the amount to redeem. Rows of 150 and
        /// 80 give 230. Run it after the per-row totals are recomputed so the sum is current.
        /// </summary>
        public void UpdateFlotTotalPoint(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Control o = sender as Control;
                Form currFrm = null;
                double dblStandardTotal = 0f;
                if (sender.GetType().ToString() == "UFIDA.Retail.Components.CommandButton")
                {
                    currFrm = (o.Parent.Parent as frmDetail).MyParent;
                }
                else
                {
                    currFrm = args.HandleEvent.SourceForm;
                }
                ExUltraGrid grid = HandleEventHelper.FindControl("NAME382", currFrm) as ExUltraGrid;
                ExNumbericText unitPrice = HandleEventHelper.FindControl("fintMinus", currFrm) as ExNumbericText;
                DataSet ds = (DataSet)grid.DataSource;
                DataTable detailTable = ds.Tables["DTDetail"];
                foreach (DataRow r in detailTable.Rows)
                {
                    // Rows with an empty total add nothing. A grid without a flotTotalPoint column
                    // throws, and the exception is only logged.
                    if (r.RowState != DataRowState.Deleted && r["flotTotalPoint"].ToString() != "")
                    {
                        dblStandardTotal += Tools.GetDblColumnValue(r["flotTotalPoint"]);
                    }
                }
                unitPrice.ControlValue = dblStandardTotal.ToString();
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        #endregion

        /// <summary>
        /// Empties member name, member ID, available points and redeem amount. Every failed lookup
        /// and a finished save reset through this. The card-class label is left as it is.
        /// </summary>
        private void ClearControlValue(ExternalMethodCallArgs args)
        {
            ExTextBox minusCusomterName = HandleEvent.FindControl("fnarConsumerName", args.HandleEvent.SourceForm) as ExTextBox;
            minusCusomterName.ControlValue = string.Empty;
            ExLabel id = HandleEvent.FindControl("fchrVipConsumerID", args.HandleEvent.SourceForm) as ExLabel;
            id.ControlValue = string.Empty;
            ExNumbericText minusTotal = HandleEvent.FindControl("fintMinusTotal", args.HandleEvent.SourceForm) as ExNumbericText;
            minusTotal.ControlValue = string.Empty;
            ExNumbericText minus = HandleEvent.FindControl("fintMinus", args.HandleEvent.SourceForm) as ExNumbericText;
            minus.ControlValue = string.Empty;
        }

        #region 会员卡编辑前事件

        /// <summary>
        /// Gate for entering edit mode: returns the online platform's reachability, and warns when
        /// it is down, so a receipt is not edited offline.
        /// </summary>
        public bool CheckBeforeEdit(object sender, ExternalMethodCallArgs args)
        {
            bool bNet = false;
            bNet = VIPOnlineOperater.IsConnecttion();
            if (!bNet)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0061);
            }
            return bNet;
        }

        /// <summary>
        /// Full reset after a successful save: the member fields, the receipt ID and the memo are
        /// cleared. The rule selector is emptied and re-enabled, so the next receipt starts by
        /// picking a rule.
        /// </summary>
        private void ClearAll(ExternalMethodCallArgs args)
        {
            ClearControlValue(args);
            ExLabel fchrInOutVouchID = HandleEvent.FindControl("fchrInOutVouchID", args.HandleEvent.SourceForm) as ExLabel;
            fchrInOutVouchID.ControlValue = string.Empty;
            ExTextBox memo = HandleEvent.FindControl("fchrMemo", args.HandleEvent.SourceForm) as ExTextBox;
            memo.ControlValue = string.Empty;
            RefControl description = HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm) as RefControl;
            description.SelectedDataSet = null;
            description.RefID = string.Empty;
            description.RefName = string.Empty;
            description.RefNo = string.Empty;
            description.TextBox.Text = string.Empty;
            // EnableControl is a string property; "True" re-enables the selector.
            description.EnableControl = "True";
        }

        #endregion

        /// <summary>
        /// Keeps the hidden rule-ID label in step with the rule selector. When they already agree,
        /// the read-only look of fintStandard is reapplied instead of copying.
        /// </summary>
        public void ControlValueChanged(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                ExLabel labelID = HandleEvent.FindControl("fchrVipMinusRecordsID", args.HandleEvent.SourceForm) as ExLabel;
                RefControl labeldescript = HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm) as RefControl;
                if (labeldescript.ControlValue == labelID.ControlValue)
                {
                    SetControlState(args.HandleEvent.SourceForm);
                    return;
                }
                labelID.ControlValue = labeldescript.ControlValue;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }


        #region 兑付保存控制方法

        /// <summary>
        /// Pre-save checks, in order: rule, then member, only when fchrDescription is an editable
        /// RefControl rather than a display ExLabel. Then redeem amount &gt; 0, the grid table
        /// exists, every live row has nonzero points, and the stored-card numbers pass. Returns
        /// false at the first failure; any exception is shown to the user and also returns false.
        /// </summary>
        public bool CheckBeforeSave(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                bool bNeedCancelSCNO = false;
                bool bSave = false;
                string strMsg = "";

                Control control = HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm);
                // Type names are compared as strings. An ExLabel rule field is display-only, so
                // the rule and member checks are skipped for it.
                if (control.GetType().ToString() != "UFIDA.Retail.Components.ExLabel")
                {
                    RefControl description = HandleEvent.FindControl("fchrDescription", args.HandleEvent.SourceForm) as RefControl;
                    if (string.IsNullOrEmpty(description.ControlValue.Trim()))
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0039);
                        description.TextBox.Focus();
                        return false;
                    }
                    ExTextBox minusCusomterName = HandleEvent.FindControl("fnarConsumerName", args.HandleEvent.SourceForm) as ExTextBox;
                    if (string.IsNullOrEmpty(minusCusomterName.ControlValue.Trim()))
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0040);
                        minusCusomterName.TextBox.Focus();
                        return false;
                    }
                }
                ExNumbericText minusTotal = HandleEvent.FindControl("fintMinusTotal", args.HandleEvent.SourceForm) as ExNumbericText;
                ExNumbericText minus = HandleEvent.FindControl("fintMinus", args.HandleEvent.SourceForm) as ExNumbericText;
                // double.Parse throws on an empty field. An empty redeem amount or available total
                // therefore ends in the catch, which shows the message and returns false.
                double minusValue = double.Parse(minus.ControlValue);
                double minusTotalValue = double.Parse(minusTotal.ControlValue);
                if (minusValue <= 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0043);
                    minus.TextBox.Focus();
                    return false;
                }
                HandleEvent handleEvent = args.HandleEvent;
                ExUltraGrid dataGridMain = HandleEventHelper.FindControl("NAME382", handleEvent.SourceForm) as ExUltraGrid;

                DataSet ds = (DataSet)dataGridMain.DataSource;
                DataTable dtGrid = ds.Tables["DTDetail"];

                if (dtGrid == null)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0045);
                    return false;
                }

                //控制单据数据
                foreach (DataRow drGrid in dtGrid.Rows)
                {
                    // A row whose points read as 0 blocks the whole save, since it would redeem
                    // nothing.
                    if ((drGrid.RowState != DataRowState.Deleted) && (drGrid.RowState != DataRowState.Detached) && Tools.GetIntColumnValue(drGrid["flotPoint"]) == 0)
                    {
                        RetailMessageBox.ShowWarning("存在兑付积分为0或者不符合兑付规则的商品，不允许保存。");
                        return false;
                    }
                }

                // bSave is false here, so this is the check-only pass. SaveReceipt calls the same
                // method later with true.
                bool bResult = CheckAndSaveSavingCardInfo(ds, bSave, ref bNeedCancelSCNO, ref strMsg);
                if (!bResult)
                {
                    if (strMsg != "")
                        RetailMessageBox.ShowWarning(strMsg);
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

        #region 编辑储值卡信息
        /// <summary>
        /// 编辑储值卡信息并设储值卡状态
        /// </summary>
        /// <returns></returns>
        public bool EditSavingCardInfo(DataSet ds, bool bSave, ref bool bNeedCancelSCNO, ref string errorString)
        {
            // Used on edit-save after EditStoredCardInfo has attached DelReceiptSavingCardNO, the
            // card rows saved before the edit. It marks current cards sold ("1") and removed cards
            // unsold ("0"), cancels the cards present in both, and loads their balances online.
            // Finally it sends the sale status of each remaining card. It returns true when either
            // table is absent.
            errorString = "";
            bool bResult = true;

            DataTable dtBeforeEdit = new DataTable();
            if (ds.Tables.Contains("DelReceiptSavingCardNO") && ds.Tables.Contains(ApplicationConstraints.SavingCardNOTableName))
            {
                DataTable dt = ds.Tables[ApplicationConstraints.SavingCardNOTableName];
                if (dt != null && dt.Rows.Count > 0)
                {
                    // Missing columns are added so the status fields can be set. The string "0" is
                    // converted to each column's type on assignment.
                    if (!dt.Columns.Contains("fbitSaled")) dt.Columns.Add("fbitSaled", typeof(string));
                    if (!dt.Columns.Contains("fbitIsGift")) dt.Columns.Add("fbitIsGift", typeof(string));
                    if (!dt.Columns.Contains("flotAmount")) dt.Columns.Add("flotAmount", typeof(double));
                    if (!dt.Columns.Contains("flotDisAmount")) dt.Columns.Add("flotDisAmount", typeof(double));
                    if (!dt.Columns.Contains("fchrItemID")) dt.Columns.Add("fchrItemID", typeof(Guid));
                    if (!dt.Columns.Contains("flotRealAmount")) dt.Columns.Add("flotRealAmount", typeof(double));

                    foreach (DataRow dr in dt.Rows)
                    {
                        dr["fbitSaled"] = "1";
                        dr["fbitIsGift"] = "0";
                        dr["flotAmount"] = Convert.ToString(0);
                        dr["flotRealAmount"] = Convert.ToString(0);
                        dr["flotDisAmount"] = Convert.ToString(0);
                    }
                }

                DataTable dtSavingCardNO = ds.Tables["DelReceiptSavingCardNO"];
                if (dtSavingCardNO != null && dtSavingCardNO.Rows.Count > 0)
                {
                    if (!dtSavingCardNO.Columns.Contains("fbitSaled")) dtSavingCardNO.Columns.Add("fbitSaled", typeof(string));
                    if (!dtSavingCardNO.Columns.Contains("fbitIsGift")) dtSavingCardNO.Columns.Add("fbitIsGift", typeof(string));
                    if (!dtSavingCardNO.Columns.Contains("flotAmount")) dtSavingCardNO.Columns.Add("flotAmount", typeof(double));
                    if (!dtSavingCardNO.Columns.Contains("flotDisAmount")) dtSavingCardNO.Columns.Add("flotDisAmount", typeof(double));
                    if (!dtSavingCardNO.Columns.Contains("fchrItemID")) dtSavingCardNO.Columns.Add("fchrItemID", typeof(Guid));
                    if (!dtSavingCardNO.Columns.Contains("flotRealAmount")) dtSavingCardNO.Columns.Add("flotRealAmount", typeof(double));

                    foreach (DataRow dr in dtSavingCardNO.Rows)
                    {
                        dr["fbitSaled"] = "0";
                        dr["fbitIsGift"] = "0";
                        dr["flotAmount"] = Convert.ToString(0);
                        dr["flotRealAmount"] = Convert.ToString(0);
                        dr["flotDisAmount"] = Convert.ToString(0);
                    }
                    // MergeDataTable drops cards kept across the edit from both sides. Current
                    // {A,B} and previous {B,C} leave A as sold and C as unsold. The dataset's own
                    // card table is changed in place.
                    dtBeforeEdit = MergeDataTable(ds.Tables[ApplicationConstraints.SavingCardNOTableName], ds.Tables["DelReceiptSavingCardNO"], "fchrReceiptDetailID", "fchrSCNO");
                }
                else
                {
                    // With no previous cards a copy is used, so the online update below does not
                    // touch the dataset's table.
                    dtBeforeEdit = ds.Tables[ApplicationConstraints.SavingCardNOTableName].Copy();
                }

                //对储值卡的处理
                if (dtBeforeEdit != null && dtBeforeEdit.Rows.Count > 0)
                {
                    bool bGetCardInfo = true;
                    //在线取消费卡信息
                    bGetCardInfo = OnLineUpdateCardAmount(ref dtBeforeEdit, ref errorString);
                    if (!bGetCardInfo || errorString != "")
                    {
                        // This branch warns the user itself and returns false, unlike the other
                        // failures, which are only returned through errorString.
                        RetailMessageBox.ShowWarning(errorString);
                        return false;
                    }

                    //做销售出的储值卡的销售状态处理
                    bResult = CardOnLineHelper.SetCardSaleStatus(dtBeforeEdit, ref errorString);
                }

            }
            return bResult;
        }

        /// <summary>
        /// 做储值卡信息结构检查并保存前数据准备
        /// </summary>
        /// <returns></returns>
        public bool CheckAndSaveSavingCardInfo(DataSet ds, bool bSave, ref bool bNeedCancelSCNO, ref string errorString)
        {
            // Skips every check, returning true, when the stored-card feature (IsStoredCard) is
            // off, the detail grid is empty, or no row has fbitIsStoredCard=1. Otherwise
            // BeforeSaveChecker validates the card numbers against the detail key
            // fchrinoutvouchdetailid.
            errorString = "";
            bool bResult = false;
            // The bSave flag seeds the checker's cancel flag. A checker that reports a needed
            // cancel sets bNeedCancelSCNO true; this method never sets it back to false.
            bool bNeedCancelGTNO = bSave;

            bool bOpenStoredCard = SysPara.GetBoolean("IsStoredCard");
            if (!bOpenStoredCard)
            {
                return true;
            }
            //比较详细档数据
            DataTable dtSale = ds.Tables["DTDetail"];
            if (dtSale.Rows.Count > 0)
            {
                DataRow[] drSelect = dtSale.Select("fbitIsStoredCard=1");
                if (drSelect.Length > 0)
                {
                    BeforeSaveChecker beforeSave = new BeforeSaveChecker();
                    beforeSave.DetailPKID = "fchrinoutvouchdetailid";
                    beforeSave.IsGift = true;
                    bResult = beforeSave.DoCheckSavingCardNO(ds, ref errorString, ref bNeedCancelGTNO,true);
                    if (bResult)
                    {
                        if (bNeedCancelGTNO)
                        {
                            bNeedCancelSCNO = true;
                        }
                    }
                    return bResult;
                }
                else
                {
                    return true;
                }
            }

            return true;
        }

        #endregion

        /// <summary>
        /// Saves a redemption receipt, new or edited. Steps: validate the numbered rows, check that
        /// the online balance covers the net points, then in one transaction write the receipt, the
        /// detail and the member's deduction. Then post the record online, mark the gift-token,
        /// serial and stored-card numbers online, and commit. If any of these fails, the online
        /// number states are reversed and the transaction rolled back. Returns true only after a
        /// commit.
        /// </summary>
        public bool SaveReceipt(object sender, ExternalMethodCallArgs args)
        {
            //这里判断是可以联网
            string Carderror = string.Empty;
            // Cached failed online records are retried first. A save cannot proceed while that
            // retry reports an error.
            VIPOnlineOperater.CancelFailedRecord(ref Carderror);
            if (!string.IsNullOrEmpty(Carderror))
            {
                RetailMessageBox.ShowError(Carderror);
                return false;
            }
            HandleEvent handleEvent = args.HandleEvent;
            Control sourceControl = sender as Control;
            RefControl description = HandleEvent.FindControl("fchrDescription", handleEvent.SourceForm) as RefControl;
            ExLabel id = HandleEvent.FindControl("fchrVipMinusRecordsID", handleEvent.SourceForm) as ExLabel;
            ExLabel consumerID = HandleEvent.FindControl("fchrVipConsumerID", handleEvent.SourceForm) as ExLabel;
            ExLabel detailID = HandleEvent.FindControl("fchrVipMinusRecordsDetailID", handleEvent.SourceForm) as ExLabel;
            ExLabel detailid = HandleEvent.FindControl("fchrMemberShipID", handleEvent.SourceForm) as ExLabel;
            ExLabel detailClassid = HandleEvent.FindControl("fchrVIPCardClassIDs", handleEvent.SourceForm) as ExLabel;
            ExNumbericText querity = HandleEvent.FindControl("fintMinus", handleEvent.SourceForm) as ExNumbericText;
            ExNumbericText qunatityHidden = HandleEvent.FindControl("fintMinusBeforeEdit", handleEvent.SourceForm) as ExNumbericText;
            ExNumbericText minusTotal = HandleEvent.FindControl("fintMinusTotal", handleEvent.SourceForm) as ExNumbericText;
            ExUltraGrid dataGridMain = HandleEventHelper.FindControl("NAME382", handleEvent.SourceForm) as ExUltraGrid;
            ExDatePicker date = HandleEvent.FindControl("fdtmDate", handleEvent.SourceForm) as ExDatePicker;
            //在线增加,会员卡类型ID
            ExLabel cardClassID = HandleEvent.FindControl("fchrVIPCardClassID", args.HandleEvent.SourceForm) as ExLabel;
            DataSet ds = (DataSet)dataGridMain.DataSource;
            DataTable dtGrid = ds.Tables["DTDetail"];

            DataTable dtGTNOGrid = ds.Tables["DTGiftToKenNO"];
            DataTable dtSavingCardNOGrid = ds.Tables["DTSavingCardNO"];
            //处理序列号
            DataTable dtSerialNoGrid = ds.Tables["DTSerialNo"];

            string strPointRecordID = id.ControlValue;
            string consumereId = consumerID.ControlValue;
            string strMinus = querity.ControlValue;
            string detailId = string.Empty;
            int opType = 0;
            double dblMinus = 0f;
            string preConsumerID = string.Empty;
            string outVouchCode = string.Empty;
            bool bSaveSuccessed = false;
            string strCode = string.Empty;
            string strInOutVouchID = string.Empty;
            string strErroString = string.Empty;
            DataSet dsBeforeEditData = new DataSet();

            bool bEditReceipt = false;
            XmlElement currentNode = (XmlElement)args.ConfigNode;

            //控制单据数据
            foreach (DataRow dr in dtGrid.Rows)
            {
                // Rows marked Deleted or Detached are skipped. The first live row that fails sets
                // a message with its 1-based row number and ends the loop, so only one problem is
                // reported.
                if ((dr.RowState != DataRowState.Deleted) && (dr.RowState != DataRowState.Detached))
                {
                    HandleEvent tempHandleEvent = new HandleEvent();
                    DataRow drSaleRow = dtGrid.Rows[dr.Table.Rows.IndexOf(dr)];
                    bool fbitserialno = Tools.GetBoolColumnValue(drSaleRow["fbitserialno"]);
                    bool fbitstoredcard = Tools.GetBoolColumnValue(drSaleRow["fbitIsStoredCard"]);
                    bool fbitgifttoken = Tools.GetBoolColumnValue(drSaleRow["fbitIsGiftToken"]);
                    double inQuantity = Tools.GetDblColumnValue(drSaleRow["flotQuantity"]);
                    bool fintBackRule = Tools.GetBoolColumnValue(drSaleRow["fintBackRule"]);


                    // A stored-card row needs entries in DTSavingCardNO whose fchrReceiptDetailID
                    // equals the row's detail ID, one per unit: quantity 3 needs 3 card numbers.
                    if (fbitstoredcard)
                    {
                        //判断是否输入储值卡号
                        if (dtSavingCardNOGrid == null)
                        {
                            strErroString = string.Format("第【{0}】行数据没有输入储值卡号！", (dtGrid.Rows.IndexOf(dr) + 1));
                            break;
                        }
                        DataRow[] arSavingCardSNDeatil = dtSavingCardNOGrid.Select(string.Format("fchrReceiptDetailID='{0}'", drSaleRow["fchrInOutVouchDetailID"]));
                        if (arSavingCardSNDeatil == null || arSavingCardSNDeatil.Length == 0)
                        {
                            strErroString = string.Format("第【{0}】行数据没有输入储值卡号！", (dtGrid.Rows.IndexOf(dr) + 1));
                            break;
                        }

                        // The integer count is compared with the double quantity, so a fractional
                        // quantity such as 2.5 never matches.
                        if (arSavingCardSNDeatil.Length != inQuantity)
                        {
                            strErroString = string.Format("第【{0}】行输入的数量与储值卡号数量不一致！\n\n输入的数量为：{1},储值卡号数量为：{2}",
                               (dtGrid.Rows.IndexOf(dr) + 1),
                               inQuantity.ToString(),
                                arSavingCardSNDeatil.Length.ToString());
                            break;
                        }

                        // Once a row's numbers are complete, the server must be reachable. Failing
                        // that, the save returns at once with its own warning.
                        if (!(BusinessHelper.IsConnecttion()))
                        {
                            RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                            return false;
                        }
                    }
                    else if (fbitgifttoken && !fbitserialno && fintBackRule != false)
                    {
                        //判断是否输入礼券号
                        if (dtGTNOGrid == null)
                        {
                            strErroString = string.Format("第【{0}】行数据没有输入礼券号！", (dtGrid.Rows.IndexOf(dr) + 1));
                            break;
                        }
                        DataRow[] arGiftTokenSNDeatil = dtGTNOGrid.Select(string.Format("fchrReceiptDetailID='{0}'", drSaleRow["fchrInOutVouchDetailID"]));
                        if (arGiftTokenSNDeatil == null || arGiftTokenSNDeatil.Length == 0)
                        {
                            strErroString = string.Format("第【{0}】行数据没有输入礼券号！", (dtGrid.Rows.IndexOf(dr) + 1));
                            break;
                        }

                        if (arGiftTokenSNDeatil.Length != inQuantity)
                        {
                            strErroString = string.Format("第【{0}】行输入的数量与礼券号数量不一致！\n\n输入的数量为：{1},礼券号数量为：{2}",
                              (dtGrid.Rows.IndexOf(dr) + 1),
                              inQuantity.ToString(),
                               arGiftTokenSNDeatil.Length.ToString());
                            break;
                        }

                        if (!(BusinessHelper.IsConnecttion()))
                        {
                            RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                            return false;
                        }
                    }

                    else if (fbitgifttoken)
                    {
                        // Gift-token items with serial numbers are checked against DTSerialNo,
                        // using the same per-unit count rule.
                        if (fbitserialno)
                        {
                            //判断是否输入序列号
                            if (dtSerialNoGrid == null)
                            {
                                strErroString = string.Format("第【{0}】行数据没有输入序列号！", (dtGrid.Rows.IndexOf(dr) + 1));
                                break;
                            }
                            DataRow[] arSerialNoDeatil = dtSerialNoGrid.Select(string.Format("fchrReceiptDetailID='{0}'", drSaleRow["fchrInOutVouchDetailID"]));
                            if (arSerialNoDeatil == null || arSerialNoDeatil.Length == 0)
                            {
                                strErroString = string.Format("第【{0}】行数据没有输入序列号！", (dtGrid.Rows.IndexOf(dr) + 1));
                                break;
                            }

                            if (arSerialNoDeatil.Length != inQuantity)
                            {
                                strErroString = string.Format("第【{0}】行输入的数量与序列号数量不一致！\n\n输入的数量为：{1},序列号数量为：{2}",
                                    (dtGrid.Rows.IndexOf(dr) + 1),
                                    inQuantity.ToString(),
                                     arSerialNoDeatil.Length.ToString());
                                break;
                            }

                            if (!(BusinessHelper.IsConnecttion()))
                            {
                                RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                                return false;
                            }
                        }
                    }
                }
            }
            if (!string.IsNullOrEmpty(strErroString))
            {
                RetailMessageBox.ShowWarning(strErroString);
                return false;
            }

            // SaveEdit marks an edit save. It reads the member before edit and the receipt ID, and
            // loads that receipt's stored rows into dsBeforeEditData.
            if (currentNode.HasAttribute("SaveEdit"))
            {
                bEditReceipt = Tools.GetBoolAttribute(currentNode, "SaveEdit");
                if (bEditReceipt)
                {
                    ExLabel labelID = HandleEvent.FindControl("fchrVipConsumerIDBeforeEdit", handleEvent.SourceForm) as ExLabel;
                    preConsumerID = labelID.ControlValue;

                    ExLabel fchrInOutVouchID = HandleEvent.FindControl("fchrInOutVouchID", handleEvent.SourceForm) as ExLabel;
                    outVouchCode = fchrInOutVouchID.ControlValue;
                    SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, "SELECT * FROM dbo.InOutVouch WHERE fchrInOutVouchID = '" + EscapeLiteral(outVouchCode) + "'", dsBeforeEditData, "InOutVouch");
                    SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, "SELECT * FROM dbo.InOutVouchDetail WHERE fchrInOutVouchID = '" + EscapeLiteral(outVouchCode) + "'", dsBeforeEditData, "InOutVouchDetail");
                    SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, "SELECT * FROM dbo.InOutSerialNO WHERE fchrReceiptID = '" + EscapeLiteral(outVouchCode) + "'", dsBeforeEditData, "InOutSerialNO");
                }
            }
            // Editing for the same member charges only the difference: 300 now minus 200 before
            // gives 100. A new receipt, or a change of member, charges the full amount.
            if (bEditReceipt && (preConsumerID == consumereId))
            {
                dblMinus = Convert.ToDouble(strMinus) - Convert.ToDouble(qunatityHidden.ControlValue);
            }
            else
                dblMinus = Convert.ToDouble(strMinus);

            string strErrorString = string.Empty;
            DataTable dtPoint = new DataTable();
            double dblPoint = VIPOnlineOperater.QueryPoint(consumerID.ControlValue, ref strErrorString, ref dtPoint);
            if (!string.IsNullOrEmpty(strErrorString))
            {
                RetailMessageBox.ShowWarning(strErrorString);
                return false;
            }
            // The online balance must cover the net charge. A balance of 80 against 100 blocks the
            // save before any write.
            if (dblPoint < dblMinus)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0062);
                return false;
            }
            List<VIPOnlineOperater.SaveData> vipDatas = new List<VIPOnlineOperater.SaveData>();
            VIPOnlineOperater.SaveData vipData = new VIPOnlineOperater.SaveData();
            
            // All local writes below share this connection's transaction. The finally block closes
            // the connection on every exit path.
            SqlConnection conn = new SqlConnection(SysPara.ConnectionString);
            if (conn.State != ConnectionState.Open)
                SqlAccess.Open(conn);
            IDbTransaction transaction = SqlAccess.BeginTransaction(conn);
            try
            {
                // Stored-card items that also use serial numbers get their card numbers copied
                // into the serial table. The key list is built as 'id1','id2' for the IN filter in
                // SyncSerialNoData.
                DataRow[] arDataType = dtGrid.Select("fbitIsStoredCard=1 AND fbitSerialNo=1");

                string strBarCode = "";
                if (arDataType.Length > 0)
                {
                    foreach (DataRow r in arDataType)
                    {
                        if (strBarCode.Length == 0)
                        {
                            strBarCode = "'" + Tools.GetStringColumnValue(r["fchrInOutVouchDetailID"]) + "'";
                        }
                        else
                        {
                            strBarCode += ",'" + Tools.GetStringColumnValue(r["fchrInOutVouchDetailID"]) + "'";
                        }
                    }
                    SyncSerialNoData(ds, strBarCode);
                }
                //保存主档
                string strResult = handleEvent.SaveMainWithTransaction((XmlElement)args.ConfigNode, sourceControl, transaction);
                if (string.IsNullOrEmpty(strResult))
                {
                    return false;
                }
                bool SuccessSave = true;
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(strResult);
                // The returned XML must hold Data/fchrInOutVouchID and Data/fchrCode nodes with
                // Value attributes. Their values identify the receipt for every later step.
                strInOutVouchID = doc.SelectSingleNode("Data/fchrInOutVouchID").Attributes["Value"].Value;
                strCode = doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;
                #region 更新单据档头中部门和仓库

                // Department and warehouse come from the first storedefine row. A SET clause is
                // appended for each only when its value is non-empty.
                string strSql = string.Format("SELECT fchrDepartmentID ,fchrWarehouseID FROM storedefine");
                DataTable storeTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                string strDepartmentID = string.Empty;
                string strWarehouseID = string.Empty;
                if (storeTable != null && storeTable.Rows.Count > 0)
                {
                    strDepartmentID = storeTable.Rows[0]["fchrDepartmentID"].ToString();
                    strWarehouseID = storeTable.Rows[0]["fchrWarehouseID"].ToString();
                }
                string strSqltemp = string.Empty;
                if (!string.IsNullOrEmpty(strDepartmentID))
                {
                    // Parameter names are fixed by position: the header update always passes five
                    // values (@p0..@p4). A clause that is left out simply leaves its value
                    // unreferenced.
                    strSqltemp += ",fchrDepartmentID=@p3";
                }
                if (!string.IsNullOrEmpty(strWarehouseID))
                {
                    strSqltemp += ",fchrWarehouseID=@p4";
                }
                #endregion
                double dblMinusInput = Convert.ToDouble(strMinus);
                object[] detailValues;
                // Three cases: same-member edit, member-changed edit, and new receipt. The first
                // two update the existing detail row, the third inserts one with a new GUID. The
                // stored total is the balance the member had available, and the same-member edit
                // adds back the earlier redemption.
                if (bEditReceipt && (preConsumerID == consumereId))
                {
                    opType = 1;
                    detailId = detailID.ControlValue;
                    strSql = "UPDATE VipMinusRecordsDetail SET fintMinus= @p1, fintMinusTotal = @p2 WHERE fchrvipminusrecordsdetailid=@p0 ";
                    detailValues = new object[] { detailId, dblMinusInput, dblPoint + Convert.ToDouble(qunatityHidden.ControlValue) };
                }
                else if (bEditReceipt && !(preConsumerID == consumereId))
                {
                    opType = 1;
                    detailId = detailID.ControlValue;
                    strSql = "UPDATE VipMinusRecordsDetail SET fintMinus= @p1, fintMinusTotal = @p2, fchrVIPConsumerID = @p3 WHERE fchrvipminusrecordsdetailid=@p0 ";
                    detailValues = new object[] { detailId, dblMinusInput, dblPoint, consumereId };
                }
                else
                {
                    opType = 0;
                    detailId = Guid.NewGuid().ToString();
                    strSql = "INSERT INTO vipminusrecordsdetail (fchrvipminusrecordsdetailid, fchrvipminusrecordsid, fchrVIPConsumerID, fintMinusTotal, fintMinus) VALUES (@p0,@p1,@p2,@p3,@p4)";
                    detailValues = new object[] { detailId, strPointRecordID, consumereId, dblPoint, dblMinus };
                }

                ExecuteParameterizedNonQuery(transaction, strSql, detailValues);
                strSql = "UPDATE InOutVouch SET ftinOutVouchType=0, fchrvipminusrecordsdetailid=@p0,fintMinus= @p1 " + strSqltemp + " WHERE fchrInOutVouchID=@p2";
                ExecuteParameterizedNonQuery(transaction, strSql, detailId, dblMinusInput, strInOutVouchID, strDepartmentID, strWarehouseID);
                // Deducts the net charge from the member's local total, treating null as 0: 1000 −
                // 100 = 900.
                strSql = "UPDATE VipConsumer SET fintMinusTotal=isnull(fintMinusTotal,0)-(@p1) WHERE  fchrVIPConsumerID=@p0";
                ExecuteParameterizedNonQuery(transaction, strSql, consumereId, dblMinus);


                vipData.storeDefineID = Tools.GetStringSysPara("StoreId");
                vipData.storeName = Tools.GetStringSysPara("StoreName");
                vipData.vipConsumerID = consumereId;
                // The platform receives the full input amount as a negative number, not the net:
                // an input of 300 is sent as "-300". opType is "1" for an edit and "0" for a new
                // receipt.
                vipData.point = Convert.ToString(0 - Convert.ToDouble(strMinus));
                vipData.id = detailId;
                vipData.mainID = strPointRecordID;
                vipData.code = strCode;
                vipData.opType = opType.ToString();
                vipData.desc = description.RefName;
                vipData.lastConsumerTime = date.ControlValue;
                // The card class comes from the form label when it exists. Otherwise it is read
                // from VipConsumer.
                if (cardClassID != null)
                {
                    vipData.vipCardClassID = cardClassID.ControlValue;
                }
                else
                {
                    strSql = "select fchrVIPCardClassID from vipconsumer with(nolock) where fchrvipconsumerid='" + EscapeLiteral(consumereId) + "'";
                    object cardClazzID = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
                    vipData.vipCardClassID = Tools.GetStringColumnValue(cardClazzID);
                }

                vipDatas.Add(vipData);
                //把积分相关数据进行缓存，用于联机失败时同步数据
                VIPOnlineOperater.SaveFailedRecord(vipData, 9);
                VIPOnlineOperater.SaveData vSaveData = new VIPOnlineOperater.SaveData();
                vSaveData.id = strInOutVouchID;
                VIPOnlineOperater.SaveFailedRecord(vSaveData, 8);
                //向平台发送数据
                strErroString = string.Empty;
                // Nothing under this call runs inside the SQL transaction. The flags below track
                // which online steps succeeded, so a failure can undo them.
                bSaveSuccessed = VIPOnlineOperater.VipMinusRecords(vipDatas, ref strErroString);
                bool bAddSN = true;
                bool bAddSavingCardNO = true;
                bool bAddGTNO = true;
                bool bNeedCancelSN = false;
                bool bNeedCancelSavingCardNO = false;
                bool bGiftSaved = false;
                DataTable dtSN = null;

                // The cache entries are deleted inside the transaction, so a rollback keeps them
                // for a later retry.
                if (bSaveSuccessed)
                {
                    //删除缓存数据
                    VIPOnlineOperater.DeleteFailedRecord(vipDatas, transaction);
                    VIPOnlineOperater.DeleteFailedRecord(vSaveData, transaction);

                    string strQuerySN = string.Empty;
                    dtSN = new DataTable();
                    // New receipt: save gift-token numbers, read back every serial and gift number
                    // of the receipt's gift-token items, and mark them used online. Then save the
                    // stored-card numbers and run the card check with bSave true.
                    if (!bEditReceipt)
                    {
                        //保存礼券号信息
                        bAddGTNO = SaveGiftToKenInfo(transaction, ds, strInOutVouchID, ref strErroString);
                        bGiftSaved = bAddGTNO;
                        // The query unions serial numbers from InOutSerialNO and gift numbers from
                        // ReceiptGiftTokenNO into one fchrSN column. fbitSN is 1 or 0 to tell them
                        // apart.
                        strQuerySN = string.Format("SELECT dbo.Item.fchrItemID, fchrSN, '0' AS flotRate,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO " +
                                                "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                                "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                                "INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                                "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}' " +
                                                "union all " +
                                                "SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, '0' AS flotRate,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO " +
                                                "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                                "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                                "INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                                "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'", EscapeLiteral(strInOutVouchID), EscapeLiteral(strCode));
                        // This query runs on a separate connection, and WITH(NOLOCK) lets it read
                        // rows the open transaction has just written.
                        dtSN = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strQuerySN);
                        int offLine = 0;
                        bAddSN = AddSerialNo(dtSN, ref bNeedCancelSN, ref strErroString, ref offLine);
                        // Stored cards are processed only when the number step left no error text.
                        if (strErroString == "")
                        {
                            bool bSaveCard = true;
                            bAddSavingCardNO = SaveStoredCardInfo(transaction, ds, strInOutVouchID, ref strErroString);
                            if (bAddSavingCardNO)
                            {
                                bAddSavingCardNO = CheckAndSaveSavingCardInfo(ds, bSaveCard, ref bNeedCancelSavingCardNO, ref strErroString);
                                // The card check's result also decides whether the
                                // OnLineFailedRecord cleanup runs before commit.
                                bNeedCancelSavingCardNO = bAddSavingCardNO;
                            }
                        }
                    }
                    else
                    {
                        //修改单据时
                        bAddGTNO = EditGiftToKenInfo(transaction, ds, strInOutVouchID, ref strErroString);
                        bGiftSaved = bAddGTNO;
                        strQuerySN = string.Format("SELECT dbo.Item.fchrItemID, fchrSN, 'saled' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID " +
                                                "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                                "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                                "INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                                "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}' " +
                                                "union all " +
                                                "SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, 'saled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID " +
                                                "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                                "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                                "INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                                "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'", EscapeLiteral(outVouchCode), EscapeLiteral(strCode));
                        dtSN = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strQuerySN);
                        bAddSN = EditSerialNo(dtSN, ref strErroString);
                        if (strErroString == "")
                        {
                            bool bSaveCard = true;
                            bAddSavingCardNO = EditStoredCardInfo(transaction, ds, strInOutVouchID, ref strErroString);
                            if (bAddSavingCardNO)
                            {
                                bAddSavingCardNO = EditSavingCardInfo(ds, bSaveCard, ref bNeedCancelSavingCardNO, ref strErroString);
                                bNeedCancelSavingCardNO = bAddSavingCardNO;
                            }
                        }
                    }
                }

                // The commit needs the platform post and all three number steps to succeed. A
                // failed post alone leads to the rollback branch.
                if (bSaveSuccessed && bAddSN && bAddSavingCardNO && bAddGTNO)
                {
                    if (bNeedCancelSavingCardNO)
                    {
                        // Cleanup is keyed by the original receipt ID when editing, otherwise by
                        // the new one.
                        string strDelInOutVouchID = "";
                        if (string.IsNullOrEmpty(outVouchCode))
                        {
                            strDelInOutVouchID = strInOutVouchID;
                        }
                        else
                        {
                            strDelInOutVouchID = outVouchCode;
                        }
                        string strDelInOutID = "";
                        strDelInOutID = "DELETE FROM OnLineFailedRecord WHERE fchrMainID = @p0";
                        ExecuteParameterizedNonQuery(transaction, strDelInOutID, strDelInOutVouchID);
                    }
                    transaction.Commit();
                    // The entered-number tables are dropped after commit, so the next receipt on
                    // this form starts without them.
                    if (ds.Tables.Contains("DTSavingCardNO")) ds.Tables.Remove("DTSavingCardNO");
                    if (ds.Tables.Contains("DTGiftToKenNO")) ds.Tables.Remove("DTGiftToKenNO");
                    if (!string.IsNullOrEmpty(strErroString))
                    {
                        Logger.WriteLine(strErroString);
                    }
                }
                else
                {
                    //为了保证数据保持一致将在线号码状态回滚
                    bool bCancel = false;
                    string reErrorString = "";
                    DataTable dtgift = new DataTable();
                    DataTable dtSaveCardNO = new DataTable();
                    DataTable dtSerialNo = new DataTable();
                    if (SuccessSave)
                    {
                        dtgift = RollbackSN(strInOutVouchID, strCode, bGiftSaved, "saled", ref reErrorString);
                    }
                    transaction.Rollback();
                    if (SuccessSave)
                    {
                        dtSaveCardNO = RollbackSN(strInOutVouchID, strCode, bGiftSaved, "unsaled", ref reErrorString);
                    }
                    // A null from either read means the query failed. That is logged, and no
                    // online reversal is attempted.
                    if (dtgift == null || dtSaveCardNO == null)
                    {
                        Logger.WriteLine("在线回滚礼券号码出错：" + reErrorString);
                    }
                    else
                    {
                        dtSerialNo = MergeDataTable(dtgift, dtSaveCardNO, "fchrReceiptDetailID", "fchrSN");
                        if (dtSerialNo != null && dtSerialNo.Rows.Count > 0)
                        {
                            bCancel = CancelSerialNo(dtSerialNo, ref reErrorString);
                            if (!bCancel && !string.IsNullOrEmpty(reErrorString))
                            {
                                //记录在线回滚礼券号码出错的日至信息
                                Logger.WriteLine("在线回滚礼券号码出错：" + reErrorString);
                            }
                        }
                    }
                    if (!string.IsNullOrEmpty(strErroString))
                    {
                        Logger.WriteLine(strErroString);
                    }
                    // The platform's disconnect text is replaced with a localized message before
                    // it is shown.
                    if (strErroString == WSOnlineAgent.DisConnectMsg)
                    {
                        strErroString = UFIDA_Retail_VipDoWith.RES_STR_INFO_0063;
                    }
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0046 + strErroString);

                    return false;

                }
            }
            catch (Exception ex)
            {
                // An exception rolls back the local transaction and is only logged. No online
                // number reversal runs on this path.
                transaction.Rollback();
                Logger.WriteLine(ex.Message);
                return false;
            }
            finally
            {
                if (conn.State == ConnectionState.Open)
                    SqlAccess.Close(conn);
            }

            RetailMessageBox.ShowInformation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0048 + strCode);
            bool printReceit = false;
            try
            {
                // A missing or non-boolean NeedPrint attribute throws into the catch and means no
                // print.
                printReceit = Convert.ToBoolean(args.ConfigNode.Attributes["NeedPrint"].Value);
            }
            catch
            {
                printReceit = false;
            }
            if (printReceit)
            {
                string printID = string.Empty;
                string printerType = Tools.GetStringSysPara("PrinterType");
                // PrinterType "1" and "0" select the two print templates. Any other value leaves
                // the print ID empty.
                switch (printerType)
                {
                    case "1":
                        printID = "LSDVIPMinusVouch_C";
                        break;
                    case "0":
                        printID = "LSDVIPMinusVouch";
                        break;
                }
                UFIDA.Retail.Components.PrintReceipt.Print(printID, strInOutVouchID);
            }

            // ClearAll resets this handler's fields. ClearClick then runs the form's own clear for
            // the next receipt.
            ClearAll(args);
            handleEvent.ClearClick(currentNode, sourceControl);

            return true;
        }

        /// <summary>
        /// Reads a receipt's serial numbers, plus its gift-token numbers when bNeedCancelGTNO is
        /// true, with a constant fchrType column. The result feeds MergeDataTable and
        /// CancelSerialNo. Returns null and sets errorString if the query throws.
        /// </summary>
        public DataTable RollbackSN(string receiptId, string receiptCode, bool bNeedCancelGTNO, string fchrType, ref string errorString)
        {
            try
            {
                string strSql = string.Empty;
                if (bNeedCancelGTNO)
                {
                    strSql = string.Format("SELECT dbo.Item.fchrItemID, fchrSN,'0' AS flotRate, '{0}' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID " +
                                            "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                            "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                            "INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                            "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{2}' " +
                                            "union all " +
                                            "SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, '0' AS flotRate,'{0}' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID " +
                                            "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                            "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                            "INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                            "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{2}'", fchrType, EscapeLiteral(receiptCode), EscapeLiteral(receiptId));
                }
                else
                {
                    // Serial numbers only; the differing column order does not matter, since Merge
                    // matches columns by name.
                    strSql = string.Format("SELECT dbo.Item.fchrItemID, '0' AS flotRate,fchrSN, '{0}' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID " +
                                            "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                            "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                            "INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                            "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{2}'", fchrType, EscapeLiteral(receiptCode), EscapeLiteral(receiptId));
                }
                DataTable dataTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                return dataTable;
            }
            catch (Exception ex)
            {
                errorString = ex.Message.ToString();
                return null;
            }
        }

        /// <summary>
        /// Makes the serial-number table mirror the stored-card numbers for the given detail IDs.
        /// Existing serial rows for those IDs are deleted, then one row is added per card, with
        /// fchrSCNO as fchrSN. Detail D1 with cards C1 and C2 ends up with serial rows C1 and C2.
        /// </summary>
        public void SyncSerialNoData(DataSet ds, string strDetailIDs)
        {
            if (ds.Tables[ApplicationConstraints.SavingCardNOTableName] != null && ds.Tables[ApplicationConstraints.SavingCardNOTableName].Rows.Count > 0)
            {
                if (ds.Tables[ApplicationConstraints.SerialNoTableName] != null && ds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count > 0)
                {
                    DataTable dtSerialNO = ds.Tables[ApplicationConstraints.SerialNoTableName];

                    // The Convert to String lets a Guid-typed detail column be compared with the
                    // quoted ID list.
                    DataRow[] drSerialNODetail = dtSerialNO.Select("Convert(fchrReceiptDetailID, 'System.String') IN (" + strDetailIDs + ")");
                    int iConut = 0;
                    iConut = drSerialNODetail.Length;
                    if (iConut > 0)
                    {
                        for (int i = 0; i < iConut; i++)
                        {
                            // Delete marks a loaded row as Deleted, or removes a newly added one.
                            drSerialNODetail[i].Delete();
                        }
                    }
                }

                DataRow[] drSaveCardNODetail = ds.Tables[ApplicationConstraints.SavingCardNOTableName].Select("Convert(fchrReceiptDetailID, 'System.String') IN (" + strDetailIDs + ")");
                foreach (DataRow dr in drSaveCardNODetail)
                {
                    DataTable dtSerialNO;
                    // The serial table is created with four columns when the grid has none yet.
                    if (ds.Tables[ApplicationConstraints.SerialNoTableName] == null)
                    {
                        dtSerialNO = new DataTable(ApplicationConstraints.SerialNoTableName);
                        dtSerialNO.Columns.Add(new DataColumn("fchrID", typeof(Guid)));
                        dtSerialNO.Columns.Add(new DataColumn("fchrReceiptID", typeof(Guid)));
                        dtSerialNO.Columns.Add(new DataColumn("fchrReceiptDetailID", typeof(Guid)));
                        dtSerialNO.Columns.Add(new DataColumn("fchrSN", typeof(string)));
                        ds.Tables.Add(dtSerialNO);
                    }
                    else
                    {
                        dtSerialNO = ds.Tables[ApplicationConstraints.SerialNoTableName];
                    }
                    DataRow drSerialNO = dtSerialNO.NewRow();

                    drSerialNO["fchrID"] = dr["fchrID"];
                    drSerialNO["fchrReceiptID"] = dr["fchrReceiptID"];
                    drSerialNO["fchrReceiptDetailID"] = dr["fchrReceiptDetailID"];
                    drSerialNO["fchrSN"] = dr["fchrSCNO"];
                    dtSerialNO.Rows.Add(drSerialNO);
                }
            }
        }

        #region 储值卡

        /// <summary>
        /// Reads the receipt's stored card rows before deleting them in the transaction, then saves
        /// the current ones. The old rows are attached to the dataset as DelReceiptSavingCardNO,
        /// and EditSavingCardInfo needs that table afterwards. The read uses its own connection and
        /// must come before the delete.
        /// </summary>
        public bool EditStoredCardInfo(IDbTransaction tran, DataSet ds,
            string strInOutVouchID, ref string errorString)
        {
            bool bResult = false;
            string strSql = "";
            string strQuery =
                string.Format(
                    "select ReceiptSavingCardNO.*,InOutVouchDetail.fchrItemID from ReceiptSavingCardNO WITH(NOLOCK) "
                    + "LEFT JOIN InOutVouchDetail WITH(NOLOCK) ON ReceiptSavingCardNO.fchrReceiptDetailID = InOutVouchDetail.fchrInOutVouchDetailID "
                    + "WHERE ReceiptSavingCardNO.fchrReceiptID = '{0}'",
                    EscapeLiteral(Tools.GetStringColumnValue(strInOutVouchID)));

            DataTable dtSavingCardNO =
                SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strQuery);
            dtSavingCardNO.TableName = "DelReceiptSavingCardNO";

            strSql = "DELETE FROM ReceiptSavingCardNO WHERE fchrReceiptID = @p0";
            ExecuteParameterizedNonQuery(tran, strSql, Tools.GetStringColumnValue(strInOutVouchID));
            bResult = SaveStoredCardInfo(tran, ds, strInOutVouchID, ref errorString);
            ds.Tables.Add(dtSavingCardNO);
            return bResult;

        }

        /// <summary>
        /// 保存储值卡号
        /// </summary>
        public bool SaveStoredCardInfo(IDbTransaction tran, DataSet ds,
            string strInOutVouchID, ref string errorString)
        {
            // Copies DTSavingCardNO into rows shaped like ReceiptSavingCardNO, each with a new
            // fchrID and this receipt's ID, and bulk-inserts them in the transaction. It returns
            // true without writing when the grid has no card table, and false with the exception
            // message when anything throws.
            errorString = "";
            bool bResult = false;
            try
            {
                DataSet dataSet = new DataSet();
                DataTable dtTempCardNos = null;
                if (ds.Tables.Contains("DTSavingCardNO"))
                {
                    dtTempCardNos = ds.Tables["DTSavingCardNO"];
                    // AcceptChanges first removes rows marked Deleted, so only live card numbers
                    // are copied.
                    dtTempCardNos.AcceptChanges();
                    if (dtTempCardNos != null && dtTempCardNos.Rows.Count > 0)
                    {
                        DataTable dt = SqlAccess.ExecuteDataTable(
                            SysPara.ConnectionString,
                            "SELECT * FROM ReceiptSavingCardNO WITH(NOLOCK) WHERE 1=2");
                        dt.TableName = "ReceiptSavingCardNO";
                        for (int i = 0; i < dtTempCardNos.Rows.Count; i++)
                        {
                            // The receipt ID is also stamped on the grid's own card rows.
                            dtTempCardNos.Rows[i]["fchrReceiptID"] = Tools.GetStringColumnValue(strInOutVouchID);
                            DataRow drTemp = dt.NewRow();
                            drTemp["fchrID"] = Guid.NewGuid();
                            drTemp["fchrReceiptID"] = Tools.GetStringColumnValue(strInOutVouchID);
                            drTemp["fchrReceiptDetailID"] = Tools.GetStringColumnValue(dtTempCardNos.Rows[i]["fchrReceiptDetailID"]);
                            drTemp["fchrSCNO"] = dtTempCardNos.Rows[i]["fchrSCNO"].ToString();
                            dt.Rows.Add(drTemp);
                        }
                        if (dataSet.Tables.Contains("ReceiptSavingCardNO"))
                            dataSet.Tables.Remove("ReceiptSavingCardNO");
                        dataSet.Tables.Add(dt);
                    }
                    SqlAccess.ExecuteSqlBulkCopy(tran, SysPara.ConnectionString, dataSet);
                    bResult = true;
                }
                else
                {
                    bResult = true;
                }

            }
            catch (Exception ex)
            {
                errorString = ex.Message.ToString();
                bResult = false;
            }
            return bResult;
        }

        #endregion

        #region 礼券号

        /// <summary>
        /// 编辑礼券号信息
        /// </summary>
        public bool EditGiftToKenInfo(IDbTransaction tran, DataSet ds, string strInOutVouchID, ref string errorString)
        {
            // Replaces the receipt's gift-token numbers: the stored rows are deleted in the
            // transaction, then the current grid rows are saved.
            bool bResult = false;
            string strSql = "";
            strSql = "DELETE FROM ReceiptGiftTokenNO WHERE fchrReceiptID = @p0";
            ExecuteParameterizedNonQuery(tran, strSql, Tools.GetStringColumnValue(strInOutVouchID));
            bResult = SaveGiftToKenInfo(tran, ds, strInOutVouchID, ref errorString);
            return bResult;
        }

        /// <summary>
        /// 保存礼券号
        /// </summary>
        public bool SaveGiftToKenInfo(IDbTransaction tran, DataSet ds, string strInOutVouchID, ref string errorString)
        {
            // Same copy-and-bulk-insert as the stored cards, but for gift-token numbers (fchrGTNO)
            // into ReceiptGiftTokenNO. Here AcceptChanges runs after the copy loop.
            errorString = "";
            bool bResult = false;
            try
            {
                DataSet dataSet = new DataSet();
                DataTable dtTempGiftTokenNOs = null;
                if (ds.Tables.Contains("DTGiftToKenNO"))
                {
                    dtTempGiftTokenNOs = ds.Tables["DTGiftToKenNO"];
                    if (dtTempGiftTokenNOs != null && dtTempGiftTokenNOs.Rows.Count > 0)
                    {
                        DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM ReceiptGiftTokenNO WITH(NOLOCK) WHERE 1=2");
                        dt.TableName = "ReceiptGiftTokenNO";
                        for (int i = 0; i < dtTempGiftTokenNOs.Rows.Count; i++)
                        {
                            dtTempGiftTokenNOs.Rows[i]["fchrReceiptID"] = Tools.GetStringColumnValue(strInOutVouchID);

                            DataRow drTemp = dt.NewRow();
                            drTemp["fchrID"] = Guid.NewGuid();
                            drTemp["fchrReceiptID"] = Tools.GetStringColumnValue(strInOutVouchID);
                            drTemp["fchrReceiptDetailID"] = Tools.GetStringColumnValue(dtTempGiftTokenNOs.Rows[i]["fchrReceiptDetailID"]);
                            drTemp["fchrGTNO"] = dtTempGiftTokenNOs.Rows[i]["fchrGTNO"].ToString();
                            dt.Rows.Add(drTemp);
                        }
                        dtTempGiftTokenNOs.AcceptChanges();
                        if (dataSet.Tables.Contains("ReceiptGiftTokenNO"))
                            dataSet.Tables.Remove("ReceiptGiftTokenNO");
                        dataSet.Tables.Add(dt);
                    }
                    SqlAccess.ExecuteSqlBulkCopy(tran, SysPara.ConnectionString, dataSet);
                    bResult = true;
                }
                else
                {
                    bResult = true;
                }
            }
            catch (Exception ex)
            {
                errorString = ex.Message.ToString();
                bResult = false;
            }
            return bResult;
        }

        #endregion

        #endregion
        /// <summary>
        /// Deletes the selected redemption receipt. It retries cached records, refuses exported
        /// receipts, and posts the deletion online (opType "2"). It then releases gift and serial
        /// numbers online, deletes the number rows, and marks stored cards unsold. Finally the
        /// receipt is deleted through the data layer, with a commit only when every step succeeded.
        /// </summary>
        public void DeleteReceipt(object sender, ExternalMethodCallArgs args)
        {
            string Carderror = string.Empty;
            VIPOnlineOperater.CancelFailedRecord(ref Carderror);
            if (!string.IsNullOrEmpty(Carderror))
            {
                RetailMessageBox.ShowError(Carderror);
                return;
            }
            HandleEvent evt = args.HandleEvent;

            ExPageGrid grid = HandleEventHelper.FindControl("MainDataGrid", args.HandleEvent.SourceForm) as ExPageGrid;
            Form form = args.HandleEvent.SourceForm;
            string result = string.Empty;
            string templateID = "Delete_VipMinusRecord";

            Type t = grid.GetType();
            // Grid properties are reached by reflection. A Detail table with at least one row and
            // a selected row are required.
            PropertyInfo p = evt.GetPropertyInfo(grid, "DataSource");
            DataSet ds = (DataSet)p.GetValue(grid, null);
            if (ds == null || ds.Tables.Count <= 0 || !ds.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0051);
                return;
            }
            DataTable dataTable = ds.Tables[ApplicationConstraints.DetailTableName];
            if (ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0052);
                return;
            }

            // CurrentRowIndex is read as an array of indices, and only the first one is used.
            object[] currentViewIndex = (object[])t.InvokeMember("CurrentRowIndex", BindingFlags.GetProperty, null, grid, null);
            if (currentViewIndex.Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0053);
                return;
            }
            int index = int.Parse(currentViewIndex[0].ToString());
            // The form's PrimaryKey property names the column that holds the receipt ID.
            p = evt.GetPropertyInfo(form, "PrimaryKey");
            string key = p.GetValue(form, null).ToString();
            if (string.IsNullOrEmpty(key))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0054);
                return;
            }
            string value = dataTable.Rows[index][key].ToString();
            string code = dataTable.Rows[index]["单据号"].ToString();
            string strGetOutVouch = string.Format("SELECT fbitExport FROM InOutVouch WITH(NOLOCK) WHERE fchrInOutVouchID = '{0}'", EscapeLiteral(value));
            DataTable dtGetOutVouch = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strGetOutVouch);
            if (dtGetOutVouch == null || dtGetOutVouch.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0055);
                return;
            }
            // An exported receipt (fbitExport true) cannot be deleted.
            if (Tools.GetBoolColumnValue(dtGetOutVouch.Rows[0][0]))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0056);
                return;
            }
            // The confirmation defaults to its second button; answering No cancels before any
            // change.
            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_VipDoWith.RES_STR_INFO_0057, MessageBoxDefaultButton.Button2) == DialogResult.No)
            {
                return;
            }
            DataRow dr = dataTable.Rows[index];

            DataSet dsData = new DataSet("Main");

            // A one-row copy named Main, tagged with the delete template ID, is what Data.Delete
            // consumes.
            DataTable dt1 = dataTable.Clone();
            dsData.Tables.Add(dt1);
            DataRow row = dt1.NewRow();
            row.ItemArray = dr.ItemArray;
            dt1.Rows.Add(row);
            dt1.TableName = "Main";

            dsData.ExtendedProperties.Add("TemplateID", templateID);

            DataTable dtVip = new DataTable();

            strGetOutVouch = string.Format("SELECT fchrvipconsumerid, fchrvipminusrecordsdetailid FROM viewVipMinusRecord WITH(NOLOCK) WHERE fchrInOutVouchID = '{0}' ", EscapeLiteral(value));
            dtVip = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strGetOutVouch);

            List<VIPOnlineOperater.SaveData> vipDatas = new List<VIPOnlineOperater.SaveData>();
            VIPOnlineOperater.SaveData deleteData = new VIPOnlineOperater.SaveData();
            // The first row of the view supplies the member and detail IDs for the online
            // deletion.
            deleteData.vipConsumerID = dtVip.Rows[0]["fchrvipconsumerid"].ToString();
            deleteData.id = dtVip.Rows[0]["fchrvipminusrecordsdetailid"].ToString();
            deleteData.opType = "2";
            vipDatas.Add(deleteData);
            bool bresult = false;

            SqlConnection conn = new SqlConnection(SysPara.ConnectionString);
            if (conn.State != ConnectionState.Open)
                SqlAccess.Open(conn);
            IDbTransaction transaction = SqlAccess.BeginTransaction(conn);

            // The deletion is cached before posting and removed from the cache only after the
            // platform accepts it.
            VIPOnlineOperater.SaveFailedRecord(deleteData);

            bresult = VIPOnlineOperater.VipMinusRecords(vipDatas, ref result);
            // A rejection or any message text from the platform stops everything before local
            // changes.
            if (!bresult || !string.IsNullOrEmpty(result))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0058 + result);
                Logger.WriteLine(result);
                return;
            }

            VIPOnlineOperater.DeleteFailedRecord(vipDatas, transaction);

            //取礼券号和序列号信息
            string strQuerySerialSql = string.Format("SELECT dbo.Item.fchrItemID, fchrSN, '0' AS flotRate,'unsaled' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID " +
                                            "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                            "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                            "INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                            "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}' " +
                                            "union all " +
                                            "SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, '0' AS flotRate,'unsaled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID " +
                                            "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                            "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                            "INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                            "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'", EscapeLiteral(value), EscapeLiteral(code));
            // Serial and gift numbers of gift-token items, typed 'unsaled', are released online
            // next.
            DataTable dtTemp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strQuerySerialSql);
            if (dtTemp != null && dtTemp.Rows.Count > 0)
            {
                //在线校验礼券信息
                if (!(BusinessHelper.IsConnecttion()))
                {
                    transaction.Rollback();
                    RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                    return;
                }
            }
            string strDel = "";

            // bRegain records whether the release succeeded, so that a later failure can re-mark
            // those numbers as used.
            bresult = DeleteSerialNo(dtTemp, ref result);
            bool bRegain = bresult;


            //删除礼券号
            strDel = "DELETE FROM ReceiptGiftTokenNO WHERE fchrReceiptID = @p0";
            ExecuteParameterizedNonQuery(transaction, strDel, value);

            if (bresult)
            {
                //获取储值卡信息
                strGetOutVouch = string.Format("select ReceiptSavingCardNO.*,InOutVouchDetail.fchrItemID from InOutVouchDetail WITH(NOLOCK) INNER JOIN ReceiptSavingCardNO WITH(NOLOCK) ON ReceiptSavingCardNO.fchrReceiptDetailID = InOutVouchDetail.fchrInOutVouchDetailID WHERE ReceiptSavingCardNO.fchrReceiptID = '{0}'", EscapeLiteral(value));
                DataTable dtLookupSavingCardNOTemp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strGetOutVouch);
                dtLookupSavingCardNOTemp.TableName = "DelReceiptSavingCardNO";
                strDel = "DELETE FROM ReceiptSavingCardNO WHERE fchrReceiptID = @p0";
                ExecuteParameterizedNonQuery(transaction, strDel, value);
                if (dtLookupSavingCardNOTemp != null && dtLookupSavingCardNOTemp.Rows.Count > 0)
                {
                    //在线校验储值卡信息
                    if (!(BusinessHelper.IsConnecttion()))
                    {
                        transaction.Rollback();
                        RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                        return;
                    }
                    // The status columns are added as strings here, and every card is marked
                    // unsold with zero amounts.
                    if (!dtLookupSavingCardNOTemp.Columns.Contains("fbitSaled")) dtLookupSavingCardNOTemp.Columns.Add("fbitSaled", typeof(string));
                    if (!dtLookupSavingCardNOTemp.Columns.Contains("fbitIsGift")) dtLookupSavingCardNOTemp.Columns.Add("fbitIsGift", typeof(string));
                    if (!dtLookupSavingCardNOTemp.Columns.Contains("flotAmount")) dtLookupSavingCardNOTemp.Columns.Add("flotAmount", typeof(string));
                    if (!dtLookupSavingCardNOTemp.Columns.Contains("flotDisAmount")) dtLookupSavingCardNOTemp.Columns.Add("flotDisAmount", typeof(string));
                    if (!dtLookupSavingCardNOTemp.Columns.Contains("fchrItemID")) dtLookupSavingCardNOTemp.Columns.Add("fchrItemID", typeof(string));
                    if (!dtLookupSavingCardNOTemp.Columns.Contains("flotRealAmount")) dtLookupSavingCardNOTemp.Columns.Add("flotRealAmount", typeof(string));

                    foreach (DataRow dr1 in dtLookupSavingCardNOTemp.Rows)
                    {
                        dr1["fbitSaled"] = "0";
                        dr1["fbitIsGift"] = "0";
                        dr1["flotAmount"] = Convert.ToString(0);
                        dr1["flotRealAmount"] = Convert.ToString(0);
                        dr1["flotDisAmount"] = Convert.ToString(0);
                    }
                    bresult = CardOnLineHelper.SetCardSaleStatus(dtLookupSavingCardNOTemp, ref result);
                }
            }

            // On failure, numbers already released are re-marked: CancelSerialNo flips 'unsaled'
            // to 'saled' and sends them again. Then the local transaction is rolled back.
            if (!bresult || !string.IsNullOrEmpty(result))
            {
                if (bRegain)
                {
                    string reErrorString = string.Empty;
                    bool bCancelSerialno = true;
                    bCancelSerialno = CancelSerialNo(dtTemp, ref reErrorString);
                    if (!bCancelSerialno && !string.IsNullOrEmpty(reErrorString))
                    {
                        Logger.WriteLine("删除在线回写礼券状态失败，" + reErrorString);
                    }
                }
                transaction.Rollback();
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0058 + result);
                Logger.WriteLine(result);
                return;
            }

            string strDeleteInfo = string.Empty;
            UFIDA.Retail.DataAccess.Data manager = new UFIDA.Retail.DataAccess.Data();
            // The data layer deletes the receipt through the template. Any result text rolls back
            // instead of committing.
            manager.Delete("<Data/>", dsData, ref strDeleteInfo, ref result);
            if (!string.IsNullOrEmpty(result))
            {
                transaction.Rollback();
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0058 + result);
                Logger.WriteLine(result);
                return;
            }
            else
            {
                transaction.Commit();
                RetailMessageBox.ShowInformation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0059);
                // After the commit the row is removed from the grid's table, and the grid is
                // re-bound through reflection.
                dataTable.Rows.Remove(dr);
                t.InvokeMember("DataSource", BindingFlags.SetProperty, null, grid, new object[] { ds });
                t.InvokeMember("DataBind", BindingFlags.InvokeMethod, null, grid, null);
                dataTable.Dispose();
                manager = null;
                dsData.Dispose();
            }
        }

        /// <summary>
        /// Marks the given numbers as used online. It returns false with a message only when the
        /// call fails and reports an error; a disconnect also sets offLine to 1. A failure with no
        /// error text, or an empty or null table, returns true. bNeedCancel is set only on success,
        /// showing that online state now needs reversing if the save fails.
        /// </summary>
        public bool AddSerialNo(DataTable dtSN, ref bool bNeedCancel, ref string errorString, ref int offLine)
        {
            if (dtSN != null && dtSN.Rows.Count > 0)
            {
                //在线号码状态置为已使用
                SNOperationType OperationType = SNOperationType.Use;
                string strError = string.Empty;
                bool bSuccessSet = SNOnlineOperator.SetSNStatus(OperationType, Tools.GetStringSysPara("AccountId"),
                    Tools.GetStringSysPara("StoreId"), DateTime.Now,
                    dtSN, ref strError, null);
                if (!bSuccessSet)
                {
                    if (!string.IsNullOrEmpty(strError))
                    {
                        if (strError == WSOnlineAgent.DisConnectMsg)
                        {
                            offLine = 1;
                            errorString = "无法连接到服务器，请确保网络连接正常！";
                            return false;
                        }
                        else
                        {
                            errorString = strError;
                            return false;
                        }
                    }
                }
                else
                {
                    bNeedCancel = true;
                }
            }
            return true;
        }

        #region 储值卡在线

        /// <summary>
        /// Loads online balances for the cards in fchrSCNO. Each returned card's flotAmount is
        /// copied into both flotAmount and flotDisAmount of every local row with that card code. An
        /// error string, or an empty or null result, returns false.
        /// </summary>
        private bool OnLineUpdateCardAmount(ref DataTable dtSavingCard, ref string errorString)
        {
            DataTable dtTemp = null;

            errorString = "";

            if (dtSavingCard != null && dtSavingCard.Rows.Count > 0)
            {
                dtTemp = CardOnLineHelper.MulCardQuery(dtSavingCard, "fchrSCNO", ref errorString);

                if (errorString != "")
                {
                    return false;
                }
                if (dtTemp == null || dtTemp.Rows.Count <= 0)
                {
                    errorString = "在线取卡信息出错！";
                    return false;
                }

                DataRow[] drs = null;

                foreach (DataRow drTemp in dtTemp.Rows)
                {
                    drs = dtSavingCard.Select("fchrSCNO='" + drTemp["fchrStoredCardCode"] + "'");
                    foreach (DataRow dr in drs)
                    {
                        dr["flotAmount"] = Tools.GetStringColumnValue(drTemp["flotAmount"]);
                        dr["flotDisAmount"] = Tools.GetStringColumnValue(drTemp["flotAmount"]);
                    }
                }
                // AcceptChanges leaves the table without pending changes, so later status calls
                // see plain rows.
                dtSavingCard.AcceptChanges();
            }
            return true;
        }
        #endregion
        /// <summary>
        /// Reverses an earlier online number operation. Every row's fchrType is flipped
        /// ('unsaled'↔'saled') in the caller's table, then sent as a Back operation. Calling it
        /// twice on the same table flips the types back. Unlike AddSerialNo, a failure with no
        /// error text returns false.
        /// </summary>
        public bool CancelSerialNo(DataTable dtSN, ref string errorString)
        {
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
                dtSN.AcceptChanges();
                //在线卡序列号状态置为回退，
                SNOperationType OperationType = SNOperationType.Back;
                string strError = string.Empty;
                bool bftinSNReturn = false;
                int receiptType = 0;
                bool bSuccessSet = SNOnlineOperator.SetVIPSNBack(OperationType, Tools.GetStringSysPara("AccountId"),
                    Tools.GetStringSysPara("StoreId"), DateTime.Now, receiptType,
                    dtSN, ref bftinSNReturn, ref strError);
                if (!bSuccessSet)
                {
                    if (!string.IsNullOrEmpty(strError))
                    {
                        if (strError == WSOnlineAgent.DisConnectMsg)
                        {
                            errorString = "无法连接到服务器，请确保网络连接正常！";
                            return false;
                        }
                        else
                        {
                            errorString = strError;
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        //编辑单据时断网下的单据编辑控制方式
        public bool EditSerialNo(DataTable dtSN, ref string errorString)
        {
            // Edit path. The VIPPointSN snapshot taken when the form opened holds the earlier
            // numbers, typed 'unsaled'; dtSN holds the current ones, typed 'saled'. Numbers in
            // both cancel out; before {G1,G2} and now {G2,G3} send G3 as saled and G1 as unsaled.
            // A null dtSN returns true.
            if (dtSN != null)
            {
                DataTable preEditSN = SysPara.GetSysPara("VIPPointSN") as DataTable;
                if (preEditSN == null)
                {
                    errorString = "获取编辑前号码错误。";
                    return false;
                }

                // Nothing before and nothing now means there is nothing to send.
                if (dtSN.Rows.Count == 0 && preEditSN.Rows.Count == 0)
                {
                    return true;
                }

                DataTable dtTemp = new DataTable();

                //合并两种状态的表
                if (preEditSN.Rows.Count > 0)
                {
                    // The merge removes matched rows from the stored snapshot table itself.
                    dtTemp = MergeDataTable(dtSN, preEditSN, "fchrReceiptDetailID", "fchrSN");
                }
                else
                {
                    dtTemp = dtSN.Copy();
                }

                if (dtTemp != null && dtTemp.Rows.Count > 0)
                {
                    SNOperationType OperationType = SNOperationType.Use;
                    string strError = string.Empty;
                    bool bftinSNReturn = false;
                    bool bSuccessSet = SNOnlineOperator.SetVIPSNBack(OperationType, Tools.GetStringSysPara("AccountId"),
                        Tools.GetStringSysPara("StoreId"), DateTime.Now, 0,
                        dtTemp, ref bftinSNReturn, ref strError);
                    // A disconnect gets a message saying that receipts already checked online
                    // cannot be changed offline. Any other reported error is passed through.
                    if (!bSuccessSet && !string.IsNullOrEmpty(strError))
                    {
                        if (strError == WSOnlineAgent.DisConnectMsg)
                        {
                            errorString = "已在线校验过礼券号码的单据离线状态下不能修改或者删除，需先连接到管理端";
                        }
                        else
                        {
                            errorString = strError;
                        }
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Releases all given numbers online with a Back operation. A disconnect maps to a resource
        /// message. A failure without error text, and a null or empty table, return true.
        /// </summary>
        private bool DeleteSerialNo(DataTable dtSN, ref string errorString)
        {
            if (dtSN != null && dtSN.Rows.Count > 0)
            {
                //在线礼品令号状态置为回退，
                SNOperationType OperationType = SNOperationType.Back;
                string strError = string.Empty;
                bool bftinSNReturn = false;
                bool bSuccessSet = SNOnlineOperator.SetVIPSNBack(OperationType, Tools.GetStringSysPara("AccountId"),
                    Tools.GetStringSysPara("StoreId"), DateTime.Now, 0,
                    dtSN, ref bftinSNReturn, ref strError);
                if (!bSuccessSet)
                {
                    if (!string.IsNullOrEmpty(strError))
                    {
                        if (strError == WSOnlineAgent.DisConnectMsg)
                        {
                            errorString = UFIDA_Retail_VipDoWith.RES_STR_INFO_0050;
                            return false;
                        }
                        else
                        {
                            errorString = strError;
                            return false;
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Returns the rows found in only one of the two tables, matched on the string values of
        /// the key1 and key2 columns. Matched pairs are removed from both tables, and dt2's
        /// remaining rows are merged into dt1, which is returned and so changed. {A,B} and {B,C}
        /// give {A,C}. Any exception returns null.
        /// </summary>
        public DataTable MergeDataTable(DataTable dt1, DataTable dt2, string key1, string key2)
        {
            try
            {
                ArrayList arr1 = new ArrayList();
                ArrayList arr2 = new ArrayList();
                foreach (DataRow dr1 in dt1.Rows)
                {
                    string str1 = dr1[key1].ToString();
                    string str2 = dr1[key2].ToString();
                    // Each dt1 row is compared with every dt2 row, so the cost grows with the
                    // product of the row counts.
                    foreach (DataRow dr2 in dt2.Rows)
                    {
                        if (dr2[key1].ToString() == str1 && dr2[key2].ToString() == str2)
                        {
                            arr1.Add(dr1);
                            arr2.Add(dr2);
                        }
                    }
                }

                foreach (object obj in arr1)
                {
                    dt1.Rows.Remove(obj as DataRow);
                }

                foreach (object obj in arr2)
                {
                    dt2.Rows.Remove(obj as DataRow);
                }

                // Merge matches columns by name, so tables whose columns are in a different order
                // still line up.
                dt1.Merge(dt2);

                return dt1;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Swaps the RefControl text's separators: ',' when selecting and '+' otherwise. "a+b"
        /// becomes "a,b". Text-change handling is suppressed during the swap so it triggers no
        /// lookup.
        /// </summary>
        private void SetState(bool selecting, RefControl refc)
        {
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
        /// Hooks the form's Shown event to make fintStandard read-only. Each call adds another
        /// subscription.
        /// </summary>
        public void SetControl(object sender, ExternalMethodCallArgs args)
        {
            Form frm = sender as Form;
            frm.Shown += new EventHandler(fatherForm_Shown1);
        }

        private void fatherForm_Shown1(object sender, EventArgs e)
        {
            Form frm = sender as Form;
            SetControlState(frm);
        }

        private void SetControlState(Form f)
        {
            RefControl fintStandard = HandleEvent.FindControl("fintStandard", f) as RefControl;
            // A read-only TextBox turns grey by default; the Window background keeps it looking
            // like the other fields.
            fintStandard.TextBox.ReadOnly = true;
            fintStandard.TextBox.BackColor = SystemColors.Window;
        }

        /// <summary>
        /// Hooks the edit form's Shown event so the before-edit state is captured once the form's
        /// data is loaded.
        /// </summary>
        public void SetVipPoint(object sender, ExternalMethodCallArgs args)
        {
            Form frm = sender as Form;
            frm.Shown += new EventHandler(fatherForm_Shown);
        }

        /// <summary>
        /// Runs when an edit form opens. It shows the online balance plus this receipt's
        /// redemption, and snapshots the amount and member before edit. It also stores the
        /// receipt's numbers, typed 'unsaled', as VIPPointSN for EditSerialNo. A balance of 500
        /// with a 200 redemption shows 700.
        /// </summary>
        private void fatherForm_Shown(object sender, EventArgs e)
        {
            try
            {
                Form frm = sender as Form;

                ExLabel labelReceiptID = HandleEvent.FindControl("fchrInOutVouchID", frm) as ExLabel;
                ExLabel labelUpdateConsumerID = HandleEvent.FindControl("fchrVipConsumerID", frm) as ExLabel;
                ExLabel labelIidBeforeEdit = HandleEvent.FindControl("fchrVipConsumerIDBeforeEdit", frm) as ExLabel;
                ExLabel labelvouncher = HandleEvent.FindControl("fchrCode", frm) as ExLabel;
                ExNumbericText textVipPoint = HandleEvent.FindControl("fintMinusTotal", frm) as ExNumbericText;
                ExNumbericText numberExchangePoint = HandleEvent.FindControl("fintMinus", frm) as ExNumbericText;
                ExNumbericText numberExchangePointBefore = HandleEvent.FindControl("fintMinusBeforeEdit", frm) as ExNumbericText;
                // An empty redeem amount throws here. The handler only logs exceptions, so none of
                // the snapshot values are set.
                double dblUpdatePoint = Convert.ToDouble(numberExchangePoint.ControlValue);
                //兑付时实时显示当前积分
                string strErrorString = string.Empty;
                DataTable dtPoint = new DataTable();
                double dblPoint = VIPOnlineOperater.QueryPoint(labelUpdateConsumerID.ControlValue, ref strErrorString, ref dtPoint);
                if (!string.IsNullOrEmpty(strErrorString))
                {
                    RetailMessageBox.ShowWarning(strErrorString);
                    return;
                }
                textVipPoint.ControlValue = Convert.ToString(dblPoint + dblUpdatePoint);
                numberExchangePointBefore.ControlValue = numberExchangePoint.ControlValue;
                labelIidBeforeEdit.ControlValue = labelUpdateConsumerID.ControlValue;

                VIPOnlineOperater.RefreshVipPoint(null, labelUpdateConsumerID.ControlValue, ref strErrorString);
                string serialno = string.Format(
                                        "SELECT dbo.Item.fchrItemID, fchrSN, 'unsaled' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID " +
                                        "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                        "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                        "INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                        "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}' " +
                                        "union all " +
                                        "SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, 'unsaled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID " +
                                        "FROM dbo.InOutVouchDetail WITH(NOLOCK) " +
                                        "INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID " +
                                        "INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID " +
                                        "WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'", EscapeLiteral(labelReceiptID.ControlValue), EscapeLiteral(labelvouncher.ControlValue));

                DataTable dtSN = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, serialno);
                SysPara.AddSysPara("VIPPointSN", dtSN);
                (sender as frmMain).HasChanged = false;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("[VipDoWith.VipPointCashOnline][fatherForm_Shown]" + ex.Message);
            }
        }


        /// <summary>
        /// Runs after barcode selection on the detail form. When more than one item is chosen, it
        /// queries those items, limited to the rule's redeemable items. It writes each into the
        /// grid's trailing blank row and appends a new blank row. Then it fires the hidden
        /// grid-summary button and moves focus to quantity.
        /// </summary>
        public void FullValueOp(object sender, ExternalMethodCallArgs args)
        {
            Control o = sender as Control;
            Form currFrm = o.FindForm();
            Form mainFrm = ((frmDetail)currFrm).MyParent;
            IValueControl ictrl = null;
            string strValue = "";
            ArrayList hfields = new ArrayList();
            ArrayList vfields = new ArrayList();
            RefControl fchrBarCode = HandleEventHelper.FindControl("条码", currFrm) as RefControl;

            ExLabel label = HandleEvent.FindControl("fchrVipMinusRecordsID", mainFrm) as ExLabel;
            string vipMinusRecordID = label.ControlValue;
            Control chkSelectCommand = HandleEventHelper.FindControl("NAME381", currFrm);
            CommandButton btnSelectCommand = null;
            if (chkSelectCommand != null)
            {
                btnSelectCommand = chkSelectCommand as CommandButton;
                // The select button's Tag is false here and set to true just before the
                // programmatic click below.
                btnSelectCommand.Tag = false;
            }
            //设置是否已修改
            if (currFrm is frmDetail && (currFrm as frmDetail).MyParent != null)
            {
                (currFrm as frmDetail).MyParent.GetType().InvokeMember("HasChanged", BindingFlags.SetProperty, null, (currFrm as frmDetail).MyParent, new object[] { true });
            }

            //当商品数大于1时，把该控件状态传到mainform，
            if (fchrBarCode.ControlValue.Split(",".ToCharArray()).Length <= 1)
            {
                // With one item or none, the hidden lbFirstSelect label on the detail form is set
                // to "True" and the method returns without filling rows. "I1,I2" counts as two
                // items and continues.
                Label myLabel = new Label();
                myLabel.Name = "lbFirstSelect";
                if (currFrm.Controls["lbFirstSelect"] == null)
                {
                    myLabel.Text = "True";
                    currFrm.Controls.Add(myLabel);
                }
                else
                {
                    myLabel = currFrm.Controls["lbFirstSelect"] as Label;
                }
                myLabel.Text = "True";
                fchrBarCode.AllowTabKey = true;
                return;
            }
            else
            {
                Label myLabel = new Label();
                myLabel.Name = "lbFirstSelect";
                if (currFrm.Controls["lbFirstSelect"] == null)
                {
                    myLabel.Text = "False";
                    currFrm.Controls.Add(myLabel);
                }
                else
                {
                    myLabel = currFrm.Controls["lbFirstSelect"] as Label;
                }
                myLabel.Text = "False";
            }

            try
            {
                // ParameterControl lists controls whose non-empty values are copied into each new
                // row as "name^value". MappingField lists "source^target" column pairs. If either
                // attribute is missing, the exception is swallowed and the lists stay as filled so
                // far.
                string[] cons = args.ConfigNode.Attributes["ParameterControl"].Value.Split(",".ToCharArray());
                string[] cols = args.ConfigNode.Attributes["MappingField"].Value.Split(",".ToCharArray());

                //缓存从表行参数配置
                for (int i = 0; i < cols.Length; i++)
                {
                    vfields.Add(cols[i]);
                }
                //处理纵向参数
                for (int i = 0; i < cons.Length; i++)
                {
                    ictrl = HandleEventHelper.FindControl(cons[i], currFrm) as IValueControl;
                    if (ictrl != null)
                    {
                        strValue = ictrl.ControlValue;
                        if (!strValue.Equals(""))
                        {
                            hfields.Add(cons[i] + "^" + strValue);
                        }
                    }
                }
                // If the form has a lunar-date field, its value is computed from fdtmRequireDate.
                ictrl = HandleEventHelper.FindControl("fdtmLunarRequireDate", currFrm) as IValueControl;
                if (ictrl != null)
                {
                    ictrl = HandleEventHelper.FindControl("fdtmRequireDate", currFrm) as IValueControl;
                    if (ictrl != null)
                    {
                        hfields.Add("fdtmLunarRequireDate^" + GetTempRequireDateValue(ictrl.ControlValue).ToString());
                    }
                }
            }
            catch
            {
            }

            ictrl = HandleEventHelper.FindControl("条码", currFrm) as IValueControl;
            strValue = ictrl.ControlValue;
            // The selection becomes an IN list with quotes doubled: "A,B" gives item.fchrItemID IN
            // ('A','B').
            strValue = string.Format(" item.fchrItemID IN ('{0}')", strValue.Replace("'", "''").Replace(",", "','"));

            StringBuilder sbSql = new StringBuilder();
            // The barcode column uses the BarCodeDefine barcode first, then the item's own
            // barcode, then the item code.
            sbSql.Append(" SELECT fbitbatch as 是否批次管理,fbitvalidday as 是否有效期管理,item.fchrYear,item.fchrQuarter,item.fchritemid ,item.fbitValidDay,case when (barcodedefine.fchrbarcode is null) AND (item.fchrbarcode is null) then ");
            sbSql.Append(" Item.fchritemcode when(barcodedefine.fchrbarcode is null) AND (item.fchrbarcode is not null)then item.fchrbarcode else barcodedefine.fchrbarcode end AS 条码,");
            sbSql.Append(" fchrfree1 ,fchrfree2 ,fchrfree3 ,fchrfree4,fchrfree5 ,fchrfree6 ,fchrfree7 ,fchrfree8 ,fchrfree9,");
            sbSql.Append(" fchrfree10 ,fbitfree1 ,fbitfree2 ,fbitfree3 ,fbitfree4,fbitfree5 ,fbitfree6,fbitfree7,fbitfree8 ,fbitfree9,fbitfree10 ,");
            sbSql.Append(" Item.fchritemcode,Item.fchritemname,Item.fchritemname as 条码名称,fchrunitname ,fchrlevel ,fchrproducingarea ,fbitotc ,fintSerialNoLen ,");
            sbSql.Append(" fbitbatch ,fbitvalidday ,flotquoteprice,fbitserialno ,fbitdiscount ,fintvaliddays ,");
            sbSql.Append(" fbitSerialNo as 是否序列号管理, fbitIsGiftToken, fbitIsStoredCard ,fintBackRule,");

            // A non-empty PositionControl adds location ID and name columns. VouchType "OutVouch"
            // picks the outbound functions and any other value the inbound ones. VouchType must be
            // present whenever PositionControl is.
            if (args.ConfigNode.Attributes["PositionControl"] != null)
            {
                string positionControl = args.ConfigNode.Attributes["PositionControl"].Value.ToString();
                string vouchType = args.ConfigNode.Attributes["VouchType"].Value.ToString();
                if (!string.IsNullOrEmpty(positionControl))
                {
                    if (vouchType == "OutVouch")
                    {
                        sbSql.Append(" dbo.f_GetOutPosID(Item.fchrItemID) AS fchrPosID,");
                        sbSql.Append(" dbo.f_GetOutPosName(Item.fchrItemID) AS fchrPosName,");
                    }
                    else
                    {
                        sbSql.Append(" dbo.f_GetPosID(Item.fchrItemID) AS fchrPosID,");
                        sbSql.Append(" dbo.f_GetPosName(Item.fchrItemID) AS fchrPosName,");
                    }
                }
            }
            sbSql.Append(" dbo.f_SetSpecialLevels(IsNULL(fbitspecial,0)) AS 是否特殊商品,Item.fchritemcode AS fchritemcode,fchraddcode,isnull(fbitVIP,0) AS ");
            // fbitFree is 1 when any of the ten free flags is set: two flags sum to 2, which casts
            // to bit 1.
            sbSql.Append(" 是否适用VIP,ftinItemModel ,Cast((SELECT (Cast(item.fbitFree1 as tinyint)+ ");
            sbSql.Append(" Cast(item.fbitFree2 as tinyint) + Cast(item.fbitFree3 as tinyint)+ ");
            sbSql.Append(" Cast(item.fbitFree4 as tinyint)+ Cast(item.fbitFree5 as tinyint)+ ");
            sbSql.Append(" Cast(item.fbitFree6 as tinyint)+ Cast(item.fbitFree7 as tinyint)+ ");
            sbSql.Append(" Cast(item.fbitFree8 as tinyint)+ Cast(item.fbitFree9 as tinyint)+ ");
            sbSql.Append(" Cast(item.fbitFree10 as tinyint))) AS bit) AS fbitFree,-1 AS fbitConsult,fchrSpec, flotPoint  FROM BarCodeDefine RIGHT OUTER JOIN Item ON BarCodeDefine.fchrItemID = item.fchrItemID ");
            // Only active items with a nonzero item model that appear in the selected rule's
            // VIPMinusItem list are returned, ordered by item code.
            sbSql.AppendFormat(" INNER JOIN VIPMinusItem ON Item.fchrItemCode = fchrItem AND Item.fchrItemName = VIPMinusItem.fchrItemName WHERE {0} AND (fbitNoUsed=0) AND ( item.ftinItemModel<>0 ) AND VIPMinusItem.fchrvipminusrecordsid = '{1}' ORDER BY Item.fchritemcode ", strValue, EscapeLiteral(vipMinusRecordID));

            DataSet ds_db = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sbSql.ToString());
            DataTable dt_source = ds_db.Tables[0];

            DataSet ds = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;
            DataTable dt = ds.Tables["DTDetail"];

            // fchrGuid is added when missing, so items with free attributes can receive a GUID.
            if (!dt.Columns.Contains("fchrGuid"))
            {
                DataColumn dataColumn_fchrGuid = new DataColumn();
                dataColumn_fchrGuid.ColumnName = "fchrGuid";
                dataColumn_fchrGuid.Caption = "fchrGuid";
                dt.Columns.Add(dataColumn_fchrGuid);
            }

            DataRow dr;
            string colstr = string.Empty;
            string hvue = string.Empty;
            bool IsGuid = false;
            int number = 0;
            DataRow drReceipt = null;
            // The live rows are counted before filling, and that count becomes the current row
            // afterwards. With 3 live rows, index 3 is the first added item.
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                if (dt.Rows[i].RowState != DataRowState.Deleted && dt.Rows[i].RowState != DataRowState.Detached)
                    number++;
            }
            // Each item is written into the table's last row, assumed to be the trailing blank
            // row. A new blank row is then appended, so the table always ends with one.
            for (int i = 0; i < dt_source.Rows.Count; i++)
            {
                for (int j = 0; j < dt.Columns.Count; j++)
                {
                    colstr = dt.Columns[j].ColumnName;
                    if (dt_source.Columns.Contains(colstr))
                    {
                        dt.Rows[dt.Rows.Count - 1][colstr] = dt_source.Rows[i][colstr];
                    }
                    // An item with any free attribute gets a fresh GUID. IsGuid also decides the
                    // quantity rule below.
                    if (colstr.ToLower().Equals("fbitfree"))
                    {
                        IsGuid = Tools.GetBoolColumnValue(dt_source.Rows[i][colstr]);
                        if (IsGuid)
                        {
                            dt.Rows[dt.Rows.Count - 1]["fchrGUID"] = Guid.NewGuid().ToString();
                        }

                    }
                    // The retail-price caption column is filled from flotquoteprice and forced to
                    // single.
                    if (colstr.Equals("零售价"))
                    {

                        //因为输出unbound grid时候不会转型，因此自己强制一下
                        dt.Rows[dt.Rows.Count - 1][colstr] = Convert.ToSingle(dt_source.Rows[i]["flotquoteprice"]);
                    }
                }
                for (int j = 0; j < vfields.Count; j++)
                {
                    // Mapping entries without '^' are ignored.
                    if (vfields[j].ToString().Split("^".ToCharArray()).Length > 1)
                    {
                        colstr = vfields[j].ToString().Split("^".ToCharArray())[0];
                        hvue = vfields[j].ToString().Split("^".ToCharArray())[1];
                        if (dt.Columns.Contains(hvue) && dt_source.Columns.Contains(colstr))
                        {
                            dt.Rows[dt.Rows.Count - 1][hvue] = dt_source.Rows[i][colstr];
                        }
                    }
                }
                for (int j = 0; j < hfields.Count; j++)
                {
                    colstr = hfields[j].ToString().Split("^".ToCharArray())[0];
                    hvue = hfields[j].ToString().Split("^".ToCharArray())[1];
                    if (dt.Columns.Contains(colstr))
                    {
                        // Items with free attributes start with quantity "0.0" instead of the
                        // header value.
                        if (IsGuid && colstr.ToLower().Equals("flotquantity"))
                        {
                            dt.Rows[dt.Rows.Count - 1][colstr] = "0.0";
                        }
                        else
                        {
                            dt.Rows[dt.Rows.Count - 1][colstr] = hvue;
                        }
                    }
                }
                // The item's free flags and custom definitions overwrite any same-named grid
                // columns.
                drReceipt = GetItemCDefData(Tools.GetStringColumnValue(dt_source.Rows[i]["fchritemid"]));
                if (drReceipt != null)
                {
                    for (int k = 0; k < drReceipt.Table.Columns.Count; k++)
                    {
                        colstr = drReceipt.Table.Columns[k].ColumnName;
                        if (dt.Columns.Contains(colstr))
                        {
                            dt.Rows[dt.Rows.Count - 1][colstr] = drReceipt[colstr];
                        }
                    }
                }
                if (dt.Columns.Contains("flotquantityout"))
                {
                    dt.Rows[dt.Rows.Count - 1]["flotquantityout"] = 0.0d;
                }
                // flotquantityout is always reset to 0, while flotOutQuantity is set only when it
                // is empty.
                if (dt.Columns.Contains("flotOutQuantity") && dt.Rows[dt.Rows.Count - 1]["flotOutQuantity"].ToString().Equals(""))
                {
                    dt.Rows[dt.Rows.Count - 1]["flotOutQuantity"] = 0.0d;
                }
                dr = dt.NewRow();
                dt.Rows.Add(dr);
            }
            args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex = number;
            //从条码界面返回后进行汇总操作
            if (chkSelectCommand != null)
            {
                // PerformClick only raises Click on a selectable, visible button. The hidden
                // button is shown at zero width for the click, then given its width back and
                // hidden again.
                Button btnCheck = (btnSelectCommand.GetButton(DetailCommand.SetGridBizData) as Button);
                int iLeft = btnCheck.Width;
                if (btnCheck.Visible == false)
                {
                    btnCheck.Visible = true;
                    btnCheck.Width = 0;
                }
                btnCheck.Visible = true;
                btnSelectCommand.Tag = true;
                btnCheck.PerformClick();
                btnCheck.Width = iLeft;
                btnCheck.Visible = false;
            }
            // After filling, barcode entry is locked and focus moves to the quantity field.
            fchrBarCode.AllowTabKey = false;
            fchrBarCode.TextBox.Enabled = false;
            Control memo = HandleEventHelper.FindControl("flotQuantity", currFrm) as Control;
            if (memo != null)
            {
                memo.Select();
                memo.Focus();
            }
        }

        /// <summary>
        /// Returns the item's first row of free flags and custom definitions 1–16. Returns null
        /// when there is no row or the query throws.
        /// </summary>
        private DataRow GetItemCDefData(string strItemID)
        {
            DataRow dr = null;
            try
            {
                StringBuilder strSql = new StringBuilder();
                strSql.Append(" SELECT fbitFree1,fbitFree2,fbitFree3,fbitFree4,fbitFree5,fbitFree6,fbitFree7,fbitFree8,fbitFree9,fbitFree10,");
                strSql.Append("fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,fchrItemCDef5,");
                strSql.Append(" fchrItemCDef6,fchrItemCDef7,fchrItemCDef8,fchrItemCDef9,fchrItemCDef10,");
                strSql.Append(" fchrItemCDef11,fchrItemCDef12,fchrItemCDef13,fchrItemCDef14,fchrItemCDef15,");
                strSql.AppendFormat(" fchrItemCDef16 FROM item WHERE fchrItemID='{0}'", EscapeLiteral(strItemID));

                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql.ToString());
                DataTable dt = ds.Tables[0];
                if (dt.Rows.Count > 0)
                {
                    dr = dt.Rows[0];
                }

            }
            catch
            {
                dr = null;
            }
            return dr;
        }

        /// <summary>
        /// Converts a required date to its lunar form with the database function
        /// f_ConvertSolarToLunar and type 1. An empty date gives DBNull.
        /// </summary>
        private object GetTempRequireDateValue(string fdtmTempRequireDate)
        {
            if (fdtmTempRequireDate == null || fdtmTempRequireDate.Length == 0)
            {
                return DBNull.Value;
            }
            //"确保msSQLServer中安装dbo.f_ConvertSolarToLunar(@SolorDay DATETIME,@Type INT)自定义函数"
            string strSql = "";
            strSql = string.Format("SELECT dbo.f_ConvertSolarToLunar('{0}',1) ", fdtmTempRequireDate.Replace("'", "''"));
            object objLunarDate = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);

            return objLunarDate.ToString();
        }

        /// <summary>
        /// Doubles single quotes for a SQL string literal and maps null to empty: O'Neil becomes
        /// O''Neil.
        /// </summary>
        private static string EscapeLiteral(string value)
        {
            return (value ?? string.Empty).Replace("'", "''");
        }

        private static void ExecuteParameterizedNonQuery(IDbTransaction transaction, string sql, params object[] values)
        {
            using (IDbCommand command = transaction.Connection.CreateCommand())
            {
                command.Transaction = transaction;
                command.CommandType = CommandType.Text;
                command.CommandText = sql;
                for (int i = 0; i < values.Length; i++)
                {
                    IDbDataParameter parameter = command.CreateParameter();
                    parameter.ParameterName = "@p" + i;
                    parameter.Value = values[i] ?? DBNull.Value;
                    command.Parameters.Add(parameter);
                }
                command.ExecuteNonQuery();
            }
        }
    }
}
