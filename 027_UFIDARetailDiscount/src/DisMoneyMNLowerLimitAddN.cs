/*
 * Applies a stepped money discount to the receipt. It selects the rows the promotion covers and
 * splits the quantity above the lower limit into steps of AddQuantity. It multiplies the
 * configured discount by the step count and lets Utility.AccountDiscounMoney spread the result
 * over the selected rows. An empty selection or failed parameter loading writes "False" to the
 * promotion node's 判断结果 attribute. The other early exits leave that attribute as it was.
 */
using System;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满M折扣N（累进）
    /// </summary>
    public class DisMoneyMNLowerLimitAddN : IDiscounMoney, IQuomodoDetail
    {
        /// <summary>
        /// 构造函数
        /// </summary>
        public DisMoneyMNLowerLimitAddN()
        {

        }

        /// <summary>
        /// 折扣处理
        /// </summary>
        /// <param name="objItemData">小票商品数据</param>
        /// <param name="objMdlDisInfo">此次运算的所有结点属性情况</param>
        /// <param name="objModelPreferentialQuomodo">优惠方式的对象类</param>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            ModelPreferentialQuomodoDetail objQuomodoDetail = new ModelPreferentialQuomodoDetail();

            //特价后的商品区域计算和此商品参与方式的过滤商品判断
            ItemArea objItemArea = new ItemArea();
            ItemData SelectItemArea = new ItemData();

            string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));//VIP参与规则  “有折扣商品”为True，“无折扣商品”为False
            // ItemArea builds a filtered copy of the receipt, so objItemData is only written to by
            // AccountDiscounMoney at the end; the VIP rule travels along so price resets for VIP
            // rows happen on the copy.
            SelectItemArea = objItemArea.GetSelectItemArea(objItemData, objModelPreferentialQuomodo, vipPriceRule);
            bool bolIsCanVipDisc = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));//折扣状态
            objQuomodoDetail.IsVIPUser = bolIsCanVipDisc;//当前是否是VIP
            // These totals and the VIP flag ride in objQuomodoDetail into both
            // QuomodoDetailOperate and AccountDiscounMoney.
            objQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(SelectItemArea, objMdlDisInfo);//参加该次优惠的商品的总价
            objQuomodoDetail.ItemAllQuantity = SelectItemArea.QuantityTotal;//参加该次优惠的商品的总数量

            if (SelectItemArea.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动",
                    "判断结果", "False");//判断结果
                return;
            }

            double NLowerLimit = 0;//优惠最低下限数量
            
            //获得优惠方式具体的参数值
            bool returnIsOK = QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objQuomodoDetail, objMdlDisInfo);//返回优惠方式的参数值
            if (!returnIsOK)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动",
                    "判断结果", "False");//判断结果
                return;
            }

            double DiscMoneyQuanity = objQuomodoDetail.DiscMoney;//折扣金额(或折扣数量) 不一定存在
            NLowerLimit = objQuomodoDetail.NLowerLimit;//优惠最低下限数量 不一定存在
            double AddQuantity = objQuomodoDetail.AddQuantity;//优惠累计数量 一定存在

            double qtyOut = SelectItemArea.QuantityTotal;
            double activityMoney = Utility.FactSellMoneyTotal(SelectItemArea, objMdlDisInfo);//此次活动的商品金额总和
            // AddQuantity is the divisor below, so zero ends the method here without writing a
            // judgement result.
            if (AddQuantity.Equals(0))
            {
                return;
            }

            // Example: 8 units, lower limit 2, step 3 gives (8 - 2) / 3 = 2 steps, so a configured
            // discount of 5 becomes 10.
            double proportion = Utility.INT((qtyOut - NLowerLimit) / AddQuantity);//比例
            DiscMoneyQuanity = DiscMoneyQuanity * proportion;

            // Below the lower limit the step count is negative, so a positive discount turns
            // negative and nothing is applied; a zero discount also stops here, again with no
            // judgement result written.
            if (DiscMoneyQuanity <= 0)
            {
                return;
            }

            // Only a positive total discount reaches this call.
            Utility.AccountDiscounMoney(ref objItemData, objMdlDisInfo,
                SelectItemArea, objModelPreferentialQuomodo, DiscMoneyQuanity, objQuomodoDetail);//折扣金额
        }


        /// <summary>
        /// 优惠方式具体的参数值处理
        /// </summary>
        /// <param name="itemData">小票商品数据</param>
        /// <param name="objModelPreferentialQuomodo">优惠方式对象</param>
        /// <param name="objModelPreferentialQuomodoDetaill">优惠方式具体的参数值</param>
        /// <returns></returns>
        public bool QuomodoDetailOperate(ItemData itemData,
            ModelPreferentialQuomodo objModelPreferentialQuomodo,
            ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            bool returnValue = Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);

            return returnValue;
        }
    }
}
