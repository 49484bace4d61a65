/*
 * Drives the settlement grid of the payment form and the gift-token and stored-card data kept
 * alongside it. InitGrid binds the default, in-use settlement styles to myGridView and only on
 * success attaches the CellEnter and CellEndEdit handlers that keep amounts and totals in step.
 * The grid's bound DataTable doubles as a store: its ExtendedProperties hold one gift-token table
 * per settlement ID, written by AddSettleDetail, plus a shared "GiftTokenCodeData" table written
 * by AddSettleDetailDetail. isproshow later reads both, along with the IsAllBack flag that
 * FormPay_Load derives through GetAllBackFlag, to reclaim stored-card and gift-token payments and
 * rebuild the per-settlement tables.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.GatheringReceipt.Properties;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using System.Data;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;



namespace UFIDA.Retail.GatheringReceipt {
    public partial class FormPay : UFormBaseNew, ICheckableForm {

        /// <summary>
        /// 增加明细面值与实际面值的关系(取得礼券的串码报文)
        /// </summary>
        /// <param name="strSettleID">结算方式ID</param>
        /// <param name="index">行号（从0开始）</param>
        public void AddSettleDetail(string strSettleID, int index) {
            // The index is checked against lstSettle, not the grid rows. An out-of-range index
            // returns before any stored table is touched.
            if (index < 0 || index > lstSettle.Count - 1) { return; }
            // The old table for this settlement ID is removed before anything else, even when
            // there is no linked voucher and the method returns below. A call that finds no rows
            // therefore leaves no entry under the ID.
            if (((DataTable)myGridView.DataSource).ExtendedProperties != null && ((DataTable)myGridView.DataSource).ExtendedProperties.Contains(strSettleID)) {
                ((DataTable)myGridView.DataSource).ExtendedProperties.Remove(strSettleID);//移除之前的报文
            }
            string strSql = "";
            DataTable dt = null;
            if (string.IsNullOrEmpty(CoRetailVouchID)) {
                return;
            } else {
                // Selects the gift-token lines of the gathering vouchers tied to the linked retail
                // voucher. Only items flagged as gift tokens, in use and with fintBackRule 1
                // qualify. flotQuotePrice is money per unit; for example, a line of 100 over 4
                // units gives 25.
                strSql = "Select GVD.fchrSettleID,GVGT.fchrItemID,I.fchrItemName,I.fchrSpec,I.fintBackRule AS fintBackRule,GVGT.flotQuantity, ISNULL((GVGT.flotMoney / GVGT.flotQuantity),0) AS flotQuotePrice, GVGT.flotMoney,I.fbitSerialNo,ISNULL(I.fintSerialNoLen,0) AS fintSerialNoLen,I.fchrSql,I.fbitElecGift from GatheringVouchGiftToken GVGT INNER JOIN Item I ON I.fchrItemID = GVGT.fchrItemID AND I.fbitIsGiftToken = 1 AND I.fbitNoUsed = 0 AND I.fintBackRule = 1 INNER JOIN GatheringVouchDetail GVD ON GVGT.fchrGatheringVouchDetailID = GVD.fchrGatheringVouchDetailID Where GVD.fchrGatheringVouchID IN (Select fchrGatheringVouchID from RetailVouch Where fchrRetailVouchID = '{0}')"; //20090607 礼券 修改
                // Single quotes are doubled so the voucher ID stays inside the SQL string literal.
                dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, string.Format(strSql, CoRetailVouchID.Replace("'", "''")));
                // A table is stored only when rows come back. The key was cleared above, so Add
                // finds no existing entry.
                if (dt != null && dt.Rows.Count > 0) {
                    ((DataTable)myGridView.DataSource).ExtendedProperties.Add(strSettleID, dt);
                }
            }
        }

        //获取 电子礼券的详细报文
        public void AddSettleDetailDetail(ref bool bGetGiftCode, int index) {
            // Loads the serial-code rows of electronic gift tokens for the linked voucher into
            // ExtendedProperties["GiftTokenCodeData"]. bGetGiftCode is set to false only when
            // there is no linked voucher; otherwise it keeps the caller's value.
            if (index < 0 || index > lstSettle.Count - 1) { return; }
           
            string strSql = "";
            DataTable dt = null;
            if (string.IsNullOrEmpty(CoRetailVouchID)) {
                bGetGiftCode = false;
                return;
            } else {
                // fbitSN is fbitSerialNo cast to text, and fchrFailed starts as an empty column.
                // The LEFT JOIN keeps detail rows whose item is missing, with null item columns.
                strSql = "Select GVGTD.fchrGiftTokenID,I.fchrItemID,GVGTD.fchrGiftTokenCode,GVD.fchrSettleID,GVGTD.fchrGatheringVouchGiftTokenDetailID,Cast(I.fbitSerialNo AS VARCHAR(2)) AS fbitSN, '' AS fchrFailed,fbitIsUYL,fintUYLType,fintUYLQuantity,I.fbitElecGift from GatheringVouchGiftToken GVGT INNER JOIN GatheringVouchDetail GVD ON GVD.fchrGatheringVouchDetailID = GVGT.fchrGatheringVouchDetailID INNER JOIN GatheringVouchGiftTokenDetail GVGTD ON GVGT.fchrGatheringVouchGiftTokenID = GVGTD.fchrGatheringVouchGiftTokenID LEFT JOIN Item I ON I.fchrItemID = GVGTD.fchrItemID Where GVGT.fchrGatheringVouchID IN (Select fchrGatheringVouchID from RetailVouch Where fchrRetailVouchID = '{0}')"; //20090607 礼券 修改
                dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, string.Format(strSql, CoRetailVouchID.Replace("'", "''")));
                if (dt != null && dt.Rows.Count > 0) {
                    // The old entry is removed only when bGetGiftCode is false. When it is true,
                    // the caller must make sure no "GiftTokenCodeData" entry exists yet, because
                    // the Add below takes a new key.
                    if (!bGetGiftCode && ((DataTable)myGridView.DataSource).ExtendedProperties != null && ((DataTable)myGridView.DataSource).ExtendedProperties.ContainsKey("GiftTokenCodeData"))
                    {
                        ((DataTable)myGridView.DataSource).ExtendedProperties.Remove("GiftTokenCodeData");//移除之前的报文
                    }

                    ((DataTable)myGridView.DataSource).ExtendedProperties.Add("GiftTokenCodeData", dt);
                } 
            }
        }

        private void btnNext_Click(object sender, EventArgs args) {
            try {
                // The clicked button's name is turned into a number by Tools.GetIntColumnValue,
                // and the next number is passed to CreateSettleControl. Any exception, including
                // one from a sender that is not a UButton, is swallowed.
                UButton btnSender = sender as UButton;
                CreateSettleControl(Tools.GetIntColumnValue(btnSender.Name) + 1);
            } catch {//可能出现多次按键

            }
        }
        private void panel1_Paint(object sender, PaintEventArgs e) {
            // Draws a one-pixel solid gray (181,181,181) border on all four sides of the panel.
            ControlPaint.DrawBorder(e.Graphics, panel1.ClientRectangle, Color.FromArgb(181, 181, 181), 1, ButtonBorderStyle.Solid, Color.FromArgb(181, 181, 181), 1, ButtonBorderStyle.Solid, Color.FromArgb(181, 181, 181), 1, ButtonBorderStyle.Solid, Color.FromArgb(181, 181, 181), 1, ButtonBorderStyle.Solid);
        }
        private void SettleLayoutPanel_Paint(object sender, PaintEventArgs e) {
            ControlPaint.DrawBorder(e.Graphics, SettleLayoutPanel.ClientRectangle, Color.FromArgb(181, 181, 181), 1, ButtonBorderStyle.Solid, Color.FromArgb(181, 181, 181), 1, ButtonBorderStyle.Solid, Color.FromArgb(181, 181, 181), 1, ButtonBorderStyle.Solid, Color.FromArgb(181, 181, 181), 1, ButtonBorderStyle.Solid);
        }

        private void btnCancel_Click(object sender, EventArgs e) {
            // The exit flag is set before Close runs, so it is already true while the form closes.
            // Both branches close the form.
            bExitWindow = true;
            if (!TopLevel) {
                this.Close();
            } else {
                this.Close();
            }
            // The cancel callback is raised at most once and then cleared, so a later cancel or
            // close does not raise it again.
            if (cancelHandler != null) {
                cancelHandler(this, e); cancelHandler = null;
            }
        }
        /// <summary>
        /// 关闭按钮事件
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e) {
            // Does the same as btnCancel_Click: sets the exit flag, closes the form and raises and
            // clears cancelHandler.
            bExitWindow = true;
            if (!TopLevel) {
                this.Close();
            } else {
                this.Close();
            }
            if (cancelHandler != null) {
                cancelHandler(this, e); cancelHandler = null;
            }
        }

        /// <summary>
        /// 初始化结算方式表格
        /// </summary>
        private void InitGrid() {
            string strSql = "";
            bool blIsGiftToken = SysPara.GetBoolean("IsGiftToken");
            string Intoken = "";
            // Each row gets a fresh NewID() as its gathering detail ID, zero amounts and blank
            // bank fields. {0} receives the extra AND filters built below, and rows come back
            // ordered by fchrSettleCode.
            strSql = @"SELECT fchrGatheringVouchDetailID=NewID(),fbitVipNoPoint,fbitIsStoredCard,fbitIsGiftToken,fbitCash,fbitDefault,isnull(varUserInterface,'') as varUserInterface,fchrSettleID,fchrSettleName,'' as fchrBankName,'' as fchrBankAccNo,'' as fchrNotesNo,0.00 as flotMoney,0.00 as flotOverflowMoney,fbitStoredCardTopUp,fbitSaleGathering,fbitBank ,fbitAllinPayBank,fbitAllinPayWT,fbitWXPay,fbitPaypal,fintPayType FROM SettleStyle WITH(NOLOCK) WHERE fbitdefault=1 AND fbitNoUsed=0 {0} ORDER BY fchrSettleCode";

            // Settlement styles that are gift tokens are excluded unless the IsGiftToken parameter
            // allows them. Stored cards are handled the same way just below.
            if (!blIsGiftToken)//在参数设置里检查，销售收款是否允许礼券收款
            {
                Intoken = "  And  IsNull(fbitIsGiftToken,0)=0";
            }
            bool blIsStoredCard = SysPara.GetBoolean("IsStoredCard");
            if (!blIsStoredCard) {
                Intoken += "  And  IsNull(fbitIsStoredCard,0)=0";
            }
            // strSettleFilter is appended verbatim after the other conditions, so it has to start
            // with its own " And ...".
            if (!string.IsNullOrEmpty(strSettleFilter)) {
                Intoken += strSettleFilter;
            }
            strSql = string.Format(strSql, Intoken);
            // This query runs on the SysConn parameter's connection, while the other queries here
            // use SysPara.ConnectionString.
            string sConn = Tools.GetStringSysPara("SysConn");
            DataSet ds = SqlAccess.ExecuteDataset(sConn, CommandType.Text, strSql);
            try {
                // With no rows, the empty table is still bound and canOpened becomes false.
                // Returning here skips attaching the cell handlers.
                if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0) {
                    myGridView.DataSource = ds.Tables[0];
                    canOpened = false;
                    return;
                }
                DataTable dt = ds.Tables[0];
                // In stored-card top-up mode the first row decides the outcome. If it is not a
                // top-up style, every row is cleared and the grid binds empty with m_sSettleID
                // unchanged. Otherwise that row becomes the current settlement.
                if (_isSavingCardMath) {
                    if (!Tools.GetBoolColumnValue(dt.Rows[0]["fbitStoredCardTopUp"])) {
                        dt.Rows.Clear();
                    } else {
                        m_sSettleID = dt.Rows[0]["fchrSettleID"].ToString();
                        strSettleName = dt.Rows[0]["fchrSettleName"].ToString();
                    }
                } else {
                    // Outside top-up mode, the first row, which has the lowest fchrSettleCode,
                    // becomes the default settlement ID and name.
                    m_sSettleID = dt.Rows[0]["fchrSettleID"].ToString();
                    strSettleName = dt.Rows[0]["fchrSettleName"].ToString();
                }
                myGridView.DataSource = dt;
                myGridView.ResetGiftToken();
            } catch (Exception e) {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0110);
                canOpened = false;
                return;
            }
            myGridView.CellEnter += new DataGridViewCellEventHandler(myGridView_CellEnter);
            myGridView.CellEndEdit += new DataGridViewCellEventHandler(myGridView_CellEndEdit);
        }

        /// <summary>
        /// Returns Color.Transparent for an empty string, and a named color through Color.FromName
        /// when there is no comma. Three comma-separated parts become an RGB color, so "255,128,0"
        /// gives Color.FromArgb(255,128,0). Any other part count also yields Transparent. A
        /// non-numeric part makes int.Parse throw, and a null argument throws at Length.
        /// </summary>
        private Color GetColorFromString(string colorValue) {
            if (colorValue.Length == 0) {
                return Color.Transparent;
            }
            if (colorValue.IndexOf(',') == -1) {
                return Color.FromName(colorValue);
            }
            char[] separator = { ',' };
            string[] strArray = colorValue.Split(separator);
            if (strArray.Length == 3) {
                return Color.FromArgb(int.Parse(strArray[0]), int.Parse(strArray[1]), int.Parse(strArray[2]));
            }
            return Color.Transparent;
        }

        #region 外部调用接口
        #region Init: 初始化状态
        /// <summary>
        /// 初始化状态
        /// </summary>
        private void InitStatus() {
        }
        #endregion
        #endregion
        /// <summary>
        /// 禁止发送明细集合差异中已回收的电子礼券
        /// </summary>
        public bool isproshow() {
            // bl never changes, so the result is true unless an exception reaches the catch, which
            // shows its text and returns false.
            bool bl = true;
            double money = 0;
            try {
                // Each row passes through three independent checks: a stored-card reclaim, a
                // gift-token reclaim on return receipts, and the full-return rebuild on retail
                // receipts.
                for (int i = 0; i < myGridView.Rows.Count; i++) {
                    if (myGridView.Rows[i].Cells["fbitIsStoredCard"] != null && Tools.GetBoolColumnValue(myGridView.Rows[i].Cells["fbitIsStoredCard"].Value)) {
                        money = Tools.GetDblColumnValue(myGridView.Rows[i].Cells["flotMoney"].Value);
                        // Only amounts in the collecting direction count. With ReceiveMethod 1 an
                        // amount of 50 qualifies and -50 does not; with ReceiveMethod 2 it is the
                        // reverse.
                        if ((Tools.GetIntSysPara("ReceiveMethod") == 2 && money < 0) || (Tools.GetIntSysPara("ReceiveMethod") == 1 && money > 0))//正向 
                        {
                            //当前行选中、是储值卡收款、储值卡没有已加过
                            if (myGridView.Rows[i].Cells["colSettleID"] != null && myGridView.Rows[i].Cells["colSettleID"].Value != null
                                && !objSavingCardForm.Contains(myGridView.Rows[i].Cells["colSettleID"].Value.ToString())) {
                                myGridView.Rows[i].Selected = true;
                                SavingCardPayOperator spo = new SavingCardPayOperator();
                                spo.FormPay = this;
                                spo.SellMoney = money;
                                spo.ReclaimSavingCard(i, myGridView.Rows[i].Cells["flotMoney"].ColumnIndex);
                            }
                        }
                    }
                    // On a return receipt, gift-token rows in the collecting direction are
                    // reclaimed through GiftTokenOperate.ReclaimGiftTokenNew. When
                    // IsExistsUYLGiftToken reports auto-obtained tokens, the continue skips the
                    // rest of this row instead.
                    if (m_sReceiptType == "退货单" && myGridView.Rows[i].Cells["fbitIsGiftToken"] != null && Tools.GetBoolColumnValue(myGridView.Rows[i].Cells["fbitIsGiftToken"].Value)) {
                        money = Tools.GetDblColumnValue(myGridView.Rows[i].Cells["flotMoney"].Value);
                        if ((Tools.GetIntSysPara("ReceiveMethod") == 2 && money < 0) || (Tools.GetIntSysPara("ReceiveMethod") == 1 && money > 0))//正向
                        {

                            if (IsExistsUYLGiftToken())//如果存在自动获取电子礼券
                            {
                                continue;
                            }
                            if (myGridView.Rows[i].Cells["colSettleID"] != null && myGridView.Rows[i].Cells["colSettleID"].Value != null) {
                                myGridView.Rows[i].Selected = true;
                                GiftTokenOperate loGiftTokenOperate = new GiftTokenOperate();
                                loGiftTokenOperate.FormPay = this;
                                loGiftTokenOperate.SellMoney = money;
                                loGiftTokenOperate.ReclaimGiftTokenNew(i, myGridView.Rows[i].Cells["flotMoney"].ColumnIndex);
                            }
                        }
                    }
                    // Runs for a retail receipt whose linked voucher is fully returned. Every pass
                    // of the outer loop works on the same first gift-token row, so this work
                    // repeats once per grid row.
                    if (m_sReceiptType == "零售单" && IsAllBack) {
                        //获取串码
                        DataTable GiftTokenCodeData = (((DataTable)myGridView.DataSource).ExtendedProperties["GiftTokenCodeData"] as DataTable);
                        DataTable changeGridData = ((DataTable)myGridView.DataSource).Copy();
                        string settleID = string.Empty;
                        DataTable dt = (DataTable)myGridView.DataSource;
                        int gRow = 0;

                        // gRow stays 0 when no row is a gift token, so the first row's settlement
                        // ID is used then.
                        for (int k = 0; k < dt.Rows.Count; k++) {
                            bool IsGiftToken1 = Tools.GetBoolColumnValue(dt.Rows[k]["fbitIsGiftToken"]);
                            if (IsGiftToken1) {
                                gRow = k;
                                break;
                            }
                        }

                        settleID = myGridView.Rows[gRow].Cells["colSettleID"].Value.ToString();
                        // The branch depends on whether the copied table holds a table under
                        // settleID. With none, a table is built only when auto-obtained tokens
                        // exist; otherwise the else branch below runs.
                        if (changeGridData != null && changeGridData.ExtendedProperties[settleID] == null) {
                            if (IsExistsUYLGiftToken()) {
                                DataTable GiftTokenCodeData1 = (((DataTable)myGridView.DataSource).ExtendedProperties["GiftTokenCodeData"] as DataTable);
                                // The rows of the shared code table for this settlement are copied
                                // into a schema-only clone through ItemArray, and the GetTable
                                // result replaces that copy.
                                DataRow[] drs = GiftTokenCodeData1.Select(string.Format("fchrSettleID='{0}'", settleID));

                                if (drs != null) {
                                    DataTable ncGiftTokenCID1 = GiftTokenCodeData1.Clone(); //报文信息
                                    foreach (DataRow dr in drs) {
                                        ncGiftTokenCID1.Rows.Add(dr.ItemArray);
                                    }
                                    ncGiftTokenCID1 = GetTable(ncGiftTokenCID1);
                                    string fchrGiftTokenDetailID1 = string.Empty;
                                    // Builds a quoted, comma-joined ID list for the IN clause; IDs
                                    // A and B give 'A','B' once the trailing comma is trimmed.
                                    for (int k = 0; k < ncGiftTokenCID1.Rows.Count; k++) {
                                        fchrGiftTokenDetailID1 += "'" + Tools.GetStringColumnValue(ncGiftTokenCID1.Rows[k]["fchrGatheringVouchGiftTokenDetailID"]) + "',";
                                    }
                                    fchrGiftTokenDetailID1 = fchrGiftTokenDetailID1.TrimEnd(',');

                                    // Only auto-obtained (fbitIsUYL=1) token details are fetched
                                    // here; the else branch below fetches them all.
                                    string strSql1 = string.Format(" \tselect * from GatheringVouchGiftToken inner join GatheringVouchGiftTokenDetail on GatheringVouchGiftToken.fchrGatheringVouchGiftTokenID=GatheringVouchGiftTokenDetail.fchrGatheringVouchGiftTokenID where fbitIsUYL=1 and fchrGatheringVouchGiftTokenDetailID in ({0})", fchrGiftTokenDetailID1);

                                    DataTable dt1 = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql1);
                                    // Every copied row is rewritten as an electronic,
                                    // serial-tracked, auto-obtained token of type 1, with back
                                    // rule 1 and quantity 1, bound to settleID. Item, quantity and
                                    // money come from the first matching fetched row, if one
                                    // exists.
                                    for (int k = 0; k < ncGiftTokenCID1.Rows.Count; k++) {
                                        ncGiftTokenCID1.Rows[k]["fintBackRule"] = "1";
                                        ncGiftTokenCID1.Rows[k]["fintUYLQuantity"] = 1;
                                        ncGiftTokenCID1.Rows[k]["fchrSettleID"] = settleID;
                                        ncGiftTokenCID1.Rows[k]["fbitSN"] = "1";
                                        ncGiftTokenCID1.Rows[k]["fbitElecGift"] = "True";
                                        ncGiftTokenCID1.Rows[k]["fchrFailed"] = "";
                                        ncGiftTokenCID1.Rows[k]["fintUYLType"] = "1";
                                        ncGiftTokenCID1.Rows[k]["fintUYLQuantity"] = 1;
                                        ncGiftTokenCID1.Rows[k]["fintBackRule"] = "1";
                                        ncGiftTokenCID1.Rows[k]["fbitIsUYL"] = "True";
                                        DataRow[] drItem = dt1.Select("fchrGatheringVouchGiftTokenDetailID='" + Tools.GetStringColumnValue(ncGiftTokenCID1.Rows[k]["fchrGatheringVouchGiftTokenDetailID"]) + "'");
                                        if (drItem != null && drItem.Length > 0) {
                                            ncGiftTokenCID1.Rows[k]["fchrItemID"] = Tools.GetStringColumnValue(drItem[0]["fchrItemID"]);
                                            ncGiftTokenCID1.Rows[k]["flotQuantity"] = Tools.GetStringColumnValue(drItem[0]["flotQuantity"]);
                                            ncGiftTokenCID1.Rows[k]["flotMoney"] = Tools.GetStringColumnValue(drItem[0]["flotMoney"]);
                                        }
                                    }
                                    // AcceptChanges marks the rebuilt rows as unchanged before the
                                    // table is stored under the settlement ID.
                                    ncGiftTokenCID1.AcceptChanges();
                                    ((DataTable)myGridView.DataSource).ExtendedProperties[settleID] = ncGiftTokenCID1;

                                    //设置数据改变(写入电子礼券串码数据[禁止发送明细集合差异中已回收的电子礼券])
                                    if (GiftTokenCodeData != null && GiftTokenCodeData.Rows.Count > 0) {
                                        // In the shared code table, each auto-obtained row takes
                                        // its fchrItemID from the matching fetched detail. Rows
                                        // with no match keep their item. The table is then
                                        // accepted and stored back under "GiftTokenCodeData".
                                        for (int k = 0; k < GiftTokenCodeData.Rows.Count; k++) {
                                            if (Tools.GetStringColumnValue(GiftTokenCodeData.Rows[k]["fbitIsUYL"]) == "True") {
                                                DataRow[] newRows2 = dt1.Select("fchrGatheringVouchGiftTokenDetailID='" + Tools.GetStringColumnValue(GiftTokenCodeData.Rows[k]["fchrGatheringVouchGiftTokenDetailID"]) + "'");
                                                if (newRows2 != null && newRows2.Length > 0) {
                                                    GiftTokenCodeData.Rows[k]["fchrItemID"] = Tools.GetStringColumnValue(newRows2[0]["fchrItemID"]);
                                                }
                                            }

                                        }
                                        GiftTokenCodeData.AcceptChanges();
                                        ((DataTable)myGridView.DataSource).ExtendedProperties["GiftTokenCodeData"] = GiftTokenCodeData;
                                    }
                                }
                            }
                        } else { //界面联动过来的情况，但是不是储值卡收款
                            // If no shared code table is stored, the whole method returns true at
                            // once, and later grid rows are not visited.
                            DataTable GiftTokenCodeData1 = (((DataTable)myGridView.DataSource).ExtendedProperties["GiftTokenCodeData"] as DataTable);
                            if (GiftTokenCodeData1 == null) {
                                return true;
                            }
                            DataRow[] drs = GiftTokenCodeData1.Select(string.Format("fchrSettleID='{0}'", settleID));
                            // Nothing is rebuilt when no code rows belong to this settlement ID.
                            if (drs != null && drs.Length > 0) {
                                DataTable ncGiftTokenCID1 = GiftTokenCodeData1.Clone(); //报文信息
                                foreach (DataRow dr in drs) {
                                    ncGiftTokenCID1.Rows.Add(dr.ItemArray);
                                }
                                ncGiftTokenCID1 = GetTable(ncGiftTokenCID1);
                                string fchrGiftTokenDetailID1 = string.Empty;
                                for (int k = 0; k < ncGiftTokenCID1.Rows.Count; k++) {
                                    fchrGiftTokenDetailID1 += "'" + Tools.GetStringColumnValue(ncGiftTokenCID1.Rows[k]["fchrGatheringVouchGiftTokenDetailID"]) + "',";
                                }
                                fchrGiftTokenDetailID1 = fchrGiftTokenDetailID1.TrimEnd(',');

                                // This query has no fbitIsUYL filter, so dt1 holds every selected
                                // detail; only auto-obtained rows are refreshed from it below.
                                string strSql1 = string.Format(" \tselect * from GatheringVouchGiftToken inner join GatheringVouchGiftTokenDetail on GatheringVouchGiftToken.fchrGatheringVouchGiftTokenID=GatheringVouchGiftTokenDetail.fchrGatheringVouchGiftTokenID where fchrGatheringVouchGiftTokenDetailID in ({0})", fchrGiftTokenDetailID1);

                                DataTable dt1 = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql1);

                                //设置数据改变(写入电子礼券串码数据[禁止发送明细集合差异中已回收的电子礼券])
                                if (GiftTokenCodeData != null && GiftTokenCodeData.Rows.Count > 0) {
                                    // Refreshes fchrItemID on the shared code table's
                                    // auto-obtained rows, as in the branch above. Rows without a
                                    // match keep their item.
                                    for (int k = 0; k < GiftTokenCodeData.Rows.Count; k++) {
                                        if (Tools.GetStringColumnValue(GiftTokenCodeData.Rows[k]["fbitIsUYL"]) == "True") {
                                            DataRow[] newRows2 = dt1.Select("fchrGatheringVouchGiftTokenDetailID='" + Tools.GetStringColumnValue(GiftTokenCodeData.Rows[k]["fchrGatheringVouchGiftTokenDetailID"]) + "'");
                                            if (newRows2 != null && newRows2.Length > 0) {
                                                GiftTokenCodeData.Rows[k]["fchrItemID"] = Tools.GetStringColumnValue(newRows2[0]["fchrItemID"]);
                                            }
                                        }
                                    }
                                    GiftTokenCodeData.AcceptChanges();
                                    ((DataTable)myGridView.DataSource).ExtendedProperties["GiftTokenCodeData"] = GiftTokenCodeData;
                                }
                                //存在自动获取电子礼券的情况
                                if (IsExistsUYLGiftToken())//如果存在自动获取电子礼券
                                {
                                    //设置明细
                                    for (int k = 0; k < ncGiftTokenCID1.Rows.Count; k++) {
                                        // A row counts as auto-obtained when fbitIsUYL reads "1"
                                        // or "True". Those rows get type 1, and the others are
                                        // rewritten as type 0 with fbitIsUYL "False". Without
                                        // auto-obtained tokens the rebuilt table is dropped and
                                        // nothing is stored under settleID.
                                        if (Tools.GetStringColumnValue(ncGiftTokenCID1.Rows[k]["fbitIsUYL"]) == "1" || Tools.GetStringColumnValue(ncGiftTokenCID1.Rows[k]["fbitIsUYL"]) == "True") {

                                            ncGiftTokenCID1.Rows[k]["fintBackRule"] = "1";
                                            ncGiftTokenCID1.Rows[k]["fintUYLQuantity"] = 1;
                                            ncGiftTokenCID1.Rows[k]["fchrSettleID"] = settleID;
                                            ncGiftTokenCID1.Rows[k]["fbitSN"] = "1";
                                            ncGiftTokenCID1.Rows[k]["fbitElecGift"] = "True";
                                            ncGiftTokenCID1.Rows[k]["fchrFailed"] = "";
                                            ncGiftTokenCID1.Rows[k]["fintUYLType"] = "1";
                                            ncGiftTokenCID1.Rows[k]["fintUYLQuantity"] = 1;
                                            ncGiftTokenCID1.Rows[k]["fintBackRule"] = "1";
                                            ncGiftTokenCID1.Rows[k]["fbitIsUYL"] = "True";
                                            DataRow[] drItem = dt1.Select("fchrGatheringVouchGiftTokenDetailID='" + Tools.GetStringColumnValue(ncGiftTokenCID1.Rows[k]["fchrGatheringVouchGiftTokenDetailID"]) + "'");

                                            if (drItem != null && drItem.Length > 0) {
                                                ncGiftTokenCID1.Rows[k]["fchrItemID"] = Tools.GetStringColumnValue(drItem[0]["fchrItemID"]);
                                                ncGiftTokenCID1.Rows[k]["flotQuantity"] = Tools.GetStringColumnValue(drItem[0]["flotQuantity"]);
                                                ncGiftTokenCID1.Rows[k]["flotMoney"] = Tools.GetStringColumnValue(drItem[0]["flotMoney"]);
                                            }
                                        } else {//非自动获取读数的添加处理
                                            // Manually entered tokens keep the same back rule,
                                            // quantity, serial and electronic settings as the
                                            // auto-obtained ones. They differ only in type and
                                            // fbitIsUYL, and item, quantity and money still come
                                            // from the fetched detail.
                                            ncGiftTokenCID1.Rows[k]["fintBackRule"] = "1";
                                            ncGiftTokenCID1.Rows[k]["fintUYLQuantity"] = 1;
                                            ncGiftTokenCID1.Rows[k]["fchrSettleID"] = settleID;
                                            ncGiftTokenCID1.Rows[k]["fbitSN"] = "1";
                                            ncGiftTokenCID1.Rows[k]["fbitElecGift"] = "True";
                                            ncGiftTokenCID1.Rows[k]["fchrFailed"] = "";
                                            ncGiftTokenCID1.Rows[k]["fintUYLType"] = "0";
                                            ncGiftTokenCID1.Rows[k]["fintUYLQuantity"] = 1;
                                            ncGiftTokenCID1.Rows[k]["fintBackRule"] = "1";
                                            ncGiftTokenCID1.Rows[k]["fbitIsUYL"] = "False";
                                            DataRow[] drItem = dt1.Select("fchrGatheringVouchGiftTokenDetailID='" + Tools.GetStringColumnValue(ncGiftTokenCID1.Rows[k]["fchrGatheringVouchGiftTokenDetailID"]) + "'");
                                            if (drItem != null && drItem.Length > 0) {
                                                ncGiftTokenCID1.Rows[k]["fchrItemID"] = Tools.GetStringColumnValue(drItem[0]["fchrItemID"]);
                                                ncGiftTokenCID1.Rows[k]["flotQuantity"] = Tools.GetStringColumnValue(drItem[0]["flotQuantity"]);
                                                ncGiftTokenCID1.Rows[k]["flotMoney"] = Tools.GetStringColumnValue(drItem[0]["flotMoney"]);
                                            }
                                        }
                                    }
                                    ((DataTable)myGridView.DataSource).ExtendedProperties[settleID] = ncGiftTokenCID1;
                                }
                            }

                        }
                    }
                }
            } catch (Exception ex) {
                RetailMessageBox.ShowExclamation(ex.ToString());
                return false;
            }
            return bl;
        }

        /// <summary>
        /// 更改支付金额的值
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void myGridView_CellEndEdit(object sender, DataGridViewCellEventArgs e) {
            // Setting isOpenForm here lets myGridView_CellEnter start acting on later cell
            // entries.
            isOpenForm = true;
            if (myGridView.CurrentCell == null) { return; }
            if (myGridView.Columns[e.ColumnIndex].Name == "flotMoney") {
                double val = 0;
                // The value is read from EditedFormattedValue, and text that cannot be parsed
                // becomes 0.
                val = Tools.ConvertToDouble(myGridView[e.ColumnIndex, e.RowIndex].EditedFormattedValue.ToString(), 0);
                // AllowPlus fixes the sign: when it is false, 30 is stored as -30, and when it is
                // true, -30 becomes 30. The result is formatted with SysPara.FormatMoney.
                if (!myGridView.AllowPlus && val > 0) {
                    val = 0 - val;
                }
                if (myGridView.AllowPlus && val < 0) {
                    val = 0 - val;
                }
                myGridView[e.ColumnIndex, e.RowIndex].Value = val.ToString(SysPara.FormatMoney());
                // The total starts as the grid sum. The gift-token calculations below may
                // overwrite it.
                TotalRealMoney = myGridView.GetSumMoney();

                // When gift tokens are enabled, a ModelPayMoney seeded with the owed-amount label
                // is passed by ref to GiftToken, and its MoneyTotal replaces the total.
                bool bIsGiftToken = SysPara.GetBoolean("IsGiftToken");
                if (bIsGiftToken) {
                    ModelPayMoney model = new ModelPayMoney();
                    model.GatheringMoney = Tools.GetDblColumnValue(labOwnMoneyValue.Text);
                    myGridView.GiftToken(RetailItemData, ref model);
                    TotalRealMoney = model.MoneyTotal;
                }
                // The fbitlsStoredCard parameter runs the same GiftToken calculation again, so
                // when both parameters are on, the later result stands.
                bool IsStoredCard = SysPara.GetBoolean("fbitlsStoredCard");
                if (IsStoredCard) {
                    ModelPayMoney model = new ModelPayMoney();
                    model.GatheringMoney = Tools.GetDblColumnValue(labOwnMoneyValue.Text);
                    myGridView.GiftToken(RetailItemData, ref model);
                    TotalRealMoney = model.MoneyTotal;
                }
                // The display mode is 1 for a retail receipt and 3 for any other receipt type.
                ShowDisplay(m_sReceiptType == "零售单" ? 1 : 3);
            }
            //当结算设置为默认结算方式并且光标停留在其他单元格时候，按F4、Grid中光标的状态已经移到了；其他单元格，需要使光标定在【右键】-【取消编辑】按钮上
            if (btnConfirm.Focused) {
                btnConfirm.Focus();
            }
        }

        /// <summary>
        /// 当光标进入改列时作的操作
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void myGridView_CellEnter(object sender, DataGridViewCellEventArgs e) {
            // Entries are ignored until isOpenForm is true, which myGridView_CellEndEdit sets.
            if (!isOpenForm) { return; }
            if (myGridView.Rows.Count == 0) { return; }
            if (myGridView.CurrentCell == null) { return; }
            // A comma in the row's user-interface value (varUserInterface, blank when unset) locks
            // the cell. With a retail voucher ID the interface is called and the end-edit logic
            // rerun to recompute totals; without one, a Down key moves on.
            string userinterface = myGridView.CurrentRow.Cells["colUserInterface"].Value.ToString();
            if (userinterface.Length > 0 && userinterface.IndexOf(',') != -1) {
                myGridView.CurrentCell.ReadOnly = true;
                if (!m_sRetailVouchID.Length.Equals(0)) {
                    CallUserInterface(userinterface);
                    myGridView_CellEndEdit(sender, e);
                } else {
                    SendKeys.Send("{DOWN}");
                }
                return;
            }
            // Every other row goes straight into edit mode with its content selected.
            myGridView.BeginEdit(true);
        }
        private void SetReferBackData() {
            // The refer-back table is built by a ReferBackBillPay bound to this form and copied
            // into referBackTable.
            ReferBackBillPay obj = new ReferBackBillPay();
            obj.FormPay = this;
            obj.Initialize();
            referBackTable = obj.referBackTable;
        }
        protected virtual void FormPay_Load(object sender, EventArgs e) {
            // The first row is prefilled with TotalOweMoney when the sale is not on credit, has a
            // linked voucher or the presell state is return. The state check is a substring test
            // on "5,6", so states 5 and 6 are skipped while 56 is not.
            if (!IsOweSale || !string.IsNullOrEmpty(strCoRetailVouchID) || (presellBillState == (int)PreSellBillState.rbsReturn)) {
                if (!("5,6").Contains(presellBillState.ToString())) {//本次是否还欠款
                    if (myGridView.Rows.Count > 0) {
                        bool bIsGiftToken0 = Tools.GetBoolColumnValue(myGridView["fbitIsGiftToken", 0].Value);
                        bool bIsStoreCard0 = Tools.GetBoolColumnValue(myGridView["fbitIsStoredCard", 0].Value);
                        // The first row is left empty when it is a gift token and isAllowGiftToken
                        // is 0, or a stored card and isAllowStoreCard is 0.
                        if (!bIsGiftToken0 || isAllowGiftToken != 0) {
                            if (!bIsStoreCard0 || isAllowStoreCard != 0) {
                                myGridView["flotMoney", 0].Value = TotalOweMoney;
                            }
                        }
                    }
                }
            }

            // The presell and gift-token helpers are bound to this form and initialized on every
            // load, whether or not the first row was filled.
            PresellBillPay ncObj = new PresellBillPay();
            ncObj.FormPay = this;
            ncObj.Initialize();
            GiftTokenOperate loGiftTokenOperate = new GiftTokenOperate();
            loGiftTokenOperate.FormPay = this;
            loGiftTokenOperate.Initialize();
            loGiftTokenOperate.SetGiftTokeyItem();
            // IsAllBack and the refer-back data are set only when there is a linked voucher;
            // otherwise IsAllBack keeps its earlier value.
            if (!string.IsNullOrEmpty(CoRetailVouchID))
            {
                bool isAllBack = false;
                isAllBack = GetAllBackFlag(CoRetailVouchID);
                IsAllBack = isAllBack;
                SetReferBackData();

            }
            isFirstLoad = true;
            // The window is animated over 300 ms with the flags shown, after isFirstLoad is set.
            AnimateWindow(Handle, 300, 0x00020000 | 0x00000010);//展开效果
        }

        /// <summary>
        /// 获取退货全单
        /// </summary>
        /// <param name="strColRetailVouchID"></param>
        /// <returns></returns>
        private bool GetAllBackFlag(string strColRetailVouchID) {
            // Returns true only when every original line of the voucher, those with a null
            // fchrCoRetailDetailID, has its quantity matched by the absolute sum of the
            // RetailItemData quantities that reference it. An empty RetailItemData, a mismatch or
            // any exception gives false.
            bool IsAllBack = true;
            try {
                string strCommand = "";
                DataTable RtnRetailVouchDetail = null;
                if (RetailItemData != null && RetailItemData.Rows.Count > 0) {
                    double flotQuantity = 0;
                    double flotSumRtnNum = 0;
                    strCommand = "Select fchrRetailVouchDetailId,flotQuantity from RetailVouchDetail Where fchrRetailVouchID = '{0}' And fchrCoRetailDetailID IS NULL";
                    RtnRetailVouchDetail = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, string.Format(strCommand, strColRetailVouchID.Replace("'", "''")));
                    foreach (DataRow Dr in RtnRetailVouchDetail.Rows) {
                        flotQuantity = Tools.GetDblColumnValue(Dr["flotQuantity"]);
                        // Abs turns the negative return quantities into counts. For example, an
                        // original quantity of 3 against returns of -2 and -1 sums to 3 and
                        // matches, while -2 alone gives 2 and clears the flag.
                        flotSumRtnNum = Math.Abs(Tools.GetDblColumnValue(RetailItemData.Compute("SUM(flotQuantity)", "fchrCoRetailDetailID='" + Dr["fchrRetailVouchDetailId"].ToString() + "'")));
                        if (flotQuantity != flotSumRtnNum) {
                            IsAllBack = false;
                            break;
                        }
                    }
                } else {
                    IsAllBack = false;
                }
            } catch (Exception) {
                IsAllBack = false;
            }
            return IsAllBack;
        }

        void LoadMemo() {
            // E-commerce orders get a fixed memo text and skip the store lookups.
            if (isECOrder) {
                //electronic Order memo show settle store
                txtMemo.ControlValue = string.Format("门店自提收款", Tools.GetStringSysPara("StoreName"));
                return;
            }
            if (IsForOtherStore) {
                try {
                    // A null RetailVouchID is treated as empty, and quotes are doubled inside the
                    // literal.
                    string strSQl = "SELECT fchrMemo FROM GatheringVouch WITH(NOLOCK) WHERE fchrRetailVouchID='" + (RetailVouchID ?? "").Replace("'", "''") + "'";
                    DataTable dt4 = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQl);
                    // Exactly one gathering voucher supplies its memo. Zero or several fall back
                    // to the resource text formatted with the store name. Errors are swallowed and
                    // leave the memo as it was.
                    if (dt4 != null && dt4.Rows.Count == 1) {
                        txtMemo.ControlValue = dt4.Rows[0][0].ToString();
                    } else {
                        txtMemo.ControlValue = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0111, Tools.GetStringSysPara("StoreName"));
                    }
                } catch {
                }
            } else {
                // The memo is cleared when the receipt is for neither an e-commerce order nor
                // another store.
                txtMemo.ControlValue = "";
            }
        }
    }
}
