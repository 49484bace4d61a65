/*
 * Applies a money-off promotion to a sale. It picks the lines inside the scheme's item range,
 * fills a fresh scheme-detail object with their VIP state, selling-money total and quantity total,
 * and lets Utility.QuomodoDetailOperate decide whether the scheme applies and set DiscMoney. It
 * then hands that amount to Utility.AccountDiscounMoney. Failures are reported through the "判断结果"
 * attribute of the discount info.
 */
using System;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 买超M，金额一口价 
    /// </summary>
    public class DisMoneyMLowerLimit : IDiscounMoney, IQuomodoDetail
    {
        /// <summary>
        /// 实现对象价格函数基类的公共接口
        /// </summary>
        /// <param name="objItemData">实际操作对象对象数据集合</param>
        /// <param name="objMdlDisInfo">优惠信息</param>
        /// <param name="objModelPreferentialQuomodo">优惠方案</param>
        /// <returns>无返回值</returns>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {

            //执行促销判断
            bool blnIsJudge = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));


            ModelPreferentialQuomodoDetail objMdlQuomodoDetail = new ModelPreferentialQuomodoDetail();

            ItemArea objItemArea = new ItemArea();

            ItemData objMdlTmpItemData = new ItemData();
            string strExtAttri = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            // The selection is a separate ItemData holding only the lines that fall inside this
            // scheme's range under the VIP participation rule; the totals below come from it, not
            // from the whole sale.
            objMdlTmpItemData = objItemArea.GetSelectItemArea(objItemData, objModelPreferentialQuomodo, strExtAttri);

            //得到该活动实际销售金额总和
            bool isvipuser = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objMdlQuomodoDetail.IsVIPUser = isvipuser;
            objMdlQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objMdlTmpItemData, objMdlDisInfo);
            objMdlQuomodoDetail.ItemAllQuantity = objMdlTmpItemData.QuantityTotal;

            // An empty selection records False whether or not this is a judge-only run, and
            // nothing is discounted.
            if (objMdlTmpItemData.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");

                return;
            }

            // 将优惠方案进行优惠计算。 该过程将置对应商品的优惠减金额
            double dblDiscounMoney = 0;


            // The detail step gets the full sale, not the selection, and fills
            // objMdlQuomodoDetail, including DiscMoney, through the ref parameter.
            bool blnQuomodoDetailOperate = this.QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objMdlQuomodoDetail, objMdlDisInfo);
            if (!blnQuomodoDetailOperate)
            {
                // The judge flag only matters here: a failed check writes False in judge mode and
                // returns quietly otherwise, while a passed check goes on to AccountDiscounMoney
                // in either mode.
                if (blnIsJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }
            dblDiscounMoney = objMdlQuomodoDetail.DiscMoney;

            Utility.AccountDiscounMoney(ref objItemData, objMdlDisInfo, objMdlTmpItemData, objModelPreferentialQuomodo, dblDiscounMoney, objMdlQuomodoDetail);
        }

        /// <summary>
        /// 优惠方案细节的使用过程。
        /// </summary>

        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
    }
}
