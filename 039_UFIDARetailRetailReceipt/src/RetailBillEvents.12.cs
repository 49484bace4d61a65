/*
 * Holds static receipt-state flags shared by every RetailBillEvents instance and the handlers
 * behind several retail-counter buttons. MoneyCompute spreads a payable total over the item rows
 * in proportion to each row's current amount, then rederives price, discount and discount rate
 * from the new amount. The quantity handlers step the current row's quantity by one, but first
 * pass a chain of guards; an active special promotion is cancelled instead of changing the
 * quantity. The remaining handlers open modal dialogs, or call ItemDiscount with fixed action
 * keys, where execute and cancel add an "all" pass unless CancelAllExecPromotion is set.
 */
namespace UFIDA.Retail.RetailReceipt
{
    #region using

    using System;
    using System.Data;
    using System.Windows.Forms;
    using UFIDA.Retail.Business.Common;
    using UFIDA.Retail.Business.Data;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Components;
    using UFIDA.Retail.Discount;
    using UFIDA.Retail.GatheringReceipt;
    using UFIDA.Retail.Promotion;
    using UFIDA.Retail.Utility;
    #endregion

    /// <summary>
    /// 提供按钮实现方法类。
    /// </summary>
    public partial class RetailBillEvents
    {
        /// <summary>
        /// 是否是继续交易。
        /// </summary>
        public static bool IsResumeReceipt = false;

        /// <summary>
        /// 是否是暂存交易。
        /// </summary>
        public static bool IsSuspendReceipt = false;

        /// <summary>
        /// 检查活动单。
        /// </summary>
        public static bool isDoChedkPromotion = false;

        private delegate void refControl_FillControl(object sender, gerenalEventAgrs e); 

        #region 常量/变量定义

        /// <summary>
        /// 是否需要弹出提示。
        /// </summary>
        public static bool IsNeedShowSettleMessage = true;

        /// <summary>
        /// 原来的会员。
        /// </summary>
        public static string FormerVipConsumerID = string.Empty;

        /// <summary>
        /// 小票单号。
        /// </summary>
        public static string ReceiptID = string.Empty;

        /// <summary>
        /// 调入订单出来的经营台。
        /// </summary>
        public static FormRetail formRetail = null;
       
        /// <summary>
        /// 原来是否有会员。
        /// </summary>
        public static bool FormerReceiptNoVip = false;

        /// <summary>
        /// true 的话，是突然中止，已执行的特价促销取消；false，只对当前取消执行的特价促销;默认是false；
        /// </summary>
        public static bool isChokeExec =false;

        /// <summary>
        /// 是否允许后台自动确认付款通知单；
        /// </summary>
        public static bool IsAutomaticClosePG = false;

        /// <summary>
        /// 记录储值购买、会员充值的会员ID
        /// </summary>
        public static string OwerVipID = string.Empty;
        #endregion

