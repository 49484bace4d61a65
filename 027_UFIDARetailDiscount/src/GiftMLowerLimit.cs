/*
 * Evaluates a "满M赠Q" gift-token rule for the participating items. It reads the judge-mode flag,
 * selects items by the VIP participation rule, and fills a detail model with VIP status, money
 * total and quantity. It then lets Utility.QuomodoDetailOperate work out the gift-token quantity.
 * In judge mode it only writes "True" or "False" into the 判断结果 attribute. Otherwise it passes the
 * detail and the selection to Utility.AccountGiftToken.
 */
using System;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Promotion;
namespace  UFIDA.Retail.Discount
{
    /// <summary>
    /// 满M赠Q
    /// </summary>
    public class GiftMLowerLimit : IGiftToken, IQuomodoDetail
    {
        public GiftMLowerLimit()
        {
        }

        /// <summary>
        /// 满M赠Q赠品处理方式
        /// </summary>
        /// <param name="objItemData">参与促销对象数据集</param>
        /// <param name="objMdlDisInfo">返回结果集数据</param>
        /// <param name="objMdlQuomodo">促销规则模型</param>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            //是执行判断（true）,执行计算(false)
            bool bitIsJudge = UFIDA.Retail.Common.Tools.GetBoolColumnValue
                (objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            ModelPreferentialQuomodoDetail objMdlQuomoDetail = new ModelPreferentialQuomodoDetail();
            ItemArea objItemArea = new ItemArea();
            ItemData objSelectItemData = new ItemData();
            string participationRule = UFIDA.Retail.Common.Tools.GetStringColumnValue(
                objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            // The selection replaces the empty ItemData created above, and every later total comes
            // from this subset rather than from the full item data.
            objSelectItemData = objItemArea.GetSelectItemArea(objItemData, objMdlQuomodo, participationRule);
            bool bRetNodeObj = UFIDA.Retail.Common.Tools.GetBoolColumnValue
                                (objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objMdlQuomoDetail.IsVIPUser = bRetNodeObj;
            objMdlQuomoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objSelectItemData, objMdlDisInfo);
            objMdlQuomoDetail.ItemAllQuantity = objSelectItemData.QuantityTotal;
            // The caller's AllMoneyForSelectItem is written before the emptiness check, so it is
            // set even when the method returns early.
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objSelectItemData, objMdlDisInfo);
            // An empty selection records "False" in both modes, whereas a failed detail
            // calculation below records it only in judge mode.
            if (objSelectItemData.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            double dbfactGiftQuantity = 0;
            bool bitIsOperate = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objMdlQuomoDetail, objMdlDisInfo);
            if (!bitIsOperate)
            {
                if (bitIsJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }
            dbfactGiftQuantity = objMdlQuomoDetail.GiftTokenQuantity;
            // A zero or negative gift quantity returns without writing 判断结果, so in judge mode that
            // attribute keeps whatever value it already had.
            if (dbfactGiftQuantity <= 0)
            {
                return;
            }
            // Judge mode stops after recording "True", so AccountGiftToken runs only in
            // calculation mode and only for a positive gift quantity.
            if (bitIsJudge)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }
            Utility.AccountGiftToken(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objMdlQuomoDetail, objSelectItemData);
        }

       

        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
    }
}
