/*
 * Computes a money discount for the "reach M, then a further discount for every extra M"
 * promotion. The sale rows in the promotion's range are picked first, and their real selling total
 * and quantity are loaded into a new detail model. Utility.QuomodoDetailOperate then fills in the
 * discount money, the lower limit and the step size. If any check fails, the promotion node's 判断结果
 * attribute is set to "False". Otherwise the step count is multiplied by the per-step discount,
 * and Utility.AccountDiscounMoney spreads the result over the sale data.
 */
using System;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// //满M达M送N金额折扣方式
    /// </summary>
    public class DisMoneyMNLowerLimitAddM : IDiscounMoney, IQuomodoDetail
    {
        #region 构造函数
        public DisMoneyMNLowerLimitAddM()
        {
        }
        #endregion

        #region Public方法
        /// <summary>
        /// 核算
        /// <param name="objMdlDisInfo"></param>
        /// <param name="objModelPreferentialQuomodo"></param>
        /// </summary>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
            ItemArea objItemArea = new ItemArea();
            ItemData objItemDataSelect = new ItemData();
            string strPanRule = Tools.GetStringColumnValue (objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            // Only the rows chosen under the promotion range and the VIP participation rule are
            // summed and checked, but the discount is later written back into the full
            // objItemData.
            objItemDataSelect = objItemArea.GetSelectItemArea(objItemData, objModelPreferentialQuomodo, strPanRule);
            bool boolVIPDiscountStatus = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objModelPreferentialQuomodoDetail.IsVIPUser = boolVIPDiscountStatus;
            objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objItemDataSelect, objMdlDisInfo);
            objModelPreferentialQuomodoDetail.ItemAllQuantity = objItemDataSelect.QuantityTotal;
            // An empty selection marks the promotion as not met. ItemAllMoney and ItemAllQuantity
            // are already set at this point, but nothing uses them.
            if (objItemDataSelect.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            double dblDiscMoney = 0.00;
            double dblMLowerLimit = 0.00;
              double dblAddMoney = 0.00;
            // The full sale data goes in, not the selection. On success the detail model holds
            // DiscMoney, MLowerLimit and AddMoney for the steps below.
            bool boolReady =QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
	           if (!boolReady)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return ;
            }
            dblDiscMoney = objModelPreferentialQuomodoDetail.DiscMoney;
            dblMLowerLimit = objModelPreferentialQuomodoDetail.MLowerLimit;
            dblAddMoney = objModelPreferentialQuomodoDetail.AddMoney;

            ModelItem objModelItem = new ModelItem();
            double dblQuantityTotal = objItemDataSelect.QuantityTotal;
            double dblFactSellMoney = Utility.FactSellMoneyTotal(objItemDataSelect, objMdlDisInfo);
            // A zero step size would divide by zero in the step formula. The method returns here
            // without writing any 判断结果.
            if(dblAddMoney.Equals (0.00))
            {
                return ;
            }
            // This gate runs on the selected rows' real selling total. If it fails, the promotion
            // is marked not met and no discount is applied.
            boolReady = Utility.DisMoneyFirstLevelCheck(objModelPreferentialQuomodoDetail, dblFactSellMoney);
            if (!boolReady)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            // The number of whole steps above the lower limit, times the per-step discount. For
            // example, a total of 230 with limit 100 and step 50 gives (230-100)/50 = 2.6, which
            // is passed through Utility.INT before being multiplied by DiscMoney.
            double  dblDiscMoneyResult = dblDiscMoney * Utility.INT( (dblFactSellMoney - dblMLowerLimit) / dblAddMoney);
            dblDiscMoney = dblDiscMoneyResult;
            // objItemData is passed by ref so the shared utility can update the caller's sale
            // rows. objItemDataSelect marks which rows take part.
            Utility.AccountDiscounMoney(ref objItemData, objMdlDisInfo, objItemDataSelect, objModelPreferentialQuomodo, dblDiscMoney, objModelPreferentialQuomodoDetail);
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
            // All strategy classes share this one Utility routine, which fills the detail model
            // through ref and reports whether a rule applies.
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
        #endregion
    }
}
