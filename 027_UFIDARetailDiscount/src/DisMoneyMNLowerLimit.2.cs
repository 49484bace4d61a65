/*
 * Computes a money-off discount for one promotion rule and applies it to the rule's share of the
 * basket. AccountOperate narrows the basket to the rule's item area and fills a detail object with
 * the VIP flag and that area's money and quantity totals. Utility.QuomodoDetailOperate then
 * decides whether the rule is met and sets the amount. Utility.AccountDiscounMoney applies the
 * amount. A failed check is reported by writing False into the '判断结果' attribute of the '促销活动'
 * node.
 */
using System;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    #region DisMoneyMNLowerLimit
    /// <summary> 
    /// 当满M、以上数量、单品金额（含条件）和
    /// 当满M、以上数量、整单金额（含条件）和
    /// 当满M、以上数量、单品金额（含条件）最佳
    /// 当满M件、以上数量、整单金额（含条件）最佳
    /// 类
    /// </summary> 
    public class DisMoneyMNLowerLimit:IDiscounMoney,IQuomodoDetail
    {
        public DisMoneyMNLowerLimit()
        { 
        }
        #region 接口成员
        /// <summary>
        /// 计算折扣额
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <param name="objModelPreferentialQuomodo"></param>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            // When this flag is set, a failed rule check is reported as False below; when it is
            // not set, that failure returns without writing anything.
            bool bitIsOK = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill = new ModelPreferentialQuomodoDetail();
            ItemArea objItemArea = new ItemArea();
            ItemData itemData = new ItemData();
            string vipRuleMode = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            // The narrowed rows in itemData feed the totals and the final step. The full basket,
            // objItemData, is the one passed by ref to the final step.
            itemData = objItemArea.GetSelectItemArea(objItemData, objModelPreferentialQuomodo, vipRuleMode);

            #region 获取VIP卡的折扣状态
            bool isVIPUser = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objModelPreferentialQuomodoDetaill.IsVIPUser = isVIPUser;
            #endregion

            objModelPreferentialQuomodoDetaill.ItemAllMoney = Utility.FactSellMoneyTotal(itemData, objMdlDisInfo);
            objModelPreferentialQuomodoDetaill.ItemAllQuantity = itemData.QuantityTotal;

            // An empty rule area is reported as False whatever the flag says. This happens after
            // the totals have already been stored on the detail.
            if (itemData.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }

            double dblDiscMoney = 0;
            // The check is given the full basket rather than the narrowed rows, together with the
            // detail whose totals were set above.
            bool bitIsOKDiscMoney = QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
            if (!bitIsOKDiscMoney)
            {
                if (bitIsOK)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }
            dblDiscMoney = objModelPreferentialQuomodoDetaill.DiscMoney;
            // The amount is read from the detail object the check received by ref.
            Utility.AccountDiscounMoney(ref objItemData, objMdlDisInfo, itemData, objModelPreferentialQuomodo, dblDiscMoney, objModelPreferentialQuomodoDetaill); ;
        }


        /// <summary>
        /// 计算折扣额
        /// </summary>
        /// <param name="itemData"></param>
        /// <param name="objModelPreferentialQuomodo"></param>
        /// <param name="objModelPreferentialQuomodoDetaill"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            // Delegates directly to Utility.QuomodoDetailOperate. The detail is passed by ref, so
            // the caller may get back a different object.
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
        #endregion
    }
    #endregion
}
