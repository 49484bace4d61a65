/*
 * Works out an M-plus-N gift-token promotion. It picks the qualifying items and lets the shared
 * Utility helper fill a promotion detail with the per-step token quantity, the add money, the
 * lower limit N and the step M. It then scales those by the number of whole steps of M that the
 * quantity exceeds N by. Finally it either reports a yes/no judge result or books the tokens
 * through Utility.AccountGiftToken. The "是执行判断" flag chooses between those two endings, and
 * results pass through the "促销活动" node of the discount info.
 */
using System;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    public   class GiftMNLowerLimitAddN:IGiftToken ,IQuomodoDetail
    {
        public GiftMNLowerLimitAddN()
        {
        }


        #region IGiftToken 成员

        /// <summary>
        /// 涉及到账户计算的操作细节
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <param name="objMdlQuomodo"></param>
        public void AccountOperate(ref  ItemData objItemData, ref  ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {

            // When this flag is true the method only writes True or False to the judge-result
            // attribute and books nothing.
            bool isExecuteJudge = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));

            ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();

            ItemArea itemArea = new ItemArea();
            ItemData objItemDataPromotion = new ItemData();
            string vipParticipationRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));

            // Only the items chosen by the item area under the VIP participation rule count toward
            // the money and quantity used below.
            objItemDataPromotion = itemArea.GetSelectItemArea(objItemData, objMdlQuomodo, vipParticipationRule);

            //促销VIP的折扣是否执行
            bool isVIPExecute = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));

            objModelPreferentialQuomodoDetail.IsVIPUser = isVIPExecute;

            objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objItemDataPromotion, objMdlDisInfo);

            objModelPreferentialQuomodoDetail.ItemAllQuantity = objItemDataPromotion.QuantityTotal;

            //存储进基类之中
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objItemDataPromotion, objMdlDisInfo);

            //的选择区不到合适的商品的话，当成没有选择
            if (objItemDataPromotion.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }

            double itemAllQuantity = 0;

            double intN = 0;

            double intM = 0;

            double giftTokenAddMoney = 0;

            double giftTokenQuantity = 0;




            //为了在不改变结构的基础上获取每个商品参与促销的数量和商品总售价
            if (!this.QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo))
            {
                if (isExecuteJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;

            }


            giftTokenAddMoney = objModelPreferentialQuomodoDetail.GiftTokenAddMoney;
            giftTokenQuantity = objModelPreferentialQuomodoDetail.GiftTokenQuantity;



            itemAllQuantity = objItemDataPromotion.QuantityTotal;

            intN = objModelPreferentialQuomodoDetail.NLowerLimit;

            intM = objModelPreferentialQuomodoDetail.AddQuantity;


            // A step of zero or less would make the division below meaningless, so the promotion
            // is skipped.
            if (intM <= 0)
            {
                return;
            }

            //如果达到了限制条件
            double temp = (giftTokenQuantity * Utility.INT((itemAllQuantity - intN) / intM));

            double addMoney = (giftTokenAddMoney * Utility.INT((itemAllQuantity - intN) / intM));

            giftTokenQuantity = temp;

            giftTokenAddMoney = addMoney;

            // Below the lower limit the scaled quantity is zero or less, so nothing is booked and
            // no judge result is written.
            if (giftTokenQuantity <= 0)
            {
                return;
            }
            if (isExecuteJudge)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }
            // The scaled values replace the per-step ones in the detail, which is what
            // AccountGiftToken reads.
            objModelPreferentialQuomodoDetail.GiftTokenQuantity = giftTokenQuantity;
            objModelPreferentialQuomodoDetail.GiftTokenAddMoney = giftTokenAddMoney;
            Utility.AccountGiftToken(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objModelPreferentialQuomodoDetail, objItemDataPromotion);

        }

        #endregion
        #region IQuomodoDetail 成员

        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);

        }
        #endregion
    }
}
