/*
 * Computes a largess rule whose grant scales with the spend above a lower limit, and defines a
 * creator that caches one LarMLowerLimit. AccountOperate selects eligible items and checks the
 * rule through Utility.QuomodoDetailOperate. It then multiplies the configured largess quantity
 * and amount by the number of AddMoney steps above MLowerLimit and passes the scaled detail to
 * Utility.AccountLargess. In judge mode it stops after recording the 判断结果 attribute instead of
 * granting anything.
 */
using System;
using UFIDA.Retail.Business.Common;

using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// MN买返优惠券
    /// 达到满N元外，每满M元外，返优惠券
    /// </summary>
    public class LarMNLowerLimitAddM : ILargess, IQuomodoDetail
    {
        #region 构造函数

        public LarMNLowerLimitAddM()
        {
        }

        #endregion

        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            bool isNoExecByJudged = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));//不执行部分判断
            ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
            ItemArea IArea = new ItemArea();
            ItemData objSelectItemArea = new ItemData();
            string VIPJoinType = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            objSelectItemArea = IArea.GetSelectItemArea(objItemData, objMdlQuomodo, VIPJoinType);
            bool isVIPUser = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objModelPreferentialQuomodoDetail.IsVIPUser = isVIPUser;
            objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objSelectItemArea, objMdlDisInfo);
            objModelPreferentialQuomodoDetail.ItemAllQuantity = objSelectItemArea.QuantityTotal;
            // This is stored on objItemData before the empty-selection check, so it is written
            // even when nothing qualifies.
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objSelectItemArea, objMdlDisInfo);
            if (objSelectItemArea.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }

            double itemAllMoney = 0, fMLowerLimit = 0, fAddMoney = 0, fiMaxLargessMoney = 0, fLargessQuantity = 0;

            bool isExec = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
            if (!isExec)
            {
                //用于零售单价折更新判断结果
                if (isNoExecByJudged)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }

            fiMaxLargessMoney = objModelPreferentialQuomodoDetail.LargessAddMoney;
            fLargessQuantity = objModelPreferentialQuomodoDetail.LargessQuantity;
            itemAllMoney = Utility.FactSellMoneyTotal(objSelectItemArea, objMdlDisInfo);
            fMLowerLimit = objModelPreferentialQuomodoDetail.MLowerLimit;
            fAddMoney = objModelPreferentialQuomodoDetail.AddMoney;

            // A zero step would divide by zero in the scaling below, so the rule grants nothing.
            if (fAddMoney.Equals(0))
            {
                return;
            }

            // Both values are multiplied by Utility.INT of the number of AddMoney steps above
            // MLowerLimit. For example, spend 250 with MLowerLimit 100 and AddMoney 50 gives
            // (250-100)/50 = 3, so LargessQuantity 1 becomes 3 and LargessAddMoney 20 becomes 60.
            double fLargessQuantityNew = (double)fLargessQuantity * Utility.INT(((double)itemAllMoney - fMLowerLimit) / fAddMoney);
            double fiMaxLargessMoneyNew = (double)fiMaxLargessMoney * Utility.INT(((double)itemAllMoney - fMLowerLimit) / fAddMoney);
            fLargessQuantity = fLargessQuantityNew;
            fiMaxLargessMoney = fiMaxLargessMoneyNew;

            // With a positive LargessQuantity, spend at or below MLowerLimit yields no positive
            // count, so nothing is granted and 判断结果 is left as it is.
            if (!(fLargessQuantity > 0))
            {
                return;
            }

            // Judge mode reports success here and skips AccountLargess, so no largess is written.
            if (isNoExecByJudged)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }

            // The scaled values replace the configured per-step ones before the detail is passed
            // on.
            objModelPreferentialQuomodoDetail.LargessQuantity = fLargessQuantity;
            objModelPreferentialQuomodoDetail.LargessAddMoney = fiMaxLargessMoney;

            Utility.AccountLargess(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objModelPreferentialQuomodoDetail, objSelectItemArea);
        }

        public bool QuomodoDetailOperate(
            ItemData itemData,
            ModelPreferentialQuomodo objModelPreferentialQuomodo,
            ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
    }

    /// <summary>
    /// Returns one cached LarMLowerLimit per creator, matching the exact type in the inherited
    /// largesses list.
    /// </summary>
    public class LarMLowerLimitCreate : ILargessCreate
    {
        public LarMLowerLimitCreate() { }

        public override ILargess CreateLargess()
        {
            foreach (ILargess item in largesses)
            {
                if (item.GetType() == typeof(LarMLowerLimit))
                {
                    return item;
                }
            }
            ILargess largessLarMLowerLimit = new LarMLowerLimit();
            largesses.Add(largessLarMLowerLimit);
            return largessLarMLowerLimit;
        }
    }

}
