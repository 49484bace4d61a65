/*
 * Connects the payment form's settlement grid to the gift token dialog. Initialize shows or hides
 * the overflow-money column, using a system flag and a count of active gift-token settle styles.
 * SetGiftTokeyItem locks the bank and amount cells on gift-token and stored-card rows. The three
 * Reclaim methods share one chain: guard checks that show a message and return, then a
 * FormGiftToken seeded from a copy of the grid's DataTable. On OK, a summed amount is written into
 * the row, and per-SettleID results and serial rows are saved in that DataTable's
 * ExtendedProperties. GiftTokenMoney and SetGiftTokeyItem then run, and FormPay must be set before
 * any method is called.
 */
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// Keeps only the payment form reference and a sale amount; its methods read and write the
    /// form's grid, flags and totals directly.
    /// </summary>
    public class GiftTokenOperate
    {
        // 声明变量
        private FormPay objFormPay;
        /// <summary>
        /// Sale amount used by ReclaimGiftTokenNew in place of the form's TotalOweMoney. It drives
        /// the zero check on forms that are not FormOWEPay, and on every form type it is the owed
        /// amount handed to the dialog.
        /// </summary>
        private double _sellMoney;

        /// <summary>
        /// 赋值FormPay
        /// </summary>
        public FormPay FormPay
        {
            get { return objFormPay; }
            set { objFormPay = value; }
        }

        /// <summary>
        /// 赋值滞后销售出的金额
        /// </summary>
        public double SellMoney
        {
            get { return _sellMoney; }
            set { _sellMoney = value; }
        }

        /// <summary>
        /// 初始化信息
        /// </summary>
        public void Initialize()
        {
            // The column is visible only when the IsGiftToken parameter is on and at least one
            // matching settle style exists. If either is false, for example the flag is on but the
            // count query returns 0, the column is hidden.
            bool isGift = SysPara.GetBoolean("IsGiftToken");
            bool isExistBy = this.IsExistSettleStyleByGiftToken();
            if (!isGift || !isExistBy)
            {
                objFormPay.myGridView.Columns["flotOverflowMoney"].Visible = false;
            }
            else
            {
                objFormPay.myGridView.Columns["flotOverflowMoney"].Visible = true;
            }
        }

        /// <summary>
        /// 判断是否存在礼品券的结算方式
        /// 存在：true
        /// 不存在：false
        /// </summary>
        /// <returns></returns>
        private bool IsExistSettleStyleByGiftToken()
        {
            System.Text.StringBuilder objBuilder = new System.Text.StringBuilder();
            // Counts settle styles with fbitNoUsed=0 and fbitIsGiftToken=1; the query text is
            // fixed and takes no parameters.
            objBuilder.Append("SELECT count(*) as RowNum FROM SettleStyle WHERE fbitNoUsed=0 and fbitIsGiftToken=1 ");
            object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, objBuilder.ToString());
            // A null scalar counts as no match. Otherwise any count above zero, such as 2, yields
            // true, and 0 yields false.
            if (obj == null)
            {
                return false;
            }
            if (Tools.GetIntColumnValue(obj) > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// 设置收款界面的礼品券结算行内容
        /// 禁用礼品券和储值卡行的：银行名称、银行代码、银行账号、本币金额列。
        /// </summary>
        public void SetGiftTokeyItem()
        {
            // Each row is handled in two steps on the same four cells. First they are unlocked
            // when TotalOweMoney is not 0, then they are locked again if the row is a gift-token
            // or stored-card row. Because the locks come last, those rows always end read-only.
            // When TotalOweMoney is 0 the unlock is skipped, and other rows keep whatever ReadOnly
            // state they already had.
            bool IsGiftToken = false;
            for (int i = 0; i < objFormPay.myGridView.Rows.Count; i++)
            {
                //判断是否是礼品券
                IsGiftToken = Tools.GetBoolColumnValue(objFormPay.myGridView.Rows[i].Cells["fbitIsGiftToken"].Value);
                if (objFormPay.TotalOweMoney != 0)
                {
                    objFormPay.myGridView.Rows[i].Cells["colBankName"].ReadOnly = false;
                    objFormPay.myGridView.Rows[i].Cells["colBankCode"].ReadOnly = false;
                    objFormPay.myGridView.Rows[i].Cells["colBillNo"].ReadOnly = false;
                    objFormPay.myGridView.Rows[i].Cells["flotMoney"].ReadOnly = false;
                }

                if (IsGiftToken)
                {
                    objFormPay.myGridView.Rows[i].Cells["colBankName"].ReadOnly = true;
                    objFormPay.myGridView.Rows[i].Cells["colBankCode"].ReadOnly = true;
                    objFormPay.myGridView.Rows[i].Cells["colBillNo"].ReadOnly = true;
                    objFormPay.myGridView.Rows[i].Cells["flotMoney"].ReadOnly = true;
                }

                //储值卡行同样处理
                bool IsStoredCard = Tools.GetBoolColumnValue(objFormPay.myGridView.Rows[i].Cells["fbitIsStoredCard"].Value);
                if (IsStoredCard)
                {
                    objFormPay.myGridView.Rows[i].Cells["colBankName"].ReadOnly = true;
                    objFormPay.myGridView.Rows[i].Cells["colBankCode"].ReadOnly = true;
                    objFormPay.myGridView.Rows[i].Cells["colBillNo"].ReadOnly = true;
                    objFormPay.myGridView.Rows[i].Cells["flotMoney"].ReadOnly = true;
                }
            }
        }

        /// <summary>
        /// 回收礼品券
        /// </summary>
        /// <param name="rowIndex">行号</param>
        /// <param name="columnIndex">列号</param>
        public void ReclaimGiftToken(int rowIndex, int columnIndex)
        {
            // The owed amount is read through the FormOWEPay type when the form is one, and
            // through FormPay otherwise. A zero amount shows an information message and ends the
            // call before any other check.
            if (objFormPay is FormOWEPay)
            {
                if ((objFormPay as FormOWEPay).TotalOweMoney == 0)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0180);
                    return;
                }
            }
            else
            {
                if (objFormPay.TotalOweMoney == 0)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0180);
                    return;
                }
            }
            // Guards run in a fixed order: owed amount, an existing gift-token item, an
            // isAllowGiftToken of 0, and only then the row index. A negative rowIndex therefore
            // returns silently, while the earlier conditions still raise their messages.
            if (objFormPay.IsExistGiftTokeyItem)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0181);
                return;
            }
            if (objFormPay.isAllowGiftToken == 0)
            {//不允许使用礼品券
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0101);
                return;
            }
            if (rowIndex < 0)
            {
                return;
            }
            bool IsGiftToken = false;
            // Only rows whose fbitIsGiftToken cell converts to true open the dialog. For any other
            // row nothing below runs, including the recalculation.
            IsGiftToken = Tools.GetBoolColumnValue(objFormPay.myGridView.Rows[rowIndex].Cells["fbitIsGiftToken"].Value);
            if (IsGiftToken)
            {
                // The dialog receives the buyer, this row's settle ID, the voucher, the item data,
                // the WeChat ID and the form's owed amount.
                FormGiftToken objFormGiftToken = new FormGiftToken();
                objFormGiftToken.VipConsumerID = objFormPay.VipConsumerID;
                objFormGiftToken.ShowIcon = false;
                objFormGiftToken.ShowInTaskbar = false;
                objFormGiftToken.SettleID = objFormPay.myGridView.Rows[rowIndex].Cells["colSettleID"].Value.ToString();
                objFormGiftToken.RetailVouchID = objFormPay.RetailVouchID;
                objFormGiftToken.ItemData = objFormPay.RetailItemData;
                //传入微信账号
                objFormGiftToken.WechatID = objFormPay.WechatID;
                objFormGiftToken.TotalOweMoney = objFormPay.TotalOweMoney;
                (objFormPay.myGridView.DataSource as DataTable).AcceptChanges();
                // Pending grid edits were committed just above, so this copy starts with every row
                // Unchanged. The dialog gets the copy rather than the bound table itself.
                DataTable dataGiftToken;
                if (objFormPay.myGridView.DataSource is DataTable)
                {
                    dataGiftToken = (objFormPay.myGridView.DataSource as DataTable).Copy();
                }
                else
                {
                    dataGiftToken = null;
                }
                objFormGiftToken.DataGiftToken = dataGiftToken;

                //礼品券的序列号
                if ((objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] is DataTable)
                {
                    // Serial numbers for all gift-token rows live in one shared table under the
                    // GiftTokenCodeData key. Only rows whose fchrSettleID matches this settle ID
                    // are copied, through ItemArray, into an empty table with the same schema, so
                    // the dialog sees just this settle style's serials and not the shared rows.
                    DataTable dtMoveData = (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                    DataRow[] rows = dtMoveData.Select(string.Format("fchrSettleID='{0}'", objFormGiftToken.SettleID));
                    if (rows != null)
                    {
                        DataTable dtNew = dtMoveData.Clone();
                        foreach (DataRow row in rows)
                        {
                            dtNew.Rows.Add(row.ItemArray);
                        }
                        objFormGiftToken.dtDataCode = dtNew;
                    }
                    else
                    {
                        objFormGiftToken.dtDataCode = null;
                    }
                }
                else
                {
                    objFormGiftToken.dtDataCode = null;
                }

                objFormGiftToken.FormPay = objFormPay;
                // The dialog is shown only if SetSettleByItem returns true. Whether that check
                // fails or the user cancels, the write-back is skipped, but the recalculation and
                // lock refresh after this block still run.
                if (objFormGiftToken.SetSettleByItem() && objFormGiftToken.ShowDialog() == DialogResult.OK)
                {
                    // Sums flotMoney over the returned rows that have a positive flotQuantity,
                    // converting quantity to an integer first.
                    int quantity = 0;
                    int intTotalQuantity = 0;
                    double flotMoney = 0;
                    double TotalMoney = 0;
                    DataTable dt = objFormGiftToken.DataGiftToken;
                    if (dt != null)
                    {
                        for (int i = 0; i < dt.Rows.Count; i++)
                        {
                            quantity = Tools.GetIntColumnValue(dt.Rows[i]["flotQuantity"]);
                            flotMoney = Tools.GetDblColumnValue(dt.Rows[i]["flotMoney"]);
                            // Rows with quantity 2 and money 100, quantity 0 and money 50, and
                            // quantity 1 and money 30 give a TotalMoney of 130. The zero-quantity
                            // row is ignored.
                            if (quantity > 0)
                            {
                                intTotalQuantity = intTotalQuantity + quantity;
                                TotalMoney = TotalMoney + flotMoney;
                            }
                        }
                    }
                    // The owed-money label text decides the sign. If it parses as negative the
                    // total is negated, so 130 becomes -130 before it is formatted with the system
                    // money format.
                    double ownmoney = Tools.GetDblColumnValue(objFormPay.labOwnMoneyValue.Text);
                    if (ownmoney < 0)
                    {
                        TotalMoney = -1 * TotalMoney;
                    }
                    objFormPay.myGridView.Rows[rowIndex].Cells["flotMoney"].Value = TotalMoney.ToString(SysPara.FormatMoney());
                    // The overflow amount is reset to 0 whenever a new total is written.
                    objFormPay.myGridView.Rows[rowIndex].Cells["flotOverflowMoney"].Value = 0d;

                    // The returned table is attached to the local copy under the settle ID key.
                    // The bound table gets DataGiftTokenNew instead, or null when the dialog
                    // returned no table.
                    dataGiftToken.ExtendedProperties[objFormGiftToken.SettleID] = dt;
                    //计时消费 要更新数据 更新同一个结算表 所以 用objFormPay.myGridView.DataSource
                    if (dt != null)
                    {
                        // Exceptions from committing the returned table are caught and dropped, so
                        // the bound table still receives its entry.
                        try
                        {
                            dt.AcceptChanges();
                        }
                        catch
                        {
                        }
                        (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties[objFormGiftToken.SettleID] = objFormGiftToken.DataGiftTokenNew;
                    }
                    else
                    {
                        (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties[objFormGiftToken.SettleID] = null;
                    }

                    //礼品券的序列号
                    System.Data.DataTable dtSeries = null;
                    // Every serial row for this settle ID is removed from the shared table before
                    // the dialog's rows are added back. Running the dialog again therefore
                    // replaces that settle style's serials instead of duplicating them.
                    if ((objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] != null)
                    {
                        dtSeries = (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                        DataRow[] rows = dtSeries.Select(string.Format("fchrSettleID='{0}'", objFormGiftToken.SettleID));
                        if (rows != null)
                        {
                            foreach (DataRow row in rows)
                            {
                                dtSeries.Rows.Remove(row);
                            }
                        }
                    }

                    // With no shared serial table yet, a copy of the dialog's table becomes it.
                    // Otherwise the rows are merged in with preserveChanges set, ignoring columns
                    // missing from the shared schema, so serials of other settle IDs stay. For
                    // example, with serials for A and B stored, reclaiming A removes A's old rows
                    // and merges the new ones, while B's remain.
                    if (objFormGiftToken.dtDataCode != null)
                    {
                        objFormGiftToken.dtDataCode.AcceptChanges();
                        if ((objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] == null)
                        {
                            (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] = objFormGiftToken.dtDataCode.Copy();
                        }
                        else
                        {
                            dtSeries.Merge(objFormGiftToken.dtDataCode, true, MissingSchemaAction.Ignore);
                            (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] = dtSeries;
                        }
                    }
                }
                // Recalculation runs whether or not the dialog was accepted. On forms that are not
                // FormOWEPay, the dialog's detail scopes, when present, are handed to the form
                // first.
                if (objFormPay is FormOWEPay)
                {
                    (objFormPay as FormOWEPay).GiftTokenMoney();
                }
                else
                {
                    if (objFormGiftToken.dtDetailScopes != null)
                    {
                        objFormPay.dtDetailScopes = objFormGiftToken.dtDetailScopes;
                    }
                    objFormPay.GiftTokenMoney();
                }
                (objFormPay.myGridView.DataSource as DataTable).AcceptChanges();
                // The lock state is reapplied last, after the grid table's changes are committed.
                SetGiftTokeyItem();
            }
        }

        /// <summary>
        /// 回收礼品券
        /// </summary>
        /// <param name="rowIndex">行号</param>
        /// <param name="columnIndex">列号</param>
        public void ReclaimGiftTokenNew(int rowIndex, int columnIndex)
        {
            // Follows the same flow as ReclaimGiftToken except for the owed amount and serial
            // handling. On forms other than FormOWEPay, the zero check uses SellMoney instead of
            // TotalOweMoney.
            if (objFormPay is FormOWEPay)
            {
                if ((objFormPay as FormOWEPay).TotalOweMoney == 0)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0180);
                    return;
                }
            }
            else
            {
                if (this.SellMoney == 0)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0180);
                    return;
                }
            }
            if (objFormPay.IsExistGiftTokeyItem)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0181);
                return;
            }
            if (objFormPay.isAllowGiftToken == 0)
            {//不允许使用礼品券
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0101);
                return;
            }
            if (rowIndex < 0)
            {
                return;
            }
            bool IsGiftToken = false;
            IsGiftToken = Tools.GetBoolColumnValue(objFormPay.myGridView.Rows[rowIndex].Cells["fbitIsGiftToken"].Value);
            if (IsGiftToken)
            {
                FormGiftToken objFormGiftToken = new FormGiftToken();
                objFormGiftToken.VipConsumerID = objFormPay.VipConsumerID;
                objFormGiftToken.ShowIcon = false;
                objFormGiftToken.ShowInTaskbar = false;
                objFormGiftToken.SettleID = objFormPay.myGridView.Rows[rowIndex].Cells["colSettleID"].Value.ToString();
                objFormGiftToken.RetailVouchID = objFormPay.RetailVouchID;
                objFormGiftToken.ItemData = objFormPay.RetailItemData;
                //传入微信账号
                objFormGiftToken.WechatID = objFormPay.WechatID;
                // The dialog is given SellMoney rather than the form's owed amount, on every form
                // type.
                objFormGiftToken.TotalOweMoney = this.SellMoney;
                (objFormPay.myGridView.DataSource as DataTable).AcceptChanges();
                DataTable dataGiftToken;
                if (objFormPay.myGridView.DataSource is DataTable)
                {
                    dataGiftToken = (objFormPay.myGridView.DataSource as DataTable).Copy();
                }
                else
                {
                    dataGiftToken = null;
                }
                objFormGiftToken.DataGiftToken = dataGiftToken;

                //礼品券的序列号
                if ((objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] is DataTable)
                {
                    DataTable dtMoveData = (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                    DataRow[] rows = dtMoveData.Select(string.Format("fchrSettleID='{0}'", objFormGiftToken.SettleID));
                    if (rows != null)
                    {
                        DataTable dtNew = dtMoveData.Clone();
                        foreach (DataRow row in rows)
                        {
                            dtNew.Rows.Add(row.ItemArray);
                        }
                        objFormGiftToken.dtDataCode = dtNew;
                    }
                    else
                    {
                        objFormGiftToken.dtDataCode = null;
                    }
                }
                else
                {
                    objFormGiftToken.dtDataCode = null;
                }

                objFormGiftToken.FormPay = objFormPay;
                // As above, a false SetSettleByItem or a cancel skips the write-back but not the
                // recalculation below.
                if (objFormGiftToken.SetSettleByItem() && objFormGiftToken.ShowDialog() == DialogResult.OK)
                {
                    int quantity = 0;
                    int intTotalQuantity = 0;
                    double flotMoney = 0;
                    double TotalMoney = 0;
                    DataTable dt = objFormGiftToken.DataGiftToken;
                    if (dt != null)
                    {
                        for (int i = 0; i < dt.Rows.Count; i++)
                        {
                            quantity = Tools.GetIntColumnValue(dt.Rows[i]["flotQuantity"]);
                            flotMoney = Tools.GetDblColumnValue(dt.Rows[i]["flotMoney"]);
                            if (quantity > 0)
                            {
                                intTotalQuantity = intTotalQuantity + quantity;
                                TotalMoney = TotalMoney + flotMoney;
                            }
                        }
                    }
                    // Same sign rule: a negative owed label turns a summed 80 into -80.
                    double ownmoney = Tools.GetDblColumnValue(objFormPay.labOwnMoneyValue.Text);
                    if (ownmoney < 0)
                    {
                        TotalMoney = -1 * TotalMoney;
                    }
                    objFormPay.myGridView.Rows[rowIndex].Cells["flotMoney"].Value = TotalMoney.ToString(SysPara.FormatMoney());
                    objFormPay.myGridView.Rows[rowIndex].Cells["flotOverflowMoney"].Value = 0d;

                    dataGiftToken.ExtendedProperties[objFormGiftToken.SettleID] = dt;
                    //计时消费 要更新数据 更新同一个结算表 所以 用objFormPay.myGridView.DataSource
                    if (dt != null)
                    {
                        try
                        {
                            dt.AcceptChanges();
                        }
                        catch
                        {
                        }
                        (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties[objFormGiftToken.SettleID] = objFormGiftToken.DataGiftTokenNew;
                    }
                    else
                    {
                        (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties[objFormGiftToken.SettleID] = null;
                    }

                    //礼品券的序列号
                    System.Data.DataTable dtSeries = null;
                    // This settle ID's serial rows are removed from the shared table. If the
                    // dialog then returns a serial table, that trimmed table is replaced in the
                    // next step.
                    if ((objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] != null)
                    {
                        dtSeries = (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                        DataRow[] rows = dtSeries.Select(string.Format("fchrSettleID='{0}'", objFormGiftToken.SettleID));
                        if (rows != null)
                        {
                            foreach (DataRow row in rows)
                            {
                                dtSeries.Rows.Remove(row);
                            }
                        }
                    }

                    // There is no merge here. The stored serial table is replaced by a copy of the
                    // dialog's table, which was seeded only with this settle ID's rows, so serials
                    // saved for other settle IDs are no longer under the key afterwards.
                    if (objFormGiftToken.dtDataCode != null)
                    {
                        objFormGiftToken.dtDataCode.AcceptChanges();
                        (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] = objFormGiftToken.dtDataCode.Copy();
                    }
                }
                // Totals are recalculated whether or not the dialog was accepted.
                if (objFormPay is FormOWEPay)
                {
                    (objFormPay as FormOWEPay).GiftTokenMoney();
                }
                else
                {
                    if (objFormGiftToken.dtDetailScopes != null)
                    {
                        objFormPay.dtDetailScopes = objFormGiftToken.dtDetailScopes;
                    }
                    objFormPay.GiftTokenMoney();
                }
                (objFormPay.myGridView.DataSource as DataTable).AcceptChanges();
                // Locks are reapplied after the grid table is committed.
                SetGiftTokeyItem();
            }
        }

        /// <summary>
        /// 回收礼品券(欠款付款使用)
        /// </summary>
        /// <param name="rowIndex">行号</param>
        /// <param name="columnIndex">列号</param>
        public void ReclaimGiftTokenForOwe(int rowIndex, int columnIndex)
        {
            // Works on a FormOWEPay: the guards and row writes go through this cast reference,
            // which is the same object as objFormPay. The guards run in the same order as in
            // ReclaimGiftToken.
            FormOWEPay objGift = objFormPay as FormOWEPay;
            if (objGift.TotalOweMoney == 0)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0180);
                return;
            }
            if (objGift.IsExistGiftTokeyItem)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0181);
                return;
            }
            if (objGift.isAllowGiftToken == 0)
            {//不允许使用礼品券
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0101);
                return;
            }
            if (rowIndex < 0)
            {
                return;
            }
            bool IsGiftToken = false;
            IsGiftToken = Tools.GetBoolColumnValue(objGift.myGridView.Rows[rowIndex].Cells["fbitIsGiftToken"].Value);
            if (IsGiftToken)
            {
                // The dialog is not given the voucher, item data, WeChat ID or owed amount. The
                // grid table is copied without committing pending edits first.
                FormGiftToken objFormGiftToken = new FormGiftToken();
                objFormGiftToken.VipConsumerID = objFormPay.VipConsumerID;
                objFormGiftToken.ShowIcon = false;
                objFormGiftToken.ShowInTaskbar = false;
                objFormGiftToken.SettleID = objGift.myGridView.Rows[rowIndex].Cells["colSettleID"].Value.ToString();
                DataTable dataGiftToken;
                if (objFormPay.myGridView.DataSource is DataTable)
                {
                    dataGiftToken = (objFormPay.myGridView.DataSource as DataTable).Copy();
                }
                else
                {
                    dataGiftToken = null;
                }
                objFormGiftToken.DataGiftToken = dataGiftToken;
                //礼品券序列号
                if ((objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] is DataTable)
                {
                    // The whole shared serial table is copied for the dialog, not just this settle
                    // ID's rows.
                    objFormGiftToken.dtDataCode = (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                    objFormGiftToken.dtDataCode = objFormGiftToken.dtDataCode.Copy();
                }
                else
                {
                    objFormGiftToken.dtDataCode = null;
                }

                objFormGiftToken.FormPay = objGift;
                // Recalculation and the lock refresh sit inside this check, so nothing after it
                // runs when SetSettleByItem returns false. A cancelled dialog still recalculates.
                if (objFormGiftToken.SetSettleByItem())
                {
                    if (objFormGiftToken.ShowDialog() == DialogResult.OK)
                    {
                        int quantity = 0;
                        int intTotalQuantity = 0;
                        double flotMoney = 0;
                        double TotalMoney = 0;
                        DataTable dt = objFormGiftToken.DataGiftToken;
                        for (int i = 0; i < dt.Rows.Count; i++)
                        {
                            quantity = Tools.GetIntColumnValue(dt.Rows[i]["flotQuantity"]);
                            flotMoney = Tools.GetDblColumnValue(dt.Rows[i]["flotMoney"]);
                            if (quantity > 0)
                            {
                                intTotalQuantity = intTotalQuantity + quantity;
                                TotalMoney = TotalMoney + flotMoney;
                            }
                        }
                        double ownmoney = Tools.GetDblColumnValue(objGift.labOwnMoneyValue.Text);
                        if (ownmoney < 0)
                        {
                            TotalMoney = -1 * TotalMoney;
                        }
                        objGift.myGridView.Rows[rowIndex].Cells["flotMoney"].Value = TotalMoney.ToString(SysPara.FormatMoney());
                        objGift.myGridView.Rows[rowIndex].Cells["flotOverflowMoney"].Value = 0d;

                        dataGiftToken.ExtendedProperties[objFormGiftToken.SettleID] = dt;
                        //计时消费 要更新数据 更新同一个结算表 所以 用objFormPay.myGridView.DataSource
                        if (dt != null)
                        {
                            dt.AcceptChanges();
                            (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties[objFormGiftToken.SettleID] = objFormGiftToken.DataGiftTokenNew;
                        }
                        else
                        {
                            (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties[objFormGiftToken.SettleID] = null;
                        }
                        //礼品券序列号
                        if (objFormGiftToken.dtDataCode != null)
                        {
                            // The shared serial table is replaced outright by a copy of the
                            // dialog's table, or set to null when the dialog returns none. No
                            // per-settle-ID removal or merge is done.
                            objFormGiftToken.dtDataCode.AcceptChanges();
                            (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] = objFormGiftToken.dtDataCode.Copy();
                        }
                        else
                        {
                            (objFormPay.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] = null;
                        }
                    }
                    // Runs even when the dialog was cancelled.
                    objGift.GiftTokenMoney();
                    (objFormPay.myGridView.DataSource as DataTable).AcceptChanges();
                    SetGiftTokeyItem();
                }
            }
        }
    }
}
