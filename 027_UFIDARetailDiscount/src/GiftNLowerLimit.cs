/*
 * Decides and grants gift tokens for a buy-N scheme. It selects the in-range lines, fills a
 * scheme-detail object with their money and quantity totals, and asks Utility.QuomodoDetailOperate
 * for the token count. It then either reports the outcome for a judge-only run or passes the count
 * to Utility.AccountGiftToken. The selected lines' selling total is also stored on the whole
 * sale's AllMoneyForSelectItem.
 */
using System;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 买满N件送赠券
    /// </summary>
    public class GiftNLowerLimit : IGiftToken, IQuomodoDetail
    {
        #region IGiftToken 成员
        // 买满即赠
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            //执行促销判断 判断指令
            bool blnIsJudge = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));

            //优惠方案细节类对象实例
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

            //实际销售金额    合计实际销售金额
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objMdlTmpItemData, objMdlDisInfo);

            // AllMoneyForSelectItem on the whole sale is already set above, before this check, so
            // it is overwritten even when no line qualifies and the method returns with False.
            if (objMdlTmpItemData.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }

            double dblGiftTokenQuantity = 0;

            //将优惠方案进行优惠计算。 该过程将置对应商品的赠券数
            bool blnQuomodoDetailOperate = this.QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objMdlQuomodoDetail, objMdlDisInfo);

            if (!blnQuomodoDetailOperate)
            {
                if (blnIsJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }

            dblGiftTokenQuantity = objMdlQuomodoDetail.GiftTokenQuantity;

            // A passed check that yields zero or fewer tokens returns without writing any result,
            // even in judge mode.
            if (dblGiftTokenQuantity <= 0)
            {
                return;
            }

            // In judge mode a positive count only records True; tokens are granted only when not
            // judging.
            if (blnIsJudge)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }

            objMdlQuomodoDetail.GiftTokenQuantity = dblGiftTokenQuantity;

            // The full sale is passed by ref together with the selection and the detail object
            // carrying GiftTokenQuantity.
            Utility.AccountGiftToken(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objMdlQuomodoDetail, objMdlTmpItemData);
        }

        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }

        #endregion
    }
}
