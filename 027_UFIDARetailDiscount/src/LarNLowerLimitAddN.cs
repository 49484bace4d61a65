/*
 * Works out the gifts for a promotion rule in which every full AddQuantity above the standard
 * quantity NLowerLimit earns LargessQuantity units plus LargessAddMoney. AccountOperate selects
 * the qualifying lines and records their totals, then loads the rule figures through
 * QuomodoDetailOperate, which hands off to Utility.QuomodoDetailOperate. It then scales the gift
 * by the number of whole steps. In check mode ("是执行判断") it only writes "True" to "判断结果". Otherwise
 * it stores the scaled values on the detail object and has Utility.AccountLargess add the gifts to
 * the bill.
 */
namespace UFIDA.Retail.Discount
{
	using System;
	using UFIDA.Retail.Common;
	/// <summary>
	/// Description of LarNLowerLimitAddN.
	/// </summary>
	public class LarNLowerLimitAddN : ILargess, IQuomodoDetail
	{
		public LarNLowerLimitAddN()
		{
		}
        #region 标准数量
        /// <summary> 
        /// 标准数量
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <param name="objMdlQuomodo"></param>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            // In check mode the method only reports whether the rule fires and changes no lines.
            bool isExecute = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
            ItemArea itemAreaTemp = new ItemArea();
            ItemData itemDataTepm = new ItemData();
            string strVipSharePolicy = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            itemDataTepm = itemAreaTemp.GetSelectItemArea(objItemData, objMdlQuomodo, strVipSharePolicy);
            bool isVIPUser = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            //促销活动数据结构添加VIP的相关属性
            objModelPreferentialQuomodoDetail.IsVIPUser = isVIPUser;
            objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(itemDataTepm, objMdlDisInfo);
            objModelPreferentialQuomodoDetail.ItemAllQuantity = itemDataTepm.QuantityTotal;
            // The selected lines' money is stored on the bill before the empty check, so it is
            // updated even when nothing qualifies.
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(itemDataTepm, objMdlDisInfo);
            if (itemDataTepm.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            double LargessQuantity = 0;//赠送的数量
            double LargessAddMoney = 0;//馈赠的金额
            double NLowerLimit = 0;//标准数量
            double AddQuantity = 0;//增加的计量单位
            double AllQuantity = 0;//选择商品的总数量
            // The full bill is passed, and the selected subset's totals reach the loader through
            // the detail object.
            bool is_QuomodoDetailOperate_Success = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
            if (!is_QuomodoDetailOperate_Success)
            {
                // A failed load marks the result False only in check mode; otherwise the method
                // just stops.
                if (isExecute)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }
            LargessQuantity = objModelPreferentialQuomodoDetail.LargessQuantity;
            LargessAddMoney = objModelPreferentialQuomodoDetail.LargessAddMoney;
            NLowerLimit = objModelPreferentialQuomodoDetail.NLowerLimit;
            AddQuantity = objModelPreferentialQuomodoDetail.AddQuantity;
            AllQuantity = itemDataTepm.QuantityTotal;
            // A zero step would make the division below meaningless, so the rule simply does not
            // apply.
            if (AddQuantity.Equals(0))
            {
                return;
            }
            // Quantity and money share the same step count. Example: AllQuantity 8, NLowerLimit 3,
            // AddQuantity 2 and LargessQuantity 1 give (8-3)/2 = 2.5, so the gift is 1 times
            // INT(2.5).
            double formula1LargessQuantity = LargessQuantity * Utility.INT(((AllQuantity - NLowerLimit) / AddQuantity));//根据计算方式进行计算
            double formula1LargessAddMoney = LargessAddMoney * Utility.INT(((AllQuantity - NLowerLimit) / AddQuantity));//根据计算方式进行计算
            LargessQuantity = formula1LargessQuantity;
            LargessAddMoney = formula1LargessAddMoney;

            // No positive gift means nothing to give, and even in check mode the result is left
            // unchanged.
            if (!(LargessQuantity > 0))
            {
                return;
            }
            if (isExecute)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }
            // AccountLargess reads the scaled gift from the detail object, so the values are
            // written back before the call.
            objModelPreferentialQuomodoDetail.LargessQuantity = LargessQuantity;
            objModelPreferentialQuomodoDetail.LargessAddMoney = LargessAddMoney;
            Utility.AccountLargess(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objModelPreferentialQuomodoDetail, itemDataTepm);
        }
        #endregion

        #region QuomodoDetailOperate
        /// <summary>
        /// 计算方式的处理方式
        /// </summary>
        /// <param name="itemData"></param>
        /// <param name="objModelPreferentialQuomodo"></param>
        /// <param name="objModelPreferentialQuomodoDetail"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
        }
        #endregion
    }
}
