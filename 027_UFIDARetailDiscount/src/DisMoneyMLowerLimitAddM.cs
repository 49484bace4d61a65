/*
 * Computes a money discount for a promotion rule in which every full step of AddMoney above the
 * lower limit MLowerLimit earns DiscMoney. AccountOperate picks the qualifying lines with
 * ItemArea.GetSelectItemArea and totals their actual sell money. It then loads the rule's figures
 * through QuomodoDetailOperate, which hands off to Utility.QuomodoDetailOperate, and checks them
 * with Utility.DisMoneyFirstLevelCheck. Finally it passes the scaled amount to
 * Utility.AccountDiscounMoney, which spreads it over the bill. Most failed checks write "False" to
 * the promotion node's "判断结果" attribute so the caller can see the rule did not apply.
 */
namespace UFIDA.Retail.Discount
{
	using System;
	using UFIDA.Retail.Common;
	/// <summary>
	/// Description of DisMoneyMLowerLimitAddM.
	/// </summary>
	public class DisMoneyMLowerLimitAddM : IDiscounMoney, IQuomodoDetail
	{
		public DisMoneyMLowerLimitAddM()
		{
		}

		#region 计算方式
        /// <summary>
        /// 指定单品方式的商品操作方式
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <param name="objModelPreferentialQuomodo"></param>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {

            ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
            // 商品选择子程序
            ItemArea itemAreaTemp = new ItemArea();
            ItemData itemDataTepm = new ItemData();
            // The VIP participation rule is passed to the item selection, so it affects which
            // lines count toward the total.
            string strVipSharePolicy = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            itemDataTepm = itemAreaTemp.GetSelectItemArea(objItemData, objModelPreferentialQuomodo, strVipSharePolicy );
            bool isVIPUser = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            //促销活动数据结构添加VIP的相关属性
            objModelPreferentialQuomodoDetail.IsVIPUser = isVIPUser;
            // ItemAllMoney and ItemAllQuantity are filled before the empty check, because
            // QuomodoDetailOperate reads them from the same detail object.
            objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(itemDataTepm, objMdlDisInfo);
            objModelPreferentialQuomodoDetail.ItemAllQuantity = itemDataTepm.QuantityTotal;
            // No qualifying lines means the rule cannot fire, so the result is marked False before
            // any rule figures are loaded.
            if (itemDataTepm.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            //折扣的金额
            double DiscMoney = 0;
            double MLowerLimit = 0;
            double AddMoney = 0;
            // 载入计算处方细节 
            bool is_QuomodoDetailOperate_Success = QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
            if (is_QuomodoDetailOperate_Success == false)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            DiscMoney = objModelPreferentialQuomodoDetail.DiscMoney;
            MLowerLimit = objModelPreferentialQuomodoDetail.MLowerLimit;
            AddMoney = objModelPreferentialQuomodoDetail.AddMoney;

            double allMoney = Utility.FactSellMoneyTotal(itemDataTepm, objMdlDisInfo);
            // A zero step would make the division below meaningless. This exit leaves "判断结果"
            // unchanged, unlike the other failure exits.
            if (AddMoney == 0)
            {
                return;
            }
            // The first-level check compares the selected lines' money against the rule's figures
            // held in the detail object.
            if(!(Utility.DisMoneyFirstLevelCheck(objModelPreferentialQuomodoDetail, allMoney)))
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            // The number of whole steps above the limit multiplies the per-step discount. Example:
            // with DiscMoney 10, MLowerLimit 100, AddMoney 50 and allMoney 230, the quotient is
            // (230-100)/50 = 2.6, and the discount is 10 times INT(2.6).
            double formula3AccountMoney = DiscMoney * Utility.INT((allMoney - MLowerLimit) / AddMoney);//根据计算方式进行计算
            DiscMoney = formula3AccountMoney;

            // objItemData is passed by ref so the discount is written onto the bill's lines, while
            // itemDataTepm tells which lines share it.
            Utility.AccountDiscounMoney(ref objItemData, objMdlDisInfo, itemDataTepm, objModelPreferentialQuomodo, DiscMoney, objModelPreferentialQuomodoDetail);
        }
		#endregion

		#region QuomodoDetailOperate
		/// <summary>
		/// 计算方式的处理方式
		/// </summary>
		/// <param name="itemData"></param>
		/// <param name="objModelPreferentialQuomodo"></param>
		/// <param name="objModelPreferentialQuomodoDetaill"></param>
		/// <param name="objMdlDisInfo"></param>
		/// <returns></returns>
        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
		#endregion
	}
}
