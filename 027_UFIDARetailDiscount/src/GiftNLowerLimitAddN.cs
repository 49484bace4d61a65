/*
 * Works out the gift-token reward for a buy-N promotion tier. AccountOperate narrows the cart to
 * the promotion's item range and records the totals on a new detail object. QuomodoDetailOperate
 * then fills that detail from the promotion data. AccountOperate scales the per-step token
 * quantity and money by how many steps the selected quantity goes past the N lower limit. In judge
 * mode it only writes the "判断结果" attribute; otherwise it writes the scaled values back onto the
 * detail and passes everything to Utility.AccountGiftToken.
 */
using System;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 买N满N赠送
    /// </summary>
    public class GiftNLowerLimitAddN : IGiftToken, IQuomodoDetail
    {
        public GiftNLowerLimitAddN()
        {
        }
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            #region 获得节点的属性
            // This is read first. When it is true, the method only decides eligibility and writes
            // "判断结果"; it never applies tokens.
            bool isJudge = Common.Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            #endregion

            #region 创建最优优惠方式的细节
            ModelPreferentialQuomodoDetail objMdlQuomodoDetail = new ModelPreferentialQuomodoDetail();
            //读取入口条件的【商品范围】
            ItemArea areaTemp = new ItemArea();
            ItemData itemDataTemp = new ItemData();
            string memberJoinStatus = Common.Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            // The empty ItemData created above is replaced by the items inside the promotion's
            // range, filtered by the VIP participation rule. Every total below comes from this
            // subset, not from the whole cart.
            itemDataTemp = areaTemp.GetSelectItemArea(objItemData,objMdlQuomodo,memberJoinStatus);            
            //读取该促销活动是否进行了VIP用户的折扣
            bool blIsVipUser = Common.Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objMdlQuomodoDetail.IsVIPUser = blIsVipUser;

            //满减促销确定入口条件的金额
            objMdlQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(itemDataTemp,objMdlDisInfo);
            //满减促销确定入口条件的数量
            objMdlQuomodoDetail.ItemAllQuantity = itemDataTemp.QuantityTotal;

            //选中商品金额
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(itemDataTemp, objMdlDisInfo);

            // An empty selection sets the result to False whether or not judging is on. By this
            // point the totals have already been written to the detail and to objItemData.
            if ( itemDataTemp.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            #endregion

            #region 计算最优优惠方式
            double flotAddQuantity = 0;
            double flotAddMoney = 0;
            double dbM = 0;
            double dbN = 0;
            double dbAlw = 0;

            // Passes the detail by ref into Utility. The GiftTokenQuantity, GiftTokenAddMoney,
            // NLowerLimit and AddQuantity read next are whatever that call leaves on the detail.
            // IsVIPUser was set on the detail before this call.
            bool isExist = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objMdlQuomodoDetail,objMdlDisInfo);

            if (!isExist)
            {
                if (isJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }
            flotAddQuantity = objMdlQuomodoDetail.GiftTokenQuantity;
            flotAddMoney = objMdlQuomodoDetail.GiftTokenAddMoney;            
            dbN = objMdlQuomodoDetail.NLowerLimit;
            dbM = objMdlQuomodoDetail.AddQuantity;
            dbAlw = itemDataTemp.QuantityTotal;
            // A zero step quantity ends the method before the division below, and no judge result
            // is written.
            if (dbM.Equals(0)) { return; }

            // Counts the steps past the lower limit. With 10 items selected, N = 4 and a step of
            // 3, INT receives 2. If it returns 2 and the per-step quantity is 1, two tokens are
            // granted, and the money scales by the same factor.
            double flot_Num = flotAddQuantity * Utility.INT((dbAlw - dbN) / dbM);
            double flot_Money = flotAddMoney * Utility.INT((dbAlw - dbN) / dbM);

            flotAddQuantity = flot_Num;
            flotAddMoney = flot_Money;

            // Nothing is granted when the product is zero or negative, for example when the
            // selected quantity is below N. No judge result is written on this path either.
            if (!( flotAddQuantity > 0))
            {
                return;
            }

            // In judge mode a positive grant is only reported as True and is not applied.
            if (isJudge)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }
            // The per-step values are replaced by the scaled totals, so from here on the detail
            // holds totals rather than per-step amounts.
            objMdlQuomodoDetail.GiftTokenQuantity = flotAddQuantity;
            objMdlQuomodoDetail.GiftTokenAddMoney = flotAddMoney;
            Utility.AccountGiftToken(ref objItemData, 
                ref objMdlDisInfo, objMdlQuomodo, objMdlQuomodoDetail,itemDataTemp);

            #endregion
        }

        /// <summary>
        /// 最优优惠方式的细节表的具体作业构成
        /// </summary>
        public bool QuomodoDetailOperate(
               ItemData itemData,
               ModelPreferentialQuomodo objModelPreferentialQuomodo,
            ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill,
            ModelDiscountInfo objMdlDisInfo)
        {
            // The ref parameter lets values set inside Utility reach the caller's detail object.
            return
                Utility.QuomodoDetailOperate(
               itemData,
               objModelPreferentialQuomodo,
            ref objModelPreferentialQuomodoDetaill,
            objMdlDisInfo);
        }
    }
}
