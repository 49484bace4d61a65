/*
 * Applies sales promotions to the line items of a retail document and keeps each line's money
 * fields consistent. The entry points (percentage discount, fixed-amount discount split by
 * quantity or by money, gift token, and gift item) walk the lines of a selected range, find the
 * matching line in the full item set by GUID, and write the changes back there. For each line they
 * first call VipPriceRule, then recompute the money fields, then tag the line through
 * SetSalesPromotionTag, then call Update. They share state through attributes of the "促销活动" node
 * on ModelDiscountInfo. "是执行判断" switches a method to a check-only mode that writes only "判断结果",
 * and "折扣状态" is set to True once a promotion has been applied. The remaining helpers test VIP card
 * classes, required items and thresholds, and read the vipcardtype table to see whether a card
 * type uses mode 1 of fintDiscountModle.
 */
#pragma warning disable 1591
namespace UFIDA.Retail.Discount
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Windows.Forms;

    using UFIDA.Retail.Utility;
    using UFIDA.Retail.Business.Common.Actions;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Business.Common;

    /// <summary>
    /// 折扣规则用到的工具类
    /// </summary>
    internal class Utility
    {
        #region 成員方法

        /// <summary>
        /// 将小数部分截掉，只取出整数的部分
        /// </summary>
        /// <param name="Number">传入的数据</param>
        /// <returns>支取的整数值</returns>
        public static double INT(double Number)
        {
            // Math.Floor rounds toward negative infinity, so INT(2.7) returns 2 but INT(-2.3)
            // returns -3, not -2.
            return Math.Floor(Number);
        }

        /// <summary>
        /// 返回两个数中最小的那一个
        /// </summary>
        /// <param name="NumberA">数值， Range，FieldItem，或任何可以成为指定类型字段值集合</param>
        /// <param name="NumberB">数值， Range，FieldItem，或任何可以成为指定类型字段值集合</param>
        /// <returns>返回最小的值（来自两个值）</returns>
        public static double MIN(double NumberA, double NumberB)
        {
            // Math.Min returns NaN if either argument is NaN. Otherwise it returns the smaller
            // value, e.g. MIN(3.5, 2) gives 2.
            return Math.Min(NumberA, NumberB);
        }

        /// <summary>
        /// Decides, before a promotion is priced, whether a line keeps its VIP price or is put back
        /// to its quote price. The outcome depends on the VIP participation rule read from the
        /// promotion node. ModelItem is changed in place, and every caller in this class runs this
        /// before its own arithmetic, because that arithmetic starts from SalesPromotionPrice,
        /// DisUnitPrice and FactSellMoney.
        /// </summary>
        public static void VipPriceRule(ref ModelItem objModelItem, string vipPriceRule)
        {
            // For any rule other than RES_STR_INFO_0033, a line whose IsGiftTokenVIPDiscount or
            // IsCardVIPDiscount flag is 0 keeps its VIP price and nothing on it changes.
            if (vipPriceRule != UFIDA_Retail_Discount.RES_STR_INFO_0033)
            {
                if (objModelItem.ItemData.IsGiftTokenVIPDiscount == 0 || objModelItem.ItemData.IsCardVIPDiscount == 0) //不参与折上折0,参与折上折1,兼容以前的零售数据
                {
                    return;
                }
            }
            // Only lines of a VIP customer that still carry IsFirstVipPriceRule are reset. The
            // flag is not cleared here. A second call subtracts nothing from CardTypeDisMoney,
            // because VipDiscountMoney is set to 0 at the end of the first reset.
            if (objModelItem.ModelVIP.IsVIP && objModelItem.IsFirstVipPriceRule) //如果注销VIP,要把VIP的费用加回去
            {
                if (vipPriceRule.Equals(UFIDA_Retail_Discount.RES_STR_INFO_0033)) //给原价优惠(参与折上折0)
                {
                    // SetSalesPromotionTag sets IsSalesPromotion to true. So a line that an
                    // earlier promotion has already tagged keeps its current prices when a later
                    // promotion reaches it.
                    if (!objModelItem.IsSalesPromotion) //不能给赠品
                    {
                        //恢复原价,并重新计算分摊额
                        objModelItem.SalesPromotionPrice = objModelItem.QuotePrice;
                        objModelItem.DisUnitPrice = objModelItem.QuotePrice;
                        objModelItem.FactSellMoney = objModelItem.SalesPromotionPrice * objModelItem.Quantity;
                        // Takes this line's VIP discount out of the card-type discount total, so
                        // the total holds only discounts that still apply.
                        objModelItem.CardTypeDisMoney = objModelItem.CardTypeDisMoney -
                                                        objModelItem.ModelVIP.VipDiscountMoney;
                        // A zero receivable would make the rate below divide by zero, so such a
                        // line is given the full-price rate of 100.
                        if (objModelItem.AccountReceivable == 0)
                        {
                            objModelItem.DiscountCardRate = 100;
                        }
                        else
                        {
                            // The rate is the percent of the receivable still payable after card
                            // discounts. For example, receivable 100 with CardTypeDisMoney 20
                            // gives 80.
                            objModelItem.DiscountCardRate = (objModelItem.AccountReceivable - objModelItem.CardTypeDisMoney) /
                                             objModelItem.AccountReceivable * 100;
                        }
                        // Zero VIP money and a 100 rate record that no VIP discount remains on the
                        // line. They also make a repeated reset subtract nothing.
                        objModelItem.ModelVIP.VipDiscountMoney = 0;
                        objModelItem.ModelVIP.VipDiscountRate = 100;
                    }
                }
                else if (vipPriceRule.Equals(UFIDA_Retail_Discount.RES_STR_INFO_0034)) //给99折下的优惠(参与折上折1)
                {
                    // A discount level ID is needed to look up the card type. Without one, the
                    // line keeps its VIP price.
                    if (!string.IsNullOrEmpty(objModelItem.ModelVIP.VipDiscountLevelID) && !objModelItem.IsSalesPromotion) //不能给赠品
                    {
                        // Single quotes in the ID are doubled so it stays one string literal in
                        // the query. The SQL Server hint WITH(NOLOCK) reads without taking shared
                        // locks.
                        string strSQL = string.Format("SELECT fintDiscountModle,fintVipPriceClass FROM vipcardtype WITH(NOLOCK) WHERE fchrVipCardTypeID='{0}'",
                                                   objModelItem.ModelVIP.VipDiscountLevelID.Replace("'", "''"));
                        DataTable dtCardType = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                        // If the card type is not found, the line keeps its VIP price.
                        if (dtCardType != null && dtCardType.Rows.Count > 0)
                        {
                            DataRow drCardType = dtCardType.Rows[0];
                            int iDiscModel = Tools.GetIntColumnValue(drCardType["fintDiscountModle"]);
                            // Only card types whose fintDiscountModle is 1 are reset. Any other
                            // value leaves the VIP price in place.
                            if (iDiscModel == 1) //0,原价模式；1,折后价模式
                            {
                                //恢复原价,并重新计算分摊额
                                objModelItem.SalesPromotionPrice = objModelItem.QuotePrice;
                                // Same reset as in the RES_STR_INFO_0033 branch: quote price
                                // restored, sold amount rebuilt, card discount total and rate
                                // recomputed, VIP fields cleared.
                                objModelItem.DisUnitPrice = objModelItem.QuotePrice;
                                objModelItem.FactSellMoney = objModelItem.SalesPromotionPrice * objModelItem.Quantity;
                                objModelItem.CardTypeDisMoney = objModelItem.CardTypeDisMoney -
                                                                objModelItem.ModelVIP.VipDiscountMoney;
                                if (objModelItem.AccountReceivable == 0)
                                {
                                    objModelItem.DiscountCardRate = 100;
                                }
                                else
                                {
                                    objModelItem.DiscountCardRate = (objModelItem.AccountReceivable - objModelItem.CardTypeDisMoney) /
                                                     objModelItem.AccountReceivable * 100;
                                }
                                objModelItem.ModelVIP.VipDiscountMoney = 0;
                                objModelItem.ModelVIP.VipDiscountRate = 100;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 设置促销折扣标记
        /// </summary>
        public static void SetSalesPromotionTag(ref ModelItem objModelItem, ModelPreferentialQuomodo objMdlQuomodo, ModelDiscountInfo objMdlDisInfo)
        {
            // Type, tag and name are overwritten by the latest promotion. The IDs below are
            // collected into comma-separated lists, so a line reached by several promotions keeps
            // all of their IDs.
            objModelItem.DiscountType = objModelItem.DiscountTypeFormat(objMdlQuomodo.QuomodoMode);//促销折扣类型
            objModelItem.DiscountTag = objModelItem.DiscountTagFormat(objMdlQuomodo.QuomodoMode, objMdlQuomodo.Condition);//促销折扣标记
            objModelItem.DiscountName = objMdlDisInfo.DiscountName;//促销折扣方案名称
            // Trim makes a whitespace-only ID count as empty, so it is replaced rather than
            // appended to. SalesPromotionID must not be null here.
            if (objModelItem.SalesPromotionID.Trim().Equals(string.Empty))
            {
                objModelItem.SalesPromotionID = objMdlQuomodo.SalesPromotionID;//促销折扣主题方案ID
                objModelItem.BluePrintID = objMdlQuomodo.BluePrintID;//促销折扣方案ID
            }
            else
            {
                if (!string.IsNullOrEmpty(objModelItem.SalesPromotionID))
                {
                    // Appends the new ID. For example, "P1" followed by "P2" becomes "P1,P2".
                    // Repeated IDs are not filtered out.
                    objModelItem.SalesPromotionID = objModelItem.SalesPromotionID + "," + objMdlQuomodo.SalesPromotionID;//促销折扣主题方案ID
                }
                else
                {
                    objModelItem.SalesPromotionID = objMdlQuomodo.SalesPromotionID;//促销折扣主题方案ID
                }
                // BluePrintID follows the same pattern. It is only appended to when
                // SalesPromotionID was already non-empty; otherwise both are overwritten together
                // above.
                if (!string.IsNullOrEmpty(objModelItem.BluePrintID))
                {
                    objModelItem.BluePrintID = objModelItem.BluePrintID + "," + objMdlQuomodo.BluePrintID;
                }
                else
                {
                    objModelItem.BluePrintID = objMdlQuomodo.BluePrintID;//促销折扣方案ID
                }
            }
            // PreferentialQuomodoIDs must not be null. It grows as "Q1", then "Q1,Q2", and so on,
            // one entry per call.
            if (objModelItem.PreferentialQuomodoIDs.Equals(string.Empty))
            {
                objModelItem.PreferentialQuomodoIDs = objMdlQuomodo.PreferentialQuomodoID;//促销折扣方案模式ID组
            }
            else
            {
                objModelItem.PreferentialQuomodoIDs += string.Format(",{0}", objMdlQuomodo.PreferentialQuomodoID);
            }
            //赠品记录名字
            if (!objModelItem.IsSalesPromotion)
            {
                // The name goes through the RES_STR_INFO_0030 format with the old name as {0}.
                // Setting IsSalesPromotion right after ensures the format is applied only once,
                // however many promotions tag the line.
                objModelItem.ItemName = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0030, objModelItem.ItemName);
                objModelItem.IsSalesPromotion = true;
            }
        }

        /// <summary>
        /// 设置促销折扣标记
        /// </summary>
        public static void OldSetSalesPromotionTag(ref ModelItem objModelItem, ModelPreferentialQuomodo objMdlQuomodo, ModelDiscountInfo objMdlDisInfo)
        {
            // Differs from SetSalesPromotionTag only in that SalesPromotionID and BluePrintID are
            // overwritten, so only the last promotion's IDs remain on the line.
            objModelItem.DiscountType = objModelItem.DiscountTypeFormat(objMdlQuomodo.QuomodoMode);//促销折扣类型
            objModelItem.DiscountTag = objModelItem.DiscountTagFormat(objMdlQuomodo.QuomodoMode, objMdlQuomodo.Condition);//促销折扣标记
            objModelItem.DiscountName = objMdlDisInfo.DiscountName;//促销折扣方案名称
            objModelItem.SalesPromotionID = objMdlQuomodo.SalesPromotionID;//促销折扣主题方案ID
            objModelItem.BluePrintID = objMdlQuomodo.BluePrintID;//促销折扣方案ID
            if (objModelItem.PreferentialQuomodoIDs.Equals(string.Empty))
            {
                objModelItem.PreferentialQuomodoIDs = objMdlQuomodo.PreferentialQuomodoID;//促销折扣方案模式ID组
            }
            else
            {
                objModelItem.PreferentialQuomodoIDs += string.Format(",{0}", objMdlQuomodo.PreferentialQuomodoID);
            }
            //赠品记录名字
            if (!objModelItem.IsSalesPromotion)
            {
                objModelItem.ItemName = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0030, objModelItem.ItemName);
                objModelItem.IsSalesPromotion = true;
            }
        }

        /// <summary>
        /// Applies a percentage discount to each line of objItemArea, where a ratio of 100 means
        /// full price. objItemArea supplies only the line GUIDs. Each matching line in objItemData
        /// is the one that is changed and written back with Update.
        /// </summary>
        public static void AccountDicscounRatio(ref ItemData objItemData
                    , ModelDiscountInfo objMdlDisInfo
                    , ItemData objItemArea
                    , ModelPreferentialQuomodo objMdlQuomodo
                    , double dbDiscRatio, ModelPreferentialQuomodoDetail objMdlQuomodoDetail)
        {
            // In check-only mode, this only records whether the ratio is usable (non-negative) and
            // leaves every line untouched. QuomodoDetailOperate sets DiscRatio to -100 when no
            // step matches, and that negative value is what marks the promotion as not applicable.
            bool bIsInspect = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            if (bIsInspect)
            {
                if (dbDiscRatio >= 0)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                }
                else
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
            }
            else
            {
                // A negative ratio changes nothing, and "折扣状态" keeps whatever value it already
                // had.
                if (dbDiscRatio < 0)
                {
                    return;
                }
                else
                {
                    ModelItem objModelItem = new ModelItem();
                    #region 变量
                    double factSellMoney = 0;
                    // One EffaceMoney instance serves every line. Its ItemDiscountFor runs after
                    // each line has been updated, so it sees the line's final promotion values.
                    EffaceMoney eff = new EffaceMoney();
                    #endregion
                    // The VIP rule is read once and used for all lines.
                    string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
                    for (int i = 0; i < objItemArea.Count; i++)
                    {
                        objModelItem = objItemArea[i];
                        objModelItem = objItemData[objModelItem.GUID];

                        // VipPriceRule must run before the arithmetic below, because it may reset
                        // the prices that the ratio then scales.
                        VipPriceRule(ref objModelItem, vipPriceRule);
                        // The receivable is the gross amount at quote price. It is the baseline
                        // for DiscountMoney.
                        objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice; //同VIP折后价表达方式

                        #region 分摊计算
                        // The sold amount before this promotion is kept so that only the part this
                        // promotion takes off is added to SalesPromotionMoney.
                        factSellMoney = objModelItem.FactSellMoney;
                        // Worked example: DisUnitPrice 10 at ratio 80 becomes 8. With quantity 3,
                        // FactSellMoney is 24. With quote 10 the receivable is 30, so
                        // DiscountMoney is 6 and DiscountRate is 80. If FactSellMoney was 30
                        // before, SalesPromotionMoney grows by 6.
                        objModelItem.SalesPromotionPrice = objModelItem.SalesPromotionPrice * dbDiscRatio / 100;
                        objModelItem.DisUnitPrice = objModelItem.DisUnitPrice * dbDiscRatio / 100;
                        objModelItem.FactSellMoney = objModelItem.Quantity * objModelItem.DisUnitPrice;
                        objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                        objModelItem.DiscountRate = objModelItem.FactSellMoney / (objModelItem.Quantity * objModelItem.QuotePrice) * 100;
                        objModelItem.SalesPromotionMoney = objModelItem.SalesPromotionMoney + (factSellMoney - objModelItem.FactSellMoney);
                        objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                        #endregion

                        // Tagging comes before Update so the stored row also carries the promotion
                        // IDs and the name prefix.
                        SetSalesPromotionTag(ref objModelItem, objMdlQuomodo, objMdlDisInfo);
                        objItemData.Update(objModelItem);

                        eff.ItemDiscountFor(ref objModelItem);
                    }
                    // Set once after the loop. It is set even when objItemArea has no lines.
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "True");
                }
            }
        }

        /// <summary>
        /// 设置表达式存储必须同时包含的商品打折标记索引
        /// </summary>
        /// <param name="itemData"></param>
        /// <param name="strItemRange"></param>
        /// <returns></returns>
        public static bool SetTagMustIncludeItems(ItemData itemData, string strItemRange, string promotionID)
        {
            // Tags every row matching the required-item expression as a promotion row. Edits go
            // straight to the DataRows, not through ModelItem. An empty range returns true and
            // changes nothing. Each part resets blnResult, so the returned value reflects only the
            // last part.
            bool blnResult = false;
            if (string.IsNullOrEmpty(strItemRange))
            {
                return true;
            }

            //通过解析器获取公式
            strItemRange = FormulaResolver.GetFormulaResolvedBy(strItemRange, FormulaType.Dynamic);

            // Parts are separated by "|#" and empty parts are dropped. For example, "A|#B" gives
            // two filters, each passed to itemData.Select.
            string[] strItemRangeArray = strItemRange.Split(new string[] { "|#" }, StringSplitOptions.RemoveEmptyEntries);
            DataRow[] objAffectedItems;
            foreach (string strPart in strItemRangeArray)
            {
                objAffectedItems = itemData.Select(strPart);

                if (objAffectedItems == null || objAffectedItems.Length == 0)
                {

                    blnResult = false;
                }
                else
                {

                    blnResult = true;
                    for (int i = 0; i < objAffectedItems.Length; i++)
                    {
                        // Rows already flagged IsSalesPromotion are skipped. This keeps the
                        // RES_STR_INFO_0030 name format from being applied to a row twice.
                        if (!Tools.GetBoolColumnValue(objAffectedItems[i]["IsSalesPromotion"]))
                        {
                            objAffectedItems[i]["fchrPromotionPloyID"] = promotionID;
                            objAffectedItems[i]["ftinPresentType"] = 100;
                            objAffectedItems[i]["IsSalesPromotion"] = true;
                            objAffectedItems[i]["fchrItemName"] = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0030, objAffectedItems[i]["fchrItemName"]);
                        }

                    }
                }
                // Commits the row edits and returns their state to Unchanged after every part,
                // including parts that matched nothing.
                itemData.AcceptChanges();
            }
            return blnResult;
        }

        /// <summary>
        /// Chooses how a fixed discount amount is split across the range: by line quantity when
        /// IsQuantityAssign is set, otherwise by line money. Both paths tag the required items at
        /// the end.
        /// </summary>
        public static void AccountDiscounMoney(ref ItemData objItemData
                    , ModelDiscountInfo objMdlDisInfo
                    , ItemData objItemArea
                    , ModelPreferentialQuomodo objMdlQuomodo
                    , double dbDiscounMoney, ModelPreferentialQuomodoDetail objMdlQuomodoDetail)
        {
            if (objMdlQuomodo.IsQuantityAssign)//是数量分摊
            {
                AccountDiscounMoneyForQuantityAssign(ref objItemData
                    , objMdlDisInfo
                    , objItemArea
                    , objMdlQuomodo
                    , dbDiscounMoney, objMdlQuomodoDetail);
            }
            else
            {
                AccountDiscounMoneyForMoneyAssign(ref objItemData
                    , objMdlDisInfo
                    , objItemArea
                    , objMdlQuomodo
                    , dbDiscounMoney, objMdlQuomodoDetail);
            }
        }

        /// <summary>
        /// Splits dbDiscounMoney across the lines of objItemArea in proportion to quantity. Grouped
        /// lines first receive one share for their whole group, and then split it by money inside
        /// the group. Rounding leftovers are handled twice: once by giving the last line the
        /// remainder, and once after the loop.
        /// </summary>
        public static void AccountDiscounMoneyForQuantityAssign(ref ItemData objItemData
            , ModelDiscountInfo objMdlDisInfo
            , ItemData objItemArea
            , ModelPreferentialQuomodo objMdlQuomodo
            , double dbDiscounMoney, ModelPreferentialQuomodoDetail objMdlQuomodoDetail)
        {
            #region 局部变量
            // Number of decimals used for every money rounding in this method.
            int iDigit = Tools.GetIntSysPara("MoneyDecimalDigits");

            double dbCurrentMoney = 0;

            double dbComputeofAssignPromotiomMoney = 0;

            // Total quantity of the range. It is the denominator of each line's share.
            double dbAssignPromotiotMoneyTotal = objItemArea.QuantityTotal;//总数量

            #endregion

            bool bIsInspect = Tools.GetBoolColumnValue(
                objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            // These guards run before the check-only branch. So with a negative amount, or a range
            // whose total quantity is zero or less, check mode writes no "判断结果" at all. The
            // quantity guard also prevents dividing by zero below.
            if (dbDiscounMoney < 0)
            {
                return;
            }
            if (!(dbAssignPromotiotMoneyTotal > 0))
            {
                return;
            }

            if (bIsInspect)
            {
                // dbDiscounMoney is non-negative by this point, so check mode records "True" and
                // returns without changing any line.
                if (dbDiscounMoney >= 0)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                }
                else
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }


            ModelItem objModelItem = new ModelItem();
            //促销商品VIP价格规则
            string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));

            #region 组参数
            // -1 means no group is open. The first line of a group replaces it with the group
            // total, and the group's end line sets it back to -1.
            double dbCurrentTotalBudgetTemp = -1;
            double dbDiscounMoneyTemp = 0;
            double dbComputeofAssignPromotiomMoneyTemp = 0;
            double dbComputeofAssignPromotiomMoneyTempSum = 0;
            double totalSalesPromotionMoney = 0;
            double discountMoneySum = 0;
            double maxMoney = 0;
            int maxMoneyRow = 0;
            #endregion
            for (int i = 0; i < objItemArea.Count; i++)
            {
                objModelItem = objItemArea[i];
                objModelItem = objItemData[objModelItem.GUID];

                VipPriceRule(ref objModelItem, vipPriceRule);
                if (objModelItem.IsPromotionGroup)
                {
                    if (dbCurrentTotalBudgetTemp == -1)
                    {
                        // The group total is the rounded sum of flotMoney over all rows of
                        // objItemData that share the line's fchrPromotionID, not just the rows in
                        // the range.
                        dbCurrentTotalBudgetTemp = Math.Round(Tools.GetDblColumnValue(
                            objItemData.Compute("sum(flotMoney)",
                            "fchrPromotionID='" + objModelItem.PromotionGroupId + "'"))
                            , iDigit);

                        int iAssignPromotiomMoneyTotalOfMustGroup = Tools.GetIntColumnValue(objItemData.Compute("sum(fintGroupcount)"
                            , "fbitEndPromotion in ('1','true') and  fchrPromotionID='" + objModelItem.PromotionGroupId + "'"))
;

                        // Scans forward for the group's end row and uses its fintGroupCount as the
                        // group's quantity weight. If no later end row exists, the weight stays 1.
                        int dbCurrentAssignPromotiomMoney = 1;
                        for (int a = i + 1; a < objItemArea.Count; a++)
                        {
                            if (Tools.GetBoolColumnValue(objItemArea.Rows[a]["fbitEndPromotion"]))
                            {
                                dbCurrentAssignPromotiomMoney = Tools.GetIntColumnValue(objItemArea.Rows[a]["fintGroupCount"]);
                                break;
                            }
                        }
                        // The int count is divided by a double, so the ratio is fractional. For
                        // example, count 2 with total quantity 10 and amount 50 gives a group
                        // share of 10.
                        dbComputeofAssignPromotiomMoneyTemp = (dbCurrentAssignPromotiomMoney / dbAssignPromotiotMoneyTotal) * dbDiscounMoney;
                    }
                    dbCurrentMoney = objModelItem.FactSellMoney;
                    objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;

                    // Each group line takes part of the group share in proportion to its money.
                    // For example, a line of 30 in a group total of 60 with group share 10 gets 5.
                    dbComputeofAssignPromotiomMoney = (dbCurrentMoney / dbCurrentTotalBudgetTemp) * dbComputeofAssignPromotiomMoneyTemp;
                    // The unrounded value is kept so the running group sum does not build up
                    // rounding error.
                    dbComputeofAssignPromotiomMoneyTempSum = dbComputeofAssignPromotiomMoney;
                    dbComputeofAssignPromotiomMoney = Math.Round(dbComputeofAssignPromotiomMoney, iDigit);
                    // The end line takes the group share minus the unrounded sum of the earlier
                    // group lines. For example, 10 - 5 = 5, so the group's lines add up to the
                    // group share exactly after rounding.
                    if (objModelItem.IsEndPromotionGroup)
                    {
                        dbComputeofAssignPromotiomMoney = Math.Round((dbComputeofAssignPromotiomMoneyTemp - totalSalesPromotionMoney), iDigit);
                        // The whole group share is added to the running total. This lets the final
                        // non-group remainder account for groups.
                        dbDiscounMoneyTemp += dbComputeofAssignPromotiomMoneyTemp;
                        totalSalesPromotionMoney = 0;
                        dbCurrentTotalBudgetTemp = -1;
                    }
                    else
                    {
                        totalSalesPromotionMoney += dbComputeofAssignPromotiomMoneyTempSum;
                    }

                }
                else
                {
                    dbCurrentMoney = objModelItem.FactSellMoney;
                    objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;
                    // A non-group line's share is its fraction of total quantity. For example,
                    // quantity 3 of 10 with amount 50 gives 15.
                    dbComputeofAssignPromotiomMoney = objModelItem.Quantity
                        / dbAssignPromotiotMoneyTotal
                        * dbDiscounMoney;

                    dbComputeofAssignPromotiomMoney = Math.Round(dbComputeofAssignPromotiomMoney, iDigit);
                    #region assert
                    // If the last line of the range is not grouped, it takes whatever remains. For
                    // example, 50 - 35 = 15.
                    if (i.Equals(objItemArea.Count - 1))
                    {
                        dbComputeofAssignPromotiomMoney = dbDiscounMoney - dbDiscounMoneyTemp;
                    }
                    else
                    {
                        // The running total is rounded before the rounded share is added, so it
                        // stays at money precision.
                        dbDiscounMoneyTemp = Math.Round(dbDiscounMoneyTemp, iDigit);
                        dbDiscounMoneyTemp += dbComputeofAssignPromotiomMoney;
                    }
                    #endregion
                }

                // Takes the share off the sold amount, adds it to the promotion money, and
                // recomputes the discount against the gross receivable.
                objModelItem.FactSellMoney = dbCurrentMoney - dbComputeofAssignPromotiomMoney;
                objModelItem.SalesPromotionMoney = objModelItem.SalesPromotionMoney + dbComputeofAssignPromotiomMoney;
                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                // With zero quantity, the unit price becomes 0 and SalesPromotionPrice is left as
                // it was.
                if (objModelItem.Quantity != 0)
                {
                    objModelItem.DisUnitPrice = objModelItem.FactSellMoney / objModelItem.Quantity;
                    objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                }
                else
                    objModelItem.DisUnitPrice = 0;

                // A zero gross amount would divide by zero, so such a line is given the full-price
                // rate of 100.
                if (objModelItem.Quantity * objModelItem.QuotePrice != 0)
                {
                    objModelItem.DiscountRate = objModelItem.FactSellMoney / (objModelItem.Quantity * objModelItem.QuotePrice) * 100;
                }
                else
                    objModelItem.DiscountRate = 100;

                SetSalesPromotionTag(ref objModelItem, objMdlQuomodo, objMdlDisInfo);
                objItemData.Update(objModelItem);
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "True");

                // Tracks the applied sum and the line with the largest sold amount for the
                // correction below. maxMoney starts at 0, so if no line has a positive sold
                // amount, row 0 takes the correction.
                discountMoneySum += dbComputeofAssignPromotiomMoney;
                if (objModelItem.FactSellMoney > maxMoney)
                {
                    maxMoney = objModelItem.FactSellMoney;
                    maxMoneyRow = i;
                }
            }
            #region 优化在数量分摊情况下,分摊数量是小数,导致金额成倍增加的BUG
            // Leftover is the amount minus the rounded sum actually applied. For example, 50 -
            // 49.99 leaves 0.01, which is taken from the largest line. A negative leftover puts
            // money back on that line.
            dbDiscounMoney -= Math.Round(discountMoneySum, Tools.GetIntSysPara("MoneyDecimalDigits"));
            if (dbDiscounMoney != 0)
            {
                // maxMoneyRow is a loop index into objItemArea. The line to change is then found
                // in objItemData by GUID.
                ModelItem objModelItemMax = objItemArea[maxMoneyRow];
                objModelItem = objItemData[objModelItemMax.GUID];
                // Same recomputation as inside the loop, applied to the leftover only.
                objModelItem.FactSellMoney = objModelItem.FactSellMoney - dbDiscounMoney;
                objModelItem.SalesPromotionMoney = objModelItem.SalesPromotionMoney + dbDiscounMoney;
                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                if (objModelItem.Quantity != 0)
                {
                    objModelItem.DisUnitPrice = objModelItem.FactSellMoney / objModelItem.Quantity;
                    objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                }
                else
                    objModelItem.DisUnitPrice = 0;

                if (objModelItem.Quantity * objModelItem.QuotePrice != 0)
                {
                    objModelItem.DiscountRate = objModelItem.FactSellMoney / (objModelItem.Quantity * objModelItem.QuotePrice) * 100;
                }
                else
                    objModelItem.DiscountRate = 100;
                objItemData.Update(objModelItem);
            }
            #endregion
            if (!bIsInspect)
            {
                // Tags the required items after the amounts are applied, using the promotion's
                // SalesPromotionID.
                SetTagMustIncludeItems(objItemData, objMdlQuomodoDetail.ContItemRangeSQL, objMdlQuomodo.SalesPromotionID);
            }
        }

        /// <summary>
        /// Splits dbDiscounMoney across the range in proportion to each line's money. Group
        /// handling has the same shape as the quantity split, but the group budget is scaled by
        /// group counts. There is no post-loop correction; only the last-line remainder absorbs
        /// rounding.
        /// </summary>
        private static void AccountDiscounMoneyForMoneyAssign(ref ItemData objItemData
            , ModelDiscountInfo objMdlDisInfo
            , ItemData objItemArea
            , ModelPreferentialQuomodo objMdlQuomodo
            , double dbDiscounMoney, ModelPreferentialQuomodoDetail objMdlQuomodoDetail)
        {
            #region 局部变量

            int iDigit = Tools.GetIntSysPara("MoneyDecimalDigits");

            double dbCurrentMoney = 0;

            double dbComputeofAssignPromotiomMoney = 0;

            // FactSellMoneyTotal picks the promotion total or the plain total, depending on the
            // VIP rule and the card mode.
            double dbAssignPromotiotMoneyTotal = FactSellMoneyTotal(objItemArea, objMdlDisInfo);//总金额
            #endregion

            bool bIsInspect = Tools.GetBoolColumnValue(
                objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            if (dbDiscounMoney < 0)
            {
                return;
            }
            if (!(dbAssignPromotiotMoneyTotal > 0))
            {
                return;
            }

            if (bIsInspect)
            {
                if (dbDiscounMoney >= 0)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                }
                else
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }

            ModelItem objModelItem = new ModelItem();
            //促销商品VIP价格规则
            string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));

            #region 组参数
            double dbCurrentTotalBudgetTemp = -1;
            double dbDiscounMoneyTemp = 0;
            double dbComputeofAssignPromotiomMoneyTemp = 0;
            double dbComputeofAssignPromotiomMoneyTempSum = 0;
            double totalSalesPromotionMoney = 0;
            #endregion
            for (int i = 0; i < objItemArea.Count; i++)
            {
                objModelItem = objItemArea[i];
                objModelItem = objItemData[objModelItem.GUID];



                VipPriceRule(ref objModelItem, vipPriceRule);
                if (objModelItem.IsPromotionGroup)
                {
                    //仅对主促销分摊点商品
                    if (dbCurrentTotalBudgetTemp == -1)
                    {
                        //促销点商品总金价格

                        System.Data.DataColumn columnTotalTemp;
                        // Adds a temporary computed column, flotTotalMoneyTemp = flotPrice *
                        // flotQuantity, only if it is not already there. The column is removed
                        // after the loop.
                        if (!objItemData.Columns.Contains("flotTotalMoneyTemp"))
                        {
                            columnTotalTemp = new System.Data.DataColumn("flotTotalMoneyTemp", typeof(double));
                            columnTotalTemp.Expression = "flotPrice * flotQuantity";
                            objItemData.Columns.Add(columnTotalTemp);
                        }

                        // The group total is the rounded sum of price times quantity over all rows
                        // with this fchrPromotionID.
                        dbCurrentTotalBudgetTemp = Math.Round(Tools.GetDblColumnValue(
                            objItemData.Compute("sum(flotTotalMoneyTemp)",
                            "fchrPromotionID='" + objModelItem.PromotionGroupId + "'"))
                            , iDigit);

                        //必须存商品数量总=分摊金额
                        int iAssignPromotiomMoneyTotalOfMustGroup = Tools.GetIntColumnValue(objItemData.Compute("sum(fintGroupcount)"
                            , "fbitEndPromotion in ('1','true') and  fchrPromotionID='" + objModelItem.PromotionGroupId + "'"))
;

                        //计算本促销点的金价
                        double dbCurrentAssignPromotiomMoney = 1;
                        // Scans forward for the group's end row, whose fintGroupCount is the
                        // current count. If none is found, the count stays 1.
                        for (int a = i + 1; a < objItemArea.Count; a++)
                        {
                            if (Tools.GetBoolColumnValue(objItemArea.Rows[a]["fbitEndPromotion"]))
                            {
                                dbCurrentAssignPromotiomMoney = Tools.GetIntColumnValue(objItemArea.Rows[a]["fintGroupCount"]);
                                break;
                            }
                        }

                        // Worked example: group total 200, summed count 4, current count 2 give a
                        // scaled budget of 100. With a range total of 500 and amount 50, the group
                        // share is 100 / 500 * 50 = 10.
                        dbComputeofAssignPromotiomMoneyTemp = (dbCurrentTotalBudgetTemp / iAssignPromotiomMoneyTotalOfMustGroup * dbCurrentAssignPromotiomMoney) / dbAssignPromotiotMoneyTotal * dbDiscounMoney;
                        // The scaled budget replaces the group total, so each group line's share
                        // below is its money over 100.
                        dbCurrentTotalBudgetTemp = dbCurrentTotalBudgetTemp / iAssignPromotiomMoneyTotalOfMustGroup * dbCurrentAssignPromotiomMoney;
                    }
                    dbCurrentMoney = objModelItem.FactSellMoney;
                    objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;

                    // For example, a line of 40 gets 40 / 100 * 10 = 4.
                    dbComputeofAssignPromotiomMoney = (dbCurrentMoney / dbCurrentTotalBudgetTemp) * dbComputeofAssignPromotiomMoneyTemp;
                    dbComputeofAssignPromotiomMoneyTempSum = dbComputeofAssignPromotiomMoney;
                    dbComputeofAssignPromotiomMoney = Math.Round(dbComputeofAssignPromotiomMoney, iDigit);
                    if (objModelItem.IsEndPromotionGroup)
                    {
                        // The end line takes the group share minus the unrounded sum of the
                        // earlier group lines, and the sentinel is reset for the next group.
                        dbComputeofAssignPromotiomMoney = Math.Round((dbComputeofAssignPromotiomMoneyTemp - totalSalesPromotionMoney), iDigit);
                        dbDiscounMoneyTemp += dbComputeofAssignPromotiomMoneyTemp;
                        totalSalesPromotionMoney = 0;

                        dbCurrentTotalBudgetTemp = -1;
                    }
                    else
                    {
                        totalSalesPromotionMoney += dbComputeofAssignPromotiomMoneyTempSum;
                    }
                }
                else
                {
                    dbCurrentMoney = objModelItem.FactSellMoney;
                    objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;
                    // A non-group line's share is its sold amount over the range total. For
                    // example, 100 of 500 with amount 50 gives 10. The denominator comes from
                    // FactSellMoneyTotal and may be the promotion total.
                    dbComputeofAssignPromotiomMoney = objModelItem.FactSellMoney
                        / dbAssignPromotiotMoneyTotal
                        * dbDiscounMoney;

                    dbComputeofAssignPromotiomMoney = Math.Round(dbComputeofAssignPromotiomMoney, iDigit);
                    #region assert
                    if (i.Equals(objItemArea.Count - 1))
                    {
                        // If the last line of the range is not grouped, it takes the amount minus
                        // everything already given out.
                        dbComputeofAssignPromotiomMoney = dbDiscounMoney - dbDiscounMoneyTemp;
                    }
                    else
                    {
                        dbDiscounMoneyTemp = Math.Round(dbDiscounMoneyTemp, iDigit);
                        dbDiscounMoneyTemp += dbComputeofAssignPromotiomMoney;
                    }
                    #endregion
                }

                // Same recomputation of sold amount, promotion money, discount, unit price and
                // rate as in the quantity split.
                objModelItem.FactSellMoney = dbCurrentMoney - dbComputeofAssignPromotiomMoney;
                objModelItem.SalesPromotionMoney = objModelItem.SalesPromotionMoney + dbComputeofAssignPromotiomMoney;
                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                if (objModelItem.Quantity != 0)
                {
                    objModelItem.DisUnitPrice = objModelItem.FactSellMoney / objModelItem.Quantity;
                    objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                }
                else
                    objModelItem.DisUnitPrice = 0;

                if (objModelItem.Quantity * objModelItem.QuotePrice != 0)
                {
                    objModelItem.DiscountRate = objModelItem.FactSellMoney / (objModelItem.Quantity * objModelItem.QuotePrice) * 100;
                }
                else
                    objModelItem.DiscountRate = 100;

                SetSalesPromotionTag(ref objModelItem, objMdlQuomodo, objMdlDisInfo);
                objItemData.Update(objModelItem);
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "True");
            }
            // Drops the temporary column so objItemData ends without flotTotalMoneyTemp.
            if (objItemData.Columns.Contains("flotTotalMoneyTemp"))
            {
                objItemData.Columns.Remove("flotTotalMoneyTemp");
            }
            if (!bIsInspect)
            {
                // Tags the required items after the amounts are applied.
                SetTagMustIncludeItems(objItemData, objMdlQuomodoDetail.ContItemRangeSQL, objMdlQuomodo.SalesPromotionID);
            }
        }

        /// <summary>
        /// 赠品优惠的计算
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <param name="objMdlQuomodo"></param>
        /// <param name="objMdlQuomodoDetailPreferential"></param>
        /// <param name="objItemArea"></param>
        public static void AccountGiftToken(ref ItemData objItemData
            , ref ModelDiscountInfo objMdlDisInfo
            , ModelPreferentialQuomodo objMdlQuomodo
            , ModelPreferentialQuomodoDetail objMdlQuomodoDetai
            , ItemData objItemArea)
        {
            #region check
            //判断是否重复是由调用者完成
            if (!(objMdlQuomodoDetai.GiftTokenQuantity > 0))
            {
                // The gift token quantity must be positive. This also keeps the unit price below
                // from dividing by zero.
                return;
            }
            #endregion
            #region 封装写入
            ModelGiftToken objModelGiftToken = new ModelGiftToken();
            objModelGiftToken.GiftTokenAreaSQL = objMdlQuomodoDetai.GiftTokenAreaSQL;
            objModelGiftToken.GiftTokenFreeAreaSQL = objMdlQuomodoDetai.GiftTokenFreeAreaSQL;
            objModelGiftToken.GiftTokenQuantity = objMdlQuomodoDetai.GiftTokenQuantity;
            objModelGiftToken.GiftTokenAddMoney = objMdlQuomodoDetai.GiftTokenAddMoney;
            // Unit price is the add-on money divided by the quantity. For example, 20 / 4 = 5.
            objModelGiftToken.GiftTokenUnitPrice = objModelGiftToken.GiftTokenAddMoney / objModelGiftToken.GiftTokenQuantity;

            objModelGiftToken.SalesPromotionID = objMdlQuomodo.SalesPromotionID;
            objModelGiftToken.BluePrintID = objMdlQuomodo.BluePrintID;
            objModelGiftToken.PreferentialQuomodoID = objMdlQuomodo.PreferentialQuomodoID;

            objModelGiftToken.GiftTokenAreaDescription = objMdlQuomodoDetai.GiftTokenAreaDescription;
            objModelGiftToken.QuomodoName = objMdlQuomodo.QuomodoName;
            objModelGiftToken.SalesPromotionName = objMdlQuomodo.SalesPromotionName;
            objModelGiftToken.SalesPromotionTitle = objMdlQuomodo.SalesPromotionTitle;
            objModelGiftToken.BluePrintName = objMdlQuomodo.BluePrintName;
            // Each call creates a new GUID, so every gift token written gets its own ID.
            objModelGiftToken.GiftTokenID = Guid.NewGuid().ToString();
            // The built token is handed to objItemData through WriteGiftToken.
            objItemData.WriteGiftToken = objModelGiftToken;
            #endregion

            #region 设置标识
            // Marks the promotion node as discounted and as granting a gift token.
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "True");
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "赠券", "True");
            #endregion
            #region 赠品促销分摊记录
            ModelItem objModelItem = new ModelItem();
            //促销商品VIP价格规则
            string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            for (int i = 0; i < objItemArea.Count; i++)
            {
                objModelItem = objItemArea[i];
                objModelItem = objItemData[objModelItem.GUID];

                // Lines in the range get VIP handling and promotion tags but no money change.
                VipPriceRule(ref objModelItem, vipPriceRule);
                SetSalesPromotionTag(ref objModelItem, objMdlQuomodo, objMdlDisInfo);
                objItemData.Update(objModelItem);
            }
            #endregion
            // Required-item tagging runs here with no check-mode test.
            SetTagMustIncludeItems(objItemData, objMdlQuomodoDetai.ContItemRangeSQL, objMdlQuomodo.SalesPromotionID);
        }

        /// <summary>
        /// 赠品优惠的计算
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <param name="objMdlQuomodo"></param>
        /// <param name="objMdlQuomodoDetailPreferential"></param>
        /// <param name="objItemArea"></param>
        public static void AccountLargess(ref ItemData objItemData
            , ref ModelDiscountInfo objMdlDisInfo
            , ModelPreferentialQuomodo objMdlQuomodo
            , ModelPreferentialQuomodoDetail objMdlQuomodoDetai
            , ItemData objItemArea)
        {
            #region check
            //判断是否重复是由调用者完成
            if (!(objMdlQuomodoDetai.LargessQuantity > 0))
            {
                // The gift item quantity must be positive. This also keeps the unit price below
                // from dividing by zero.
                return;
            }
            #endregion
            #region 封装写入赠品
            ModelLargess objModelLargess = new ModelLargess();
            objModelLargess.LargessAreaSQL = objMdlQuomodoDetai.LargessAreaSQL;
            objModelLargess.LargessFreeAreaSQL = objMdlQuomodoDetai.LargessFreeAreaSQL;
            objModelLargess.LargessQuantity = objMdlQuomodoDetai.LargessQuantity;
            objModelLargess.LargessAddMoney = objMdlQuomodoDetai.LargessAddMoney;
            // Unit price is the add-on money divided by the gift quantity. For example, 30 / 3 =
            // 10.
            objModelLargess.LargessUnitPrice = objModelLargess.LargessAddMoney / objModelLargess.LargessQuantity;

            objModelLargess.SalesPromotionID = objMdlQuomodo.SalesPromotionID;
            objModelLargess.BluePrintID = objMdlQuomodo.BluePrintID;
            objModelLargess.PreferentialQuomodoID = objMdlQuomodo.PreferentialQuomodoID;

            objModelLargess.LargessAreaDescription = objMdlQuomodoDetai.LargessAreaDescription;
            objModelLargess.QuomodoName = objMdlQuomodo.QuomodoName;
            objModelLargess.SalesPromotionName = objMdlQuomodo.SalesPromotionName;
            objModelLargess.SalesPromotionTitle = objMdlQuomodo.SalesPromotionTitle;
            objModelLargess.BluePrintName = objMdlQuomodo.BluePrintName;
            // Whether the gift must be chosen is copied from the step detail along with the areas.
            objModelLargess.IsSelectLargess = objMdlQuomodoDetai.IsSelectLargess;
            // Each call creates a new GUID for the gift item record, which is handed over through
            // WriteLargess.
            objModelLargess.LargessID = Guid.NewGuid().ToString();
            objItemData.WriteLargess = objModelLargess;
            #endregion

            #region 设置标识
            // Marks the promotion node as discounted and as granting a gift item.
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "True");
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "赠品", "True");
            #endregion

            #region 赠品促销分摊记录
            ModelItem objModelItem = new ModelItem();
            //促销商品VIP价格规则
            string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            for (int i = 0; i < objItemArea.Count; i++)
            {
                objModelItem = objItemArea[i];
                objModelItem = objItemData[objModelItem.GUID];
                // Lines get VIP handling and promotion tags but no money change.
                VipPriceRule(ref objModelItem, vipPriceRule);
                SetSalesPromotionTag(ref objModelItem, objMdlQuomodo, objMdlDisInfo);
                objItemData.Update(objModelItem);
            }
            #endregion

            // Required-item tagging runs here with no check-mode test.
            SetTagMustIncludeItems(objItemData, objMdlQuomodoDetai.ContItemRangeSQL, objMdlQuomodo.SalesPromotionID);
        }

        /// <summary>
        /// 比较两个字符串,判断是否相等
        /// </summary>
        /// <param name="strPreferentialQuomodo"></param>
        /// <param name="strCondition"></param>
        /// <param name="fchrDiscountTag"></param>
        /// <returns></returns>
        public static bool IsDiscountQuomodoExist(string strPreferentialQuomodo
            , string strCondition
            , string fchrDiscountTag)
        {
            bool isExist = false;
            // The tag is read as ";"-separated entries of the form "key=v1,v2". Only the first
            // entry that contains strPreferentialQuomodo as a substring is checked, and that entry
            // must contain "=". For example, tag "A=1,2;B=3" with quomodo "B" and condition "3"
            // returns true.
            if (!fchrDiscountTag.IndexOf(strPreferentialQuomodo).Equals(-1))
            {
                string[] strDiscountTag = fchrDiscountTag.Split(";".ToCharArray());
                for (int i = 0; i < strDiscountTag.Length; i++)
                {
                    if (strDiscountTag[i].IndexOf(strPreferentialQuomodo) > -1)
                    {
                        foreach (string strName in strDiscountTag[i].Split("=".ToCharArray())[1].Split(",".ToCharArray()))
                        {
                            // Values are compared exactly, case included. The inner break stops at
                            // the first match, and the outer break ends the search after that one
                            // entry.
                            if (strName.Equals(strCondition))
                            {
                                isExist = true;
                                break;
                            }
                        }
                        break;
                    }
                }
            }
            return isExist;
        }

        /// <summary>
        /// Loads the discount step that fits the quomodo and the detail's money and quantity
        /// totals.
        /// </summary>
        public static bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objMdlQuomodo
            , ref ModelPreferentialQuomodoDetail objMdlQuomodoDetai
            , ModelDiscountInfo objMdlDisInfo)
        {
            bool blnResult = false;
            // If a step row is found, the detail is filled from it and true is returned.
            DataRow stepRow = DiscountData.GetStepInfoByQuomodoID(itemData, objMdlQuomodo.PreferentialQuomodoID, objMdlQuomodo.TypeCode, objMdlQuomodoDetai.ItemAllMoney, objMdlQuomodoDetai.ItemAllQuantity, objMdlDisInfo);
            if (stepRow != null)
            {
                objMdlQuomodoDetai.Initialize(stepRow);
                blnResult = true;
            }
            else
                objMdlQuomodoDetai.DiscRatio = -100;
            return blnResult;
        }

        /// <summary>
        /// Returns the total that the money split divides by. It returns
        /// PromotionFactSellMoneyTotal for rule RES_STR_INFO_0033, or for RES_STR_INFO_0034 with a
        /// card type in mode 1; otherwise it returns FactSellMoneyTotal. These are the same rule
        /// and mode cases under which VipPriceRule may reset prices.
        /// </summary>
        public static double FactSellMoneyTotal(ItemData objItemData, ModelDiscountInfo objMdlDisInfo)
        {
            //促销商品VIP价格规则
            string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            if (vipPriceRule.Equals(UFIDA_Retail_Discount.RES_STR_INFO_0033)) //给原价优惠
            {
                return objItemData.PromotionFactSellMoneyTotal;
            }
            //获取会员等级折扣
            string vipDisLevelID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣等级"));
            if (!string.IsNullOrEmpty(vipDisLevelID))
            {
                // The card type comes from the "折扣等级" attribute of the "VIP折扣" node, not from the
                // line.
                string strSQL = string.Format("SELECT fintDiscountModle,fintVipPriceClass FROM vipcardtype WHERE fchrVipCardTypeID='{0}'", vipDisLevelID.Replace("'", "''"));
                DataTable dtCardType = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                if (dtCardType != null && dtCardType.Rows.Count > 0)
                {
                    DataRow drCardType = dtCardType.Rows[0];
                    int iDiscModel = Tools.GetIntColumnValue(drCardType["fintDiscountModle"]);
                    if (iDiscModel == 1 && vipPriceRule.Equals(UFIDA_Retail_Discount.RES_STR_INFO_0034)) //0,原价模式；1,折后价模式
                    {
                        return objItemData.PromotionFactSellMoneyTotal;
                    }
                }
            }
            // Used when there is no level, no matching card type, or another mode.
            return objItemData.FactSellMoneyTotal;
        }

        /// <summary>
        /// 重新计算会员折后价
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="discountMoney"></param>
        /// <param name="drItem"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public static double ResetDiscountMoney(ItemData objItemData, double discountMoney,
           DataRow drItem, ModelDiscountInfo objMdlDisInfo)
        {
            //促销商品VIP价格规则
            string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            // Only rule RES_STR_INFO_0034 can change the amount. Any other rule returns
            // discountMoney unchanged.
            if (!vipPriceRule.Equals(UFIDA_Retail_Discount.RES_STR_INFO_0034))
            {
                return discountMoney;
            }
            //获取会员等级折扣
            string vipDisLevelID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣等级"));
            if (!string.IsNullOrEmpty(vipDisLevelID))
            {
                string strSQL = string.Format("SELECT fintDiscountModle,fintVipPriceClass FROM vipcardtype WHERE fchrVipCardTypeID='{0}'", vipDisLevelID.Replace("'", "''"));
                DataTable dtCardType = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                if (dtCardType != null && dtCardType.Rows.Count > 0)
                {
                    DataRow drCardType = dtCardType.Rows[0];
                    int iDiscModel = Tools.GetIntColumnValue(drCardType["fintDiscountModle"]);
                    if (iDiscModel == 1) //0,原价模式；1,折后价模式
                    {
                        // For a mode 1 card, the amount is scaled by the line's VIP rate. For
                        // example, 10 at rate 90 gives 9.
                        double vipRatio = DiscountData.GetVipDiscountRate(vipDisLevelID, drItem);
                        double discountMoneyVip = discountMoney * (vipRatio / 100);
                        return discountMoneyVip;
                    }
                }
            }
            return discountMoney;
        }

        /// <summary>
        /// Re-applies the VIP rate on top of the promotion results for every row of objItemData,
        /// not just a range. This happens only for rule RES_STR_INFO_0034, when neither
        /// document-level flag is 0, and when the card type is in mode 1.
        /// </summary>
        public static void AllResetDiscountMoney(ItemData objItemData, ModelDiscountInfo objMdlDisInfo)
        {
            //促销商品VIP价格规则
            string vipPriceRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            if (!vipPriceRule.Equals(UFIDA_Retail_Discount.RES_STR_INFO_0034))
            {
                return;
            }

            //卡折上折多次处理
            if (objItemData.IsGiftTokenVIPDiscount == 0 || objItemData.IsCardVIPDiscount == 0)
            {
                return;
            }

            //获取会员等级折扣
            string vipDisLevelID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣等级"));
            if (!string.IsNullOrEmpty(vipDisLevelID))
            {
                string strSQL = string.Format("SELECT fintDiscountModle,fintVipPriceClass FROM vipcardtype WHERE fchrVipCardTypeID='{0}'", vipDisLevelID.Replace("'", "''"));
                DataTable dtCardType = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                if (dtCardType != null && dtCardType.Rows.Count > 0)
                {
                    DataRow drCardType = dtCardType.Rows[0];
                    int iDiscModel = Tools.GetIntColumnValue(drCardType["fintDiscountModle"]);
                    if (iDiscModel == 1) //0,原价模式；1,折后价模式
                    {
                        ModelItem objModelItem;
                        for (int i = 0; i < objItemData.Rows.Count; i++)
                        {
                            objModelItem = objItemData[i];
                            // Only rows whose fchrItemName contains RES_STR_INFO_0049 are scaled,
                            // and rows with LargessType 100 are skipped.
                            if (objItemData.Rows[i]["fchrItemName"].ToString().IndexOf(UFIDA_Retail_Discount.RES_STR_INFO_0049) != -1 && objModelItem.LargessType != 100)
                            {
                                double vipRatio = DiscountData.GetVipDiscountRate(vipDisLevelID, objItemData.Rows[i]);
                                objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice; //同VIP折后价表达方式反算
                                // Worked example: FactSellMoney 80 at rate 90 gives
                                // VipDiscountMoney 8 and FactSellMoney 72. SalesPromotionMoney 20
                                // becomes 18.
                                objModelItem.ModelVIP.VipDiscountMoney = objModelItem.FactSellMoney - (objModelItem.FactSellMoney * (vipRatio / 100));
                                objModelItem.FactSellMoney = objModelItem.FactSellMoney * (vipRatio / 100);
                                objModelItem.SalesPromotionMoney = objModelItem.SalesPromotionMoney * (vipRatio / 100);
                                // The discount and unit price are recomputed from the scaled sold
                                // amount, with the same zero guards used elsewhere in this class.
                                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                                if (objModelItem.Quantity != 0)
                                {
                                    objModelItem.DisUnitPrice = objModelItem.FactSellMoney / objModelItem.Quantity;
                                    objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                                }
                                else
                                    objModelItem.DisUnitPrice = 0;

                                if (objModelItem.Quantity * objModelItem.QuotePrice != 0)
                                {
                                    objModelItem.DiscountRate = objModelItem.FactSellMoney / (objModelItem.Quantity * objModelItem.QuotePrice) * 100;
                                }
                                else
                                    objModelItem.DiscountRate = 100;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 必须办理VIP卡或者指定VIP类型才能享受记录优惠场合下,判断VIP类型是否符合要求
        /// </summary>
        public static bool RatioCheckVipCardClass(string currentVipCardClass, string allVipCardClass, string currentVipConsumerID, int iOnlyVip)
        {
            // Returns whether the current card class may receive the discount.
            bool isOk = true;
            // With iOnlyVip equal to 1, a consumer ID is required. If a class list is given, the
            // current class must also appear in it as a case-insensitive substring. For example,
            // list "gold,silver" with "Gold" passes; so would "old".
            if (iOnlyVip == 1)
            {
                if (string.IsNullOrEmpty(currentVipConsumerID))
                {
                    isOk = false;
                }
                else if (!string.IsNullOrEmpty(allVipCardClass) && string.IsNullOrEmpty(currentVipCardClass))
                {
                    isOk = false;
                }
                else if (string.IsNullOrEmpty(allVipCardClass) || (!string.IsNullOrEmpty(currentVipCardClass) &&
                    allVipCardClass.ToLower().IndexOf(currentVipCardClass.ToLower()) != -1))
                {
                    isOk = true;
                }
                else
                {
                    isOk = false;
                }
            }
            else
            {
                // Otherwise only the class list is checked. currentVipCardClass must not be null
                // when the list is non-empty. An empty class passes, because IndexOf("") returns
                // 0.
                if (!string.IsNullOrEmpty(allVipCardClass) &&
                    allVipCardClass.ToLower().IndexOf(currentVipCardClass.ToLower()) == -1)
                {
                    isOk = false;
                }
                else
                {
                    isOk = true;
                }

            }
            return isOk;
        }

        /// <summary>
        /// 多次判断必买商品是否存在单据中
        /// </summary>
        /// <param name="itemData"></param>
        /// <param name="strItemRange"></param>
        /// <returns></returns>
        public static bool RatioCheckMustIncludeItems(ItemData itemData, string strItemRange)
        {
            // Every "|#" part of the resolved range must match at least one row, and the check
            // stops at the first part that matches none. Rows are not changed. An empty range
            // passes.
            bool blnResult = true;
            if (!string.IsNullOrEmpty(strItemRange))
            {
                //通过解析器获取公式
                strItemRange = FormulaResolver.GetFormulaResolvedBy(strItemRange, FormulaType.Dynamic);

                string[] strItemRangeArray = strItemRange.Split(new string[] { "|#" }, StringSplitOptions.RemoveEmptyEntries);
                DataRow[] objAffectedItems = null;
                foreach (string strPart in strItemRangeArray)
                {
                    objAffectedItems = itemData.Select(strPart);
                    if (objAffectedItems == null || objAffectedItems.Length == 0)
                    {
                        blnResult = false;
                        break;
                    }
                }
            }
            return blnResult;
        }

        /// <summary>
        /// A null detail passes.
        /// </summary>
        public static bool DisMoneyFirstLevelCheck(ModelPreferentialQuomodoDetail detail, double factSellMoney)
        {
            if (detail == null)
            {
                return true;
            }
            // Fails when the money is below the lower limit plus the add-on money. For example,
            // limit 100 and add-on 20 give 110 → false and 120 → true.
            if (factSellMoney < detail.MLowerLimit + detail.AddMoney)
            {
                return false;
            }
            return true;
        }

        #endregion
    }
}
