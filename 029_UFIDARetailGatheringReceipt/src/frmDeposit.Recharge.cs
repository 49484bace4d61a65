/*
 * Sets up the stored-value card recharge form and saves a recharge. The constructor adds two
 * labels, wires the text-box events and resets state through InitForm. The amount boxes keep the
 * recharge, new-balance and settlement values in step. btnOK_Click builds the card list (one entry
 * in single mode, or the list already collected for several cards) and checks the card and any
 * premiums. It then calls OperatorProcess inside one transaction opened on a new BusinesOperate
 * and commits or rolls back. OpenRetailReport and OpenPayShow write through the Tran of the
 * BusinesOperate they receive.
 */
namespace UFIDA.Retail.GatheringReceipt
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Windows.Forms;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.GatheringReceipt.business;
    using UFIDA.Retail.GatheringReceipt.Modle;
    using UFIDA.Retail.Utility;

    /// <summary>
    /// 储值卡充值的窗体构造、输入框事件和保存：充值时生成一张储值卡商品的零售单（售卡时数量为1），
    /// 结算金额在收款界面（充值收款）收取，收款单与零售单在一个事务中保存，然后在总部记充值账。
    /// </summary>
    public partial class frmDeposit : System.Windows.Forms.Form
    {
        #region 成员变量

        /// <summary>上次校验的卡号（isok 表示校验通过）</summary>
        private string cardcode = string.Empty;
        /// <summary>读卡器读到的卡芯片号</summary>
        private string strSCID = string.Empty;
        /// <summary>读卡器读到的卡内余额</summary>
        private decimal cardMoney = -1;
        /// <summary>读卡器读到的卡号</summary>
        private string stringreadcard = string.Empty;
        /// <summary>刷卡器按键输入的卡号缓存</summary>
        private string pressTempString = string.Empty;
        /// <summary>是否只能由读卡器读卡（刷卡器按键输入方式时为 false）</summary>
        private bool OnlyWriteByInPutRate = true;
        private BusinesOperate businesOperate = new BusinesOperate();
        /// <summary>客显上次显示的内容</summary>
        private string isExistShow = string.Empty;
        /// <summary>储值卡商品ID</summary>
        private string fchrItemID = string.Empty;
        /// <summary>充值零售单号</summary>
        private string fchrCode = string.Empty;
        private string strPosID = string.Empty;
        private string strPosName = string.Empty;
        private string strPosNo = string.Empty;
        /// <summary>单张充值时满足的充值活动明细</summary>
        private string strRechargePloyDetailID = string.Empty;
        /// <summary>多张充值时满足的充值活动明细（决定赠品）</summary>
        private string strZPRechargePloyDetailID = string.Empty;
        /// <summary>当前有效的储值卡充值活动</summary>
        private DataTable dtPromo;
        /// <summary>本次充值的各张卡</summary>
        private List<CardRechargeInfo> lsRechargeDatas = new List<CardRechargeInfo>();
        /// <summary>
        /// Built in the constructor, not the designer, copying font and alignment from label2 and
        /// lblRechargeAmount; lblSettlementAmount shows the settlement total and InitForm resets
        /// it.
        /// </summary>
        private System.Windows.Forms.Label lblSettlement;
        private System.Windows.Forms.Label lblSettlementAmount;

        /// <summary>金额输入框的初始值</summary>
        private string DefaultValue
        {
            // Zero in the money format from system parameters; if FormatMoney gives two decimals,
            // the box starts at 0.00.
            get { return (0).ToString(SysPara.FormatMoney()); }
        }

        #endregion

        /// <summary>
        /// The two labels are created before InitForm runs, because InitForm writes
        /// lblSettlementAmount.Text. The handlers are attached before InitForm and ClearValue, so
        /// any box text those set passes through them.
        /// </summary>
        public frmDeposit()
        {
            InitializeComponent();
            this.lblSettlement = new System.Windows.Forms.Label();
            this.lblSettlement.Font = this.label2.Font;
            this.lblSettlement.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmDeposit_settlementAmount_HeaderText;
            this.lblSettlement.TextAlign = this.label2.TextAlign;
            this.lblSettlement.Dock = DockStyle.Fill;
            this.lblSettlementAmount = new System.Windows.Forms.Label();
            this.lblSettlementAmount.Font = this.lblRechargeAmount.Font;
            this.lblSettlementAmount.ForeColor = this.lblRechargeAmount.ForeColor;
            this.lblSettlementAmount.TextAlign = this.lblRechargeAmount.TextAlign;
            this.lblSettlementAmount.Dock = DockStyle.Fill;
            ApplyUIText();
            CustomApplyUIText();
            // The status strip shows shift, operator and store type read from system parameters;
            // the network cell uses a fixed resource text.
            this.staSquad.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0041, Tools.GetStringSysPara("班次名称"));
            this.staOpertor.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0043, Tools.GetStringSysPara("操作员名称"));
            this.staStoreType.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0044, Tools.GetStringSysPara("StoreType"));
            this.staNetwork.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0045, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0046);
            // Leave checks a typed card number; TextChanged drops a passed check once the number
            // differs from cardcode.
            this.txt_cardcode.TextBox.Leave += new EventHandler(TextBox_Leave);
            this.txt_cardcode.TextBox.TextChanged += new EventHandler(txt_cardcode_TextChanged);
            this.txtRechargeAmount.TextBox.TextChanged += new EventHandler(txtRechargeAmount_TextChanged);
            this.txtSettlementAmount.TextBox.TextChanged += new EventHandler(txtSettlementAmount_TextChanged);
            InitForm();
            ClearValue();
        }

        /// <summary>
        /// 回到单张充值的初始状态，并取当前有效的充值活动
        /// </summary>
        private void InitForm()
        {
            // Resets the whole batch: single-card mode, the card list, both totals, VIP points,
            // voucher ID and code, the sold-card flag and the multi-card grid, which is also
            // hidden.
            rechargeOperator = OperateType.SingleRecharge;
            lsRechargeDatas.Clear();
            dcmRechargeAmountTotal = 0;
            dcmSettlementAmountTotal = 0;
            vipGivePoint = 0;
            fchrRetailVouchID = string.Empty;
            fchrCode = string.Empty;
            bHasSell = false;
            dgDetail.Rows.Clear();
            dgDetail.Visible = false;
            lblSettlementAmount.Text = DefaultValue;

            // Loads recharge campaigns not flagged unused whose date range covers the database
            // server's current time; NOLOCK reads without waiting on locks.
            dtPromo = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,
                "SELECT fchrRechargePloyID,fchrRechargeCode,fchrRechargeName,fchrRechargeTitle FROM RechargePloy WITH(NOLOCK) "
                + "WHERE ISNULL(fbitNoUsed,0)=0 AND fdtmBeginDate<=GETDATE() AND fdtmEndDate>=GETDATE()");
            // Promotion features turn on only when exactly one campaign is active. With none, or
            // two or more, both buttons stay disabled and bHasPromo is false, so the settlement
            // amount simply follows the recharge amount.
            bHasPromo = dtPromo != null && dtPromo.Rows.Count == 1;
            bEnjoyPromo = false;
            btnPromo.Enabled = bHasPromo;
            btnLargess.Enabled = bHasPromo;
            // Matched campaign details are cleared, so a new recharge starts with no discount or
            // premium selected.
            strRechargePloyDetailID = string.Empty;
            strZPRechargePloyDetailID = string.Empty;
        }

        #region 输入框事件

        private void TextBox_Leave(object sender, EventArgs e)
        {
            // A typed card is checked when the cashier leaves the box (again after a failed check);
            // a card from the reader is checked as soon as it is read.
            string code = txt_cardcode.TextBox.Text.Trim();
            // Example: leaving with the same number that already passed (isok true) does nothing;
            // an empty box is never checked.
            if (code.Length > 0 && (code != cardcode || !isok))
            {
                // Marks the number as typed rather than read from the reader; btnOK_Click later
                // uses isRead to decide whether a failed save restores the chip.
                isRead = false;
                CardTextLeaveMethod();
            }
        }

        private void txt_cardcode_TextChanged(object sender, EventArgs e)
        {
            // An edited number is no longer the card that was checked.
            if (txt_cardcode.TextBox.Text.Trim() != cardcode)
            {
                isok = false;
            }
        }

        private void txtRechargeAmount_TextChanged(object sender, EventArgs e)
        {
            // Both amounts go through Tools.GetDblColumnValue and are then converted to decimal.
            decimal recharge = Convert.ToDecimal(Tools.GetDblColumnValue(txtRechargeAmount.TextBox.Text));
            decimal balance = Convert.ToDecimal(Tools.GetDblColumnValue(txtBalance.ControlValue));
            // In multi-card mode typing does not touch the recharge and new-balance labels.
            if (rechargeOperator == OperateType.SingleRecharge)
            {
                lblRechargeAmount.Text = recharge.ToString(SysPara.FormatMoney());
                // New balance is current balance plus recharge, e.g. 50 + 100 shows 150.
                lblBalanceSum.Text = (balance + recharge).ToString(SysPara.FormatMoney());
            }
            // Without a promotion the customer pays what is put on the card.
            if (!bHasPromo)
            {
                txtSettlementAmount.ControlValue = recharge.ToString(SysPara.FormatMoney());
            }
            ShowDisplay(5);
        }

        private void txtSettlementAmount_TextChanged(object sender, EventArgs e)
        {
            ShowDisplay(5);
        }

        #endregion

        #region 保存

        /// <summary>
        /// 充值：单张充值时先校验当前输入，然后生成零售单、收款并记充值账
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Single mode rebuilds the list from the current inputs on every click; multi-card
            // mode uses the list and totals already collected and refuses an empty list.
            if (rechargeOperator == OperateType.SingleRecharge)
            {
                if (!CheckInputInfo())
                {
                    return;
                }
                // Cleared first so an earlier failed attempt cannot leave a second entry; the
                // totals and points then come from that single entry.
                lsRechargeDatas.Clear();
                lsRechargeDatas.Add(SetDataToModle());
                dcmRechargeAmountTotal = lsRechargeDatas[0].RechargeAmount;
                dcmSettlementAmountTotal = lsRechargeDatas[0].SettlementAmount;
                vipGivePoint = lsRechargeDatas[0].SetGivePoint;
            }
            else if (lsRechargeDatas.Count == 0)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0156);
                return;
            }
            // CheckCard runs in both modes, before the premium check and before any database
            // write.
            if (!CheckCard())
            {
                return;
            }
            // Premiums are validated only when a promotion is active and the premium form has been
            // created; the DataSet bound to its grid is what gets checked.
            if (bHasPromo && formLargess != null)
            {
                DataSet dsLargess = formLargess.init.DGrid.DataSource as DataSet;
                if (!CheckPremiumsData(dsLargess, true))
                {
                    return;
                }
            }

            string message = string.Empty;
            decimal balance = Convert.ToDecimal(Tools.GetDblColumnValue(lblBalanceSum.Text));
            // A fresh BusinesOperate is used for this save, and ConectoinOpen is called before its
            // Tran is used.
            BusinesOperate oprerator = new BusinesOperate();
            oprerator.ConectoinOpen();
            bool bs = false;
            try
            {
                // Only a true result commits. A false result or an exception rolls back, and a
                // failure of that rollback is swallowed so the first message is the one shown.
                bs = OperatorProcess(oprerator, ref message);
                if (bs)
                {
                    oprerator.Tran.Commit();
                }
                else
                {
                    oprerator.Tran.Rollback();
                }
            }
            catch (Exception ex)
            {
                bs = false;
                message = ex.Message;
                Logger.WriteLine("frmDeposit.btnOK_Click错误：" + ex.ToString());
                try
                {
                    oprerator.Tran.Rollback();
                }
                catch
                {
                }
            }
            finally
            {
                // The connection is closed on every path, after the commit or rollback.
                oprerator.ConectoinClose();
            }

            // With an empty message the method returns silently; InitForm is not called, so the
            // inputs stay for a retry.
            if (!bs)
            {
                // The chip was written before the database failed: put the old balance back.
                if (isRead && Icardcom != null && Icardcom.CanWrite && SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                {
                    // Restoring needs all four conditions: a card read by the reader, a device
                    // present, a device that can write and the offline stored-card parameter.
                    WriteCard(Convert.ToDecimal(txtBalance.ControlValue), true);
                }
                if (!string.IsNullOrEmpty(message))
                {
                    RetailMessageBox.ShowExclamation(message);
                }
                return;
            }

            // Only after a commit: open the cash drawer, update the customer display, print one
            // slip per card, then reset for the next recharge.
            OpenDrawer();
            ShowDisplay(2);
            foreach (CardRechargeInfo cri in lsRechargeDatas)
            {
                // The printed new balance is the card's balance before recharge plus its recharge,
                // e.g. 20 + 100 = 120; IsSell is printed as the text True or False.
                BusinesOperate.PrintDeposit(fchrRetailVouchID, cri.CardCode, cri.RechargeAmount.ToString(SysPara.FormatMoney()),
                    (cri.Blanace + cri.RechargeAmount).ToString(SysPara.FormatMoney()), cri.SettlementAmount.ToString(SysPara.FormatMoney()),
                    cri.EmployeeName, cri.IsSell.ToString(), cri.Memo);
            }
            InitForm();
            ClearValue();
        }

        /// <summary>
        /// 生成充值零售单：每张卡一行储值卡商品（售卡时数量为1，否则为0），金额为结算金额，折扣为充值优惠
        /// </summary>
        private bool OpenRetailReport(string strRetailVouchID, BusinesOperate oprerator, ref string message, ref string postion, ref bool flag)
        {
            try
            {
                // A new voucher GUID is made on every call and kept in the field, so the printing
                // after commit uses the same ID.
                fchrRetailVouchID = Guid.NewGuid().ToString();
                string ruleErr = string.Empty;
                // The code is drawn from the retail-voucher numbering rule on the same transaction
                // as the inserts.
                fchrCode = UFIDA.Retail.DataAccess.ReceiptNoRule.SetNewReceiptNoWithTran(oprerator.Tran, "零售单", DateTime.Now, ref ruleErr);
                if (string.IsNullOrEmpty(fchrCode))
                {
                    // If no number comes back, the code falls back to a 14-digit local timestamp,
                    // so two saves in the same second get the same code.
                    fchrCode = DateTime.Now.ToString("yyyyMMddHHmmss");
                }
                // In the header, payment and state are inserted as 0, and fbitNegative is true
                // when the settlement total is below zero. An empty VIP consumer ID becomes NULL,
                // and the memo is taken from the first card only.
                SqlAccess.ExecuteNonQuery(oprerator.Tran, CommandType.Text,
                    "INSERT INTO RetailVouch(fchrRetailVouchID,fchrCode,fdtmDate,fchrMaker,fchrSquadID,fchrVipConsumerID,fnarVipCardCode,fbitNegative,ftinPayment,ftinState,fchrMemo) "
                    + "VALUES(@fchrRetailVouchID,@fchrCode,@fdtmDate,@fchrMaker,@fchrSquadID,@fchrVipConsumerID,@fnarVipCardCode,@fbitNegative,0,0,@fchrMemo)",
                    new SqlParameter("@fchrRetailVouchID", fchrRetailVouchID),
                    new SqlParameter("@fchrCode", fchrCode),
                    new SqlParameter("@fdtmDate", Tools.CreateBillDate()),
                    new SqlParameter("@fchrMaker", Tools.GetStringSysPara("操作员名称")),
                    new SqlParameter("@fchrSquadID", (object)Tools.GetStringSysPara("班次ID") ?? DBNull.Value),
                    new SqlParameter("@fchrVipConsumerID", string.IsNullOrEmpty(vipConsumerID) ? (object)DBNull.Value : vipConsumerID),
                    new SqlParameter("@fnarVipCardCode", vipCardCode ?? string.Empty),
                    new SqlParameter("@fbitNegative", dcmSettlementAmountTotal < 0),
                    new SqlParameter("@fchrMemo", lsRechargeDatas[0].Memo ?? string.Empty));
                // ftinOrder numbers the detail lines from 1 in list order.
                int order = 0;
                foreach (CardRechargeInfo cri in lsRechargeDatas)
                {
                    order++;
                    // Each card gets its own detail ID, stored back on its CardRechargeInfo.
                    cri.RetailVouchDetailID = Guid.NewGuid().ToString();
                    // Quantity is 1 only when the card is sold with this recharge, otherwise 0.
                    // The quote price is the recharge and the money is what is paid, so a recharge
                    // of 100 settled at 90 gives price 100 and money 90.
                    SqlAccess.ExecuteNonQuery(oprerator.Tran, CommandType.Text,
                        "INSERT INTO RetailVouchDetail(fchrRetailVouchDetailID,fchrRetailVouchID,fchrItemID,flotQuantity,flotQuotePrice,flotMoney,flotDiscount,fchrEmployeeID,fchrPosID,ftinOrder,fchrMemo) "
                        + "VALUES(@fchrRetailVouchDetailID,@fchrRetailVouchID,@fchrItemID,@flotQuantity,@flotQuotePrice,@flotMoney,@flotDiscount,@fchrEmployeeID,@fchrPosID,@ftinOrder,@fchrMemo)",
                        new SqlParameter("@fchrRetailVouchDetailID", cri.RetailVouchDetailID),
                        new SqlParameter("@fchrRetailVouchID", fchrRetailVouchID),
                        new SqlParameter("@fchrItemID", cri.ItemID ?? string.Empty),
                        new SqlParameter("@flotQuantity", cri.IsSell ? 1 : 0),
                        new SqlParameter("@flotQuotePrice", cri.RechargeAmount),
                        new SqlParameter("@flotMoney", cri.SettlementAmount),
                        new SqlParameter("@flotDiscount", cri.RechargeDisMoney),
                        new SqlParameter("@fchrEmployeeID", string.IsNullOrEmpty(cri.EmployeeID) ? (object)DBNull.Value : cri.EmployeeID),
                        new SqlParameter("@fchrPosID", string.IsNullOrEmpty(cri.PosID) ? (object)DBNull.Value : cri.PosID),
                        new SqlParameter("@ftinOrder", order),
                        new SqlParameter("@fchrMemo", cri.Memo ?? string.Empty));
                }
                // Returns the first card's POS ID and the sold-card flag to the caller through the
                // ref parameters.
                postion = lsRechargeDatas[0].PosID;
                flag = bHasSell;
                return true;
            }
            catch (Exception ex)
            {
                // The exception is logged and turned into false plus a message; no rollback
                // happens here.
                message = ex.Message;
                Logger.WriteLine("frmDeposit.OpenRetailReport错误：" + ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// 在收款界面（充值收款）收取结算金额，并把收款单保存到充值零售单上
        /// </summary>
        private bool OpenPayShow(string strRetailVouchID, BusinesOperate oprerator, ref string fchrGatheringVouchID)
        {
            // The setup XML for the pay form: a retail bill taking a recharge payment, owed amount
            // equal to the settlement total, with the stored-value card and gift token flags set
            // to 0.
            string initXml = string.Format("<Root 单据类型=\"零售单\" 收款类型=\"充值收款\" 单据ID=\"{1}\" OwnMoney=\"{0}\" IsAllowStoreCard=\"0\" IsAllowGiftToken=\"0\"/>",
                dcmSettlementAmountTotal, strRetailVouchID);
            FormPay formPay = new FormPay(this, initXml);
            formPay.VipConsumerID = vipConsumerID;
            // If the pay form cannot open, nothing is saved and false is returned.
            if (!formPay.CanOpen())
            {
                return false;
            }
            formPay.ShowDialog(this);
            DataSet billData = formPay.BillData;
            formPay.Dispose();
            // When the dialog returns no bill data, the result is false and no gathering voucher
            // is written.
            if (billData == null)
            {
                return false;
            }
            // The gathering voucher is saved on the caller's transaction, so it commits or rolls
            // back together with the retail voucher.
            return oprerator.SaveGatheringVouch(oprerator.Tran, billData, dcmSettlementAmountTotal, strRetailVouchID, ref fchrGatheringVouchID);
        }

        #endregion
    }
}
