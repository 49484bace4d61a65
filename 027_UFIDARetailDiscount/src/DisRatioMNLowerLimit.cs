/*
 * Applies a discount-ratio promotion rule to the items a promotion selects. AccountOperate picks
 * the eligible rows, then either evaluates the whole selection once (ComptMethod 1) or evaluates
 * each distinct item code on its own (ComptMethod 2). In both cases Utility.QuomodoDetailOperate
 * decides whether the rule fires, and Utility.AccountDicscounRatio writes the discount into
 * objItemData using the DiscRatio left in the detail. The 是执行判断 flag controls whether a failed
 * check is reported as a False 判断结果, and for ComptMethod 2 whether must-include tags are set.
 */
using System;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using System.Data;

namespace UFIDA.Retail.Discount
{
    public class DisRatioMNLowerLimit : IDiscounRatio, IQuomodoDetail
    {
        #region 构造函数

        public DisRatioMNLowerLimit()
        {
        }

        #endregion

        #region 测算折扣率
        public void AccountOperate(
            ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo,
            ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            // True means the caller wants a pass/fail judgement, and failures are then reported
            // through the 判断结果 attribute.
            bool isNoExecByJudged = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));//不执行部分判断
            ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
            ItemArea IArea = new ItemArea();
            ItemData objSelectItemArea = new ItemData();
            string VIPJoinType = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            objSelectItemArea = IArea.GetSelectItemArea(objItemData, objModelPreferentialQuomodo, VIPJoinType);
            bool isVIPUser = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objModelPreferentialQuomodoDetail.IsVIPUser = isVIPUser;

            // With no eligible rows the rule cannot apply, so the result is marked False whether
            // or not judge mode is on.
            if (objSelectItemArea.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }

            if (objModelPreferentialQuomodo.ComptMethod == 1)//不处理重复商品
            {
                // The detail carries the selection totals into QuomodoDetailOperate.
                objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objSelectItemArea, objMdlDisInfo);
                objModelPreferentialQuomodoDetail.ItemAllQuantity = objSelectItemArea.QuantityTotal;
                double discRatio = 0;

                bool isExec = QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
                if (!isExec)
                {
                    if (isNoExecByJudged)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                    }
                    return;
                }
                discRatio = objModelPreferentialQuomodoDetail.DiscRatio;
                Utility.AccountDicscounRatio(ref objItemData, objMdlDisInfo, objSelectItemArea, objModelPreferentialQuomodo, discRatio, objModelPreferentialQuomodoDetail);

            }
            else if (objModelPreferentialQuomodo.ComptMethod == 2)//不处理组合商品
            {
                bool isExec = false;
                System.Collections.Hashtable itemCodeExecKey = new System.Collections.Hashtable();

                //循环单品
                for (int i = 0; i < objSelectItemArea.Rows.Count; i++)
                {
                    string itemCode = Tools.GetStringColumnValue(objSelectItemArea.Rows[i]["fchrItemCode"]);
                    if (!itemCodeExecKey.ContainsKey(itemCode))
                    {
                        // Single quotes are doubled so that a code containing one cannot break the
                        // Select filter expression.
                        DataRow[] drows = objSelectItemArea.Select("fchrItemCode='" + itemCode.Replace("'", "''") + "'");
                        // The copy holds only this code's rows, which gives per-item totals; the
                        // shared detail object is overwritten on every pass.
                        ItemData objSelectItemAreaCopy = objSelectItemArea.CloneItemData();
                        foreach (DataRow dr in drows)
                        {
                            objSelectItemAreaCopy.Rows.Add(dr.ItemArray);
                        }
                        objSelectItemAreaCopy.Rows.Add(objSelectItemAreaCopy.NewRow());
                        objSelectItemAreaCopy.DataTotals();

                        objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objSelectItemAreaCopy, objMdlDisInfo);
                        objModelPreferentialQuomodoDetail.ItemAllQuantity = objSelectItemAreaCopy.QuantityTotal;

                        double discRatio = 100;
                        isExec = QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
                        if (isExec)
                        {
                            discRatio = objModelPreferentialQuomodoDetail.DiscRatio;
                            Utility.AccountDicscounRatio(ref objItemData, objMdlDisInfo, objSelectItemAreaCopy, objModelPreferentialQuomodo, discRatio, objModelPreferentialQuomodoDetail);
                        }
                        itemCodeExecKey.Add(itemCode, isExec);
                    }
                }
                // This uses ContItemRangeSQL from the detail of the last evaluated code.
                if (!isNoExecByJudged)
                {
                    Utility.SetTagMustIncludeItems(objItemData, objModelPreferentialQuomodoDetail.ContItemRangeSQL, objModelPreferentialQuomodo.SalesPromotionID);
                }

                //如果商品重复且判断通过不了就不执行
                if (!itemCodeExecKey.ContainsValue(true))
                {
                    if (isNoExecByJudged)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                    }
                }

            }
        }
        /// <summary>
        /// Delegates entirely to Utility.QuomodoDetailOperate, and the caller reads DiscRatio from
        /// the ref detail afterwards.
        /// </summary>
        public bool QuomodoDetailOperate(
            ItemData itemData,
            ModelPreferentialQuomodo objModelPreferentialQuomodo,
            ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail,
            ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(
                itemData, objModelPreferentialQuomodo,
                ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
        }
        #endregion
    }
}
