/*
 * Applies a stepped money-off promotion that needs both an amount threshold and a quantity
 * threshold. AccountOperate picks the promotion's item range and loads the promotion detail
 * through QuomodoDetailOperate. It then multiplies the money-off amount by the number of whole
 * steps reached and passes the result to Utility.AccountDiscounMoney. When no items are in range
 * or the detail cannot be loaded, it sets the 判断结果 attribute of the 促销活动 node to "False".
 */
using System;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满M元且满N件减钱（按金额与数量同时累进）
    /// </summary>
    public class DisMoneyMNLowerLimitAddMN : IDiscounMoney, IQuomodoDetail
    {
        public DisMoneyMNLowerLimitAddMN()
        {
        }

        /// <summary>
        /// 折扣处理：减钱额乘以金额累进次数与数量累进次数中较小的一个
        /// </summary>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            ModelPreferentialQuomodoDetail objQuomodoDetail = new ModelPreferentialQuomodoDetail();
            ItemArea objItemArea = new ItemArea();
            string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            ItemData SelectItemArea = objItemArea.GetSelectItemArea(objItemData, objModelPreferentialQuomodo, vipPriceRule);
            objQuomodoDetail.IsVIPUser = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(SelectItemArea, objMdlDisInfo);
            objQuomodoDetail.ItemAllQuantity = SelectItemArea.QuantityTotal;

            // ItemAllMoney and ItemAllQuantity are already set before this check. An empty range
            // marks the promotion as not met.
            if (SelectItemArea.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }

            if (!QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objQuomodoDetail, objMdlDisInfo))
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }

            double DiscMoney = objQuomodoDetail.DiscMoney;
            double MLowerLimit = objQuomodoDetail.MLowerLimit;
            double NLowerLimit = objQuomodoDetail.NLowerLimit;
            double AddMoney = objQuomodoDetail.AddMoney;
            double AddQuantity = objQuomodoDetail.AddQuantity;
            double allMoney = Utility.FactSellMoneyTotal(SelectItemArea, objMdlDisInfo);
            double allQuantity = SelectItemArea.QuantityTotal;
            // A zero or negative step size would divide by zero or turn the step count around, so
            // the method returns without writing a judgement result.
            if (AddMoney <= 0 || AddQuantity <= 0)
            {
                return;
            }

            // The number of steps reached is the smaller of the whole money steps and the whole
            // quantity steps above the lower limits. Example, if INT keeps the integer part: money
            // 350, M 100, step 100 gives INT(2.5) = 2; quantity 5, N 2, step 2 gives INT(1.5) = 1;
            // the result is 1.
            double proportion = Utility.MIN(Utility.INT((allMoney - MLowerLimit) / AddMoney),
                Utility.INT((allQuantity - NLowerLimit) / AddQuantity));
            DiscMoney = DiscMoney * proportion;
            // Below a lower limit the step count can be zero or negative, and then no discount is
            // posted.
            if (DiscMoney <= 0)
            {
                return;
            }

            Utility.AccountDiscounMoney(ref objItemData, objMdlDisInfo,
                SelectItemArea, objModelPreferentialQuomodo, DiscMoney, objQuomodoDetail);
        }

        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo,
            ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            // Delegates to the shared Utility implementation that the IQuomodoDetail interface
            // requires.
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
    }
}
