/*
 * Works out a stepped gift for the promotion. After selecting the qualifying rows, it splits the
 * money above the money lower limit and the quantity above the quantity lower limit into steps.
 * The configured gift quantity and gift amount are each scaled by both step counts, and each pair
 * is combined with Utility.MIN. In judging mode (是执行判断 true) it only writes "True" to 判断结果 when a
 * positive gift quantity results; otherwise it stores the scaled values in the detail object and
 * calls Utility.AccountLargess. An empty selection writes "False" in both modes, but failed
 * parameter loading writes it only in judging mode.
 */
using System;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满M减N（累进）
    /// </summary>
    public class LarMNLowerLimitAddMN : ILargess, IQuomodoDetail
    {
        /// <summary>
        /// 构造函数
        /// </summary>
        public LarMNLowerLimitAddMN()
        {
        }

        /// <summary>
        /// 赠品运算处理
        /// </summary>
        /// <param name="objItemData">小票商品数据</param>
        /// <param name="objMdlDisInfo">此次运算的所有结点属性情况</param>
        /// <param name="objMdlQuomodo">优惠方式的对象类</param>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo,
            ModelPreferentialQuomodo objMdlQuomodo)
        {
            //促销活动参与方式意图
            bool bolIsJudge = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            ModelPreferentialQuomodoDetail objQuomodoDetail = new ModelPreferentialQuomodoDetail();

            //特价后的商品区域计算和此商品参与方式的过滤商品判断
            ItemArea objItemArea = new ItemArea();
            ItemData SelectItemArea = new ItemData();
            
            string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));//VIP参与规则  “有折扣商品”为True，“无折扣商品”为False
            SelectItemArea = objItemArea.GetSelectItemArea(objItemData, objMdlQuomodo, vipPriceRule);
            bool bolIsCanVipDisc = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));//折扣状态
            objQuomodoDetail.IsVIPUser = bolIsCanVipDisc;//当前是否是VIP
            objQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(SelectItemArea, objMdlDisInfo);//参加该次优惠的商品（过滤之后的）总价
            objQuomodoDetail.ItemAllQuantity = SelectItemArea.QuantityTotal;//参加该次优惠的商品（过滤之后的）总数量


            //用于算商品价格
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(SelectItemArea, objMdlDisInfo);

            if (SelectItemArea.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动",
                    "判断结果", "False");//判断结果
                return;
            }

            double allMoney = 0;//(过滤后)商品的总价
            double allQuantity = 0;//(过滤后)商品数量的总和
            double MLowerLimit = 0;//优惠最低下限金额
            double NLowerLimit = 0;//优惠最低下限数量
            double AddMoney = 0;//优惠累计金额
            double AddQuantity = 0;//优惠累计数量
            double largessAddMoney = 0;//赠品的累计金额
            double largessQuanity = 0;//赠品的累计数量
            double sourcelargessAddMoney = 0;//赠品的累计金额
            double sourcelargessQuanity = 0;//赠品的累计数量

            //获得优惠方式具体的参数值
            bool returnIsOK = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objQuomodoDetail, objMdlDisInfo);//返回优惠方式的参数值
            // Unlike the empty-selection case above, the failure result is written only in judging
            // mode.
            if (!returnIsOK)
            {
                if (bolIsJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动",
                    "判断结果", "False");//判断结果
                }
                return;
            }

            // The per-step gift values stay in the source variables; the working copies below are
            // later overwritten with the scaled results.
            sourcelargessAddMoney = objQuomodoDetail.LargessAddMoney;//赠品的累计金额
            sourcelargessQuanity = objQuomodoDetail.LargessQuantity;//赠品的累计数量
            allMoney = Utility.FactSellMoneyTotal(SelectItemArea, objMdlDisInfo);
            allQuantity = SelectItemArea.QuantityTotal; //参与此次优惠的商品(过滤后的数量)总额
            MLowerLimit = objQuomodoDetail.MLowerLimit;//优惠最低下限金额 不一定存在
            NLowerLimit = objQuomodoDetail.NLowerLimit;//优惠最低下限数量 不一定存在
            AddMoney = objQuomodoDetail.AddMoney;//优惠累计金额 一定存在
            AddQuantity = objQuomodoDetail.AddQuantity;//优惠累计数量 一定存在

            largessAddMoney = sourcelargessAddMoney;//赠品的累计金额
            largessQuanity = sourcelargessQuanity;//赠品的累计数量
            // Both step sizes are divisors below, so any value of 0 or less ends the method here
            // without writing a judgement result.
            if (AddMoney <= 0)
            {
                return;
            }
            if (AddQuantity <= 0)
            {
                return;
            }

            // Example: money 350, money lower limit 50, step 100 gives 3 steps; quantity 5,
            // quantity lower limit 1, step 2 gives 2 steps; with a configured gift quantity of 1
            // the two candidates are 3 and 2.
            double dbMNLargessQuanity = largessQuanity * Utility.INT((allMoney - MLowerLimit) / AddMoney);//满减比例
            double dbNMLargessQuanity = largessQuanity * Utility.INT((allQuantity - NLowerLimit) / AddQuantity);//满减比例

            double dbMNLargessAddMoney = largessAddMoney * Utility.INT((allMoney - MLowerLimit) / AddMoney);
            double dbNMLargessAddMoney = largessAddMoney * Utility.INT((allQuantity - NLowerLimit) / AddQuantity);

            // The money-based and quantity-based candidates are reduced to one value with
            // Utility.MIN, separately for gift quantity and gift amount.
            double minMLargessQuanity = Utility.MIN(dbMNLargessQuanity, dbNMLargessQuanity);
            double minMLargessAddMoney = Utility.MIN(dbMNLargessAddMoney, dbNMLargessAddMoney);

            largessQuanity = minMLargessQuanity;
            largessAddMoney = minMLargessAddMoney;

            // Only the scaled gift quantity is tested, so a positive quantity with a zero amount
            // still continues.
            if (largessQuanity <= 0)
            {
                return;
            }

            if (bolIsJudge)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动",
                "判断结果", "True");//判断结果
            }
            else
            {
                // The detail object now carries the scaled totals instead of the per-step values,
                // and AccountLargess reads it together with the selected rows.
                objQuomodoDetail.LargessQuantity = largessQuanity;
                objQuomodoDetail.LargessAddMoney = largessAddMoney;
                Utility.AccountLargess(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objQuomodoDetail, SelectItemArea);
			}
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