        /// <summary>
        /// 计算每个商品应付金额
        /// </summary>
        /// <param name="itemData">商品数据集</param>
        /// <param name="ftMoney">应付金额</param>
        private void MoneyCompute(ItemData itemData, decimal ftMoney)
        {
            DataRow dtrow = null;
            decimal lngedMoney = 0;
            // Counts rows with nonzero flotMoney, which are the only rows that take a share; ii
            // later walks the same rows so the last one can be found.
            int flotMoneyOf0 = itemData.Count;
            DataRow[] dtrows = itemData.Select("flotMoney=0");
            if (dtrows != null && dtrows.Length >0)
            {
                flotMoneyOf0 -= dtrows.Length;
            }
            int ii = 0;
            for (int i = 0; i < itemData.Count; i++)
            {
                dtrow = itemData.Rows[i];
                if (Tools.GetDblColumnValue(dtrow["flotMoney"]) != 0)
                {
                    if (Tools.GetStringColumnValue(dtrow["fchrItemID"]).Length > 0 && Tools.ConvertToDecimal(dtrow["flotQuantity"].ToString()) > 0)
                    {
                        // ii advances for every nonzero-money row, including ones that fail the
                        // item-ID or quantity check, so the remainder only lands on the last
                        // nonzero row if that row passes the check.
                        if (ii == flotMoneyOf0 - 1)
                        {
                            // The last row takes ftMoney minus what earlier rows took, so the
                            // shares add up exactly to ftMoney. Example: rows of 60 and 40 with
                            // FactSellMoneyTotal 100 and ftMoney 80 give the first row 48 and this
                            // row 80 - 48 = 32.
                            dtrow["flotMoney"] = ftMoney - lngedMoney;
                            decimal m = Tools.ConvertToDecimal(dtrow["flotMoney"].ToString());
                            // Price, discount and rate are all rebuilt from the new amount m.
                            // Discount is quantity times flotQuotePrice minus m, and rate is m
                            // over that quote total, times 100.
                            dtrow["flotPrice"] = m / Tools.ConvertToDecimal(dtrow["flotQuantity"].ToString());
                            dtrow["flotDiscount"] = Tools.ConvertToDecimal(dtrow["flotQuantity"].ToString()) * Tools.ConvertToDecimal(dtrow["flotQuotePrice"].ToString()) - m;
                            dtrow["flotDiscountRate"] = (m / (Tools.ConvertToDecimal(dtrow["flotQuantity"].ToString()) * Tools.ConvertToDecimal(dtrow["flotQuotePrice"].ToString()))) * 100;
                            lngedMoney += Tools.ConvertToDecimal(dtrow["flotMoney"].ToString()) / Convert.ToDecimal(itemData.FactSellMoneyTotal) * ftMoney;
                        }
                        else
                        {
                            decimal m = Tools.ConvertToDecimal(dtrow["flotMoney"].ToString());
                            decimal n = m / Convert.ToDecimal(itemData.FactSellMoneyTotal)*ftMoney;
                            // The running total adds the share rounded with SysPara.FormatMoney,
                            // so rounding drift ends up in the last row's remainder; the row
                            // itself stores the unrounded share.
                            lngedMoney += (decimal)Tools.GetDblColumnValue(n.ToString(SysPara.FormatMoney()));
                            dtrow["flotMoney"] = m / Convert.ToDecimal(itemData.FactSellMoneyTotal) * ftMoney;
                            m = Tools.ConvertToDecimal(dtrow["flotMoney"].ToString());
                            dtrow["flotPrice"] = m / Tools.ConvertToDecimal(dtrow["flotQuantity"].ToString());
                            dtrow["flotDiscount"] = Tools.ConvertToDecimal(dtrow["flotQuantity"].ToString()) * Tools.ConvertToDecimal(dtrow["flotQuotePrice"].ToString()) - m;
                            dtrow["flotDiscountRate"] = m / (Tools.ConvertToDecimal(dtrow["flotQuantity"].ToString()) * Tools.ConvertToDecimal(dtrow["flotQuotePrice"].ToString())) * 100;
                        }
                    }

                    ii++;
                }
            }
        }

