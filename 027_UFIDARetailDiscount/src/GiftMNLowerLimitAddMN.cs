/*
 * Issues gift tokens for the "reach M amount and N quantity, plus more for every further M and N"
 * promotion. It selects the rows in range and records their selling total on the sale data.
 * Utility.QuomodoDetailOperate then fills in the limits, the step sizes and the per-step token
 * count and value. The number of steps is worked out once from money and once from quantity, and
 * the smaller of the two is used. In check mode it writes 判断结果 = "True" and stops. Otherwise it
 * stores the token counts in the detail model and hands off to Utility.AccountGiftToken.
 */
using System;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满M达M送M折扣方式
    /// </summary>
    public class GiftMNLowerLimitAddMN : IGiftToken, IQuomodoDetail
    {
        #region 构造函数
        public GiftMNLowerLimitAddMN()
        {
        }
        #endregion

        #region Public方法
        /// <summary>
        /// 核算
        /// <param name="objMdlDisInfo"></param>
        /// <param name="objMdlQuomodo"></param>
        /// </summary>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            // The check-only flag. When it is set, a qualifying sale is reported but no tokens are
            // issued.
            bool boolIsExecute = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            ModelPreferentialQuomodoDetail objMdlQuomodoDetail = new ModelPreferentialQuomodoDetail();
            ItemArea objItemArea = new ItemArea();
            ItemData objItemDataSelect = new ItemData();
            string strPanRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            objItemDataSelect = objItemArea.GetSelectItemArea(objItemData, objMdlQuomodo, strPanRule);
            bool boolVIPDiscountStatus = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objMdlQuomodoDetail.IsVIPUser = boolVIPDiscountStatus;
            objMdlQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objItemDataSelect, objMdlDisInfo);
            objMdlQuomodoDetail.ItemAllQuantity = objItemDataSelect.QuantityTotal;
            // This runs before the empty-selection check, so AllMoneyForSelectItem is updated even
            // when no rows qualify.
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objItemDataSelect, objMdlDisInfo);
            // An empty selection writes "False" whatever the check flag says.
            if (objItemDataSelect.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            double dblAllMoney = 0.00;
            double dblAllQuantity = 0.00;
            double dblMLowerLimit = 0.00;
            double dblNLowerLimit = 0.00;
            double dblAddMoney = 0.00;
            double dblAddQuantity = 0.00;
            double dblGiftTokenAddMoney = 0.00;
            double dblGiftTokenQuantity = 0.00;
            bool boolReady = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objMdlQuomodoDetail, objMdlDisInfo);
            if (!boolReady)
            {
                // A failed rule writes "False" only in check mode. Otherwise the method returns
                // quietly.
                if (boolIsExecute)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }

                return;
            }
            dblGiftTokenAddMoney = objMdlQuomodoDetail.GiftTokenAddMoney;
            dblGiftTokenQuantity = objMdlQuomodoDetail.GiftTokenQuantity;

            dblAllMoney = Utility.FactSellMoneyTotal(objItemDataSelect, objMdlDisInfo);
            dblAllQuantity = objItemDataSelect.QuantityTotal;
            dblMLowerLimit = objMdlQuomodoDetail.MLowerLimit;
            dblNLowerLimit = objMdlQuomodoDetail.NLowerLimit;
            dblAddMoney = objMdlQuomodoDetail.AddMoney;
            dblAddQuantity = objMdlQuomodoDetail.AddQuantity;

            // A zero or negative money step would break the division below. The method returns
            // with no result written.
            if (!(dblAddMoney > 0))
            {
                return;
            }
            // The quantity step must also be positive, for the same reason.
            if (!(dblAddQuantity > 0))
            {
                return;
            }

            // Token count from the money steps and from the quantity steps. For example, money 450
            // with limit 200 and step 100 gives (450-200)/100 = 2.5. Quantity 8 with limit 3 and
            // step 2 gives (8-3)/2 = 2.5. Each quotient goes through Utility.INT before being
            // multiplied by the per-step token count.
            double dblGiftTokenQ1 = dblGiftTokenQuantity * Utility.INT((dblAllMoney - dblMLowerLimit) / dblAddMoney);
            double dblGiftTokenQ2 = dblGiftTokenQuantity * Utility.INT((dblAllQuantity - dblNLowerLimit) / dblAddQuantity);

            // The token value uses the same two step counts, multiplied by the per-step value
            // instead of the per-step count.
            double dblGiftTokenAM1 = dblGiftTokenAddMoney * Utility.INT((dblAllMoney - dblMLowerLimit) / dblAddMoney);
            double dblGiftTokenAM2 = dblGiftTokenAddMoney * Utility.INT((dblAllQuantity - dblNLowerLimit) / dblAddQuantity);

            // Both the money and the quantity conditions have to be met, so the smaller result of
            // the two is what is issued.
            double dblGiftTokenQResult = Utility.MIN(dblGiftTokenQ1, dblGiftTokenQ2);

            double dblGiftTokenAMResult = Utility.MIN(dblGiftTokenAM1, dblGiftTokenAM2);

            dblGiftTokenQuantity = dblGiftTokenQResult;
            dblGiftTokenAddMoney = dblGiftTokenAMResult;
            // If no tokens are earned, the method returns without writing any 判断结果.
            if (!(dblGiftTokenQuantity > 0))
            {
                return;
            }
            // Check mode stops here, after reporting success and before any token is issued.
            if (boolIsExecute)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }
            // The scaled count and value replace the per-step figures, so the accounting call
            // issues the full total.
            objMdlQuomodoDetail.GiftTokenQuantity = dblGiftTokenQuantity;
            objMdlQuomodoDetail.GiftTokenAddMoney = dblGiftTokenAddMoney;
            Utility.AccountGiftToken(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objMdlQuomodoDetail, objItemDataSelect);
        }

        /// <summary>
        /// 判断或累计方法
        /// </summary>
        /// <param name="itemData"></param>
        /// <param name="objModelPreferentialQuomodo"></param>
        /// <param name="objModelPreferentialQuomodoDetaill"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <return> bool </return>
        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            // This delegates to the shared Utility routine, which fills the detail model by ref.
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
        #endregion
    }
}
