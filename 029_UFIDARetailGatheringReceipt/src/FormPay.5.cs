/*
 * Validates the amounts entered in this pay form's settlement grid, saves the gathering receipt,
 * and resets the form. btnConfirm_Click and btnOK_Click run the same checks in the same order:
 * mutual exclusion, gift tokens, stored cards, then the presale deposit. After that, each handler
 * blocks re-entry with isChokeExec, rejects more than one bank row with money, and runs
 * SaveBefore. It then saves through OpenBillCall or NotOpenBillCall, chosen by pay type, and
 * finishes with SaveAfter. SaveBefore and SaveAfter read template nodes that either start a
 * process or call a named method in a loaded assembly by reflection. NotOpenBillCall retries the
 * transactional save, then opens the drawer, shows totals, may print, and clears the grid.
 */
namespace UFIDA.Retail.GatheringReceipt
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Reflection;
    using System.Windows.Forms;
    using System.Xml;
    using UFIDA.Retail.BankPosInterface;
    using UFIDA.Retail.Business.Common;
    using UFIDA.Retail.Business.Data;
    using UFIDA.Retail.Business.Data.Classes;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Components;
    using UFIDA.Retail.DataAccess;
    using UFIDA.Retail.Interfaces;
    using UFIDA.Retail.NewComponents;
    using UFIDA.Retail.Report;
    using UFIDA.Retail.ReadCardEquipment;
    using UFIDA.Retail.Utility;
    using UFIDA.Retail.WebServiceAgent;

    public partial class FormPay : UFormBaseNew, ICheckableForm
    {
        /// <summary>
        /// 清除结算方式中输入的所有金额
        /// </summary>
        private void ClearGridValue()
        {
            // Gift tokens are reset on the grid before the rows are blanked. The grid's DataSource
            // must be a DataTable; otherwise the as-cast yields null and the loop below throws.
            myGridView.ResetGiftToken();
            DataTable dt = myGridView.DataSource as DataTable;
            foreach (DataRow dr in dt.Rows)
            {
                dr["fchrBankAccNo"] = "";  //其它金额清空
                dr["fchrBankName"] = "";  //其它金额清空
                dr["fchrNotesNo"] = "";   //备注清空
                dr["flotMoney"] = "0.00"; //金额清空
                dr["flotOverflowMoney"] = "0.00";  //溢余金额清空
                // Every row gets a new GUID string as its detail ID, which replaces the ID it had
                // before.
                dr["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();
                if (Tools.GetBoolColumnValue(dr["fbitIsGiftToken"]))
                {// 礼券
                    // A gift token row keeps its table of chosen tokens in the DataTable's
                    // ExtendedProperties, keyed by settle ID; IsGiftTokenDone reads it from there.
                    // Removing the entry discards the tokens chosen so far.
                    string chrSettleID = Tools.GetStringColumnValue(dr["fchrSettleID"]);
                    if (dt.ExtendedProperties.Contains(chrSettleID))
                        dt.ExtendedProperties.Remove(chrSettleID);
                }
            }
        }

        /// <summary>
        /// Returns false once it has opened the stored card dialog for a row that has money but no
        /// saved card records. The caller then stops its click and lets the cashier confirm again.
        /// Returns true when no row needs the dialog.
        /// </summary>
        public bool IsStoredCardDone()
        {
            bool Flag = true;
            double dou = 0;
            try
            {
                for (int i = 0; i < myGridView.Rows.Count; i++)
                {
                    // Only rows flagged as stored card settlements are examined; every grid row is
                    // scanned.
                    if (myGridView.Rows[i].Cells["fbitIsStoredCard"] != null && Tools.GetBoolColumnValue(myGridView.Rows[i].Cells["fbitIsStoredCard"].Value))
                    {
                        dou = Tools.GetDblColumnValue(myGridView.Rows[i].Cells["flotMoney"].Value);
                        if (dou != 0)
                        {
                            // A null or empty ObjSavingCardForm means an amount was typed on a
                            // stored card row without any card being read, so the card dialog is
                            // needed.
                            if (((this.ObjSavingCardForm == null) || (this.ObjSavingCardForm.Count == 0)))
                            {
                                // realMoney starts as the owed total and becomes the amount the
                                // card dialog is asked to cover.
                                double leftMoney = 0;
                                double realMoney = 0;
                                // The owe form reads its totals through a FormOWEPay cast. The
                                // else branch uses this form's own members, and the arithmetic is
                                // the same in both.
                                if (this is FormOWEPay)
                                {
                                    leftMoney = this.myGridView.GetLeftSumMoney();
                                    realMoney = ((FormOWEPay)this).TotalOweMoney;
                                    if (!this.IsExistCardCordItem) //如果表格中不存在储值卡则进入此分支
                                    {
                                        // If leftMoney covers the owed total in absolute value,
                                        // all grid money and card records are cleared. Otherwise
                                        // the card amount is the owed total minus leftMoney,
                                        // rounded to MoneyDecimalDigits; for example, owed 100.00
                                        // with leftMoney 30.00 gives 70.00. Absolute values let
                                        // return amounts compare the same way: owed -50, left -60
                                        // also clears.
                                        if (Math.Abs(leftMoney) >= Math.Abs(((FormOWEPay)this).TotalOweMoney))
                                        {
                                            this.myGridView.ClearAllMoney();
                                            this.ObjSavingCardForm.Clear();
                                            this.labRealMoneyValue.Text = "0.00";
                                        }
                                        else
                                        {
                                            realMoney = Math.Round(((FormOWEPay)this).TotalOweMoney - (double)leftMoney, SysPara.GetInteger("MoneyDecimalDigits"));
                                        }
                                    }
                                }
                                else
                                {
                                    leftMoney = this.myGridView.GetLeftSumMoney();
                                    realMoney = this.TotalOweMoney;
                                    if (!this.IsExistCardCordItem) //如果表格中不存在储值卡则进入此分支
                                    {
                                        if (Math.Abs(leftMoney) >= Math.Abs(this.TotalOweMoney))
                                        {
                                            this.myGridView.ClearAllMoney();
                                            this.ObjSavingCardForm.Clear();
                                            this.labRealMoneyValue.Text = "0.00";
                                        }
                                        else
                                        {
                                            realMoney = Math.Round(this.TotalOweMoney - (double)leftMoney, SysPara.GetInteger("MoneyDecimalDigits"));
                                        }
                                    }
                                }
                                #region 储值卡弹出

                                // The dialog's amount is realMoney, and the row it works on is the
                                // grid's current cell row, not the loop index i.
                                SavingCardPayOperator savingOp = new SavingCardPayOperator();
                                savingOp.SellMoney = realMoney;
                                savingOp.FormPay = this;
                                savingOp.ReclaimSavingCard(myGridView.CurrentCell.RowIndex,
                                    myGridView.Columns["flotMoney"].Index);
                                if (this is FormOWEPay)
                                {
                                    ((FormOWEPay)this).TotalRealMoney = myGridView.GetSumMoney();
                                }
                                else
                                {
                                    // After the dialog, the real-money total is recomputed from
                                    // the grid sum so later checks see the card amounts.
                                    TotalRealMoney = myGridView.GetSumMoney();
                                }
                                // The scan does not stop here, so another stored card row could
                                // also open the dialog in the same call.
                                Flag = false;
                                #endregion

                            }
                        }

                    }
                }
            }
            catch (System.Exception ex)
            {
            }
            // An exception ends the scan, and the method returns whatever Flag held at that point.
            return Flag;
        }

        /// <summary>
        /// Returns false when a gift token row cannot be used, or when the gift token dialog had to
        /// be opened for a row with money but no chosen tokens. Returns true otherwise.
        /// </summary>
        public bool IsGiftTokenDone()
        {
            bool flag = true;

            double dou = 0;
            string str = "";
            try
            {
                #region 特殊礼券判断
                // When IsExistsUYLGiftToken is true, the whole gift token check is skipped and the
                // method returns true.
                if (IsExistsUYLGiftToken())
                {
                    return flag;
                }
                #endregion

                for (int i = 0; i < myGridView.Rows.Count; i++)
                {
                    if (myGridView.Rows[i].Cells["fbitIsGiftToken"] != null && Tools.GetBoolColumnValue(myGridView.Rows[i].Cells["fbitIsGiftToken"].Value))
                    {
                        // Gift tokens are refused when the bill is not a whole original-bill
                        // return but contains returned items.
                        if (!IsAllBack && this.IsExistBackItem)
                        {
                            RetailMessageBox.ShowInformation("非原单整单退货操作，不允许使用礼券结算！");
                            return false;
                        }

                        dou = Tools.GetDblColumnValue(myGridView.Rows[i].Cells["flotMoney"].Value);
                        // The settle ID is read from the DataTable row at the same index as the
                        // grid row, so the two row orders must match.
                        str = Tools.GetStringColumnValue((myGridView.DataSource as DataTable).Rows[i]["fchrSettleID"]);
                        // Only rows with a nonzero amount and a settle ID value need tokens
                        // checked.
                        if (dou != 0 && myGridView.Rows[i].Cells["colSettleID"] != null && myGridView.Rows[i].Cells["colSettleID"].Value != DBNull.Value)
                        {
                            DataTable dt = myGridView.DataSource as DataTable;
                            // This fetches the chosen-token table that ClearGridValue removes. If
                            // no entry exists, dtItem is null and AcceptChanges throws; the catch
                            // turns any failure into null.
                            DataTable dtItem = dt.ExtendedProperties[str] as DataTable;
                            try
                            { dtItem.AcceptChanges(); }
                            catch
                            { dtItem = null; }
                            DataRow[] tokenRow = null;
                            if (dtItem != null)
                            {
                                // Chosen tokens are the rows whose quantity is positive.
                                tokenRow = dtItem.Select("flotQuantity>0");
                            }
                            #region 礼券弹出
                            // No table, or no token with a quantity, means money was typed without
                            // choosing tokens, so the gift token dialog opens for row i.
                            if (dtItem == null || tokenRow == null || tokenRow.Length == 0)
                            {
                                double leftMoney = myGridView.GetLeftSumMoney();
                                // When IsExistGiftTokeyItem is false and leftMoney covers the owed
                                // total in absolute value, all money, card records and token code
                                // records are cleared before the dialog opens.
                                if (!IsExistGiftTokeyItem)
                                {
                                    if (this is FormOWEPay)
                                    {
                                        if (Math.Abs(leftMoney) >= Math.Abs(((FormOWEPay)this).TotalOweMoney))
                                        {
                                            myGridView.ClearAllMoney();
                                            this.ObjSavingCardForm.Clear();
                                            this.objGiftTokenCodeForm.Clear();
                                        }
                                    }
                                    else
                                    {
                                        if (Math.Abs(leftMoney) >= Math.Abs(TotalOweMoney))
                                        {
                                            myGridView.ClearAllMoney();
                                            ObjSavingCardForm.Clear();
                                            objGiftTokenCodeForm.Clear();
                                        }
                                    }
                                }


                                GiftTokenOperate op = new GiftTokenOperate();
                                op.FormPay = this;
                                // The owe form uses the owe variant of the reclaim call. Both
                                // branches refresh the real-money total from the grid sum
                                // afterwards.
                                if (this is FormOWEPay)
                                {
                                    op.ReclaimGiftTokenForOwe(i,
                                        myGridView.Columns["flotMoney"].Index);
                                    ((FormOWEPay)this).TotalRealMoney = myGridView.GetSumMoney();
                                }
                                else
                                {
                                    op.ReclaimGiftToken(i, myGridView.Columns["flotMoney"].Index);
                                    TotalRealMoney = myGridView.GetSumMoney();
                                }
                                // The loop continues after a dialog, so several gift token rows
                                // can each open one in a single call.
                                flag = false;
                            }
                            #endregion
                        }
                    }

                }
            }
            catch (System.Exception ex)
            {
            }
            return flag;
        }

        /// <summary>
        /// Applies only when PresellBillState is 2 and the sale is not an owe sale; in every other
        /// case it returns true.
        /// </summary>
        public bool IsPreSaleDepositMinPercentDone()
        {
            if (this.PresellBillState == 2 && !this.IsOweSale)   //如果有预订单
            {
                // The system parameter is a percentage.
                double dou = Tools.GetIntSysPara("PreSaleDepositMinPercent");
                double AllMoney = this.TotalOweMoney;   //得到销售额度
                double RealMoney = this.TotalRealMoney;  //得到收款金额
                // For example, 30 percent of an owed 1000 gives PreMoney 300, so receiving 250 is
                // refused. A PreMoney of 0, from a zero percent or a zero total, never refuses.
                double PreMoney = dou / 100 * AllMoney;
                if (RealMoney < PreMoney && PreMoney != 0)
                {
                    RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0118, dou));
                    return false;
                }
                DataTable dt = myGridView.DataSource as DataTable;

                // If any gift token or stored card row carries positive money, the presale must be
                // paid in full. For example, owed 1000 and received 800 with a 100 gift token is
                // refused.
                DataRow[] dr = dt.Select("(fbitIsGiftToken = 1 OR fbitIsStoredCard=1) AND flotMoney>0");
                if (RealMoney < AllMoney && dr!=null && dr.Length>0)
                {
                    RetailMessageBox.ShowWarning("预订单在使用了礼券和储值卡结算方式后，必须全款结算！");
                    return false;
                }
            }
            return true;
        }


        /// <summary>
        /// 确认输入的金额
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected virtual void btnConfirm_Click(object sender, System.EventArgs e)
        {
            // isSaved is set only when the chosen save call reports success. The window-closing
            // logic at the end reads it.
            bool isSaved = false; //支持单据已经保存失败模式
            if (myGridView.Rows.Count == 0)
            {

                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0225);
                return;
            }
            #region 判断礼券收款互斥
            // The checks run in a fixed order; each may show a message or open a dialog, and a
            // false result ends the click before anything is saved.
            if (!isproshow())
            {
                return;
            }
            #endregion

            if (!IsGiftTokenDone()) return;

            if (!IsStoredCardDone()) return;

            if (!IsPreSaleDepositMinPercentDone()) return;

            // isChokeExec blocks a second save while one is running. Every early return inside
            // resets it, and it is reset again after the catch.
            if (!this.isChokeExec)
            {
                this.isChokeExec = true;
                try
                {
                    this.ShowDisplay(6);//不足显示                         
                    DataTable dt = myGridView.DataSource as DataTable;
                    // This counts the rows that are bank settlements with a nonzero amount. A
                    // receipt may use at most one such row.
                    int bankVal = Tools.GetIntColumnValue(dt.Compute("COUNT(fbitBank)", "fbitBank=1 AND flotMoney<>0"));
                    if (bankVal > 1)
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0089);
                        isChokeExec = false;
                        return;
                    }
                    // The print template is set before the pre-save hook and the save run.
                    this.SetPrintTemplate();
                    this.SaveBefore();
                    // A direct payment outside model call, or a stored card payment, goes through
                    // OpenBillCall. Every other case goes through the unusual-voucher check and
                    // then NotOpenBillCall. SaveBefore and SaveAfter use the same rule to choose
                    // GathType.
                    if ((this.m_sPayType == "直接收款" && !this.IsModelCall) || this._isSavingCardMath)
                    {
                        bool isOpen = this.OpenBillCall();
                        if (!isOpen)
                        {
                            isChokeExec = false;
                            return;
                        }
                        isSaved = true;
                        this.SaveAfter();
                    }
                    else
                    {
                        // DealUnNormalVouch must succeed before the save. Its message, if there is
                        // one, is shown, and the click ends.
                        IRepaireDataHelper datahelper = DataHelperFactory.GetDataHelper();
                        //买单平台能拿到单据就能另存
                        if (!datahelper.DealUnNormalVouch())
                        {
                            if (!String.IsNullOrEmpty(datahelper.Message))
                            {
                                RetailMessageBox.ShowExclamation(datahelper.Message);
                            }
                            isChokeExec = false;
                            return;
                        }
                        #region 赊销行间校验
                        // The owe form copies its real-money total into this form's total. It also
                        // refuses more than one grid row, counting rows whether or not they hold
                        // money.
                        if (this is FormOWEPay)
                        {
                            TotalRealMoney = ((FormOWEPay)this).TotalRealMoney;
                            DataTable dtGrid = myGridView.DataSource as DataTable;
                            if (dtGrid != null && dtGrid.Rows.Count > 1)
                            {
                                isChokeExec = false;
                                RetailMessageBox.ShowExclamation("赊销收款不能同时使用多个结算方式!");
                                return;
                            }
                        }
                        #endregion
                        bool isNoOpenBillCall = this.NotOpenBillCall();
                        if (!isNoOpenBillCall)
                        {
                            isChokeExec = false;
                            return;
                        }
                        isSaved = true;
                        this.SaveAfter();

                    }
                }
                catch (Exception ex)
                {
                    // The inner exception's message is shown when there is one, because it usually
                    // carries the specific cause.
                    if (ex.InnerException != null)
                    {
                        RetailMessageBox.ShowInformation(ex.InnerException.Message);
                    }
                    else
                    {
                        RetailMessageBox.ShowInformation(ex.Message);
                    }
                }
                isChokeExec = false;

            }
            // An embedded form hides only when ReceiveMethod is 1; otherwise it stays visible.
            if (!TopLevel)
            {
                #region 快捷消费，保存后隐藏界面 「0 单窗口:销控界面&收银界面，1 双窗口：隐藏收银界面 ，2 双窗口：不隐藏收银界面 」
                int intPara = Tools.GetIntSysPara("ReceiveMethod");
                if (intPara == 1)
                {
                    this.Hide();
                }
                #endregion
            }
            else
            {
                // A top-level form closes when isSaved is false, or when a stored card save
                // succeeded. A successful save on any other path leaves it open.
                if (!isSaved) this.Close();
                else
                {
                    if (_isSavingCardMath)
                    {
                        this.Close();
                    }
                }
            }

            // The pay handler is invoked after every click that gets past the validation checks, whether
            // or not the save succeeded.
            if (this.payHandler != null)
            {
                this.payHandler(this, e);
            }

        }

        /// <summary>
        /// 保存并打印收款单
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected virtual void btnOK_Click(object sender, System.EventArgs e)
        {

            // Repeats btnConfirm_Click's checks, but it ignores the results of the save calls and
            // always hides or closes the form at the end.
            if (myGridView.Rows.Count == 0)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0225);
                return;
            }

            #region 判断礼券收款互斥
            if (!isproshow())
            {
                return;
            }
            #endregion

            if (!IsGiftTokenDone()) return;

            if (!IsStoredCardDone()) return;

            if (!IsPreSaleDepositMinPercentDone()) return;

            if (!this.isChokeExec)
            {
                this.isChokeExec = true;
                try
                {
                    this.ShowDisplay(6);//不足显示                         
                    DataTable dt = myGridView.DataSource as DataTable;
                    int bankVal = Tools.GetIntColumnValue(dt.Compute("COUNT(fbitBank)", "fbitBank=1 AND flotMoney<>0"));
                    // A single bank row is refused when ReceiveMethod is the string "1";
                    // btnConfirm_Click has no such check.
                    if (bankVal == 1)
                    {
                        if (Tools.GetStringSysPara("ReceiveMethod") == "1")  //双屏双窗口
                        {
                            RetailMessageBox.ShowExclamation("收款员收款不可以使用银联结算方式！");
                            isChokeExec = false;
                            return;
                        }
                    }
                    if (bankVal > 1)
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0089);
                        isChokeExec = false;
                        return;
                    }
                    this.SetPrintTemplate();
                    this.SaveBefore();
                    // Neither OpenBillCall's nor NotOpenBillCall's result is checked here, so
                    // SaveAfter runs even when the save failed.
                    if (this.m_sPayType == "直接收款" && !IsModelCall || _isSavingCardMath)
                    {
                        this.OpenBillCall();
                        this.SaveAfter();
                    }
                    else
                    {
                        IRepaireDataHelper datahelper = DataHelperFactory.GetDataHelper();
                        if (!datahelper.DealUnNormalVouch())
                        {
                            if (!String.IsNullOrEmpty(datahelper.Message))
                            {
                                RetailMessageBox.ShowExclamation(datahelper.Message);
                            }
                            isChokeExec = false;
                            return;
                        }
                        this.NotOpenBillCall();
                        this.SaveAfter();

                    }
                }
                catch (Exception ex)
                {

                    if (ex.InnerException != null)
                    {
                        RetailMessageBox.ShowInformation(ex.InnerException.Message);
                    }
                    else
                    {
                        RetailMessageBox.ShowInformation(ex.Message);
                    }
                }
                isChokeExec = false;
            }
            // Unlike btnConfirm_Click, an embedded form always hides and a top-level form always
            // closes.
            if (!TopLevel)
            {
                this.Hide();
            }
            else
            {
                this.Close();
            }
            if (this.payHandler != null)
            {
                this.payHandler(this, e);
                // The pay handler is cleared after one call, so a later click does not notify the same listener
                // twice. btnConfirm_Click does not clear it.
                this.payHandler = null;
            }
        }

        /// <summary>
        /// 保存前触发的动作
        /// </summary>
        private void SaveBefore()
        {
            #region 读取模版配置
            // If the template has no pre-save node, nothing runs. SaveBefore has no catch, so its
            // exceptions reach the button handler, which shows the message and skips the save.
            XmlElement beforeNode = (objTemplate.SelectSingleNode("Root/收款单保存/保存前") as XmlElement);
            if (beforeNode == null)
            {
                return;
            }
            string appStartPath = Application.StartupPath;
            string actionName = Tools.GetStringAttribute(beforeNode, "名称");     //动态调用组件的方法名称
            string assmbName = Tools.GetStringAttribute(beforeNode, "组件名称");   //动态调用组件组件的名称
            string className = Tools.GetStringAttribute(beforeNode, "类名称");  //动态调用组件对应的类名称

            // An empty assembly name means the name attribute is started as a process instead of
            // being called as a method.
            if (assmbName.Equals(""))
            {
                System.Diagnostics.ProcessStartInfo psi = new System.Diagnostics.ProcessStartInfo(actionName);

                System.Diagnostics.Process.Start(psi);
                return;
            }

            // The assembly is loaded by file name from the application's startup folder, and the
            // class is created by its full name.
            Assembly myAssembly = Assembly.LoadFile(appStartPath + "\\" + assmbName);
            object myInstance = myAssembly.CreateInstance(className);
            // Only IGatheringReceipt instances receive this form, the gathering type and the
            // receipt type. Other classes still get their method called.
            if (myInstance is IGatheringReceipt)
            {
                IGatheringReceipt irf = myInstance as IGatheringReceipt;
                irf.FormPay = this;
                if (m_sPayType == "直接收款" && !IsModelCall || this._isSavingCardMath)
                {
                    irf.GathType = "开单人收款";
                }
                else
                {
                    irf.GathType = "收款人收款";
                }
                // When IsOldBillOrNotOldBillBack is set, the receipt type uses that combined
                // label; otherwise it depends on whether m_sReceiptType is a retail bill.
                if (IsOldBillOrNotOldBillBack)  //原单退货或者全款
                {
                    irf.ReceiptType = "原单退货或非原单收款";
                }
                else
                {
                    if (m_sReceiptType.Equals("零售单"))
                    {
                        irf.ReceiptType = "零售单";
                    }
                    else
                    {
                        irf.ReceiptType = "退货单";
                    }
                }
            }
            // The method is found by name among public and non-public instance methods. It is
            // invoked with no arguments, so it must take none.
            MethodInfo mi = myInstance.GetType().GetMethod(actionName, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public);

            if (mi == null)
            {
                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0133, actionName));
                return;
            }
            mi.Invoke(myInstance, null); //调用外部方法
            #endregion

        }

        /// <summary>
        /// 保存后触发的动作
        /// </summary>
        private void SaveAfter()
        {
            try
            {
                #region 读取模版配置

                // Same lookup and call as SaveBefore, but for the post-save node. Any exception
                // here is written to the log and not shown, so the completed save is not reported
                // as failed.
                XmlElement beforeNode = (objTemplate.SelectSingleNode("Root/收款单保存/保存后") as XmlElement);
                if (beforeNode == null)
                {
                    return;
                }
                string appStartPath = Application.StartupPath;
                string actionName = Tools.GetStringAttribute(beforeNode, "名称");     //动态调用组件的方法名称
                string assmbName = Tools.GetStringAttribute(beforeNode, "组件名称");   //动态调用组件组件的名称
                string className = Tools.GetStringAttribute(beforeNode, "类名称");  //动态调用组件对应的类名称
                if (assmbName.Equals(""))
                {
                    System.Diagnostics.ProcessStartInfo psi = new System.Diagnostics.ProcessStartInfo(actionName);

                    System.Diagnostics.Process.Start(psi);
                    return;
                }

                Assembly myAssembly = Assembly.LoadFile(appStartPath + "\\" + assmbName);
                object myInstance = myAssembly.CreateInstance(className);
                if (myInstance is IGatheringReceipt)
                {
                    IGatheringReceipt irf = myInstance as IGatheringReceipt;
                    irf.FormPay = this;
                    if (m_sPayType == "直接收款" && !IsModelCall || this._isSavingCardMath)
                    {
                        irf.GathType = "开单人收款";
                    }
                    else
                    {
                        irf.GathType = "收款人收款";
                    }
                    if (IsOldBillOrNotOldBillBack)  //原单退货或者全款
                    {
                        irf.ReceiptType = "原单退货或非原单收款";
                    }
                    else
                    {
                        if (m_sReceiptType.Equals("零售单"))
                        {
                            irf.ReceiptType = "零售单";
                        }
                        else
                        {
                            irf.ReceiptType = "退货单";
                        }
                    }
                }
                MethodInfo mi = myInstance.GetType().GetMethod(actionName, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public);
                if (mi == null)
                {
                    RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0133, actionName));
                    return;
                }
                mi.Invoke(myInstance, null); //调用外部方法
                #endregion

            }
            catch (Exception e)
            {
                Logger.WriteLine("SaveAfter异常" + e.ToString());
            }


        }

        /// <summary>
        /// 销售单赊销或销售单收款
        /// </summary>
        /// <returns></returns>
        private bool NotOpenBillCall()
        {
            // Returns true only when the whole save succeeded. On success it also opens the
            // drawer, shows totals, may print, and clears the grid.
            bool flag = false;

            bool s_Success = false;
            // The pre-save check is chosen by whether the sale is an owe sale; if it fails,
            // nothing is saved.
            if (!IsOweSale)
            {
                s_Success = SaveEstimation();
            }
            else
            {
                s_Success = SaveEstimationOweSale();
            }

            if (!s_Success) return s_Success;
            // TransactionSave sets flag through ref, and a failure is retried only while flag is
            // true, up to 10 attempts. For example, a failure with flag false stops after one try.
            for (int i = 0; i < 10; i++) //加处理10次交易尝试
            {
                flag = false;
                s_Success = this.TransactionSave(ref flag);
                if (s_Success || !flag)
                {
                    break;
                }
            }
            // A failure with flag false returns quietly. A failure with flag true after all
            // attempts shows a message first.
            if (!s_Success && !flag) return s_Success;
            if (!s_Success)
            {
                if (flag)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0090);
                    return s_Success;
                }
            }
            this.OpenDrawer();
            #region 如果不是模式调用 显示统计信息
            if (!IsModelCall)
            {
                FormMessage refT = new FormMessage();
                if (this is FormOWEPay)     //解决 双屏 隐藏收银界面 时(见 FormMessage中的MessageMode三参方法看if条件，如果满足该条件则收银界面里所有按钮无效) if(!this.frmPay.TopLevel) return;赊销界面的父界面没有引用值，所以会用收银界面的TopLevel做判断,如果是双屏无论赊销界面是否是顶级都会被赊销界面判定为false 所以导致收银界面隐藏，赊销界面显示时 赊销界面的所有按钮会关闭导致无法执行（包括赊销界面“确认”，“OK”，“退出”）
                {
                    refT.FrmPay = this;
                    refT.TotalOweMoney = ((FormOWEPay)this).TotalOweMoney;
                    refT.TotalRealMoney = ((FormOWEPay)this).TotalRealMoney;
                    refT.TotalEffectMoney = ((FormOWEPay)this).TotalEffectMoney;
                }
                else
                {
                    refT.FrmPay = this;
                    refT.TotalOweMoney = this.TotalOweMoney;
                    refT.TotalRealMoney = this.TotalRealMoney;
                    refT.TotalEffectMoney = this.TotalEffectMoney;
                }
                refT.ShowDialog();               
            }

            #endregion

            #region 保存储值卡信息
            // Stored card records are cleared after the save, so the next receipt starts without
            // cards.
            this.objSavingCardForm.Clear();
            #endregion

            #region 允许打印 并且打印盯单
            if (Tools.GetBoolSysPara("GatheringVouchPrintAfterSave")) { PrintGatheringVouch(); }
            #endregion
            // ClearVar runs after the optional print, so printing still sees this receipt's data.
            this.ClearVar();

            this.ShowDisplay(2);


            // isSuccess is set only for model calls.
            if (this.IsModelCall)
            {
                isSuccess = true;
            }
            #region 清空列表
            try
            {
                // The table's rows are emptied and the same table is bound again before the
                // settlement data is refreshed. Any exception here is ignored, so it cannot turn a
                // saved receipt into a failure.
                DataTable dtSource = myGridView.DataSource as DataTable;
                dtSource.Rows.Clear();
                myGridView.DataSource = dtSource;

                RefreshSettleData();
            }
            catch
            { }
            #endregion

            return true;
        }

    }
}
