/*
 * Applies a percentage discount for the "reach M" promotion. It reads the execute-check flag and
 * selects the rows in range, then works one of two ways depending on ComptMethod. With method 1,
 * all selected rows are one pool that either qualifies or not. With method 2, each distinct item
 * code is checked and discounted on its own. In check mode (是执行判断 true), a failure writes 判断结果 =
 * "False". Outside check mode, a failure just returns without writing it.
 */
using System;
using System.Data;
using System.Collections;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// //满M折扣方式
    /// </summary>
    public class DisRatioMLowerLimit : IDiscounRatio, IQuomodoDetail
    {
        public DisRatioMLowerLimit()
        {
        }
        /// <summary>
        /// 核算
        /// <param name="objMdlDisInfo"></param>
        /// <param name="objModelPreferentialQuomodo"></param>
        /// </summary>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            // True means the caller only wants to know whether the promotion applies. This flag
            // decides below whether a failed check is written back.
            bool boolIsExecute = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
            ItemArea objItemArea = new ItemArea();
            ItemData objItemDataSelect = new ItemData();
            string strPanRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            objItemDataSelect = objItemArea.GetSelectItemArea(objItemData, objModelPreferentialQuomodo, strPanRule);
            bool boolVIPDiscountStatus = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objModelPreferentialQuomodoDetail.IsVIPUser = boolVIPDiscountStatus;

            // An empty selection always writes "False", whatever the check flag says.
            if (objItemDataSelect.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            // Method 1 judges the whole selection's total money and quantity against one rule.
            if (objModelPreferentialQuomodo.ComptMethod == 1)
            {
                objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objItemDataSelect, objMdlDisInfo);
                objModelPreferentialQuomodoDetail.ItemAllQuantity = objItemDataSelect.QuantityTotal;
                // The default of 100 is overwritten from the detail model before use. It is never
                // passed on while the check is failing.
                double dblDiscRatio = 100.00;
                bool boolReady = QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
                if (!boolReady)
                {
                    // Outside check mode a failed rule returns silently and leaves 判断结果 untouched.
                    if (boolIsExecute)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                    }

                    return;
                }
                dblDiscRatio = objModelPreferentialQuomodoDetail.DiscRatio;

                // The ratio from the detail model is applied through the shared utility. The
                // selection limits which rows of the caller's objItemData change.
                Utility.AccountDicscounRatio(ref objItemData, objMdlDisInfo, objItemDataSelect, objModelPreferentialQuomodo, dblDiscRatio, objModelPreferentialQuomodoDetail);
            }
            else if (objModelPreferentialQuomodo.ComptMethod == 2)
            {
                // Method 2 treats each item code separately. One code can qualify and get its
                // discount while another does not.
                bool boolResult = false;
                // Maps each item code already handled to whether its rule passed. This stops a
                // code from being discounted twice, because later rows repeat earlier codes.
                Hashtable sources = new Hashtable();
                for (int i = 0; i < objItemDataSelect.Rows.Count; i++)
                {
                    string strfchrItemCode = Tools.GetStringColumnValue(objItemDataSelect.Rows[i]["fchrItemCode"]);
                    if (!sources.ContainsKey(strfchrItemCode))
                    {
                        // Single quotes are doubled so a code containing a quote still forms a
                        // valid DataTable filter expression.
                        DataRow[] drCollection = objItemDataSelect.Select("fchrItemCode='" + strfchrItemCode.Replace("'", "''") + "'");
                        // The rows for this code are copied into a clone of the selection, so the
                        // totals below cover this code only.
                        ItemData objItemDataAccount = objItemDataSelect.CloneItemData();
                        foreach (DataRow dr in drCollection)
                        {
                            objItemDataAccount.Rows.Add(dr.ItemArray);
                        }
                        objItemDataAccount.Rows.Add(objItemDataAccount.NewRow());
                        // Totals are recomputed after the rows are added, and before
                        // FactSellMoneyTotal and QuantityTotal read them.
                        objItemDataAccount.DataTotals();

                        // The same detail model is reused for every code. Its money and quantity
                        // are overwritten on each pass before the rule is checked.
                        objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objItemDataAccount, objMdlDisInfo);
                        objModelPreferentialQuomodoDetail.ItemAllQuantity = objItemDataAccount.QuantityTotal;
                        double dblDiscRatio = 100.00;
                        boolResult = QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
                        if (boolResult)
                        {
                            dblDiscRatio = objModelPreferentialQuomodoDetail.DiscRatio;

                            // Only the rows of this one code are passed as the selection, so the
                            // discount stays within that code.
                            Utility.AccountDicscounRatio(ref objItemData, objMdlDisInfo, objItemDataAccount, objModelPreferentialQuomodo, dblDiscRatio, objModelPreferentialQuomodoDetail);
                        }

                        sources.Add(strfchrItemCode, boolResult);
                    }
                }
                //当判断促销活动没有满足条件时设置不进行核算状态结果
                if (!sources.ContainsValue(true))
                {
                    if (boolIsExecute)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                    }

                    return;
                }
            }
        }

        /// <summary>
        /// 判断或累计方法
        /// </summary>
        /// <param name="itemData"></param>
        /// <param name="objModelPreferentialQuomodo"></param>
        /// <param name="objModelPreferentialQuomodoDetail"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <return> bool </return>
        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail, ModelDiscountInfo objMdlDisInfo)
        {
            // This is a thin delegate to the shared routine, which fills the detail model by ref.
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
        }
    }
}
