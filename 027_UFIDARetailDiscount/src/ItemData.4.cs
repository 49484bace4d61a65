/*
 * Tracks promotion gifts for the rows of this sale-line table. GroupBy reads a promotion step's
 * quantities and expands the in-range rows into one price per unit, sorted high to low. It keeps
 * one LargessCounter per step group and caches the list by promotion detail ID in
 * hashPromotionAndPriceArea. AddFilter then turns the counters that still have gifts left into a
 * price condition on the reference control, through GetPriceFilter. GetLargessQuantity,
 * AddALargessPrice and RemoveALargessPrice read, draw down and give back those counters, recording
 * in rowIndexCounter which counter each row used, and ClearCounter resets all of it. The rest
 * keeps ModelLargess records in two hashtables split by whether the gift costs extra, prepares the
 * reference control for picking gift items, writes gift prices onto a row, and checks gift and
 * gift token quantities before saving.
 */
using System;
using System.Text;
using System.Data;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using UFIDA.Retail.Business.Common.Actions;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;


namespace UFIDA.Retail.Discount
{
    #region 自定义数据集

    public partial class ItemData : DataTable
    {
        /// <summary>
        /// Looks up the item range expression stored for the promotion detail and resolves it with
        /// FormulaResolver into a row filter. It returns the highest quote price (iType 0) or
        /// current price (iType 1) among the matching rows. Any other iType keeps the initial 0.0.
        /// Any exception, including one from the lookup or the cast, is shown to the user and
        /// yields 0.
        /// </summary>
        private double GetLargessMaxPrice(string fchrPreferentialQuomodoID, int iType)
        {
            try
            {
                StringBuilder sb = new StringBuilder();
                //取最高品范围
                sb.AppendFormat("SELECT fchrItemRangeSql FROM promotionploydetail WHERE fchrPPDetailID='{0}'", (fchrPreferentialQuomodoID ?? "").Replace("'", "''"));
                object objitemRange = SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, sb.ToString());
                object maxPrice = 0.0;
                if (iType == 0)
                {
                    maxPrice = this.Compute("max(flotQuotePrice)", FormulaResolver.GetFormulaResolvedBy(objitemRange.ToString(),FormulaType.Promotion));
                }
                else if (iType == 1)
                {
                    maxPrice = this.Compute("max(flotPrice)", FormulaResolver.GetFormulaResolvedBy(objitemRange.ToString(),FormulaType.Promotion));
                }
                // The boxed result is unboxed straight to double, so this succeeds only when
                // Compute hands back a boxed double; any other result type ends in the catch below
                // and returns 0.
                return (double)maxPrice;
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
                
                return 0;
            }
        }
        #region     /// <summary>
        /// 用于清除优惠的买增及赠与的比较计数器
        /// </summary>
        public void ClearCounter()
        {
            // Resets the gift comparison state between promotions. Nulling LargessCounters makes
            // SetPriceIndex and RemoveALargessPrice return early until GroupBy builds a new list.
            // Emptying hashPromotionAndPriceArea lets GroupBy rebuild counters for an ID it has
            // already seen, instead of returning 100 at once. Both collections are emptied in
            // place rather than replaced, and the comparison goes back to "<=".
            this.LargessCounters = null;
            this.fchrPreferentialQuomodoID = "";
            this.iPriceIndex = 0;
            this.iLargessCount = 0;
            this.priceCounter = null;
            this.priceArray = null;
            this.priceArrayWithLargess = null;
            this.strExpression = "<=";
            rowIndexCounter.Clear();
            hashPromotionAndPriceArea.Clear();
        }
        /// <summary>
        /// 添加商品范围SQL过滤
        /// </summary>
        /// <param name="refControl"></param>
        /// <param name="fchrPreferentialQuomodoID"></param>
        /// <param name="dStepQuantity"></param>
        /// <param name="dMinQuantity"></param>
        /// <param name="iPriceType"></param>
        /// <param name="dLargessQuantity"></param>
        private void AddFilter(ref URefControl refControl, string fchrPreferentialQuomodoID, double dStepQuantity, double dMinQuantity, int iPriceType, double dLargessQuantity)
        {
            // With no promotion detail ID there is nothing to group, so the reference control's
            // condition is left as it is.
            if (string.IsNullOrEmpty(fchrPreferentialQuomodoID))
            {
                return;
            }
            #region 根据硬编码过滤
            string strRangeSql = "";
            // The present-range text of the step row is only scanned for marker substrings here;
            // it is not applied as a filter itself.
            string sql = "SELECT FCHRPRESENTRANGESQL FROM PromotionConditionDStep WHERE fchrPPDetailID='" + fchrPreferentialQuomodoID.Replace("'", "''") + "'";
            object obj = SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, sql);
            // When this marker text appears, the longer marker variant picks the comparison that
            // GetPriceFilter will use ("<=" or "<"). If neither variant matches, strExpression
            // keeps whatever value it had. Counters are then built with iMaxOrMin 1, which takes
            // the first unit of each step group.
            if (obj.ToString().IndexOf("888888888", StringComparison.CurrentCultureIgnoreCase) != -1)
            {
                if (obj.ToString().IndexOf("8888888882", StringComparison.CurrentCultureIgnoreCase) != -1)
                {
                    strExpression = "<=";
                }
                else if (obj.ToString().IndexOf("8888888881", StringComparison.CurrentCultureIgnoreCase) != -1)
                {
                    strExpression = "<";
                }

                // GroupBy has to run before GetPriceFilter, because the filter is built only from
                // the counters cached under this ID. If grouping fails or finds no rows,
                // GetPriceFilter returns an empty string and no condition is appended.
                GroupBy(fchrPreferentialQuomodoID, dStepQuantity, dMinQuantity, iPriceType, 1, dLargessQuantity);
                strRangeSql = GetPriceFilter(fchrPreferentialQuomodoID, 0);
                if (!string.IsNullOrEmpty(strRangeSql) && refControl != null)
                {
                    // The price bounds are ANDed onto the control's existing condition, which
                    // narrows what can be picked as a gift. Each call appends again to the same
                    // ParentCondition text.
                    refControl.ParentCondition += " AND (" + strRangeSql + ")";
                }
            }
            // Same handling for the other marker, but grouping with iMaxOrMin 0, which takes the
            // last unit of each step group. If both markers are present, this GroupBy call returns
            // 100 because the ID is already cached, so the first block's counters are reused.
            if (obj.ToString().IndexOf("666666666", StringComparison.CurrentCultureIgnoreCase) != -1)
            {
                if (obj.ToString().IndexOf("6666666662", StringComparison.CurrentCultureIgnoreCase) != -1)
                {
                    strExpression = "<=";
                }
                else if (obj.ToString().IndexOf("6666666661", StringComparison.CurrentCultureIgnoreCase) != -1)
                {
                    strExpression = "<";
                }
                GroupBy(fchrPreferentialQuomodoID, dStepQuantity, dMinQuantity, iPriceType, 0, dLargessQuantity);
                strRangeSql = GetPriceFilter(fchrPreferentialQuomodoID, 0);
                if (!string.IsNullOrEmpty(strRangeSql) && refControl != null)
                {
                    refControl.ParentCondition += " AND (" + strRangeSql + ")";
                }
            }
            #endregion
        }
        /// <summary>
        /// 对data以iPriceType进行排序降序排(desc),把商品分组，基数量为按dMinQuantity，按dStepQuantity分组
        /// </summary>
        /// <param name="fchrPreferentialQuomodoID">促销明细ID</param>
        /// <param name="iPriceType">按原价或现价</param>
        /// <param name="iMaxOrMin">0为最高赠品，1为最低赠品</param>
        /// <param name="dStepQuantity">按几份一组送赠品</param>
        /// <param name="dMinQuantity">活动商品数量</param>
        /// <param name="dLargessQuantity">赠品攒供的数量</param>
        /// <returns></returns>
        private int GroupBy(string fchrPreferentialQuomodoID, double dStepQuantity, double dMinQuantity, int iPriceType, int iMaxOrMin, double dLargessQuantity)
        {
            // Builds the gift counters for one promotion detail and caches them. The return code
            // tells the outcome: 100 when the ID is already cached or has no step row, -100 when
            // no row is in range or an exception is reported, and 1 on success. The step, minimum
            // and gift quantities passed in are replaced by the values read from
            // PromotionConditionDStep.
            if (hashPromotionAndPriceArea.ContainsKey(fchrPreferentialQuomodoID))
            {
                return 100;
            }
            try
            {

                #region   对classtable进行排序
                string sql = "SELECT flotStepQuantity,flotMinQuantity,flotPresentNum FROM dbo.PromotionConditionDStep WHERE fchrPPDetailID='" + fchrPreferentialQuomodoID.Replace("'", "''") + "'";
                DataTable dt = SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, sql);
                if (dt == null || dt.Rows.Count == 0)
                {
                    return 100;
                }
                // Only the first step row found for the detail ID is used.
                dMinQuantity = Tools.GetDblColumnValue(dt.Rows[0]["flotMinQuantity"]);
                dStepQuantity = Tools.GetDblColumnValue(dt.Rows[0]["flotStepQuantity"]);
                dLargessQuantity = Tools.GetDblColumnValue(dt.Rows[0]["flotPresentNum"]);
                // iPriceType 1 sorts and collects by current price; any other value uses the quote
                // price.
                string strPrice = "flotQuoteprice";
                if (iPriceType == 1)
                    strPrice = "flotPrice";
                //数据源为最高品范围
                StringBuilder strCols = new StringBuilder();
                strCols.AppendFormat("SELECT fchrItemRangeSql FROM promotionploydetail WHERE fchrPPDetailID='{0}'", fchrPreferentialQuomodoID.Replace("'", "''"));
                object objItemRange = SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, strCols.ToString());
                // These are the rows in the promotion's item range, highest price first. The order
                // matters because the group positions chosen below index into the list built from
                // it.
                DataRow[] drs = Select(FormulaResolver.GetFormulaResolvedBy(objItemRange.ToString(),FormulaType.Promotion), strPrice + " desc");
                if (drs == null || drs.Length == 0)
                {
                    return -100;
                }
                double totalQuantity = 0;
                for (int i = 0; i < drs.Length; i++)
                {
                    totalQuantity += Tools.GetDblColumnValue(drs[i]["flotQuantity"]);
                }
                // Each row adds one entry per whole unit of its quantity, so a row with quantity
                // 2.5 adds two entries. The capacity is the truncated total.
                ArrayList array = new ArrayList((int)totalQuantity);
                foreach (DataRow dr in drs)
                {
                    for (int j = 0; j < (int)Tools.GetDblColumnValue(dr["flotQuantity"]); j++)
                    {
                        array.Add(dr[strPrice]);
                    }
                }
                #endregion

                #region 对子商品进行分类

                // Counts the complete step groups left after setting aside the minimum quantity,
                // using integer division. For example, 7 units with minimum 1 and step 3 give
                // (7-1)/3 = 2 groups, so the loop visits positions 0 to 5. A step that truncates
                // to 0 throws a divide-by-zero, which the catch reports and returns as -100.
                int dMaxtByStep = ((int)totalQuantity - (int)dMinQuantity) / (int)dStepQuantity;
                priceArray = new ArrayList();
                LargessCounters = new ArrayList();
                for (int i = 0; i < dMaxtByStep * dStepQuantity; i++)
                {
                    // Mode 0 takes the last position of each group; any other mode takes the
                    // first. With unit prices 50,50,40,30,30,20,10 and step 3, mode 0 picks
                    // positions 2 and 5 (40 and 20), and the other mode picks positions 0 and 3
                    // (50 and 30). Each pick becomes a PriceCompare in priceArray and a
                    // LargessCounter holding that price, with the full gift quantity as both its
                    // remaining and total count.
                    if (iMaxOrMin == 0)//最高赠品
                    {
                        if ((i + 1) % dStepQuantity == 0)
                        {
                            PriceCompare pc = new PriceCompare();
                            pc.dPrice = Tools.GetDblColumnValue(array[i]);
                            priceArray.Add(pc);
                            LargessCounter lc = new LargessCounter();
                            lc.strPPDetailID = fchrPreferentialQuomodoID;
                            lc.dPrice = Tools.GetDblColumnValue(array[i]);
                            lc.dCount = dLargessQuantity;
                            lc.dTotalCount = lc.dCount;
                            LargessCounters.Add(lc);
                        }
                    }
                    else if (i % dStepQuantity == 0)//最低赠品
                    {
                        PriceCompare pc = new PriceCompare();
                        pc.dPrice = Tools.GetDblColumnValue(array[i]);
                        priceArray.Add(pc);
                        LargessCounter lc = new LargessCounter();
                        lc.strPPDetailID = fchrPreferentialQuomodoID;
                        lc.dPrice = Tools.GetDblColumnValue(array[i]); ;
                        lc.dCount = dLargessQuantity;
                        lc.dTotalCount = lc.dCount;
                        LargessCounters.Add(lc);
                    }
                }
                #endregion
                // The current ID and indexes are set, and the list cached, only after the counters
                // are built. A run that fails earlier therefore leaves no cache entry, and a later
                // call for the same ID tries again.
                this.iPriceIndex = 0;
                this.iLargessCount = 1;
                this.fchrPreferentialQuomodoID = fchrPreferentialQuomodoID;
                // LargessCounters and the cached entry are the same ArrayList instance, so changes
                // made through either are seen through both.
                hashPromotionAndPriceArea.Add(fchrPreferentialQuomodoID, LargessCounters);
                return 1;
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
                
                return -100;
            }
        }
        #endregion
        #region socket营销系统
        /// <summary>
        /// 获得新应应该赠品数量
        /// </summary>
        /// <param name="promotionDetailID"></param>
        /// <param name="dNewPrice"></param>
        /// <returns></returns>
        public double GetLargessQuantity(string promotionDetailID, double dNewPrice, double dCount)
        {
            // Returns the gift total for an item at dNewPrice, given that dCount gifts were
            // already counted. It returns -1 when nothing is cached for the ID. Otherwise it
            // returns dCount plus the remaining count of the first matching counter, or dCount
            // unchanged when no counter matches or an error is reported.
            double dCounter = 0.0;
            dCounter = dCount;
            if (hashPromotionAndPriceArea == null || hashPromotionAndPriceArea.Count == 0)
            {
                return -1;
            }
            if (!hashPromotionAndPriceArea.ContainsKey(promotionDetailID))
            {
                return -1;
            }
            try
            {
                ArrayList alPrices = hashPromotionAndPriceArea[promotionDetailID] as ArrayList;
                if (alPrices == null || alPrices.Count == 0)
                {
                    return -1;
                }
                // Scanning from the end starts at the lowest-priced counter, because counters
                // follow GroupBy's descending order. A counter matches when dNewPrice is within
                // its price under strExpression, it still has gifts left, and dCount plus its
                // remaining count does not exceed its total. Example: with counters (40, 1 of 1)
                // and (20, 1 of 1), price 25 and dCount 0, the 20 counter fails the price test and
                // the 40 counter passes, so the result is 1.
                for (int i = alPrices.Count - 1; i >= 0; i--)
                {
                    LargessCounter lc = alPrices[i] as LargessCounter;
                    if (this.strExpression == "<=")
                    {
                        if (dNewPrice <= lc.dPrice && lc.dCount > 0 && (dCount + lc.dCount) <= lc.dTotalCount)
                        {
                            dCounter = (dCount + lc.dCount);
                            break;
                        }
                    }
                    else
                    {
                        if (dNewPrice < lc.dPrice && lc.dCount > 0 && (dCount + lc.dCount) <= lc.dTotalCount)
                        {
                            dCounter = (dCount + lc.dCount);
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
            }
            return dCounter;
        }//end method
        /// <summary>
        /// 通过
        /// </summary>
        /// <param name="promotionDetailID"></param>
        /// <param name="dNewPrice"></param>
        /// <param name="sum"></param>
        public void AddALargessPrice(string promotionDetailID, double dNewPrice, double sum, int rowIndex)
        {
            // Draws sum gifts from a counter on behalf of one row. The row key joins the ID, the
            // price text and the row index as text. It is stored in rowIndexCounter with the
            // counter index, so that RemoveALargessPrice can give the gifts back to the same
            // counter.
            if (hashPromotionAndPriceArea == null || hashPromotionAndPriceArea.Count == 0)
            {
                return;
            }
            if (!hashPromotionAndPriceArea.ContainsKey(promotionDetailID))
            {
                return;
            }
            ArrayList alPrices = hashPromotionAndPriceArea[promotionDetailID] as ArrayList;
            if (alPrices == null || alPrices.Count == 0)
            {
                return;
            }
            try
            {
                string keysss = promotionDetailID + dNewPrice.ToString() + rowIndex.ToString();
                // Like GetLargessQuantity, this walks from the lowest-priced counter upward and
                // acts on the first counter whose price bound admits dNewPrice. Counters that
                // belong to another promotion detail ID are skipped.
                for (int i = alPrices.Count - 1; i >= 0; i--)
                {
                    LargessCounter lc = alPrices[i] as LargessCounter;
                    if (promotionDetailID != lc.strPPDetailID)
                    {
                        continue;
                    }
                    if (this.strExpression == "<=")
                    {
                        if (dNewPrice <= lc.dPrice)
                        {
                            // For a row already recorded, the draw comes from the first admitting
                            // counter and is floored at zero; for example, 1 left minus 3 gives 0.
                            // No new key is added.
                            if (this.rowIndexCounter.Contains(keysss))
                            {
                                if (lc.dCount - sum >= 0)
                                {
                                    lc.dCount -= sum;
                                    break;
                                }
                                else
                                {
                                    lc.dCount = 0;
                                    break;
                                }
                            }
                            else
                            {
                                // For a new row, only a counter with gifts left is used. Its count
                                // is reduced by sum with no floor, the row key is recorded, and
                                // SetPriceIndex moves iPriceIndex to the first counter that still
                                // has gifts. If the admitting counter is empty, the scan goes on
                                // to higher-priced counters.
                                if (lc.dCount > 0)
                                {
                                    lc.dCount -= sum;
                                    this.rowIndexCounter.Add(keysss, i);
                                    SetPriceIndex();
                                    break;
                                }
                            }
                        }
                    }
                    else
                    {
                        // The same steps as above, using the strict "<" comparison.
                        if (dNewPrice < lc.dPrice)
                        {
                            if (this.rowIndexCounter.Contains(keysss))
                            {
                                if (lc.dCount - sum >= 0)
                                {
                                    lc.dCount -= sum;
                                    break;
                                }
                                else
                                {
                                    lc.dCount = 0;
                                    break;
                                }
                            }
                            else
                            {
                                if (lc.dCount > 0)
                                {
                                    lc.dCount -= sum;
                                    this.rowIndexCounter.Add(keysss, i);
                                    SetPriceIndex();
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
            }
        }//end method
        /// <summary>
        /// Gives sum gifts back to the counter that a row drew from. It returns without any change
        /// when nothing is cached for the ID, or when no grouping from GroupBy is current.
        /// </summary>
        public void RemoveALargessPrice(string promotionDetailID, double dNewPrice, double sum, int rowIndex)
        {
            if (hashPromotionAndPriceArea == null || hashPromotionAndPriceArea.Count == 0)
            {
                return;
            }
            if (!hashPromotionAndPriceArea.ContainsKey(promotionDetailID))
            {
                return;
            }
            ArrayList alPrices = hashPromotionAndPriceArea[promotionDetailID] as ArrayList;
            if (alPrices == null || alPrices.Count == 0)
            {
                return;
            }
            if (LargessCounters == null || LargessCounters.Count == 0)
            {
                return;
            }
            string keysss = promotionDetailID + dNewPrice.ToString() + rowIndex.ToString();
            int index = 0;//默认应该赠送的优惠
            try
            {
                // A recorded row uses the counter index that AddALargessPrice saved for it.
                if (rowIndexCounter.Contains(keysss))
                {
                    index = (int)rowIndexCounter[keysss];
                }
                else
                {
                    // For an unrecorded row, the first recorded key whose text contains the price
                    // text is used, provided its counter can take sum back without going over its
                    // total. If no key qualifies, nothing is restored.
                    bool isInsert = false;
                    foreach (object key in rowIndexCounter.Keys)
                    {
                        if (key.ToString().IndexOf(dNewPrice.ToString()) != -1)
                        {
                            index = (int)rowIndexCounter[key.ToString()];

                            LargessCounter largessCounter = alPrices[index] as LargessCounter;
                            if (largessCounter.dCount + sum <= largessCounter.dTotalCount)
                            {
                                isInsert = true;
                                break;
                            }

                        }
                    }
                    if (!isInsert)
                    {
                        return;
                    }
                }
                // Guards against a saved index that lies beyond the cached list.
                if (alPrices.Count < index + 1)
                {
                    return;
                }

                (alPrices[index] as LargessCounter).dCount += sum;
                // Dropping the row key means a later AddALargessPrice for the same row counts as a
                // new draw. In the fallback case the key was never recorded, so this removal
                // changes nothing.
                rowIndexCounter.Remove(keysss);
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
            }
        }

        /// <summary>
        /// Sets iPriceIndex to the first counter in LargessCounters, the list from the latest
        /// GroupBy, that still has gifts. If every counter is used up, the index keeps its old
        /// value.
        /// </summary>
        public void SetPriceIndex()
        {

            if (LargessCounters == null || LargessCounters.Count == 0)
            {
                return;
            }
            for (int i = 0; i < LargessCounters.Count; i++)
            {
                if ((LargessCounters[i] as LargessCounter).dCount > 0)
                {
                    this.iPriceIndex = i;
                    break;
                }
            }
        }
        /// <summary>
        /// 获得商品范围过滤SQL语句
        /// </summary>
        /// <param name="promotionDetailID"></param>
        /// <returns></returns>
        public string GetPriceFilter(string promotionDetailID, int iType)
        {
            // Builds a price condition on viewItemForSale.flotquoteprice from the counters that
            // still have gifts, one clause per counter, joined with OR; strExpression gives the
            // upper-bound comparison. It returns an empty string when nothing is cached for the
            // ID, when every counter is used up, or after a reported error.
            string strFilter = "";
            string colName = "viewItemForSale.flotquoteprice";
            if (hashPromotionAndPriceArea == null || hashPromotionAndPriceArea.Count == 0)
            {
                return strFilter;
            }
            if (!hashPromotionAndPriceArea.ContainsKey(promotionDetailID))
            {
                return strFilter;
            }
            ArrayList alPrices = hashPromotionAndPriceArea[promotionDetailID] as ArrayList;
            try
            {
                if (alPrices == null || alPrices.Count == 0)
                {
                    return strFilter;
                }
                for (int i = 0; i < alPrices.Count; i++)
                {
                    LargessCounter lc = alPrices[i] as LargessCounter;
                    if (lc.dCount <= 0)
                    {
                        continue;
                    }
                    // The last counter gives an upper bound only. Any other counter gives an upper
                    // bound at its own price and a lower bound at the next counter's price. For
                    // example, prices 40 and 20 with "<=" give
                    // "(viewItemForSale.flotquoteprice<=40 AND viewItemForSale.flotquoteprice>=20)
                    // OR viewItemForSale.flotquoteprice<=20".
                    if (i == (alPrices.Count - 1))
                    {
                        if (strFilter.Length == 0)
                        {
                            strFilter += colName + this.strExpression + lc.dPrice;
                        }
                        else
                        {
                            strFilter += " OR " + colName + this.strExpression + lc.dPrice;
                        }
                    }
                    else
                    {
                        LargessCounter lcNext = alPrices[i + 1] as LargessCounter;
                        if (strFilter.Length == 0)
                        {
                            strFilter += "(" + colName + this.strExpression + "" + lc.dPrice;
                            if (lcNext.dPrice != lc.dPrice)
                            {
                                strFilter += " AND " + colName + ">=" + lcNext.dPrice;
                            }
                            else
                            {
                                // When the next counter has the same price, no single lower bound
                                // is used. Instead, a lower bound is added for each later counter
                                // with a lower price that has no gifts left.
                                for (int j = i; j < alPrices.Count; j++)
                                {
                                    LargessCounter lcNextTemp = alPrices[j] as LargessCounter;
                                    if (lcNextTemp.dPrice < lc.dPrice && lcNextTemp.dCount == 0)
                                    {
                                        strFilter += " AND " + colName + ">=" + lcNextTemp.dPrice;
                                    }
                                }
                            }
                            strFilter += ")";
                        }
                        else
                        {
                            strFilter += " OR (" + colName + this.strExpression + "" + lc.dPrice;
                            if (lcNext.dPrice != lc.dPrice)
                            {
                                strFilter += " AND " + colName + ">=" + lcNext.dPrice;
                            }
                            else
                            {
                                for (int j = i; j < alPrices.Count; j++)
                                {
                                    LargessCounter lcNextTemp = alPrices[j] as LargessCounter;
                                    if (lcNextTemp.dPrice < lc.dPrice && lcNextTemp.dCount == 0)
                                    {
                                        strFilter += " AND " + colName + ">=" + lcNextTemp.dPrice;
                                    }
                                }
                            }
                            strFilter += ")";
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
                // On error the partly built text is discarded, so the caller gets an empty
                // condition rather than a half-built one.
                strFilter = "";
            }
            return strFilter;
        }
        /// <summary>
        /// 是否已超过数量
        /// </summary>
        /// <param name="fchrPreferentialQuomodoID"></param>
        /// <returns></returns>
        public bool LargessCompare(string fchrPreferentialQuomodoID)
        {
            return true;
        }
        #endregion

        #region 赠品管理器相关
        /// <summary>
        /// Stores a gift record under its LargessID: in hashLargessAddMoney when it costs extra
        /// (LargessAddMoney &gt; 0), otherwise in hashLargessNoMoney. Hashtable.Add throws for a
        /// key already present in the chosen table, so a given ID is written here once and changed
        /// afterwards through UpdateLargess.
        /// </summary>
        public ModelLargess WriteLargess
        {
            set
            {
                if (value.LargessAddMoney > 0)
                {
                    hashLargessAddMoney.Add(value.LargessID, value);
                }
                else
                {
                    hashLargessNoMoney.Add(value.LargessID, value);
                }
            }
        }

        /// <summary>
        /// Replaces a stored gift record, looking only in the table chosen by the new value's
        /// LargessAddMoney. An ID that is not in that table, including one stored in the other
        /// table, changes nothing, and no new entry is added.
        /// </summary>
        public ModelLargess UpdateLargess
        {
            set
            {
                string strLargessID = value.LargessID;
                if (value.LargessAddMoney > 0)
                {
                    foreach (string strLargess in hashLargessAddMoney.Keys)
                    {
                        if (strLargess.Equals(strLargessID))
                        {
                            hashLargessAddMoney[strLargessID] = value;
                            break;
                        }
                    }
                }
                else
                {
                    foreach (string strLargess in hashLargessNoMoney.Keys)
                    {
                        if (strLargess.Equals(strLargessID))
                        {
                            hashLargessNoMoney[strLargessID] = value;
                            break;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// 所有赠品ID集合
        /// </summary>
        public ArrayList AllLargessesID
        {
            // Collects every gift ID, charged gifts first and then free ones. Within each table
            // the order is the hashtable's enumeration order, which IsLargessesQuantity and
            // IsSceneLargessesQuantity follow when they check records.
            get
            {
                ArrayList strIDs = new ArrayList();
                foreach (string id in hashLargessAddMoney.Keys)
                {
                    strIDs.Add(id);
                }
                foreach (string id in hashLargessNoMoney.Keys)
                {
                    strIDs.Add(id);
                }
                return strIDs; ;
            }
        }

        /// <summary>
        /// Returns the stored record for the ID, checking the charged table first. An unknown ID
        /// yields a new, empty ModelLargess rather than null, so callers read its fields without a
        /// null check.
        /// </summary>
        public ModelLargess ReadLargesses(string largessesID)
        {
            foreach (string strLargess in hashLargessAddMoney.Keys)
            {
                if (strLargess.Equals(largessesID))
                {
                    return (ModelLargess)hashLargessAddMoney[largessesID];
                }
            }
            foreach (string strLargess in hashLargessNoMoney.Keys)
            {
                if (strLargess.Equals(largessesID))
                {
                    return (ModelLargess)hashLargessNoMoney[largessesID];
                }
            }
            return new ModelLargess();
        }
        /// <summary>
        /// 是否已经插入赠品
        /// </summary>
        /// <param name="largessesID"></param>
        /// <returns></returns>
        private bool IsLargessInsert(string largessesID)
        {
            
            // Treats the argument as a comma-separated list and returns true as soon as any part
            // is stored in either table. An ID without commas is checked as it is.
            foreach (string item in largessesID.Split(','))
            {
                if (hashLargessAddMoney.Contains(item))
                    return true;
                if (hashLargessNoMoney.Contains(item))
                    return true;
            }
            return false;
        }
        /// <summary>
        /// 销毁所有赠品
        /// </summary>
        public void DeleteLargesses()
        {
            // Replacing both tables with new instances drops every gift record. Any reference
            // taken earlier to the old tables keeps the old contents.
            hashLargessAddMoney = new Hashtable();
            hashLargessNoMoney = new Hashtable();
        }

        /// <summary>
        /// 删除某个赠品
        /// </summary>
        /// <param name="objModelItem"></param>
        public void DeleteLargesses(ModelItem objModelItem)
        {
            // Takes an item's quantity out of its gift record and reopens the reference control so
            // that a replacement gift can be picked. The gift's LargessCount is set to the negated
            // item quantity and written back through UpdateLargess.
            ModelLargess objLargess = new ModelLargess();

            objLargess = this.ReadLargesses(objModelItem.LargessID);

            objLargess.LargessCount = -objModelItem.Quantity;
            this.UpdateLargess = objLargess;
            //如果是选换商品 弹出范围框
            if (objLargess.IsSelectLargess)
            {
                // For a gift chosen from several items, the finished flag is cleared and the
                // picker is set up for the whole group.
                this.IsFinishedLargess = false;//重置为未送完

                this.IsDeleteAllLargess = true;
                //删除某个时候清空对应的主题范围
                List<ModelLargess> arrayLargess = new List<ModelLargess>(100);
                // Every free gift that shares this promotion detail ID joins the group. Their
                // range conditions are joined with " or " and their IDs with commas; for example,
                // ranges A and B with IDs g1 and g2 become "A or B" and "g1,g2". The ID list goes
                // into the control's Tag, where ItemLargessesUpdate reads it back.
                foreach (string key in this.hashLargessNoMoney.Keys)
                {
                    if (((ModelLargess)this.hashLargessNoMoney[key.ToString()]).PreferentialQuomodoID == objLargess.PreferentialQuomodoID)
                    {
                        arrayLargess.Add(((ModelLargess)this.hashLargessNoMoney[key.ToString()]));
                    }
                }
                string strLargessRange = "";
                string strLargessIDs = "";
                foreach (ModelLargess lg in arrayLargess)
                {
                    if (strLargessRange.Equals(""))
                    {
                        strLargessRange += lg.LargessAreaSQL;
                        strLargessIDs += lg.LargessID;
                    }
                    else
                    {
                        strLargessRange += " or " + lg.LargessAreaSQL;
                        strLargessIDs += "," + lg.LargessID;
                    }
                }

                // The reference control is initialised from a small XML block whose
                // ParentCondition attribute carries the combined range, and then multi-select is
                // turned on.
                XmlDocument xmlDoc = new XmlDocument();
                this.RefControl.RefName = "";
                this.RefControl.BackText = UFIDA_Retail_Discount.RES_STR_INFO_0026;
                //xml初始化查询的参数信息
                string initValueXml = "<Data>" +
                                       "<ShowIcon Value='true'/>" +
                                       "<Template Value='Ref_BarCodeForSale'/>" +
                                       "<ParentCondition Value='' />" +
                                       "</Data>";
                xmlDoc.LoadXml(initValueXml);

                xmlDoc.DocumentElement.SelectSingleNode("/Data/ParentCondition").Attributes["Value"].Value = strLargessRange;
                this.RefControl.InitControl(xmlDoc.DocumentElement);

                // The add and edit range properties both take the combined range.
                this.LargessAreaSQL = strLargessRange;//增加赠品范围
                this.ItemRangeSQL = strLargessRange;//编辑赠品范围
                this.RefControl.MultiSelect = 1;
                ((Control)this.RefControl).Tag = strLargessIDs;

                this.RefControl.Focus();
            }
            else
            {
                #region 设置选择商品限制
                // Otherwise the picker is limited to this gift's own range, with single selection,
                // the clear button hidden, and Tag holding only this gift's ID.
                XmlDocument xmlDoc = new XmlDocument();
                this.RefControl.RefName = "";
                this.RefControl.MultiSelect = 0;
                this.RefControl.BackText=UFIDA_Retail_Discount.RES_STR_INFO_0026;
                //xml初始化查询的参数信息
                string initValueXml = "<Data>" +
                                       "<ShowIcon Value='true'/>" +
                                       "<Template Value='Ref_BarCodeForSale'/>" +
                                       "<ParentCondition Value='' />" +
                                       "</Data>";
                xmlDoc.LoadXml(initValueXml);
                xmlDoc.DocumentElement.SelectSingleNode("/Data/ParentCondition").Attributes["Value"].Value = objLargess.LargessAreaSQL;
                this.RefControl.InitControl(xmlDoc.DocumentElement);

                this.RefControl.ShowIcon = true;
                this.RefControl.ShowBtnClear = false;
                this.ItemRangeSQL = objLargess.LargessAreaSQL;
                ((Control)this.RefControl).Tag = objLargess.LargessID;
                this.RefControl.Focus();
                #endregion
            }
        }
        /// <summary>
        /// 赠品商品数量总计
        /// </summary>
        /// <param name="LargessID"></param>
        /// <returns></returns>
        public double LargessQuantityTotal(string LargessID)
        {
            // Sums Quantity over every row whose LargessID equals the given ID, walking from the
            // last row to the first; if no row matches, the result is 0.
            double SumQuantity = 0;
            ModelItem objModelItem = new ModelItem();
            for (int i = this.Count - 1; i >= 0; i--)
            {
                objModelItem = this[i];
                if (objModelItem.LargessID.Equals(LargessID))
                {
                    SumQuantity += objModelItem.Quantity;
                }
            }
            return SumQuantity;
        }

        /// <summary>
        /// 判断赠品是否免费商品
        /// </summary>
        /// <param name="largessesID">赠品ID</param>
        /// <returns>锁定修改结果</returns>
        public bool LargessesFree(string largessesID)
        {
            // Checks that every row recorded under this gift falls inside its free range. An empty
            // ID counts as free. When some rows fall outside, it selects the first of them, shows
            // a message listing their row numbers, and returns false.
            if (largessesID.Equals(""))
            {
                return true;
            }
            ModelLargess objModeLargess = new ModelLargess();
            objModeLargess = this.ReadLargesses(largessesID);

            // Works on a copy limited to this gift's rows and sorted by GUID, so the filters and
            // name edits below do not touch the live rows.
            DataTable dtItemLargess = this.Copy();
            DataView dv = dtItemLargess.DefaultView;
            dv.RowFilter = string.Format("fchrLargessID='{0}'", largessesID);
            dv.Sort = "GUID";
            dtItemLargess = dv.ToTable().Copy();
            for (int i = 0; i < dtItemLargess.Rows.Count; i++)
            {
                // The two resource texts are stripped from item names first, so the free-range
                // filter below is applied to names without them.
                dtItemLargess.Rows[i]["fchrItemName"] = dtItemLargess.Rows[i]["fchrItemName"].ToString().Replace(UFIDA_Retail_Discount.RES_STR_INFO_0054, "").Replace(UFIDA_Retail_Discount.RES_STR_INFO_0055, "");
            }
            dv = dtItemLargess.DefaultView;
            dv.RowFilter = objModeLargess.LargessFreeAreaSQL;
            dv.Sort = "GUID";
            DataTable dtLargess = dv.ToTable().Copy();
            string strCount = "";
            bool bfree = true;
            // Row positions are collected only when some rows are missing from the free set. Each
            // row of the copy whose GUID is not in the filtered rows adds its 1-based position in
            // this table, found by GetRowNum, followed by "、". For example, if the 2nd and 5th
            // rows are outside the range, the list becomes "2、5".
            if (!dtItemLargess.Rows.Count.Equals(dtLargess.Rows.Count))
            {
                for (int i = 0; i < dtItemLargess.Rows.Count; i++)//商品行
                {
                    for (int j = 0; j < dtLargess.Rows.Count; j++)//免费商品行
                    {
                        if (dtItemLargess.Rows[i]["GUID"].ToString().Equals(dtLargess.Rows[j]["GUID"].ToString()))
                        {
                            break;
                        }
                        else
                        {
                            if (j.Equals(dtLargess.Rows.Count - 1))
                            {
                                strCount += GetRowNum(dtItemLargess.Rows[i]["GUID"].ToString()) + 1 + "、";
                            }
                        }
                    }
                    // When the filtered set is empty the inner loop never runs, so this separate
                    // check adds every row.
                    if (dtLargess.Rows.Count.Equals(0))//如果商品只要一个时，避免上面判断不出来
                    {
                        strCount += GetRowNum(dtItemLargess.Rows[i]["GUID"].ToString()) + 1 + "、";
                    }
                }
                strCount = strCount.TrimEnd('、');
                if (!strCount.Equals("") && !strCount.Equals("-1"))
                {
                    // The first listed number, turned back to 0-based, is the row that gets
                    // selected.
                    SelecteGuidRow(Convert.ToInt32(strCount.Split('、')[0]) - 1);
                    string info = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0025, objModeLargess.QuomodoName, objModeLargess.LargessAreaDescription);
                    MessageBox("修改商品", "XGSP0006", info, strCount);
                    bfree = false;
                }
            }
            return bfree;
        }
        /// <summary>
        /// Checks gift records in AllLargessesID order and stops at the first record chosen from
        /// several items, so records after it go unchecked. For any earlier record whose
        /// LargessCount exceeds LargessQuantity, it shows a message with the quantity and the range
        /// description and returns false; otherwise it returns true.
        /// </summary>
        public bool IsLargessesQuantity
        {
            get
            {
                ArrayList strAllIDs = this.AllLargessesID;
                ModelLargess objModelGiftToken = new ModelLargess();
                string strLargessID = "";
                string strQuantity = "";//数量加商品类别描述
                bool check = true;
                for (int i = 0; i < strAllIDs.Count; i++)//赠品单（买就赠给）
                {
                    strLargessID = strAllIDs[i].ToString();
                    objModelGiftToken = this.ReadLargesses(strLargessID);
                    if (objModelGiftToken.IsSelectLargess)
                    {
                        break;
                    }
                    if (objModelGiftToken.LargessCount - objModelGiftToken.LargessQuantity > 0)//赠品数量不正确
                    {
                        strQuantity = objModelGiftToken.LargessQuantity.ToString((SysPara.FormatQuantity()));
                        strQuantity += UFIDA_Retail_Discount.RES_STR_INFO_0021 + objModelGiftToken.LargessAreaDescription;
                        MessageBox("保存单据", "BCDJ0017", objModelGiftToken.BluePrintName, objModelGiftToken.QuomodoName, strQuantity);
                        check = false;
                        break;
                    }
                }
                return check;
            }
        }
        /// <summary>
        /// Checks each gift record in both directions and returns false at the first mismatch. A
        /// LargessCount above LargessQuantity shows the RES_STR_INFO_0022 warning, and one below it
        /// shows the RES_STR_INFO_0023 warning. Unlike IsLargessesQuantity, it does not stop at
        /// gifts chosen from several items.
        /// </summary>
        public bool IsSceneLargessesQuantity
        {
            get
            {
                ArrayList strAllIDs = this.AllLargessesID;
                ModelLargess objModelGiftToken = new ModelLargess();
                string strLargessID = "";
                string strQuantity = "";//数量加商品类别描述
                bool check = true;
                for (int i = 0; i < strAllIDs.Count; i++)//赠品单（买就赠给）
                {
                    strLargessID = strAllIDs[i].ToString();
                    objModelGiftToken = this.ReadLargesses(strLargessID);
                    string strMessage = "";
                    if (objModelGiftToken.LargessCount - objModelGiftToken.LargessQuantity > 0)//赠品数量不足
                    {

                        double _temp = objModelGiftToken.LargessQuantity;
                        strQuantity = _temp.ToString(SysPara.FormatQuantity());
                        strQuantity += UFIDA_Retail_Discount.RES_STR_INFO_0021 + objModelGiftToken.LargessAreaDescription;
                        strMessage = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0022, objModelGiftToken.BluePrintName, objModelGiftToken.QuomodoName, strQuantity);
                        RetailMessageBox.ShowWarning(strMessage);
                        check = false;
                        break;
                    }
                    if (objModelGiftToken.LargessCount - objModelGiftToken.LargessQuantity < 0)//赠品数量过多
                    {
                        strQuantity = objModelGiftToken.LargessQuantity.ToString((SysPara.FormatQuantity()));
                        strQuantity += UFIDA_Retail_Discount.RES_STR_INFO_0021 + objModelGiftToken.LargessAreaDescription;
                        strMessage = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0023, objModelGiftToken.BluePrintName, objModelGiftToken.QuomodoName, strQuantity);
                        RetailMessageBox.ShowWarning(strMessage);
                        check = false;
                        break;
                    }
                }
                return check;
            }
        }
        /// <summary>
        /// 查找指定GUID所在的行号
        /// </summary>
        /// <param name="strGuid"></param>
        /// <returns></returns>
        private int GetRowNum(string strGuid)
        {
            // Returns the 0-based index of the first row whose GUID text matches, or -1 when none
            // does.
            for (int i = 0; i < this.Count; i++)
            {
                if (this.Rows[i]["GUID"].ToString().Equals(strGuid))
                {
                    return i;
                }
            }
            return -1;
        }
        /// <summary>
        /// Turns the given item into a gift, using a gift ID taken from the reference control's
        /// Tag, writes the item back to the table at its RowIndex, and returns true. When Tag is
        /// null or empty, nothing changes and it returns false.
        /// </summary>
        public bool ItemLargessesUpdate(ref ModelItem objModelItem)
        {
            bool isItemLargessesUpdate = false;
            if (((Control)this.RefControl).Tag != null && !((Control)this.RefControl).Tag.ToString().Equals(""))
            {
                string LargessID = "";//赠品号
                #region 买就送的赠品和买送多种商品的赠品 却只选了一种赠品时，应该默认赠买就送的赠品
                // A Tag holding a comma list comes from a group of several gifts. In that case
                // each free gift whose free range matches at least one row without a promotion
                // ploy ID is tried, and the last one found wins. If none matches, the Tag text
                // itself is used as the ID.
                if (((Control)this.RefControl).Tag.ToString().IndexOf(',') != -1)//选到多件赠品中的一种时为的Tag为38,3a这种形式
                {
                    ModelLargess objLargess;
                    foreach (string largessid in this.hashLargessNoMoney.Keys)//判断单据中存在买就送赠品或买就送赠品范围自由
                    {
                        objLargess = (ModelLargess)this.hashLargessNoMoney[largessid.ToString()];
                        DataRow[] drs = this.Select(objLargess.LargessFreeAreaSQL + "And (fchrPromotionPloyID is null or fchrpromotionployid='')");
                        if (drs != null && drs.Length > 0)
                        {
                            LargessID = objLargess.LargessID;
                        }
                    }
                }
                #endregion
                if (LargessID.Equals(""))
                {
                    LargessID = ((Control)this.RefControl).Tag.ToString();
                }
                ModelLargess objModelLargess = this.ReadLargesses(LargessID);

                #region 修改当前毛利
                // LargessType 1 marks a charged gift and 2 a free one.
                if (objModelLargess.LargessAddMoney > 0)
                {
                    objModelItem.LargessType = 1;
                }
                else
                {
                    objModelItem.LargessType = 2;
                }
                #endregion
                
                // The row's amounts follow from the gift unit price. For example, with quantity 2,
                // quote price 30 and gift unit price 5, FactSellMoney is 10, AccountReceivable is
                // 60, and both DiscountMoney and SalesPromotionMoney are 50.
                objModelLargess.LargessCount = objModelItem.Quantity;
                objModelItem.SalesPromotionPrice = objModelLargess.LargessUnitPrice;
                objModelItem.DisUnitPrice = objModelLargess.LargessUnitPrice;
                objModelItem.FactSellMoney = objModelItem.Quantity * objModelItem.DisUnitPrice;
                objModelItem.AccountReceivable = objModelItem.QuotePrice * objModelItem.Quantity;
                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                objModelItem.SalesPromotionMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                objModelItem.LargessID = objModelLargess.LargessID;
                objModelItem.IsSalesPromotion = true;
                objModelItem.SalesPromotionID = objModelLargess.SalesPromotionID;
                objModelItem.BluePrintID = objModelLargess.BluePrintID;//蓝图优惠ID
                objModelItem.PreferentialQuomodoIDs = objModelLargess.PreferentialQuomodoID;//优惠规则明细ID

                #region 赠品改名记录
                // The item name gets the free format when the unit price is zero or less, and the
                // paid format otherwise.
                if (objModelLargess.LargessUnitPrice <= 0)//成交价为零免费赠送
                {
                    objModelItem.ItemName = String.Format(UFIDA_Retail_Discount.RES_STR_INFO_0052, objModelItem.ItemName);//商品+[赠]
                }
                else//收费赠送
                {
                    objModelItem.ItemName = String.Format(UFIDA_Retail_Discount.RES_STR_INFO_0053, objModelItem.ItemName);//商品+[赠￥]
                }
                #endregion
                // The row is written back here, before IsAddToCounter is set below.
                this.Update(objModelItem, objModelItem.RowIndex);

                #region  重计数量和数量

                // IsAddToCounter is set only when the control's condition contains either marker
                // text.
                if (this.RefControl.ParentCondition.IndexOf("888888888") != -1 || this.RefControl.ParentCondition.IndexOf("666666666") != -1)
                {
                    objModelItem.IsAddToCounter = true;
                }
                #endregion
                isItemLargessesUpdate = true;
            }
            return isItemLargessesUpdate;
        }
        #endregion

        #region 礼品卡赠送属性集
        /// <summary>
        /// Exposes the free gift token table directly; assigning it replaces the table that
        /// SaveCheckAddGiftToken reads.
        /// </summary>
        public Hashtable HashGiftTokenNoMoney
        {
            get { return hashGiftTokenNoMoney; }
            set { hashGiftTokenNoMoney = value; }
        }

        public Hashtable HashGiftTokenAddMoney
        {
            get { return hashGiftTokenAddMoney; }
            set { hashGiftTokenAddMoney = value; }
        }
        /// <summary>
        /// 保存检查添加礼品卡或者代金卡
        /// </summary>
        /// <returns></returns>
        public bool SaveCheckAddGiftToken
        {
            // Returns true as soon as any free gift token has GiftTokenQuantity greater than
            // GiftTokenCount, calling SelecteGuidRow with the row count just before. It returns
            // false when no token does, including when the table is empty.
            get
            {
                ModelGiftToken objModelGiftToken = new ModelGiftToken();
                foreach (Object objects in hashGiftTokenNoMoney.Values)
                {
                    objModelGiftToken = (ModelGiftToken)objects;
                    if (objModelGiftToken.GiftTokenQuantity > objModelGiftToken.GiftTokenCount)
                    {
                        SelecteGuidRow(Count);
                        return true;
                    }
                }
                return false;
            }
        }
        #endregion
      
    }
    #endregion
}
