/*
 * Decides and grants gift items when enough qualifying goods are bought. The covered lines are
 * selected and totalled into a scheme-detail object, and Utility.QuomodoDetailOperate sets
 * LargessQuantity on it. A positive quantity is then either reported as True for a judge-only run
 * or handed to Utility.AccountLargess. The selected lines' selling total is also written to the
 * sale's AllMoneyForSelectItem before any check.
 */
using System;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 买满下限数量－赠品
    /// </summary>
    public class LarMNLowerLimit : ILargess, IQuomodoDetail
    {
        public LarMNLowerLimit()
        {
        }
        #region ILargess 成员

        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            //执行促销判断
            bool blnIsJudge = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));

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
            //赠品活动在计算优惠时需要用到原来的计算模式
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objMdlTmpItemData, objMdlDisInfo);

            // The sale's AllMoneyForSelectItem has already been written above, so it changes even
            // on this early False return.
            if (objMdlTmpItemData.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }

            // 将优惠方案进行优惠计算。 该过程将置对应商品的赠品数
            double dblLargessQuantity = 0;

            // The detail step judges the scheme against the full sale and fills LargessQuantity on
            // the ref detail object.
            bool blnQuomodoDetailOperate = this.QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objMdlQuomodoDetail, objMdlDisInfo);
            if (!blnQuomodoDetailOperate)
            {
                if (blnIsJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }

            dblLargessQuantity = objMdlQuomodoDetail.LargessQuantity;

            // Zero or negative gift quantity ends the run without writing True or False.
            if (dblLargessQuantity <= 0)
            {
                return;
            }

            // A judge-only run stops after recording True; gifts are only added to the sale when
            // not judging.
            if (blnIsJudge)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }

            objMdlQuomodoDetail.LargessQuantity = dblLargessQuantity;

            Utility.AccountLargess(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objMdlQuomodoDetail, objMdlTmpItemData);
        }

        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }

        #endregion
    }
}
