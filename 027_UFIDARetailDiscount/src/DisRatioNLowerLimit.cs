/*
 * Applies an N-fold discount with a floor price to the items a promotion covers. AccountOperate
 * narrows the full item data to the promotion's area through ItemArea, using the VIP join rule.
 * Then, depending on ComptMethod, it evaluates the rule either once over the whole selection or
 * separately for each item code. Each evaluation fills a shared detail object with money and
 * quantity totals and asks QuomodoDetailOperate, a pass-through to Utility, whether the rule
 * applies. On success it hands the resulting DiscRatio to Utility.AccountDicscounRatio, and
 * failure is reported by writing "False" to the 判断结果 attribute under 促销活动.
 */
using System;
using System.Linq;
using System.Data;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using System.Collections;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 打N折，最低价格
    /// </summary>
    public class DisRatioNLowerLimit : IDiscounRatio, IQuomodoDetail
    {
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            // When this flag is false, a failed rule check returns without marking the result
            // False; only an empty selection marks it regardless.
            bool objNeedSucess = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));

            ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();           //定义详细明细变量  

            ItemArea objItemArea = new ItemArea();                         //定义活动范围       

            ItemData objSelectItemData = new ItemData();
            string lngSaleActivity_VipJoinType = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            objSelectItemData = objItemArea.GetSelectItemArea(objItemData, objModelPreferentialQuomodo, lngSaleActivity_VipJoinType);

            bool bResult = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));  //得到VIP折扣状态
            objModelPreferentialQuomodoDetail.IsVIPUser = bResult;//判读是不是vip
            // With no covered items the result is marked False unconditionally, before either
            // ComptMethod branch runs.
            if (objSelectItemData.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }


            // Method 1 pools all selected rows, so totals over the whole selection decide one
            // ratio that is applied to all of them.
            if (objModelPreferentialQuomodo.ComptMethod == 1)
            {
                objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objSelectItemData, objMdlDisInfo);
                objModelPreferentialQuomodoDetail.ItemAllQuantity = objSelectItemData.QuantityTotal;
                double dValue = 0;
                // The full item data is passed in, while the totals being checked come from the
                // selected subset set just above.
                bool dbOperate = QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
                if (!dbOperate)
                {
                    if (objNeedSucess)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                    }
                    return;
                }
                dValue = objModelPreferentialQuomodoDetail.DiscRatio;
                Utility.AccountDicscounRatio(ref objItemData, objMdlDisInfo, objSelectItemData, objModelPreferentialQuomodo, dValue, objModelPreferentialQuomodoDetail);

            }
            else if (objModelPreferentialQuomodo.ComptMethod == 2)
            {
                // Method 2 evaluates each distinct item code on its own and reuses the same detail
                // object, overwriting its money and quantity for each code. ComptMethod values
                // other than 1 and 2 fall through and change nothing.
                bool dbOperate = false;
                Hashtable hashtable = new Hashtable();
                for (int i = 0; i < objSelectItemData.Rows.Count; i++)
                {
                    string itemCode = Tools.GetStringColumnValue(objSelectItemData.Rows[i]["fchrItemCode"]);
                    // The hashtable keys make sure each code is grouped only once, even when it
                    // spans several rows.
                    if (!hashtable.ContainsKey(itemCode))
                    {
                        // Doubling single quotes keeps codes that contain an apostrophe from
                        // breaking the Select filter expression.
                        DataRow[] dataRows = objSelectItemData.Select("fchrItemCode=\'" + itemCode.Replace("'", "''") + "\'");
                        ItemData selectItemData = objSelectItemData.CloneItemData();
                        foreach (DataRow row in dataRows)
                        {
                            selectItemData.Rows.Add(row.ItemArray);
                        }
                        selectItemData.Rows.Add(selectItemData.NewRow());
                        selectItemData.DataTotals();
                        objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(selectItemData, objMdlDisInfo);
                        objModelPreferentialQuomodoDetail.ItemAllQuantity = selectItemData.QuantityTotal;
                        double dValue = 100;
                        dbOperate = QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
                        if (dbOperate)
                        {
                            dValue = objModelPreferentialQuomodoDetail.DiscRatio;
                            Utility.AccountDicscounRatio(ref objItemData, objMdlDisInfo, selectItemData, objModelPreferentialQuomodo, dValue, objModelPreferentialQuomodoDetail);
                        }
                        hashtable.Add(itemCode, dbOperate);
                    }
                }
                // The overall result fails only if no code passed; one passing code is enough.
                if (!hashtable.ContainsValue(true))
                {
                    if (objNeedSucess)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                    }
                }
            }


        }




        #region 打N折最低限价专有方法
        /// <summary>
        /// 打N折，最低价格优惠细则处理
        /// </summary>
        /// <param name="itemData">商品区域表</param>
        /// <param name="objModelPreferentialQuomodo">促销方式实体</param>
        /// <param name="objModelPreferentialQuomodoDetail">细则方式处理实体</param>
        /// <param name="objMdlDisInfo">会员折扣实体</param>
        /// <returns></returns>
        public bool QuomodoDetailOperate(ItemData itemData,
              ModelPreferentialQuomodo objModelPreferentialQuomodo,
              ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail, ModelDiscountInfo objMdlDisInfo)
        {
            // Delegates wholly to Utility; callers read DiscRatio from the detail only after a
            // true return.
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);

        }
        #endregion



    }
}
