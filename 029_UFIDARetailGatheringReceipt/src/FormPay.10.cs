/*
 * Drives part of the payment form: it maps an XML settle command to a form action, fills the
 * current payment row with the amount still owed, and checks stock before a sale is settled.
 * SetStordCardSellMoney and the stored-card branch of btnOwnMoney_Click use the same rule. If the
 * other rows already cover the total owed, everything is cleared and the full total is used.
 * Otherwise only the remainder is used. CheckItemStocks reads the voucher and any voucher linked
 * to it, loads their detail lines, and checks each qualifying line through GetUseQuantity.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Xml;
using System.Text;

using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.ReadCardEquipment;



namespace UFIDA.Retail.GatheringReceipt
{
    public partial class FormPay : UFormBaseNew, ICheckableForm
    {
        //输账实现
        public void SettleData(XmlNode node)
        {
            // Name picks one of the fixed actions below. Text is only used to find a settle-type
            // button on the panel when Name matches none of them.
            XmlElement ele = node as XmlElement;
            string name = Tools.GetStringAttribute(ele, "Name");
            string text = Tools.GetStringAttribute(ele, "Text");
            // Each fixed action returns at once, so Remark, Voucher, Confirm and Cancel never
            // reach the panel button search.
            if (name == "Remark")
            {
                txtMemo.Focus();
                return;
            }
            if (name == "Voucher")
            {
                btnBank.PerformClick();
                return;
            }
            if (name == "Confirm")
            {
                // A cell still being edited is committed first, so the amount just typed is in the
                // grid when the confirm handler runs. DoEvents lets the events raised by EndEdit
                // be processed before the click.
                if (myGridView.CurrentCell != null && myGridView.CurrentCell.IsInEditMode)
                {
                    myGridView.EndEdit();
                    Application.DoEvents();
                }
                btnConfirm.PerformClick();
                return;
            }
            if (name == "Cancel")
            {
                btnCancel.PerformClick();
                return;
            }
            // The loop has no break, so every panel control whose text contains the value is
            // clicked, not only the first. Each control is cast to UButton before clicking.
            if (SettleLayoutPanel.Controls.Count > 0)
            {
                foreach (Control ctl in SettleLayoutPanel.Controls)
                {
                    if (ctl.Text.Contains(text))
                    {
                        UButton btn = ctl as UButton;
                        btn.PerformClick();
                    }
                }
            }
        }
 

        /// <summary>
        /// 判断记录原储值卡金额
        /// </summary>
        public double SetStordCardSellMoney()
        {
            // The values are converted to decimal so the subtraction and rounding work on decimal
            // values. GetLeftSumMoney supplies the amount compared against TotalOweMoney.
            decimal leftSumMoney = Convert.ToDecimal(this.myGridView.GetLeftSumMoney());
            decimal sumMoney = Convert.ToDecimal(this.TotalOweMoney);
            decimal sellMoney = Convert.ToDecimal(this.TotalOweMoney);
            // When a stored-card item is on the sale, nothing is cleared and the full
            // TotalOweMoney is returned unchanged.
            if (!IsExistCardCordItem)
            {
                // Absolute values let the same test work for negative return totals. For example,
                // owe 100 with 30 on other rows returns 70, and owe -100 with -30 returns -70. Owe
                // 100 with 120 elsewhere clears the grid, the stored-card form and the real-money
                // label, and returns 100.
                if(Math.Abs(leftSumMoney)>=Math.Abs(sumMoney))
                {
                    myGridView.ClearAllMoney();
                    ObjSavingCardForm.Clear();
                    labRealMoneyValue.Text = "0.00";
                }
                else
                {
                    // The remainder is rounded to the MoneyDecimalDigits system parameter.
                    sellMoney = Math.Round(sumMoney - leftSumMoney, SysPara.GetInteger("MoneyDecimalDigits"));
                }
            }
            return Convert.ToDouble(sellMoney);
        }

        /// <summary>
        /// Fills the current row with the amount still owed. A gift-token row and a stored-card row
        /// are handed to their own operators, and any other row gets the amount written straight
        /// into its flotMoney cell.
        /// </summary>
        protected virtual void btnOwnMoney_Click(object sender, System.EventArgs e)
        {
            if(myGridView.CurrentRow==null)
            {
                return;
            }
            // The gift-token branch shows a message and stops if the voucher ID is empty, if
            // IsSavingCardMath is set, if a stored-card item is being sold, or if isAllowGiftToken
            // is 0.
            bool isGiftToken = Tools.GetBoolColumnValue(myGridView.CurrentRow.Cells["fbitIsGiftToken"].Value);
            double sellMoney = myGridView.GetLeftSumMoney();
            if (isGiftToken)
            {
                if (string.IsNullOrEmpty(m_sRetailVouchID))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0099);
                    return;
                }
                if (IsSavingCardMath)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0100);
                    return;
                }
                if (IsExistCardCordItem)
                {
                    RetailMessageBox.ShowInformation("销售储值卡商品时，不能采取礼券收款方式！");
                    return;
                }
                if (isAllowGiftToken == 0)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0101);
                    return;
                }
                // If no gift-token item exists and the other rows already cover the total, all
                // rows and both the stored-card and gift-token code forms are cleared before the
                // token is reclaimed.
                if (!IsExistGiftTokeyItem && (Math.Abs(sellMoney)>=Math.Abs(TotalOweMoney)))
                {
                    myGridView.ClearAllMoney();
                    ObjSavingCardForm.Clear();
                    objGiftTokenCodeForm.Clear();
                }
                // On a full return that carries gift tokens of UYL type 1 or 5, the click does
                // nothing further.
                if (IsExistsUYLGiftToken())
                {
                    return;
                }
                // The operator gets this form plus the current row index and the flotMoney column
                // index. TotalRealMoney is recomputed from the grid afterwards.
                GiftTokenOperate giftToken = new GiftTokenOperate();
                giftToken.FormPay = this;
                giftToken.ReclaimGiftToken(myGridView.CurrentCell.RowIndex, myGridView.Columns["flotMoney"].Index);
                TotalRealMoney = myGridView.GetSumMoney();
                return;
            }
            // The stored-card branch has its own guards. The voucher ID must be set,
            // IsSavingCardMath must be off, isAllowStoreCard must be non-zero, and no gift token
            // may be sold with added money.
            bool isStoredCard = Tools.GetBoolColumnValue(myGridView.CurrentRow.Cells["fbitIsStoredCard"].Value);
            if (isStoredCard)
            {
                if (string.IsNullOrEmpty(m_sRetailVouchID))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0099);
                    return;
                }
                if (IsSavingCardMath)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0102);
                    return;
                }
                if (isAllowStoreCard == 0)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0103);
                    return;
                }
                if (IsExistGiftTokeyItemAddMoney)
                {
                    RetailMessageBox.ShowInformation("销售礼券时，不能用储值卡结算！");
                    return;
                }
                // This is the same rule as SetStordCardSellMoney, done in double. With owe 100 and
                // 40 on other rows, SellMoney is 60. With 100 or more on other rows, the rows are
                // cleared and SellMoney stays at 100.
                double sumMoney = TotalOweMoney;
                if (!IsExistCardCordItem)
                {
                    if (Math.Abs(sellMoney) >= Math.Abs(TotalOweMoney))
                    {
                        myGridView.ClearAllMoney();
                        ObjSavingCardForm.Clear();
                        labRealMoneyValue.Text = "0.00";
                    }
                    else
                    {
                        sumMoney = Math.Round(TotalOweMoney - sellMoney, SysPara.GetInteger("MoneyDecimalDigits"));
                    }
                }
                SavingCardPayOperator savingCard = new SavingCardPayOperator();
                savingCard.SellMoney = sumMoney;
                savingCard.FormPay = this;
                savingCard.ReclaimSavingCard(myGridView.CurrentCell.RowIndex, myGridView.Columns["flotMoney"].Index);
                TotalRealMoney = myGridView.GetSumMoney();
                return;
            }

            //给行赋值
            myGridView.BeginEdit(true);

            // For example, owe 100 with 40 on other rows writes 60 into the cell. Owe 100 with 150
            // already on other rows clears every row and the card forms, then writes 100. Values
            // are formatted with SysPara.FormatMoney.
            if (Math.Abs(sellMoney) >= Math.Abs(TotalOweMoney))
            {
                myGridView.ClearAllMoney();
                ObjSavingCardForm.Clear();
                objGiftTokenCodeForm.Clear();
                myGridView.CurrentRow.Cells["flotMoney"].Value = TotalOweMoney.ToString(SysPara.FormatMoney());
            }
            else
            {
                myGridView.CurrentRow.Cells["flotMoney"].Value =
                    (TotalOweMoney - sellMoney).ToString(SysPara.FormatMoney());
            }
            // EndEdit commits the written value before TotalRealMoney is summed from the grid.
            // BeginEdit then puts the current cell back into edit mode.
            myGridView.EndEdit();
            myGridView.BeginEdit(true);
            TotalRealMoney = myGridView.GetSumMoney();
        }
        /// <summary>
        /// 全部退货时，是否存在类型为1或5的礼券
        /// </summary>
        /// <returns>
        /// true：存在
        /// </returns>
        private bool IsExistsUYLGiftToken()
        {
            // This is checked only on a full return, and only when the grid's DataTable carries a
            // GiftTokenCodeData extended property. Any row of that table with fintUYLType 1 or 5
            // makes the result true.
            if (IsAllBack && (myGridView.DataSource as DataTable).ExtendedProperties.ContainsKey("GiftTokenCodeData"))
            {
                DataTable retGiftdatatable = (myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                DataRow[] rows = retGiftdatatable.Select("fintUYLType in (1,5)");
                if (rows != null && rows.Length > 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// 检查库存
        /// </summary>
        /// <param name="retailVouchID">前台销售id</param>
        /// <param name="strError">返回库存错误信息</param>
        /// <returns>
        /// false:不够
        /// </returns>
        private bool CheckItemStocks(string retailVouchID, ref string strError)
        {
            // True means settlement may go on. Each early return below skips the stock check
            // entirely.
            if (m_sPayType == "直接收款")
            {
                return true;
            }
            // When the IsCheckItemStocks system parameter is true, the method returns true here
            // without querying.
            if (Tools.GetBoolSysPara("IsCheckItemStocks"))
            {
                return true;
            }
            if (Tools.GetBoolSysPara("IsCheckItemStocks") && !Tools.GetBoolSysPara("PreRetailCalcBalance") && Tools.GetStringSysPara("OrderControlCalcItem") != "2")
            {
                return true;
            }
            // Presale states 1 and 2 are skipped only when PreRetailCalcBalance is off. States 5
            // and 6 are skipped in every case.
            if (!Tools.GetBoolSysPara("PreRetailCalcBalance"))
            {
                if (PresellState == 1 || PresellState == 2)
                {
                    return true;
                }
            }
            if (PresellState == 5 || PresellState == 6)
            {
                return true;
            }
            if (retailVouchID == "")
            {
                return true;
            }
            // The first query returns the voucher itself plus every voucher whose
            // fchrRetailVouchRelatingID points at it. Its fbitNegative flag separates the sale
            // from its cancelling voucher.
            StringBuilder objSql = new StringBuilder();
            //红字退单时，目前不存在rofre_cancel,改取 fbitNegative
            objSql.Append(" select fbitNegative,fchrRetailVouchID from RetailVouch WITH(noLock) Where ");
            objSql.Append(" fchrRetailVouchID in (select  fchrRetailVouchID from RetailVouch WITH(noLock) where ");
            objSql.Append(" fchrRetailVouchRelatingID=@RetailVouchID)");
            objSql.Append("  Or fchrRetailVouchID=@RetailVouchID");
            DataTable objDs = new DataTable();
            objDs = UFIDA.Retail.Utility.SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                objSql.ToString(), new SqlParameter("@RetailVouchID", (object)retailVouchID ?? DBNull.Value)).Tables[0];

            // The -1 and blank defaults remain for whichever of the sale ID and cancel ID no row
            // fills.
            int cancelcdt = -1;
            int cancelcdt2 = -1;
            string cancelsaleId = "";
            string cancelid = "";


            objSql = new StringBuilder();

            // With two rows, the row whose fbitNegative is 0 supplies the sale ID and the other
            // supplies the cancel ID. If both rows carry the same flag, the second overwrites the
            // first.
            if (objDs.Rows.Count == 2)
            {
                cancelcdt = Tools.GetIntColumnValue(objDs.Rows[0]["fbitNegative"]);
                if (cancelcdt == 0)
                {
                    cancelsaleId = Tools.GetStringColumnValue(objDs.Rows[0]["fchrRetailVouchID"]);
                }
                else
                {
                    cancelid = Tools.GetStringColumnValue(objDs.Rows[0]["fchrRetailVouchID"]);
                }
                cancelcdt2 = Tools.GetIntColumnValue(objDs.Rows[1]["fbitNegative"]);
                if (cancelcdt2 == 0)
                {
                    cancelsaleId = Tools.GetStringColumnValue(objDs.Rows[1]["fchrRetailVouchID"]);
                }
                else
                {
                    cancelid = Tools.GetStringColumnValue(objDs.Rows[1]["fchrRetailVouchID"]);
                }

                // The union returns sale lines with a positive quantity and cancel lines negated.
                // A line of 3 on the cancel voucher comes back as -3, so it fails the quantity > 0
                // test below and is not stock-checked.
                objSql.Append(
                    " select  RVD.fchrRetailVouchDetailID, RVD.fchrECOrderDetailID,RVD.fchrItemID,ABS(RVD.flotQuantity) as flotQuantity,RVD.fdtmproducedate,RVD.fchrbatchcode,");
                objSql.Append(
                    " RVD.fchrFree1,RVD.fchrFree2,RVD.fchrFree3,RVD.fchrFree4, ");
                objSql.Append(
                    " RVD.fchrFree5,RVD.fchrFree6,RVD.fchrFree7,RVD.fchrFree8,  ");
                objSql.Append(
                    " RVD.fchrFree9,RVD.fchrFree10,I.fchrItemName,I.fchrItemCode, ");
                objSql.Append(
                    " I.fbitfree1,I.fbitfree2,I.fbitfree3,I.fbitfree4,I.fbitfree5,");
                objSql.Append(
                    " I.fbitfree6,I.fbitfree7,I.fbitfree8,I.fbitfree9,I.fbitfree10,fchrPosID,RVD.ftinItemModel,I.fbitInstantSale  ");
                objSql.Append(
                    " from RetailVouchDetail as RVD WITH(noLock),Item as I WITH(noLock) ");
                objSql.Append(
                    " Where RVD.fchrItemID=I.fchrItemID  AND ");
                objSql.Append(" RVD.ftinItemModel<>0  AND RVD.fchrRetailVouchID=@SaleID");
                objSql.Append(" Union ");

                objSql.Append(
                    " select  RVD.fchrRetailVouchDetailID, RVD.fchrECOrderDetailID,RVD.fchrItemID,-1*ABS(RVD.flotQuantity) as flotQuantity,RVD.fdtmproducedate,RVD.fchrbatchcode,");
                objSql.Append(
                    " RVD.fchrFree1,RVD.fchrFree2,RVD.fchrFree3,RVD.fchrFree4, ");
                objSql.Append(
                    " RVD.fchrFree5,RVD.fchrFree6,RVD.fchrFree7,RVD.fchrFree8,  ");
                objSql.Append(
                    " RVD.fchrFree9,RVD.fchrFree10,I.fchrItemName,I.fchrItemCode, ");
                objSql.Append(
                    " I.fbitfree1,I.fbitfree2,I.fbitfree3,I.fbitfree4,I.fbitfree5,");
                objSql.Append(
                    " I.fbitfree6,I.fbitfree7,I.fbitfree8,I.fbitfree9,I.fbitfree10,fchrPosID,RVD.ftinItemModel,I.fbitInstantSale ");
                objSql.Append(
                    " from RetailVouchDetail as RVD (NoLock),Item as I WITH(noLock) ");
                objSql.Append(
                    " Where RVD.fchrItemID=I.fchrItemID  AND ");
                objSql.Append(" RVD.ftinItemModel<>0  AND RVD.fchrRetailVouchID=@CancelID ORDER BY RVD.ftinOrder ASC ");
            }
            else
            {
                // With any other row count only the first row is used. If that voucher is
                // negative, the method returns true without checking.
                cancelcdt = Tools.GetIntColumnValue(objDs.Rows[0]["fbitNegative"]);
                if (cancelcdt == 0)
                {
                    cancelsaleId = Tools.GetStringColumnValue(objDs.Rows[0]["fchrRetailVouchID"]);
                }
                else
                {
                    return true;
                }
                objSql.Append(
                     " select  RVD.fchrRetailVouchDetailID, RVD.fchrECOrderDetailID,RVD.fchrItemID,ABS(RVD.flotQuantity) as flotQuantity,RVD.fdtmproducedate,RVD.fchrbatchcode,");
                objSql.Append(
                    " RVD.fchrFree1,RVD.fchrFree2,RVD.fchrFree3,RVD.fchrFree4, ");
                objSql.Append(
                    " RVD.fchrFree5,RVD.fchrFree6,RVD.fchrFree7,RVD.fchrFree8,  ");
                objSql.Append(
                    " RVD.fchrFree9,RVD.fchrFree10,I.fchrItemName,I.fchrItemCode, ");
                objSql.Append(
                    " I.fbitfree1,I.fbitfree2,I.fbitfree3,I.fbitfree4,I.fbitfree5,");
                objSql.Append(
                    " I.fbitfree6,I.fbitfree7,I.fbitfree8,I.fbitfree9,I.fbitfree10,fchrPosID,RVD.ftinItemModel,I.fbitInstantSale ");
                objSql.Append(
                    " from RetailVouchDetail as RVD WITH(NoLock),Item as I  WITH(noLock) ");
                objSql.Append(
                    " Where RVD.fchrItemID=I.fchrItemID  AND ");
                objSql.Append(" RVD.ftinItemModel<>0 AND RVD.fchrRetailVouchID=@SaleID  ORDER BY RVD.ftinOrder ASC ");
           }


            // For the selected-voucher pay type, the query is rebuilt on the given voucher ID
            // alone, replacing the sale/cancel query built above.
            if (m_sPayType.Equals("选单收款"))
            {
                objSql = new StringBuilder();

                objSql.Append(
                       " select RVD.fchrRetailVouchDetailID, RVD.fchrECOrderDetailID, RVD.fchrItemID,ABS(RVD.flotQuantity) as flotQuantity,RVD.fdtmproducedate,RVD.fchrbatchcode,");
                objSql.Append(
                    " RVD.fchrFree1,RVD.fchrFree2,RVD.fchrFree3,RVD.fchrFree4, ");
                objSql.Append(
                    " RVD.fchrFree5,RVD.fchrFree6,RVD.fchrFree7,RVD.fchrFree8,  ");
                objSql.Append(
                    " RVD.fchrFree9,RVD.fchrFree10,I.fchrItemName,I.fchrItemCode, ");
                objSql.Append(
                    " I.fbitfree1,I.fbitfree2,I.fbitfree3,I.fbitfree4,I.fbitfree5,");
                objSql.Append(
                    " I.fbitfree6,I.fbitfree7,I.fbitfree8,I.fbitfree9,I.fbitfree10 ,fchrPosID,RVD.ftinItemModel,I.fbitInstantSale ");
                objSql.Append(
                    " from RetailVouchDetail as RVD WITH(NoLock),Item as I WITH(noLock) ");
                objSql.Append(
                    " Where RVD.fchrItemID=I.fchrItemID  AND ");
                objSql.Append(" RVD.ftinItemModel<>0  AND RVD.fchrRetailVouchID=@RetailVouchID  ORDER BY RVD.ftinOrder ASC ");
            }
            // All three parameters are always supplied, so one call serves whichever of the three
            // query texts was built.
            objDs = UFIDA.Retail.Utility.SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                objSql.ToString(),
                new SqlParameter("@RetailVouchID", (object)retailVouchID ?? DBNull.Value),
                new SqlParameter("@SaleID", (object)cancelsaleId ?? DBNull.Value),
                new SqlParameter("@CancelID", (object)cancelid ?? DBNull.Value)).Tables[0];
            // A line is checked only when ftinItemModel is neither 0 nor 2 and its quantity is
            // positive. Instant-sale items are skipped only when IsInstantSaleCheckStocks is on.
            for (int i = 0; i < objDs.Rows.Count; i++)
            {
                if ((Tools.GetDblColumnValue(objDs.Rows[i]["ftinItemModel"]) != 0) 
                    && (Tools.GetDblColumnValue(objDs.Rows[i]["flotquantity"]) > 0)
                    && (Tools.GetDblColumnValue(objDs.Rows[i]["ftinItemModel"]) != 2))
                {
                    if (!Tools.GetBoolColumnValue(objDs.Rows[i]["fbitInstantSale"]) || !Tools.GetBoolSysPara("IsInstantSaleCheckStocks"))
                    {
                        // GetUseQuantity receives the row, the error text, PresellState and the
                        // row index. The first failing line returns false with strError as
                        // GetUseQuantity left it, and strError is cleared after each line that
                        // passes.
                        if (!GetUseQuantity(objDs.Rows[i], ref strError, PresellState, i))
                        {
                            return false;
                        }
                        strError = "";
                    }
                }
            }
            // Reached when no checked line failed, including when the detail query returned no
            // rows.
            return true;
        }

    }
}