        /// <summary>
        /// <para>增加当前行商品数量1</para>
        /// </summary>
        public void AddQuantityOne()
        {
            //判断预订状态不能修改数量时退出
            if (this.FormRetail.ItemData.PresellState == (int)Enum_PreOrderState.PreorderStateOut
                || this.FormRetail.ItemData.PresellState == (int)Enum_PreOrderState.PreorderStateReturn)
            {
                // Rows on a presell order in the out or return state keep their quantity.
                return;
            }

            ModelItem objModelItem = FormRetail.ItemData[this.FormRetail.RowIndex];

            // Only plain item rows change here: not null, with an item ID, not a promotion group,
            // with no ChangeNo and no EC order detail ID.
            if (((objModelItem != null)) && (objModelItem.ItemID != string.Empty && !objModelItem.IsPromotionGroup) && objModelItem.ChangeNo == string.Empty
                && Tools.GetStringColumnValue(objModelItem.ItemRow["fchrECOrderDetailID"]).Length == 0)
            {
                // Increments that would reach zero from below are refused. -3 goes to -2, but -1
                // stays, because -1 + 1 is not below zero.
                if ((objModelItem.Quantity < 0 && objModelItem.Quantity + 1 < 0)
                    || objModelItem.Quantity >= 0)
                {
                    //退换货模式下数量不能改
                    if (this.FormRetail.CurReturnType == ReturnType.ReturnAndExchange)
                    {
                        return;
                    }
                    
                    // Rows whose fintSaleType is "2" are left unchanged by the increment;
                    // SubtractQuantityOne has no such check.
                    if (Tools.GetStringColumnValue(objModelItem.ItemRow["fintSaleType"]) == "2")
                    {
                        return;
                    }

                    bool isExecSP = Tools.GetBoolColumnValue(this.FormRetail.ModelDisInfo.GetDisNodeAttributeValue(Consts.SP_PromotionCenter, Consts.SP_isExec));
                    // When special promotions are marked executed, a non-gift row triggers
                    // AutoCancelSalePromotion and the method returns without changing the
                    // quantity.
                    if (isExecSP && !objModelItem.IsLargess)
                    {
                        AutoCancelSalePromotion();
                        return;
                    }

                    ModifyQuantity objModifyQuantity = new UFIDA.Retail.Discount.ModifyQuantity();
                    double newQuantity = objModelItem.Quantity + 1;

                    // The quantity control is updated only when ModifyQuantityDirectly reports
                    // success, so a refused change leaves the display at the old value.
                    if (objModifyQuantity.ModifyQuantityDirectly(ref objModelItem, ref this.FormRetail.objMdlDisInfo, objModelItem.Quantity, newQuantity))
                    {
                        this.FormRetail.uc3.ControlValue = newQuantity.ToString();
                    }
                }
            }
        }

        /// <summary>
        /// <para>减少当前行商品数量1</para>
        /// </summary>
        public void SubtractQuantityOne()
        {
            //判断预订状态不能修改数量时退出
            if (this.FormRetail.ItemData.PresellState == (int)Enum_PreOrderState.PreorderStateOut
                || this.FormRetail.ItemData.PresellState == (int)Enum_PreOrderState.PreorderStateReturn)
            {
                return;
            }

            ModelItem objModelItem = FormRetail.ItemData[this.FormRetail.RowIndex];
            if (((objModelItem != null)) && (objModelItem.ItemID != string.Empty && !objModelItem.IsPromotionGroup) 
                && objModelItem.ChangeNo == string.Empty
                && Tools.GetStringColumnValue(objModelItem.ItemRow["fchrECOrderDetailID"]).Length == 0)
            {
                // Positive quantities may not drop to zero: 2 goes to 1, but 1 stays. Negative
                // quantities always decrease, for example -2 to -3.
                if ((objModelItem.Quantity > 0 && objModelItem.Quantity - 1 > 0)
                    || objModelItem.Quantity < 0)
                {
                    //退换货模式下数量不能改
                    if (this.FormRetail.CurReturnType == ReturnType.ReturnAndExchange)
                    {
                        return;
                    }

                    bool isExecSP = Tools.GetBoolColumnValue(this.FormRetail.ModelDisInfo.GetDisNodeAttributeValue(Consts.SP_PromotionCenter, Consts.SP_isExec));
                    // Same as in AddQuantityOne: an executed special promotion is cancelled in
                    // place of the decrement for any row that is not a gift.
                    if (isExecSP && !objModelItem.IsLargess)
                    {
                        AutoCancelSalePromotion();
                        return;
                    }

                    ModifyQuantity objModifyQuantity = new UFIDA.Retail.Discount.ModifyQuantity();
                    double newQuantity = objModelItem.Quantity - 1;

                    if (objModifyQuantity.ModifyQuantityDirectly(ref objModelItem, ref this.FormRetail.objMdlDisInfo, objModelItem.Quantity, newQuantity))
                    {
                        this.FormRetail.uc3.ControlValue = newQuantity.ToString();
                    }
                }
            }
        }

