/*
 * Applies promotion prices to sale rows. It loads the price rows for the promotion and walks every
 * sale row that has no promotion ID yet. For each one, SalesPromotionPriceAccount scans a run of
 * price rows with the same item ID and returns the best match through ref parameters. That match
 * depends on the free attribute columns and optional quantity bounds. In check mode the first
 * usable match writes 判断结果 = "True" and returns. Otherwise PromotionPriceItemAccount sets the
 * price, the discount amounts and the tags, and writes the item back into its ItemData. At the end
 * the promotion's 折扣状态 is always set to "True", and the must-include tags are set only outside
 * check mode.
 */
using System;
using System.Data;
using System.Text;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 促销价
    /// </summary>
   public class PromotionPrice:PreferentialQuomodo,IPreferentialQuomodo
    {
        #region 方法

        #region Public 方法
        /// <summary>
        /// 核算
        /// </summary>
        /// <param name="objItemData">销售数据</param>
        /// <param name="objMdlQuomodo"></param>
        public  void ItemAccount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            bool boolIsExecute = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            string strVIPRuleQuomodo = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            ModelPreferentialQuomodoDetail objMdlQdDetail = new ModelPreferentialQuomodoDetail();
            string strSalesPromotionID = objMdlQuomodo.PreferentialQuomodoID;
            DataTable dtPromotionPrice = DiscountData.GetPromotionPrice(strSalesPromotionID);
            ModelItem objModelItem = new ModelItem();
            double dbSalesPromotionPrice = 0.00;
            string strSpecial = "";
            string strQuomodoMode = objMdlQuomodo.QuomodoMode;
            string strCondition = objMdlQuomodo.Condition;
            int intIndex = 0;
            int intNum = 0;
            for (int i = 0; i < objItemData.Count; i++)
            {
                // A sale row that already carries a promotion ID is left alone, so one row gets
                // only one promotion price.
                if (Tools.GetStringColumnValue(objItemData.Rows[i]["fchrPromotionID"]).Length > 0)
                {
                    continue;
                }

                for (int k = 0; k < dtPromotionPrice.Rows.Count; k++)
                {
                    // Set to -1 before each call. If it is still -1 afterwards, no price row fit
                    // this sale row in the scanned run.
                    intNum = -1;
                    intIndex = k;
                    SalesPromotionPriceAccount(dtPromotionPrice, objItemData.Rows[i], ref intNum, ref intIndex);

                    if (!intNum.Equals(-1))
                    {
                        // intNum indexes the price table, so the price and the special flag come
                        // from the chosen price row.
                        dbSalesPromotionPrice = Tools.GetDblColumnValue(dtPromotionPrice.Rows[intNum]["flotPromotionPrice"]);
                        strSpecial = dtPromotionPrice.Rows[intNum]["ftinSpecial"].ToString();
                        objModelItem = objItemData[i];

                        // Rows with zero or negative quantity are skipped, as are rows whose
                        // ItemModel is 0.
                        if (objModelItem.Quantity <= 0)
                        {
                            continue;
                        }
                        if (objModelItem.ItemModel.Equals(0))
                        {
                            continue;
                        }
                        //是否执行操作
                        if (boolIsExecute)
                        {
                            // In check mode, the first sale row that matches proves the promotion
                            // applies, and nothing is changed.
                            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                            return;
                        }
                        PromotionPriceItemAccount(ref objModelItem, objMdlQuomodo, objMdlDisInfo, strSpecial, dbSalesPromotionPrice);
                    }

                    // SalesPromotionPriceAccount moves intIndex to the last row it consumed, so
                    // k++ continues at the next unscanned price row. For example, with item A at
                    // price rows 0–2 and item B at row 3, a sale row for A returns index 2, and
                    // the next call starts at 3.
                    k = intIndex;
                }
            }
            // This is written on every path that reaches here, whether or not any row was priced.
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "True");
            if (!boolIsExecute)
            {
                // In check mode no tags are written. Once a row matches, check mode has already
                // returned before this point.
                Utility.SetTagMustIncludeItems(objItemData, objMdlQuomodo.ContItemRangeSQL, objMdlQuomodo.SalesPromotionID);
            }
        }

        /// <summary>
        /// 判断数据表的行是否符合折扣条件
        /// </summary>
        /// <param name="objTPromotionPrice">单个活动的数据表</param>
        /// <param name="objRow">销售表的一行</param>
        private bool SalesPromotionPriceAccount(DataTable objTPromotionPrice, DataRow objRow, ref int intNum, ref int index)
        {
            // The last row in the run whose ten free columns are all empty. It is used as the
            // fallback when no row matches on specific attributes.
            int intIndexOfNull = -1;
            int intMaxEquelNum = 0;
            int intEquelNum = 0;
            int intNullNum = 0;
            bool boolMatchAll = false;
            string strPromotionFree = "";
            string strRowFree = "";

            double dblSumFixSale;

            StringBuilder strBFilter = new StringBuilder();
            int t = 0;
            // The scan starts at index and examines only consecutive price rows with the sale
            // row's item ID. The first row with a different ID ends it.
            for (int i = index; i < objTPromotionPrice.Rows.Count; i++)
            {
                intEquelNum = 0;
                intNullNum = 0;
                boolMatchAll = true;
                strBFilter.Length = 0;

                if (objRow["fchrItemID"].ToString().Equals(objTPromotionPrice.Rows[i]["fchrItemID"].ToString()))
                {
                    // This filter picks the sale rows for the same item and the same specified
                    // attributes. The quantity-limit check below uses it to add up quantities.
                    strBFilter.AppendFormat("fchrItemID = '{0}'", objRow["fchrItemID"].ToString().Replace("'", "''"));
                    // The ten free columns fchrFree1 to fchrFree10. A blank value in the price row
                    // matches anything. A non-blank value must equal the sale row's value after
                    // trimming, or the row is rejected.
                    for (int j = 1; j <= 10; j++)
                    {
                        strPromotionFree = objTPromotionPrice.Rows[i]["fchrFree" + j.ToString()].ToString();
                        strRowFree = objRow["fchrFree" + j.ToString()].ToString();

                        if (!strPromotionFree.Equals(""))
                        {
                            strBFilter.Append(" and ");
                            strBFilter.AppendFormat("fchrFree{0} = '{1}'", j.ToString(), strRowFree.Replace("'", "''"));
                        }

                        //strPromotionFree<>strRowFree 代表要么（strPromotionFree为空并且strRowFree非空）要么他们都非空但不相等
                        if (strPromotionFree.Trim().Equals(strRowFree.Trim()))
                        {
                            // Positions where both values are blank also count as equal, so an
                            // exact blank-for-blank match scores up to 10.
                            intEquelNum += 1;
                        }
                        else
                        {
                            if (!strPromotionFree.Equals(""))
                            {
                                boolMatchAll = false;
                                break;
                            }
                        }

                        if (strPromotionFree.Equals(""))
                        {
                            intNullNum += 1;
                        }
                    }
                    //后加的（用于促销价多行一起，而且条件里面有数量限制的情况下使用）
                    if (objTPromotionPrice.Rows[i]["flotMinQuantity"] != DBNull.Value || objTPromotionPrice.Rows[i]["flotMaxQuantity"] != DBNull.Value)
                    {
                        double dblTotQuantity = Tools.GetDblColumnValue(objRow.Table.Compute("sum(flotQuantity)", strBFilter.ToString()));
                        dblSumFixSale = Math.Round(dblTotQuantity,Tools.GetIntSysPara("QuantityDecimalDigits"));
                        if (objTPromotionPrice.Rows[i]["flotMinQuantity"] != DBNull.Value && dblSumFixSale < Tools.GetDblColumnValue(objTPromotionPrice.Rows[i]["flotMinQuantity"]))
                        {
                            boolMatchAll = false;
                        }
                        if (objTPromotionPrice.Rows[i]["flotMaxQuantity"] != DBNull.Value && dblSumFixSale >= Tools.GetDblColumnValue(objTPromotionPrice.Rows[i]["flotMaxQuantity"]))
                        {
                            boolMatchAll = false;
                        }
                    }
                    if (boolMatchAll)
                    {
                        // A fully blank price row is remembered as the fallback even when a more
                        // specific row wins.
                        if (intNullNum.Equals(10))
                        {
                            intIndexOfNull = i;
                        }
                        // The comparison is strictly greater, so ties keep the earlier row. A row
                        // with a score of 0 can only be chosen through the blank fallback.
                        if (intEquelNum > intMaxEquelNum)
                        {
                            //赋值所合适的表行
                            intMaxEquelNum = intEquelNum;
                            intNum = i;
                        }
                    }
                }
                else
                {
                    // The first row with a different item ID ends the run. The caller sees the
                    // best match found so far.
                    t = i;
                    //表格中没有适合的数据则使用代表促销方式的行(意思为自由)
                    if (intNum.Equals(-1))
                    {
                        intNum = intIndexOfNull;

                    }
                    // Setting index to one before the stopping row means the caller's k++ lands on
                    // that row. If the run stopped at its first row, index is left unchanged.
                    if (t > index)
                    {
                        index = t - 1;
                    }

                    // Both exits return true. The caller uses only intNum and index.
                    return true;
                }
            }

            //表格中没有适合的数据则使用代表促销方式的行(意思为自由)
            if (intNum.Equals(-1))
            {
                intNum = intIndexOfNull;
            }
            // Reaching the end of the table pushes index to Count, so the caller's loop ends.
            index = objTPromotionPrice.Rows.Count;
            return true;
        }

        private bool PromotionPriceItemAccount(ref ModelItem objModelItem, ModelPreferentialQuomodo objMdlQuomodo, ModelDiscountInfo objMdlDisInfo, string strSpecial, double dbSalesPromotionPrice)
        {
            string strDiscountTagBefore = objModelItem.DiscountTag;
            string strQuomodoMode = objMdlQuomodo.QuomodoMode;
            string strCondition = objMdlQuomodo.Condition;
            // If the item's tag shows this mode and condition already apply, the item is left
            // unchanged and false is returned.
            if (Utility.IsDiscountQuomodoExist(strQuomodoMode, strCondition, strDiscountTagBefore))
            {
                return false;
            }
            //促销价计算
            objModelItem.DisUnitPrice = dbSalesPromotionPrice;
            // The discount is the list amount minus the promotion amount. For example, quote price
            // 12, promotion price 9 and quantity 3 give AccountReceivable 36, FactSellMoney 27 and
            // a discount of 9.
            objModelItem.FactSellMoney = dbSalesPromotionPrice * objModelItem.Quantity;
            //折扣金额计算
            objModelItem.AccountReceivable = objModelItem.QuotePrice * objModelItem.Quantity;
            objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
            objModelItem.SalesPromotionMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
            // For VIP items the VIP discount money is taken out of the card-type discount and
            // cleared. The rate is then recomputed as a percentage of AccountReceivable, with 0
            // when AccountReceivable is 0.
            if (objModelItem.ModelVIP.IsVIP)
            {
                objModelItem.CardTypeDisMoney = objModelItem.CardTypeDisMoney - objModelItem.ModelVIP.VipDiscountMoney;
                objModelItem.ModelVIP.VipDiscountMoney = 0;
                if (objModelItem.AccountReceivable != 0)
                {
                    objModelItem.CardTypeDisRate = objModelItem.CardTypeDisMoney / objModelItem.AccountReceivable * 100;
                }
                else
                {
                    objModelItem.CardTypeDisRate = 0;
                }
            }
            // A special value of "100" in the price row means the item keeps its current Special.
            if (strSpecial.Equals("100"))
            {
                strSpecial = objModelItem.Special;
            }
            // The Special the item had before the promotion is kept in PromotionPriceSpecial
            // before it is overwritten.
            objModelItem.PromotionPriceSpecial = objModelItem.Special;
            objModelItem.Special = strSpecial;
            objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;

            //促销价促销活动tag
            Utility.SetSalesPromotionTag(ref objModelItem, objMdlQuomodo, objMdlDisInfo);

            // Changes to the ModelItem reach the sale table only through this write-back to its
            // row.
            objModelItem.ItemData.Update(objModelItem, objModelItem.RowIndex);
            return true;
        }
        #endregion

        #endregion

        #region ToString

        /// <summary>
        /// Returns the display name used for this promotion type.
        /// </summary>
        public override string ToString()
        {
            return "促销价";
        }

        #endregion
    }
}
