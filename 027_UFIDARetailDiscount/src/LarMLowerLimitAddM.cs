/*
 * Progressive money-threshold gift: the sale lines in the promotion's scope are totalled. The
 * number of whole AddMoney steps above MLowerLimit then multiplies the configured gift quantity
 * and gift add-money. In judge-only mode (是执行判断) the method only records whether the promotion
 * applies in 判断结果. Otherwise it hands the scaled detail to Utility.AccountLargess.
 */
using System;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满M元赠品，每增加M元再赠（累进）
    /// </summary>
    public class LarMLowerLimitAddM : ILargess, IQuomodoDetail
    {
        public LarMLowerLimitAddM()
        {
        }

        /// <summary>
        /// 赠品数量与加钱额按满额之上的整步数放大
        /// </summary>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            bool isExecute = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
            ItemArea itemAreaTemp = new ItemArea();
            string strVipSharePolicy = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            // The scoped lines are a separate ItemData built by GetSelectItemArea using the VIP
            // participation rule. The totals below come from this subset, not from the whole bill.
            ItemData itemDataTepm = itemAreaTemp.GetSelectItemArea(objItemData, objMdlQuomodo, strVipSharePolicy);
            objModelPreferentialQuomodoDetail.IsVIPUser = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(itemDataTepm, objMdlDisInfo);
            objModelPreferentialQuomodoDetail.ItemAllQuantity = itemDataTepm.QuantityTotal;
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(itemDataTepm, objMdlDisInfo);
            // An empty scope records False in both modes. A failed detail lookup below records
            // False only in judge mode.
            if (itemDataTepm.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            if (!QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo))
            {
                if (isExecute)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }
            double MLowerLimit = objModelPreferentialQuomodoDetail.MLowerLimit;
            double AddMoney = objModelPreferentialQuomodoDetail.AddMoney;
            double AllMoney = Utility.FactSellMoneyTotal(itemDataTepm, objMdlDisInfo);
            // A zero step size ends the method without writing any result, which also avoids
            // dividing by zero in the step count.
            if (AddMoney.Equals(0))
            {
                return;
            }
            // The steps are counted above the threshold, not from zero. For example, total 300,
            // MLowerLimit 100 and AddMoney 100 give 2 steps, so a configured gift quantity of 1
            // becomes 2. A total of exactly 100 gives 0 steps and no gift.
            double steps = Utility.INT((AllMoney - MLowerLimit) / AddMoney);
            double LargessQuantity = objModelPreferentialQuomodoDetail.LargessQuantity * steps;
            double LargessAddMoney = objModelPreferentialQuomodoDetail.LargessAddMoney * steps;
            // A total below the threshold makes the steps negative, and a zero or negative gift
            // quantity ends the method here. In judge mode this leaves 判断结果 untouched.
            if (!(LargessQuantity > 0))
            {
                return;
            }
            if (isExecute)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }
            // The detail object is overwritten with the scaled values only in apply mode, just
            // before AccountLargess reads them.
            objModelPreferentialQuomodoDetail.LargessQuantity = LargessQuantity;
            objModelPreferentialQuomodoDetail.LargessAddMoney = LargessAddMoney;
            Utility.AccountLargess(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objModelPreferentialQuomodoDetail, itemDataTepm);
        }

        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
        }
    }
}
