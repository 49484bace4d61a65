/*
 * Runs the stored-value card payment for one row of the payment form's settlement grid. After the
 * guard checks, a row flagged fbitIsStoredCard opens frmConsumeBySavingCard with SellMoney, seeded
 * with the table already saved for that row's settle ID in the form's ObjSavingCardForm
 * collection. On OK, a copy of the returned table is saved back under the same ID and ConsumeSum
 * becomes the row amount. GiftTokenMoney then recalculates totals, and SetCardTokeyItem reapplies
 * the read-only cells.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.GatheringReceipt
{
    public class SavingCardPayOperator
    {
        /// <summary>
        /// Set only through the write-only FormPay property; ReclaimSavingCard returns silently
        /// while it is null.
        /// </summary>
        private FormPay objFormPay;
        /// <summary>
        /// Passed to the consumption dialog's constructor.
        /// </summary>
        private double _sellMoney;

        /// <summary>
        /// 收款界面对象
        /// </summary>
        public FormPay FormPay
        {
            set { objFormPay = value; }
        }

        /// <summary>
        /// 销售出的金额
        /// </summary>
        public double SellMoney
        {
            get { return _sellMoney; }
            set { _sellMoney = value; }
        }

        /// <summary>
        /// 回收储值卡
        /// </summary>
        /// <param name="rowIndex">行号</param>
        /// <param name="columnIndex">列号</param>
        public void ReclaimSavingCard(int rowIndex, int columnIndex)
        {
            if (objFormPay == null)
            {
                return;
            }
            // Guards run in order: IsSavingCardMath, an existing card item on the form, then the
            // same item flag read through FormOWEPay. Each shows its own message and stops, and a
            // negative rowIndex returns silently after them.
            if (objFormPay.IsSavingCardMath)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0185);
                return;
            }
            if (objFormPay.IsExistCardCordItem)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0186);
                return;
            }
            if (objFormPay is FormOWEPay)
            {
                if ((objFormPay as FormOWEPay).IsExistCardCordItem)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0186);
                    return;
                }
            }

            // 判断显示【会员卡余额付款】界面
            if (rowIndex < 0)
            {
                return;
            }
            try
            {
                // Rows not flagged fbitIsStoredCard do nothing, not even the recalculation.
                bool IsStoredCard = Tools.GetBoolColumnValue(objFormPay.myGridView.Rows[rowIndex].Cells["fbitIsStoredCard"].Value);
                if (IsStoredCard)
                {
                    frmConsumeBySavingCard objConsumeBySavingCard = new frmConsumeBySavingCard(SellMoney, objFormPay);
                    objConsumeBySavingCard.ylCashCode = objFormPay.ylCashCode;
                    objConsumeBySavingCard.VipCardCode = objFormPay.VipCardCode;
                    string strSettleID = "";
                    //保存结算界面上已经返回的充值卡充值信息
                    objConsumeBySavingCard.CoardCordInfo = objFormPay.ObjSavingCardForm;
                    objConsumeBySavingCard.ColRetailVouchID = objFormPay.CoRetailVouchID;
                    // strSettleID stays empty when the row has no settle ID; the dialog still
                    // opens, but its result is not stored. An existing DataTable entry is shown as
                    // a copy, so cancelling leaves the saved entry unchanged. A non-table entry
                    // such as null clears the dialog grid.
                    if (objFormPay.myGridView.Rows[rowIndex].Cells["colSettleID"].Value != null)
                    {
                        strSettleID = objFormPay.myGridView.Rows[rowIndex].Cells["colSettleID"].Value.ToString();
                        if (objFormPay.ObjSavingCardForm.Contains(strSettleID))
                        {
                            if (objFormPay.ObjSavingCardForm[strSettleID] is DataTable)
                            {
                                objConsumeBySavingCard.datavgrid.DataSource = (objFormPay.ObjSavingCardForm[strSettleID] as DataTable).Copy();
                            }
                            else
                            {
                                objConsumeBySavingCard.datavgrid.DataSource = null;

                            }
                        }
                    }
                    if (objFormPay is FormOWEPay)
                    {
                        // Refund mode is set when the owed amount is negative, all items are
                        // returned, the call is a model call, or the pay string is 退. Forms that
                        // are not FormOWEPay also check PresellBillState 5 or 6.
                        if ((objFormPay as FormOWEPay).TotalOweMoney < 0 || (objFormPay as FormOWEPay).IsAllBackItem                            
                             || (objFormPay as FormOWEPay).IsModelCall || (objFormPay as FormOWEPay).PayString == "退")
                        {
                            objConsumeBySavingCard.Refundmentflag = true;
                        }
                    }
                    else 
                    {
                        if (objFormPay.TotalOweMoney < 0 || objFormPay.IsAllBackItem||objFormPay.PresellBillState==5  
                            ||objFormPay.PresellBillState==6||objFormPay.IsModelCall||objFormPay.PayString=="退")
                        {
                            objConsumeBySavingCard.Refundmentflag = true;
                        }
                    }

                    if (objConsumeBySavingCard.ShowDialog() == DialogResult.OK && strSettleID != "")
                    {
                        if (objConsumeBySavingCard.datavgrid.DataSource is DataTable)
                        {
                            // Returned rows are copied into a fresh table with the same schema,
                            // which detaches the saved data from the dialog's grid. The table is
                            // stored under the settle ID, replacing any earlier entry. ConsumeSum
                            // becomes the row amount and the overflow is reset to 0.
                            DataTable dataTables = (objConsumeBySavingCard.datavgrid.DataSource as DataTable).Clone();
                            for (int i = 0; i < (objConsumeBySavingCard.datavgrid.DataSource as DataTable).Rows.Count; i++)
                            {
                                dataTables.Rows.Add((objConsumeBySavingCard.datavgrid.DataSource as DataTable).Rows[i].ItemArray);
                            }
                            if (objFormPay.ObjSavingCardForm.Contains(strSettleID))
                            {
                                objFormPay.ObjSavingCardForm[strSettleID] = dataTables;
                            }
                            else
                            {
                                objFormPay.ObjSavingCardForm.Add(strSettleID, dataTables);
                            }
                            objFormPay.myGridView.Rows[rowIndex].Cells["flotMoney"].Value = objConsumeBySavingCard.ConsumeSum.ToString(SysPara.FormatMoney());
                            objFormPay.myGridView.Rows[rowIndex].Cells["flotOverflowMoney"].Value = 0d;
                        }
                        else
                        {
                            // When the dialog has no table, null is saved under the settle ID, and
                            // ConsumeSum is still written to the row.
                            DataTable dt = null;
                            if (objFormPay.ObjSavingCardForm.Contains(strSettleID))
                            {
                                objFormPay.ObjSavingCardForm[strSettleID] = dt;
                            }
                            else
                            {
                                objFormPay.ObjSavingCardForm.Add(strSettleID, dt);
                            }
                            objFormPay.myGridView.Rows[rowIndex].Cells["flotMoney"].Value = objConsumeBySavingCard.ConsumeSum.ToString(SysPara.FormatMoney());
                            objFormPay.myGridView.Rows[rowIndex].Cells["flotOverflowMoney"].Value = 0d;
                        }
                    }
                    //计算金额
                    if (objFormPay is FormOWEPay)
                    {
                        (objFormPay as FormOWEPay).GiftTokenMoney();
                    }
                    else
                    {
                        // Totals are recalculated even when the dialog was cancelled or the settle
                        // ID was empty.
                        objFormPay.GiftTokenMoney();
                    }
                    (objFormPay.myGridView.DataSource as DataTable).AcceptChanges();
                    // Locks are reapplied after the grid table is committed, and the dialog is
                    // disposed last.
                    SetCardTokeyItem();
                    objConsumeBySavingCard.Dispose();
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, and the exception is not rethrown.
                Utility.Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// 设置券的行（礼品券行使用结算类别里的）
        /// 禁用礼品券和储值卡行的：银行名称、银行代码、银行账号、本币金额列。
        /// </summary>        
        public void SetCardTokeyItem()
        {
            // Applies the same rules as SetGiftTokeyItem. Gift-token and stored-card rows always
            // end with bank name, bank code, bill number and amount read-only. Other rows are
            // unlocked only when TotalOweMoney is not 0, and otherwise keep their current state.
            bool IsGiftToken = false;
            for (int i = 0; i < objFormPay.myGridView.Rows.Count; i++)
            {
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
    }
}