        /// <summary>
        /// 弹出礼券单
        /// </summary>
        public void ShowUYLGiftToken()
        {
            // The gift-token lookup needs a member on the receipt and, further down, a WeChat ID;
            // each missing value shows its own message.
            if (!string.IsNullOrEmpty(this.objFormRetail.ModelRetailVouch.vipConsumerID))
            {
                //会员状态有效.

                if (!string.IsNullOrEmpty(this.objFormRetail.ModelRetailVouch.WechatID))
                {
                    #region 会员联网查询

                    //有微信ID  ，联网查询礼券单
                    

                    string errorMessage = string.Empty;
                    DataSet da = new DataSet();

                    // The online call fills da by reference; anything other than
                    // Consts.RESULT_SUCCESS shows the service's message, or a generic one when
                    // that message is empty, and stops.
                    long serviceResult = VIPOnlineOperater.LoadUYLGiftToken(this.objFormRetail.ModelRetailVouch.WechatID, ref errorMessage, ref da);

                    if (serviceResult != Consts.RESULT_SUCCESS)
                    {
                        if (!string.IsNullOrEmpty(errorMessage))
                        {
                            RetailMessageBox.ShowExclamation(errorMessage);
                            return;
                        }
                        else
                        {
                            RetailMessageBox.ShowExclamation("获取线上礼券出现未知错误！");
                            return;
                        }
                    }
                    #endregion


                    //显示界面
                    FormUYLGiftToken FormToken = new FormUYLGiftToken(da.Tables[0]);

                    FormToken.StartPosition = FormStartPosition.CenterScreen;
                    FormToken.PanelMargin = 0;

                    FormToken.ShowDialog();
                }
                else
                {
                    RetailMessageBox.ShowExclamation("该会员暂无符合使用条件的线上礼券！");
                }
                    
            }
            else
            {
                RetailMessageBox.ShowExclamation("请先选择会员！");
            }
        }
       
        /// <summary>
        /// 储值卡充值
        /// </summary>
        public void ToDeposit()
        {
            // The card reader is closed before the deposit dialog opens modally.
            this.FormRetail.CardReadClose();
            frmDeposit ObjfrmDeposit = new frmDeposit();
            ObjfrmDeposit.ShowDialog();
        }

        /// <summary>
        /// 账户密码修改
        /// </summary>
        public void ToPwdChange()
        {
            FormPwdChange ObjfrmDeposit = new FormPwdChange();
            ObjfrmDeposit.ShowDialog();
        }

        /// <summary>
        /// 查看特价促销活动
        /// </summary>
        public void ViewSalesPromotion()
        {
            // The filter lists promotions that are not stopped and whose period contains today's
            // server date, taken as a yyyy-mm-dd string; the start date is inclusive and the end
            // date exclusive.
            Form frm = new FrmPromotionPloy(" where fbitStopExec=0 and (CONVERT(varchar(10),Getdate(),121) >= fdtmStartDate and CONVERT(varchar(10),Getdate(),121) < fdtmEndDate)  ");
            if (frm != null)
            {
                frm.StartPosition = FormStartPosition.CenterParent;
                frm.ShowDialog();
            }
        }

        /// <summary>
        /// 特价促销套用【正式执行】
        /// </summary>
        public void PromotionApply()
        {
            // Apply runs the "SalesPromotion" discount action once, with no follow-up pass.
            ItemDiscount("SalesPromotion");
        }

        /// <summary>
        /// 特价促销执行
        /// </summary>
        public void PromotionExec()
        {
            ItemDiscount( "SalesPromotion");

            if (objFormRetail.CancelAllExecPromotion == false)
            {
                // After the single pass, a second "SalesPromotion_ExecAll" pass runs unless
                // CancelAllExecPromotion is true.
                ItemDiscount( "SalesPromotion_ExecAll");
            }
        }

        /// <summary>
        /// 特价促销【取消执行】
        /// </summary>
        public void PromotionCancel()
        {
            ItemDiscount("SalesPromotion");

            if (objFormRetail.CancelAllExecPromotion == false)
            {
                // Cancellation mirrors PromotionExec: the single pass first, then
                // "SalesPromotion_CancelAll" unless CancelAllExecPromotion is true.
                ItemDiscount("SalesPromotion_CancelAll");
            }
        }
    }
}
