/*
 * Grants gifts for a scheme that gives a set gift quantity, with an optional added charge, for
 * every further N items bought beyond a lower limit. It selects the in-range lines and lets
 * Utility.QuomodoDetailOperate fill the per-step gift quantity, added money, lower limit and step
 * size. It scales the first two by the number of whole steps reached. Then it either reports True
 * for a judge-only run or hands the scaled values to Utility.AccountLargess.
 */
using System;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 买满下限后每增加N件赠送赠品（可加价）
    /// </summary>
    public class LarMNLowerLimitAddN : ILargess, IQuomodoDetail
    {

        public LarMNLowerLimitAddN()
        {
        }

        #region ILargess 成员

        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            //执行促销判断
            bool blnIsJudge = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));

            ModelPreferentialQuomodoDetail objMdlQuomodoDetail = new ModelPreferentialQuomodoDetail();

            ItemArea objItemArea = new ItemArea();

            ItemData objMdlTmpItemData = new ItemData();
            string strExtAttri = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            objMdlTmpItemData = objItemArea.GetSelectItemArea(objItemData, objMdlQuomodo, strExtAttri);

            //得到该活动实际销售金额总和
            bool isvipuser = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objMdlQuomodoDetail.IsVIPUser = isvipuser;

            objMdlQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objMdlTmpItemData, objMdlDisInfo);
            objMdlQuomodoDetail.ItemAllQuantity = objMdlTmpItemData.QuantityTotal;
            //赠品活动在计算优惠时需要用到原来的计算模式
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objMdlTmpItemData, objMdlDisInfo);

            if (objMdlTmpItemData.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }

            // 将优惠方案进行优惠计算。 该过程将置对应商品的赠品数
            double dblAllQuantity = 0;
            double dblNLowerLimit = 0;
            double dblAddQuantity = 0;
            double dblLargessAddMoney = 0;
            double dblAllLargessQuantity = 0;
            bool blnQuomodoDetailOperate = this.QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objMdlQuomodoDetail, objMdlDisInfo);
            if (!blnQuomodoDetailOperate)
            {
                if (blnIsJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }

            dblLargessAddMoney = objMdlQuomodoDetail.LargessAddMoney;
            dblAllLargessQuantity = objMdlQuomodoDetail.LargessQuantity;
            // The quantity counts only the selected in-range lines, the same total stored in
            // ItemAllQuantity.
            dblAllQuantity = objMdlTmpItemData.QuantityTotal;
            dblNLowerLimit = objMdlQuomodoDetail.NLowerLimit;
            dblAddQuantity = objMdlQuomodoDetail.AddQuantity;

            //去最小整除倍数
            if (dblAddQuantity <= 0)
            {
                // A zero or negative step size ends the run with no result written, which also
                // keeps the division below from using zero.
                return;
            }
            // Steps = INT((total − lower limit) / step). Example: 10 items, lower limit 4 and step
            // 3 give 2 steps, so a per-step gift quantity of 1 becomes 2 and an added money of 5
            // becomes 10. Below the limit the difference is negative, so for a positive per-step
            // quantity the product is not positive.
            double dblTmpLargessQuantity = dblAllLargessQuantity * Utility.INT((dblAllQuantity - dblNLowerLimit) / dblAddQuantity); //归整
            double dblTmpLargessAddMoney = dblLargessAddMoney * Utility.INT((dblAllQuantity - dblNLowerLimit) / dblAddQuantity);  //归整

            dblAllLargessQuantity = dblTmpLargessQuantity;
            dblLargessAddMoney = dblTmpLargessAddMoney;
            // No gift earned returns without writing a judge result.
            if (dblAllLargessQuantity <= 0)
            {
                return;
            }

            if (blnIsJudge)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }

            // The scaled totals replace the per-step values in the detail object that
            // AccountLargess reads.
            objMdlQuomodoDetail.LargessQuantity = dblAllLargessQuantity;
            objMdlQuomodoDetail.LargessAddMoney = dblLargessAddMoney;

            Utility.AccountLargess(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objMdlQuomodoDetail, objMdlTmpItemData);
        }

        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
        }

        #endregion
    }
}
