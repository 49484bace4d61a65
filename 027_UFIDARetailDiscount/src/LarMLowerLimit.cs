/*
 * Gives free goods (largess) for the "reach M, get N" promotion. It selects the rows in range and
 * then reads fbitSelectLargess for the promotion detail from the database. If that flag is set, it
 * loads every money tier at or below the sale total, highest first, and evaluates and accounts
 * each tier in turn. Each tier it accounts is recorded in the public list. If the flag is not set,
 * it evaluates the actual selling total once. Both paths stop early on an empty selection, a
 * failed rule or zero largess. In check mode they report the result instead of accounting.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满M赠N折扣方式
    /// 满额赠商品是最简单的一种无条件赠送模式，只需要选定赠品和赠品的数量即可。
    /// </summary>
    public class LarMLowerLimit : ILargess, IQuomodoDetail
    {
        /// <summary>
        /// The detail model the last pass worked on. It is public, so callers can read it after
        /// AccountOperate returns.
        /// </summary>
        public ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail;
        /// <summary>
        /// The tier details accounted in select-largess mode, in the order they were applied. Each
        /// call replaces this with a new list.
        /// </summary>
        public List<ModelPreferentialQuomodoDetail> objModelPreferentialQuomodoDetailList;
        public LarMLowerLimit()
        {
        }
        #region 核算  Public 方法

        /// <summary>
        /// 核算
        /// <param name="objMdlDisInfo"></param>
        /// <param name="objMdlQuomodo"></param>
        /// </summary>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            bool boolIsExecute = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
            // The 100 is only an initial capacity, not a limit on the number of tiers.
            objModelPreferentialQuomodoDetailList = new List<ModelPreferentialQuomodoDetail>(100);
            ItemArea objItemArea = new ItemArea();
            ItemData objItemDataSelect = new ItemData();
            string strPanRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            objItemDataSelect = objItemArea.GetSelectItemArea(objItemData, objMdlQuomodo, strPanRule);

            // This is stored on the full sale data before anything is checked, so it is updated
            // even when nothing is given.
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objItemDataSelect, objMdlDisInfo);

            // A null ID becomes an empty string, and quotes are doubled so the ID can be placed
            // inside the SQL literal.
            string strPPDetailID = (objMdlQuomodo.PreferentialQuomodoID ?? string.Empty).Replace("'", "''");
            string strSQL = string.Format("select fbitSelectLargess from promotionploydetail where fchrPPDetailID='{0}'", strPPDetailID);
            object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);

            // Convert.ToBoolean returns false for a null scalar, so a missing detail row takes the
            // single-evaluation branch below.
            if (Convert.ToBoolean(obj))
            {
                List<double> listFactSellMoney = new List<double>(100);
                double dblFactSellMoney = Utility.FactSellMoneyTotal(objItemDataSelect, objMdlDisInfo);
                // Tiers are sorted with the highest qualifying threshold first. The total is
                // formatted with the invariant culture, so the decimal point is always '.' inside
                // the SQL.
                strSQL = string.Format("select * from PromotionConditionDStep where flotMinMoney<={0} and fchrppdetailid='{1}' order by flotMinMoney desc", dblFactSellMoney.ToString(CultureInfo.InvariantCulture), strPPDetailID);
                DataTable dtLimit = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                // When no tier is at or below the total, the method ends here without accounting
                // and without writing a result.
                if (dtLimit != null && dtLimit.Rows.Count > 0)
                {
                    for (int i = 0; i < dtLimit.Rows.Count; i++)
                    {
                        listFactSellMoney.Add(Convert.ToDouble(dtLimit.Rows[i]["flotMinMoney"]));
                    }
                    if (listFactSellMoney.Count > 0)
                    {
                        // Each tier is evaluated at its own threshold, not at the sale total. For
                        // example, a total of 350 with tiers 100, 300 and 500 loads 300 and then
                        // 100, and ItemAllMoney becomes 300 and then 100.
                        for (int i = 0; i < dtLimit.Rows.Count; i++)
                        {
                            objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
                            bool boolVIPDiscountStatus = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
                            objModelPreferentialQuomodoDetail.IsVIPUser = boolVIPDiscountStatus;
                            objModelPreferentialQuomodoDetail.ItemAllMoney = listFactSellMoney[i];
                            objModelPreferentialQuomodoDetail.ItemAllQuantity = objItemDataSelect.QuantityTotal;
                            // The selection does not change between passes, so an empty one stops
                            // the method on the first tier.
                            if (objItemDataSelect.Count < 1)
                            {
                                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                                return;
                            }
                            double dblLargessQuantity = 0.00;
                            bool boolReady = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
                            // A failed rule on any tier ends the whole method. Tiers after it are
                            // not tried.
                            if (!boolReady)
                            {
                                if (boolIsExecute)
                                {
                                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                                }
                                return;
                            }
                            dblLargessQuantity = objModelPreferentialQuomodoDetail.LargessQuantity;
                            //如果不达标则无须执行余下的过程
                            if (!(dblLargessQuantity > 0))
                            {
                                // A tier with no largess also ends the method, so later and lower
                                // tiers are skipped.
                                return;
                            }
                            // In check mode the first tier that gives largess is enough to report
                            // success.
                            if (boolIsExecute)
                            {
                                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                                return;
                            }
                            // The tier is flagged as a selectable largess before accounting. It is
                            // added to the list only after it has been accounted.
                            objModelPreferentialQuomodoDetail.IsSelectLargess = true;
                            Utility.AccountLargess(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objModelPreferentialQuomodoDetail, objItemDataSelect);
                            objModelPreferentialQuomodoDetailList.Add(objModelPreferentialQuomodoDetail);
                        }
                        // Returns after every tier has been handled, so the code after this branch
                        // does not run for select-largess promotions.
                        return;
                    }
                }
            }
            else
            {
                // The single-evaluation path reuses the detail model created at the start and
                // checks the actual selling total once.
                bool boolVIPDiscountStatus = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
                objModelPreferentialQuomodoDetail.IsVIPUser = boolVIPDiscountStatus;
                objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objItemDataSelect, objMdlDisInfo);
                objModelPreferentialQuomodoDetail.ItemAllQuantity = objItemDataSelect.QuantityTotal;
                if (objItemDataSelect.Count < 1)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                    return;
                }
                double dblLargessQuantity = 0.00;
                bool boolReady = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
                if (!boolReady)
                {
                    if (boolIsExecute)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                    }
                    return;
                }
                dblLargessQuantity = objModelPreferentialQuomodoDetail.LargessQuantity;
                //如果不达标则无须执行余下的过程
                if (!(dblLargessQuantity > 0))
                {
                    return;
                }
                // Check mode reports success and stops before any goods are accounted.
                if (boolIsExecute)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                    return;
                }
                Utility.AccountLargess(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objModelPreferentialQuomodoDetail, objItemDataSelect);
            }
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
            // This delegates to the shared routine, which fills LargessQuantity and the other
            // detail values by ref.
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
        #endregion

    }
}
