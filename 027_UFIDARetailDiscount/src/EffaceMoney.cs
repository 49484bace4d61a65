/*
 * Applies the 抹零 ("efface") rounding discount to a retail order held in an ItemData table, either
 * line by line or across the whole order, and takes it off again. The rule is a six-field comma
 * string that GetEffaceRule splits into a Hashtable. ItemDiscount checks the rule and the order
 * state and asks the cashier when prompting is on. It then records mode, unit and threshold on the
 * 抹零折扣 node of ModelDiscountInfo and calls the ItemData overload, which reads those node values
 * back. In whole-order mode, DealWithPrice rounds the total and one of four allocators, chosen by
 * the sign and by IsAllBackItem, spreads the difference over the lines; CancelDiscount adds each
 * line's EffaceMoney back, and ItemDiscountFor and CancelDiscountFor apply and remove rule type
 * "2" on a single line.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.Discount
{
    ///	<summary>
    ///	抹零折扣处理类
    /// </summary>
    public class EffaceMoney :IDiscount
    {
        #region IDiscount 成员
        /// <summary>
        /// Decides whether efface may run on this order. It returns false for a presell state above
        /// 2, and false when the node's 折扣状态 reads true while the order's EffaceMoneyTotal is 0.
        /// Otherwise it returns whatever IsExistEfface reports, so true means efface is already
        /// present or rounding would change some amount.
        /// </summary>
        public bool ExecuteDistinguish(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            Hashtable htblEffaceRule = GetEffaceRule();

            bool bolDiscount = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("抹零折扣", "折扣状态"));
            bool bolClew = Tools.GetBoolColumnValue(htblEffaceRule["EffaceRuleClew"]);
            bool IsExistBackItem = objModelItem.ItemData.IsExistBackItem;

            //抹零
            if (objModelItem.ItemData.PresellState > 2)//预订单原来未锁单
            {
                return false;
            }
            else if (bolDiscount && objModelItem.ItemData.EffaceMoneyTotal == 0)
            {
                return false;
            }
            else if (!IsExistEfface(objModelItem, objMdlDisInfo))
            {
                return false;
            }
            return true;

        }


        /// <summary>
        /// Order-level entry point, and it works as a toggle. A presell state above 2 returns true
        /// without touching amounts. An order that already carries efface money is cancelled. A
        /// rule whose startup field is not "1" returns false. Only after these checks are the rule
        /// values written to the node and the ItemData overload run. A false result means nothing
        /// was applied, including when the cashier answers No.
        /// </summary>
        public bool ItemDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            if (objModelItem.ItemData.PresellState > 2)//预订单原来未锁单
            {
                return true;
            }
            // GetEffaceRule is called afresh on each call rather than kept in a field, so the rule
            // read from DiscountData is the one in force at this moment.
            Hashtable htblEffaceRule = GetEffaceRule();

            string strEffaceRuleStartup = "";
            bool bolClew = false;
            string strClew = "";
            string strEffaceRuleType = "";
            bool bolButton = false;

            bolClew = Tools.GetBoolColumnValue(htblEffaceRule["EffaceRuleClew"]);
            strEffaceRuleType = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleType"]);
            bolButton = Tools.GetBoolColumnValue(htblEffaceRule["EffaceRuleButton"]);
            // Type "2" is the single-line mode handled by ItemDiscountFor, so the order-level call
            // leaves amounts alone and still reports success.
            if (strEffaceRuleType == "2")
            {
                return true;
            }

            // A non-zero EffaceMoneyTotal means efface is already on the order, so this call
            // removes it instead of stacking a second rounding on top of the first.
            if (objModelItem.ItemData.EffaceMoneyTotal != 0)
            {
                return CancelDiscount(ref objModelItem, ref objMdlDisInfo);
            }
            strEffaceRuleStartup = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleStartup"]);
            if (!strEffaceRuleStartup.Equals("1"))
            {
                return false;
            }
            // ExecuteDistinguish runs IsExistEfface, so a rule that would change no amount makes
            // this return false before any prompt is shown.
            if (!ExecuteDistinguish(ref objModelItem, ref objMdlDisInfo))
            {
                return false;
            }

            ItemData objItemData = objModelItem.ItemData;

            // Counts rows with a negative quantity and a non-empty fchrCoRetailDetailID. When
            // every row matches, bAllRetail is true and the confirmation prompt below is skipped.
            // The ISNULL wrappers make rows with a null quantity or null ID fail the filter
            // instead of raising an expression error.
            DataRow[] drs = objItemData.Select("ISNULL(flotQuantity,0)<0 AND ISNULL(LEN(fchrCoRetailDetailID),0) > 0");
            bool bAllRetail = false;
            if (drs != null && drs.Length == objItemData.Count)
            {
                bAllRetail = true;
            }
            // The prompt text follows the mode: RES_STR_INFO_0028 for per-line type "0",
            // RES_STR_INFO_0027 for any other type.
            if (bolClew && !bAllRetail)
            {
                if (strEffaceRuleType == "0")
                {
                    strClew = UFIDA_Retail_Discount.RES_STR_INFO_0028;
                }
                else
                {
                    strClew = UFIDA_Retail_Discount.RES_STR_INFO_0027;
                }
                // EffaceRuleButton only chooses the preselected button: Yes when it is true, No
                // when it is false. Any answer other than Yes returns false with all amounts
                // unchanged.
                if (bolButton)
                {
                    if (DialogResult.Yes != RetailMessageBox.Show(strClew, "操作提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1))
                    {
                        return false;
                    }
                }
                else
                {
                    if (DialogResult.Yes != RetailMessageBox.Show(strClew, "操作提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
                    {
                        return false;
                    }
                }

            }
            // Only type "0" means per-line efface; every other type value reaching this point,
            // such as "1" from the fallback rule, is stored as whole-order.
            if (strEffaceRuleType == "0")//单笔销售
            {
                objMdlDisInfo.SetDisNodeAttributeValue("抹零折扣", "是整单抹零", "False");
            }
            else
            {
                objMdlDisInfo.SetDisNodeAttributeValue("抹零折扣", "是整单抹零", "True");
            }
            string strEffaceRuleUnit = "";
            double douEffaceRuleNumeric = 0;
            strEffaceRuleUnit = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleUnit"]);
            douEffaceRuleNumeric = Tools.GetDblColumnValue(htblEffaceRule["EffaceRuleNumeric"]);
            // These node attributes carry unit and threshold to the ItemData overload, which reads
            // them from the node rather than from the rule, so they must be set before the call
            // below.
            objMdlDisInfo.SetDisNodeAttributeValue("抹零折扣", "抹零的单位", strEffaceRuleUnit);
            objMdlDisInfo.SetDisNodeAttributeValue("抹零折扣", "舍入规则", douEffaceRuleNumeric.ToString());

            // The overload's return value is not checked; this method reports true once the
            // rounding has been run.
            ItemDiscount(ref objItemData, ref objMdlDisInfo);

            return true;
        }


        /// <summary>
        /// Applies efface using the mode, unit and threshold stored on the 抹零折扣 node, so the caller
        /// must have set them first. Per-line mode rounds each line's unit price; whole-order mode
        /// rounds the order total and hands the difference to an allocator. Every path returns
        /// true.
        /// </summary>
        public bool ItemDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            double douPrice = 0;
            double douEffaceRuleNumericX = 0;
            string strEffaceRuleUnit = "";
            bool bolEntireEfface = false;

            bolEntireEfface = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("抹零折扣", "是整单抹零"));
            strEffaceRuleUnit = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("抹零折扣", "抹零的单位"));
            douEffaceRuleNumericX = Tools.GetDblColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("抹零折扣", "舍入规则"));

            bool bolExistBackItem = objItemData.IsExistBackItem;
            bool bIsAllBackItem = objItemData.IsAllBackItem;
            // Per-line example with unit "0" and threshold 4: DisUnitPrice 3.37, Quantity 2 and
            // FactSellMoney 6.74 give a price of 3.40, because the cent digit 7 exceeds 4.
            // EffaceMoney becomes 6.74 - 6.80 = -0.06 and FactSellMoney becomes 6.80.
            // DiscountMoney is re-derived against QuotePrice * Quantity.
            if (!bolEntireEfface)
            {
                ModelItem objModelItemX = new ModelItem();
                for (int intX = 0; intX < objItemData.Count; intX++)
                {
                    objModelItemX = objItemData[intX];
                    // Reference rows keep their amounts. So do promotion-group rows whose
                    // FactSellMoney is zero before rounding.
                    if (objModelItemX.IsReferData)
                    {
                        continue;
                    }
                    if (!string.IsNullOrEmpty(objModelItemX.PromotionGroupId) && objModelItemX.FactSellMoney == 0)
                    {
                        continue;
                    }
                    douPrice = DealWithPrice(objModelItemX.DisUnitPrice, strEffaceRuleUnit, douEffaceRuleNumericX);
                    objModelItemX.AccountReceivable = objModelItemX.QuotePrice * objModelItemX.Quantity;
                    objModelItemX.EffaceMoney = objModelItemX.FactSellMoney - douPrice * objModelItemX.Quantity;
                    objModelItemX.DisUnitPrice = douPrice;
                    objModelItemX.FactSellMoney = objModelItemX.DisUnitPrice * objModelItemX.Quantity;
                    objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                    objModelItemX.DiscountMoney = objModelItemX.AccountReceivable - objModelItemX.FactSellMoney;
                    // Update receives the loop index, so the changed model is written back to the
                    // same row position it was read from.
                    objModelItemX.ItemData.Update(objModelItemX, intX);
                }
            }
            else
            {
                // Whole-order mode first sets aside two kinds of rows: those carrying a
                // fchrCoRetailDetailID, and promotion rows (non-empty fchrPromotionID) with zero
                // flotMoney. Set-aside rows neither count in the total nor receive any efface.
                List<DataRow> lstdatarow = new List<DataRow>();
                for (int i = 0; i < objItemData.Rows.Count; i++)
                {
                    if (Tools.GetStringColumnValue(objItemData.Rows[i]["fchrCoRetailDetailID"]).Length > 0 ||
                        (Tools.GetStringColumnValue(objItemData.Rows[i]["fchrPromotionID"]).Length > 0 && Tools.GetDblColumnValue(objItemData.Rows[i]["flotMoney"]) == 0))
                    {
                        lstdatarow.Add(objItemData.Rows[i]);
                    }
                }
                DataRow[] drs = lstdatarow.ToArray();
                DataTable dtClone = null;
                int[] iRow = null;
                // Each set-aside row's position in the full table is saved in iRow and its values
                // copied into dtClone, an empty table with the same schema, before any row is
                // deleted. AcceptChanges then drops the deleted rows, so DataTotals and the
                // allocators work only on the rest.
                if (drs != null && drs.Length > 0)
                {
                    iRow = new int[drs.Length];
                    dtClone = objItemData.Clone();
                    for (int i = 0; i < drs.Length; i++)
                    {
                        iRow[i] = objItemData.Rows.IndexOf(drs[i]);
                        dtClone.Rows.Add(drs[i].ItemArray);
                    }
                    for (int i = 0; i < drs.Length; i++)
                    {
                        drs[i].Delete();//.删除选择项
                    }
                    objItemData.AcceptChanges();
                }


                // DataTotals is called before the totals are read. Example with unit "0" and
                // threshold 4: a total of 123.45 rounds to 123.50, since 5 > 4, giving EffaceMoney
                // -0.05. A total of 123.44 rounds to 123.40, giving 0.04.
                double factSellMoneyTotal = 0;
                double EffaceMoney = 0;
                double douPriceX = 0;
                objItemData.DataTotals();
                factSellMoneyTotal = objItemData.FactSellMoneyTotal;
                double accountReceivableTotal = objItemData.AccountReceivableTotal;
                douPriceX = DealWithPrice(factSellMoneyTotal, strEffaceRuleUnit, douEffaceRuleNumericX);
                EffaceMoney = factSellMoneyTotal - douPriceX;
                // Passing the difference through SysPara.FormatMoney and parsing it back trims
                // floating-point residue, so a difference such as 0.0400000001 compares as the
                // money value before the zero test.
                EffaceMoney = Tools.GetDblColumnValue(EffaceMoney.ToString(SysPara.FormatMoney()));
                ModelItem objModelItemX = new ModelItem();
                // With nothing to efface, the set-aside rows are put back and the method returns
                // without calling SetFactSellMoneybyEfface, so no row is flagged.
                if (EffaceMoney == 0)
                {
                    if (dtClone != null && dtClone.Rows.Count > 0)
                    {
                        for (int i = 0; i < dtClone.Rows.Count; i++)
                        {
                            // Rows are reinserted in ascending order of their saved indices, which
                            // restores the original layout. For example, with five rows and rows 1
                            // and 3 set aside, inserting at 1 and then at 3 puts both back in
                            // place. ItemArray copies every column value, GUID included.
                            DataRow dr = objItemData.NewRow();
                            dr.ItemArray = dtClone.Rows[i].ItemArray;
                            objItemData.Rows.InsertAt(dr, iRow[i]);
                        }
                        objItemData.AcceptChanges();
                    }
                    return true;
                }
                // SetFactSellMoneybyEfface must run before any allocator, because their RowFilters
                // pick rows by flotFactSellMoneybyEfface. The unit string is turned into an int
                // here, while DealWithPrice reads the same string as a double.
                int intEffaceRuleUnit = Tools.GetIntColumnValue(strEffaceRuleUnit);
                SetFactSellMoneybyEfface(ref objItemData, intEffaceRuleUnit);

                // A positive difference means the rounded total is lower, so money is taken off
                // lines. A negative one means it is higher, so money is added. A fully returned
                // order (IsAllBackItem) uses the Back variants, whose filters look for negative
                // flotFactSellMoneybyEfface.
                if (EffaceMoney > 0)
                {
                    if (bIsAllBackItem)//红单抹零
                    {
                        BackAbandonMoney(ref objItemData, EffaceMoney);
                    }
                    else
                    {
                        // AbandonMoney also receives the node, because its last fallback can
                        // cancel the whole discount and clear 折扣状态.
                        AbandonMoney(ref objItemData, ref EffaceMoney, ref objMdlDisInfo);

                    }
                }
                else
                {
                    if (bIsAllBackItem)  //红单时，退货用蓝单的价格进行抹零
                    {
                        BackIncomeMoney(ref objItemData, EffaceMoney, objMdlDisInfo);
                    }
                    else
                    {
                        IncomeMoney(ref objItemData, EffaceMoney, objMdlDisInfo);
                    }
                }

                // The set-aside rows are restored only after allocation, which keeps any efface
                // off them; the reinsertion works as in the zero case above.
                if (dtClone != null && dtClone.Rows.Count > 0)
                {
                    for (int i = 0; i < dtClone.Rows.Count; i++)
                    {
                        DataRow dr = objItemData.NewRow();
                        dr.ItemArray = dtClone.Rows[i].ItemArray;
                        objItemData.Rows.InsertAt(dr, iRow[i]);
                    }
                    objItemData.AcceptChanges();
                }
            }
            return true;
        }

        /// <summary>
        /// Reports whether efface is present or would change an amount, recomputing the rounding
        /// without modifying anything. Type "0" is checked per line; every other type, including
        /// "2", is checked against the whole-order total.
        /// </summary>
        private bool IsExistEfface(ModelItem objMdlItem, ModelDiscountInfo objMdlDisInfo)
        {
            // An existing efface counts as present, which lets ItemDiscount reach its cancel path
            // on an already effaced order.
            if (objMdlItem.ItemData.EffaceMoneyTotal != 0)
            {
                return true;
            }
            string strEffaceRuleStartup = "";
            string strEffaceRuleType = "";
            Hashtable htblEffaceRule = GetEffaceRule();
            strEffaceRuleStartup = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleStartup"]);
            if (!strEffaceRuleStartup.Equals("1"))
            {
                return false;
            }
            bool bolClew = false;
            bool bolButton = false;
            bool bolEntireEfface = false;

            bolClew = Tools.GetBoolColumnValue(htblEffaceRule["EffaceRuleClew"]);
            strEffaceRuleType = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleType"]);
            bolButton = Tools.GetBoolColumnValue(htblEffaceRule["EffaceRuleButton"]);
            if (strEffaceRuleType == "0")
            {
                bolEntireEfface = false;
            }
            else
            {
                bolEntireEfface = true;
            }
            string strEffaceRuleUnit = "";
            double douEffaceRuleNumericX = 0;
            strEffaceRuleUnit = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleUnit"]);
            douEffaceRuleNumericX = Tools.GetDblColumnValue(htblEffaceRule["EffaceRuleNumeric"]);
            double douPrice = 0;
            ItemData objItemData = objMdlItem.ItemData;
            // The first row whose DisUnitPrice would change returns true, and reaching the last
            // row without a change returns false. With zero rows the loop body never runs and the
            // method ends at the final return true. Reference and promotion rows are not skipped
            // here as they are in ItemDiscount.
            if (!bolEntireEfface)
            {
                ModelItem objModelItemX = new ModelItem();
                for (int intX = 0; intX < objItemData.Count; intX++)
                {
                    objModelItemX = objItemData[intX];
                    douPrice = DealWithPrice(objModelItemX.DisUnitPrice, strEffaceRuleUnit, douEffaceRuleNumericX);
                    if (objModelItemX.DisUnitPrice != douPrice)
                    {
                        return true;
                    }
                    if (intX.Equals(objItemData.Count - 1))
                    {
                        return false;//以上情况均不处理
                    }

                }
            }
            else
            {
                // The total here covers every row, including those ItemDiscount sets aside before
                // taking its own total. It is trimmed through FormatMoney in the same way before
                // the zero test.
                double factSellMoneyTotal = 0;
                double EffaceMoney = 0;
                double douPriceX = 0;
                objItemData.DataTotals();
                factSellMoneyTotal = objItemData.FactSellMoneyTotal;
                double accountReceivableTotal = objItemData.AccountReceivableTotal;
                douPriceX = DealWithPrice(factSellMoneyTotal, strEffaceRuleUnit, douEffaceRuleNumericX);
                EffaceMoney = factSellMoneyTotal - douPriceX;
                EffaceMoney = Tools.GetDblColumnValue(EffaceMoney.ToString(SysPara.FormatMoney()));
                if (EffaceMoney != 0)
                {
                    return true;
                }
                else
                {
                    return false;//以上情况均不处理
                }
            }
            return true;
        }
        /// <summary>
        /// 处理正退红单 抹零金额小于零
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="effaceMoneyTotal"></param>
        /// <param name="objMdlDisInfo"></param>
        private void BackIncomeMoney(ref ItemData objItemData, double effaceMoneyTotal, ModelDiscountInfo objMdlDisInfo)
        {

            // Handles a fully returned order whose rounded total is higher (effaceMoneyTotal below
            // zero). Return lines (flotFactSellMoneybyEfface < 0) with a positive flotDiscount,
            // smallest discount first, give back their DiscountMoney until the remainder fits in
            // one line. Example: for -0.30 with discounts 0.10 then 0.50, the first line gets
            // FactSellMoney +0.10, EffaceMoney -0.10 and DiscountMoney 0, leaving -0.20. The
            // second line then takes +0.20 and EffaceMoney -0.20, and the loop stops.
            DataTable dtTemp = objItemData.Copy();
            DataView dvTemp = dtTemp.DefaultView;
            ModelItem objModelItemX = new ModelItem();

            dvTemp.RowFilter = "flotFactSellMoneybyEfface<0 and flotDiscount>0";
            dvTemp.Sort = "flotDiscount";//ascending
            dtTemp = dvTemp.ToTable();
            double factSellMoney = 0;
            double discountMoney = 0;
            for (int i = 0; i < dtTemp.Rows.Count; i++)
            {
                // The filtered copy only supplies the order and the GUIDs. Each line to change is
                // looked up again in objItemData by GUID, and its model is written back with
                // Update.
                objModelItemX = objItemData[dtTemp.Rows[i]["GUID"].ToString()];
                factSellMoney = objModelItemX.FactSellMoney;
                discountMoney = objModelItemX.DiscountMoney;
                // A line whose DiscountMoney is zero or negative has nothing to give back and is
                // skipped.
                if (discountMoney <= 0)
                {
                    continue;
                }
                if (effaceMoneyTotal * -1 > discountMoney)
                {
                    objModelItemX.EffaceMoney = discountMoney * -1;
                    // For promotion-group lines RealPrice moves by EffaceMoney per unit, so a
                    // -0.10 efface over quantity 2 raises RealPrice by 0.05.
                    if (objModelItemX.IsPromotionGroup)
                    {
                        objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - objModelItemX.EffaceMoney / objModelItemX.Quantity;
                    }
                    objModelItemX.FactSellMoney = objModelItemX.FactSellMoney + discountMoney;
                    effaceMoneyTotal += discountMoney;
                    objModelItemX.DiscountMoney = 0;

                    objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                    objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                    objModelItemX.ItemData.Update(objModelItemX, 0);
                }
                else
                {
                    // Subtracting the negative remainder raises FactSellMoney by all that is left,
                    // and EffaceMoney records that amount.
                    objModelItemX.FactSellMoney = factSellMoney - effaceMoneyTotal;
                    objModelItemX.EffaceMoney = effaceMoneyTotal;
                    if (objModelItemX.IsPromotionGroup)
                    {
                        objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - objModelItemX.EffaceMoney / objModelItemX.Quantity;
                    }
                    effaceMoneyTotal = 0;

                    objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                    objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                    objModelItemX.ItemData.Update(objModelItemX, 0);
                    effaceMoneyTotal = 0;
                    break;
                }

            }
            // If the discounts were not enough, the remainder goes to the return line with the
            // lowest flotMoney (ascending sort). It is added to any EffaceMoney that line already
            // received.
            if (effaceMoneyTotal == 0)
            {
                return;
            }

            //效用最低的商品没有删折
            if (effaceMoneyTotal != 0)
            {
                dtTemp = objItemData.Copy();
                dvTemp = dtTemp.DefaultView;
                dvTemp.RowFilter = "flotFactSellMoneybyEfface<0";
                dvTemp.Sort = "flotMoney ";//ascending
                dtTemp = dvTemp.ToTable();
                if (dtTemp.Rows.Count > 0)
                {
                    objModelItemX = objItemData[dtTemp.Rows[0]["GUID"].ToString()];

                    factSellMoney = objModelItemX.FactSellMoney;
                    discountMoney = objModelItemX.DiscountMoney;

                    objModelItemX.FactSellMoney = factSellMoney - effaceMoneyTotal;
                    if (objModelItemX.IsPromotionGroup)
                    {
                        objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - effaceMoneyTotal / objModelItemX.Quantity;
                    }
                    objModelItemX.EffaceMoney += effaceMoneyTotal;

                    objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                    objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                    objModelItemX.ItemData.Update(objModelItemX, 0);
                    return;
                }
            }
            // Only when no row has a negative flotFactSellMoneybyEfface is the remainder handed to
            // IncomeMoney, whose filters select positive-quantity lines.
            IncomeMoney(ref objItemData, effaceMoneyTotal, objMdlDisInfo);
        }



        /// <summary>
        /// 处理正退红单 抹零金额大于零
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="effaceMoneyTotal"></param>
        private void BackAbandonMoney(ref ItemData objItemData, double effaceMoneyTotal)
        {
            // Handles a fully returned order whose rounded total is lower (effaceMoneyTotal above
            // zero). Money is taken from return lines with a negative flotDiscount, closest to
            // zero first (descending sort). A zero amount returns at once.
            DataTable dtTemp = objItemData.Copy();
            DataView dvTemp = dtTemp.DefaultView;
            ModelItem objModelItemX = new ModelItem();
            double factSellMoney = 0;
            //	抹零金额为零表示冲抹均为零，不需要在此处处理，返回

            if (effaceMoneyTotal == 0)
            {
                return;
            }
            factSellMoney = 0;
            dtTemp = objItemData.Copy();
            dvTemp = dtTemp.DefaultView;
            dvTemp.RowFilter = "flotFactSellMoneybyEfface<0 AND flotDiscount<0";
            dvTemp.Sort = "flotDiscount DESC"; //descending
            dtTemp = dvTemp.ToTable();
            double inteffaceMoney = 0;
            if (dtTemp.Rows.Count > 0)
            {
                for (int i = 0; i < dtTemp.Rows.Count; i++)
                {

                    objModelItemX = objItemData[dtTemp.Rows[i]["GUID"].ToString()];

                    // inteffaceMoney is the line's DiscountMoney, negative here. When its size is
                    // below the remainder, the line absorbs that much: a remainder of 0.30 with
                    // DiscountMoney -0.10 lowers FactSellMoney by 0.10, sets EffaceMoney to 0.10
                    // and leaves 0.20. Otherwise the line takes the whole remainder and the loop
                    // ends.
                    inteffaceMoney = objModelItemX.DiscountMoney;

                    // The remainder is re-trimmed through SysPara.FormatMoney on each pass, so
                    // repeated additions do not leave floating-point residue in the comparison.
                    effaceMoneyTotal = Tools.GetDblColumnValue(effaceMoneyTotal.ToString(SysPara.FormatMoney()));
                    if (inteffaceMoney * -1 < effaceMoneyTotal)
                    {
                        factSellMoney = objModelItemX.FactSellMoney;
                        objModelItemX.FactSellMoney = factSellMoney + inteffaceMoney;
                        objModelItemX.EffaceMoney = inteffaceMoney * -1;
                        if (objModelItemX.IsPromotionGroup)
                        {
                            objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - objModelItemX.EffaceMoney / objModelItemX.Quantity;
                        }
                        effaceMoneyTotal += inteffaceMoney;

                        objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                        objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                        objModelItemX.ItemData.Update(objModelItemX, 0);
                    }
                    else
                    {
                        factSellMoney = objModelItemX.FactSellMoney;
                        objModelItemX.FactSellMoney = factSellMoney - effaceMoneyTotal;
                        objModelItemX.EffaceMoney = effaceMoneyTotal;
                        if (objModelItemX.IsPromotionGroup)
                        {
                            objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - objModelItemX.EffaceMoney / objModelItemX.Quantity;
                        }

                        objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                        objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                        objModelItemX.ItemData.Update(objModelItemX, 0);
                        effaceMoneyTotal = 0;
                        break;
                    }
                }
            }

            //效用最低的商品没有删折
            if (effaceMoneyTotal != 0)
            {
                //整单抹零重计算售价时抹零效用最低的单据
                factSellMoney = 0;
                // Whatever is left after the discount lines goes to the return line with the
                // lowest flotMoney. If no line has a negative flotFactSellMoneybyEfface, nothing
                // further is changed.
                dtTemp = objItemData.Copy();
                dvTemp = dtTemp.DefaultView;
                dvTemp.RowFilter = "flotFactSellMoneybyEfface< 0 ";
                dvTemp.Sort = "flotMoney";//ascending
                dtTemp = dvTemp.ToTable();
                if (dtTemp.Rows.Count > 0)
                {
                    objModelItemX = objItemData[dtTemp.Rows[0]["GUID"].ToString()];

                    factSellMoney = objModelItemX.FactSellMoney;

                    effaceMoneyTotal = Tools.GetDblColumnValue(effaceMoneyTotal.ToString(SysPara.FormatMoney()));
                    objModelItemX.FactSellMoney = factSellMoney - effaceMoneyTotal;
                    if (objModelItemX.IsPromotionGroup)
                    {
                        objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - effaceMoneyTotal / objModelItemX.Quantity;
                    }
                    objModelItemX.EffaceMoney = objModelItemX.EffaceMoney + effaceMoneyTotal;

                    objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                    objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                    objModelItemX.ItemData.Update(objModelItemX, 0);
                }
            }
        }

        /// <summary>
        /// 处理正单抹零金额小于0
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="effaceMoneyTotal">抹零总金额</param>
        /// <param name="objMdlDisInfo"></param>
        private void IncomeMoney(ref ItemData objItemData, double effaceMoneyTotal, ModelDiscountInfo objMdlDisInfo)
        {
            // Handles a sale whose rounded total is higher (effaceMoneyTotal below zero). First,
            // positive-quantity flagged lines with a positive flotDiscount give back their
            // discounts, smallest first. Any remainder is then put on a single line.
            string strEffaceRuleUnit = "";
            double EffaceRuleNumeric = 0;
            strEffaceRuleUnit = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("抹零折扣", "抹零的单位"));
            EffaceRuleNumeric = Tools.GetDblColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("抹零折扣", "舍入规则"));

            DataTable dtTemp = objItemData.Copy();
            DataView dvTemp = dtTemp.DefaultView;
            ModelItem objModelItemX = new ModelItem();
            bool bolExistBackItem = objItemData.IsExistBackItem;
            dvTemp.RowFilter = "flotQuantity>0 AND flotFactSellMoneybyEfface>0 and flotDiscount>0";
            dvTemp.Sort = "flotDiscount ";//ascending
            dtTemp = dvTemp.ToTable();
            double douDiscountMoney = 0;
            double factSellMoney = 0;


            for (int i = 0; i < dtTemp.Rows.Count; i++)
            {

                objModelItemX = objItemData[dtTemp.Rows[i]["GUID"].ToString()];
                factSellMoney = objModelItemX.FactSellMoney;
                // DiscountMoney is cut to at most two decimals with "0.##" before the comparison;
                // for example 0.1049 becomes 0.1. Example: a remainder of -0.06 against a discount
                // of 0.50 does not exceed it, so FactSellMoney rises by 0.06, EffaceMoney becomes
                // -0.06 and the loop stops.
                douDiscountMoney = Convert.ToDouble(objModelItemX.DiscountMoney.ToString("0.##"));
                if (douDiscountMoney <= 0)
                {
                    continue;
                }
                if (effaceMoneyTotal * -1 > douDiscountMoney)
                {
                    objModelItemX.EffaceMoney = douDiscountMoney * -1;
                    if (objModelItemX.IsPromotionGroup)
                    {
                        objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - objModelItemX.EffaceMoney / objModelItemX.Quantity;
                    }
                    // The whole discount is returned here: DiscountMoney goes to 0, and the
                    // remainder moves that much closer to zero.
                    objModelItemX.FactSellMoney = objModelItemX.FactSellMoney + douDiscountMoney;
                    effaceMoneyTotal += douDiscountMoney;
                    objModelItemX.DiscountMoney = 0;
                    objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                    objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                    objModelItemX.ItemData.Update(objModelItemX, 0);
                }
                else
                {
                    objModelItemX.FactSellMoney = factSellMoney - effaceMoneyTotal;
                    objModelItemX.EffaceMoney = effaceMoneyTotal;
                    if (objModelItemX.IsPromotionGroup)
                    {
                        objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - objModelItemX.EffaceMoney / objModelItemX.Quantity;
                    }
                    effaceMoneyTotal = 0;
                    objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                    objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                    objModelItemX.ItemData.Update(objModelItemX, 0);
                    break;
                }
            }

            //处理正单，剩下的抹零金额
            //如果抹零金额仍有结余，处理
            if (effaceMoneyTotal < 0)
            {
                // The remainder goes to the flagged positive-quantity line with the highest
                // flotMoney. When the order contains return lines and no such line is flagged, any
                // positive-quantity line is used instead. Without return lines and with no flagged
                // line, nothing further is changed.
                dtTemp = objItemData.Copy();
                dvTemp = dtTemp.DefaultView;
                if (!bolExistBackItem)
                {
                    dvTemp.RowFilter = "flotQuantity>0 AND flotFactSellMoneybyEfface>0";
                    dvTemp.Sort = "flotMoney DESC";//descending
                    dtTemp = dvTemp.ToTable();
                }
                else
                {
                    dvTemp.RowFilter = "flotQuantity>0 AND flotFactSellMoneybyEfface>0";
                    dvTemp.Sort = "flotMoney DESC";//descending
                    dtTemp = dvTemp.ToTable();
                    if (dtTemp.Rows.Count <= 0)
                    {
                        dtTemp = objItemData.Copy();
                        dvTemp = dtTemp.DefaultView;
                        dvTemp.RowFilter = "flotQuantity>0";
                        dvTemp.Sort = "flotMoney DESC";//descending
                        dtTemp = dvTemp.ToTable();
                    }
                }
                if (dtTemp.Rows.Count > 0)
                {
                    objModelItemX = objItemData[dtTemp.Rows[0]["GUID"].ToString()];

                    factSellMoney = objModelItemX.FactSellMoney;
                    douDiscountMoney = objModelItemX.DiscountMoney;
                    objModelItemX.FactSellMoney = factSellMoney - effaceMoneyTotal;
                    if (objModelItemX.IsPromotionGroup)
                    {
                        objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - effaceMoneyTotal / objModelItemX.Quantity;
                    }
                    objModelItemX.EffaceMoney += effaceMoneyTotal;

                    objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                    objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                    objModelItemX.ItemData.Update(objModelItemX, 0);
                }
            }
        }

        /// <summary>
        /// 处理正单抹零金额大于0
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="effaceMoneyTotal">抹零总金额</param>
        /// <param name="objMdlDisInfo"></param>
        private void AbandonMoney(ref ItemData objItemData, ref double effaceMoneyTotal, ref ModelDiscountInfo objMdlDisInfo)
        {
            // Handles a sale whose rounded total is lower (effaceMoneyTotal above zero), taking
            // money from lines in up to three passes, each sorted by flotMoney descending. The
            // passes use flagged positive-quantity lines, then positive-quantity lines with
            // positive flotMoney, then a positive-quantity line with zero flotMoney. A line
            // smaller than the remainder is zeroed and gives all of its FactSellMoney; the first
            // line large enough takes the rest and ends the pass.
            DataTable dtTemp = objItemData.Copy();
            DataView dvTemp = dtTemp.DefaultView;
            ModelItem objModelItemX = new ModelItem();
            double factSellMoney = 0;
            dtTemp = objItemData.Copy();
            dvTemp = dtTemp.DefaultView;
            dvTemp.RowFilter = "flotQuantity>0 AND flotFactSellMoneybyEfface>0";
            dvTemp.Sort = "flotMoney DESC";//descending
            dtTemp = dvTemp.ToTable();
            if (dtTemp.Rows.Count > 0)
            {
                for (int i = 0; i < dtTemp.Rows.Count; i++)
                {
                    objModelItemX = objItemData[dtTemp.Rows[i]["GUID"].ToString()];
                    factSellMoney = objModelItemX.FactSellMoney;
                    // Example with a remainder of 0.34: lines of 10.00 and 0.20 give 10.00 first,
                    // which takes all 0.34 and becomes 9.66. If only lines of 0.20 and 0.10 are
                    // flagged, both are zeroed with EffaceMoney 0.20 and 0.10, and 0.04 is left
                    // for the next pass.
                    if (factSellMoney < effaceMoneyTotal)
                    {
                        objModelItemX.FactSellMoney = 0;

                        objModelItemX.EffaceMoney = factSellMoney;
                        if (objModelItemX.IsPromotionGroup)
                        {
                            objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - objModelItemX.EffaceMoney / objModelItemX.Quantity;
                        }
                        effaceMoneyTotal = effaceMoneyTotal - factSellMoney;

                        objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                        objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                        objModelItemX.ItemData.Update(objModelItemX, 0);
                    }
                    else
                    {
                        objModelItemX.FactSellMoney = factSellMoney - effaceMoneyTotal;
                        objModelItemX.EffaceMoney = effaceMoneyTotal;

                        objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                        objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                        objModelItemX.ItemData.Update(objModelItemX, 0);
                        effaceMoneyTotal = 0;
                        break;
                    }

                }
            }

            if (effaceMoneyTotal != 0)
            {
                //整单抹零重计算售价时抹零效用最低的单据
                factSellMoney = 0;
                dtTemp = objItemData.Copy();
                dvTemp = dtTemp.DefaultView;
                dvTemp.RowFilter = "flotMoney>0 AND flotQuantity>0 ";
                dvTemp.Sort = "flotMoney DESC";
                dtTemp = dvTemp.ToTable();
                if (dtTemp.Rows.Count > 0)
                {
                    for (int i = 0; i < dtTemp.Rows.Count; i++)
                    {
                        objModelItemX = objItemData[dtTemp.Rows[i]["GUID"].ToString()];
                        factSellMoney = objModelItemX.FactSellMoney;
                        if (factSellMoney < effaceMoneyTotal)
                        {
                            objModelItemX.FactSellMoney = 0;

                            objModelItemX.EffaceMoney = factSellMoney;
                            if (objModelItemX.IsPromotionGroup)
                            {
                                objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - objModelItemX.EffaceMoney / objModelItemX.Quantity;
                            }
                            effaceMoneyTotal = effaceMoneyTotal - factSellMoney;

                            objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                            objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                            objModelItemX.ItemData.Update(objModelItemX, 0);
                        }
                        else
                        {
                            objModelItemX.FactSellMoney = factSellMoney - effaceMoneyTotal;
                            objModelItemX.EffaceMoney = effaceMoneyTotal;
                            if (objModelItemX.IsPromotionGroup)
                            {
                                objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - objModelItemX.EffaceMoney / objModelItemX.Quantity;
                            }

                            objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                            objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                            objModelItemX.ItemData.Update(objModelItemX, 0);
                            effaceMoneyTotal = 0;
                            break;
                        }
                    }
                }
                // Last resort: the remainder is put on the first zero-amount positive-quantity
                // line and message MLCZ0004 is shown. CancelDiscount then runs on the ItemData
                // reached through objModelItemX, which restores each line's FactSellMoney from its
                // EffaceMoney and sets 折扣状态 to False.
                if (effaceMoneyTotal != 0)
                {
                    factSellMoney = 0;
                    dtTemp = objItemData.Copy();
                    dvTemp = dtTemp.DefaultView;
                    dvTemp.RowFilter = "flotMoney=0 AND flotQuantity>0 ";
                    dvTemp.Sort = "flotMoney DESC";
                    dtTemp = dvTemp.ToTable();
                    if (dtTemp.Rows.Count > 0)
                    {
                        objModelItemX = objItemData[dtTemp.Rows[0]["GUID"].ToString()];
                        factSellMoney = objModelItemX.FactSellMoney;

                        objModelItemX.FactSellMoney = factSellMoney - effaceMoneyTotal;
                        if (objModelItemX.IsPromotionGroup)
                        {
                            objModelItemX.RealPrice = Tools.GetDblColumnValue(objModelItemX.RealPrice) - effaceMoneyTotal / objModelItemX.Quantity;
                        }
                        objModelItemX.EffaceMoney = objModelItemX.EffaceMoney + effaceMoneyTotal;

                        objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                        objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                        objModelItemX.ItemData.Update(objModelItemX, 0);
                    }
                    ItemData.MessageBox("抹零操作", "MLCZ0004");
                    CancelDiscount(ref objModelItemX, ref objMdlDisInfo);
                }
            }
        }

        /// <summary>
        /// 重算只参加抹零的金额数
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="intEffaceRuleUnit"></param>
        private void SetFactSellMoneybyEfface(ref ItemData objItemData, int intEffaceRuleUnit)
        {
            // Flags lines for whole-order efface by copying FactSellMoney into
            // FactSellMoneybyEfface. Lines that are not flagged keep whatever value they had, and
            // CancelDiscount resets it to 0. The unit is incremented once, so it counts how many
            // low-order digits of the cent amount are examined.
            double factSellMoney = 0;
            intEffaceRuleUnit++;
            ModelItem objModelItemX = new ModelItem();
            for (int i = 0; i < objItemData.Count; i++)
            {
                objModelItemX = objItemData[i];
                factSellMoney = objModelItemX.FactSellMoney;
                factSellMoney = Tools.GetDblColumnValue(factSellMoney.ToString(SysPara.FormatMoney()));
                factSellMoney = factSellMoney * 100;

                // A cent value no longer than unit + 1 characters is flagged. Otherwise the last
                // unit + 1 characters are parsed, with any part after a decimal point dropped by
                // the split, and the line is flagged only if they are above zero. With unit "0",
                // 12.34 gives "1234" and tail "4", so it is flagged; 12.30 gives tail "0" and is
                // not. -12.34 is flagged too, keeping a negative FactSellMoneybyEfface for the
                // Back filters.
                if (factSellMoney.ToString().Length <= intEffaceRuleUnit)
                {
                    objModelItemX.FactSellMoneybyEfface = objModelItemX.FactSellMoney;
                }
                else
                {
                    factSellMoney = Tools.GetDblColumnValue(factSellMoney.ToString().Substring(factSellMoney.ToString().Length - intEffaceRuleUnit).Split(".".ToCharArray())[0]);
                    if (factSellMoney > 0)
                    {
                        objModelItemX.FactSellMoneybyEfface = objModelItemX.FactSellMoney;
                    }
                }
            }
        }

        /// <summary>
        /// Passes the model's ItemData to the overload below, so the whole order is cancelled, not
        /// just this line.
        /// </summary>
        public bool CancelDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            ItemData objItemData = objModelItem.ItemData;
            return CancelDiscount(ref objItemData, ref objMdlDisInfo);
        }

        /// <summary>
        /// Undoes efface on every line: FactSellMoney regains its EffaceMoney, so 9.66 with
        /// EffaceMoney 0.34 returns to 10.00. AccountReceivable, DiscountRate and DisUnitPrice are
        /// recomputed before EffaceMoney and FactSellMoneybyEfface are cleared. Lines with zero
        /// EffaceMoney are rewritten as well. The node's 折扣状态 is set to False and the method
        /// returns true.
        /// </summary>
        public bool CancelDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            ModelItem objModelItemX = new ModelItem();
            for (int i = 0; i < objItemData.Count; i++)
            {
                objModelItemX = objItemData[i];
                objModelItemX.AccountReceivable = objModelItemX.Quantity * objModelItemX.QuotePrice;
                objModelItemX.FactSellMoney = objModelItemX.FactSellMoney + objModelItemX.EffaceMoney;
                objModelItemX.DiscountRate = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.AccountReceivable) * 100;
                objModelItemX.DisUnitPrice = ItemData.Mod(objModelItemX.FactSellMoney, objModelItemX.Quantity);
                objModelItemX.FactSellMoneybyEfface = 0;
                objModelItemX.EffaceMoney = 0;
                objModelItemX.ItemData.Update(objModelItemX, i);
            }

            objMdlDisInfo.SetDisNodeAttributeValue("抹零折扣", "折扣状态", "False");

            return true;
        }
        #endregion


        /// <summary>
        /// Reads the rule string from DiscountData; an empty string falls back to "1,0,4,0,1,1".
        /// That decomposes to type "1", unit "0", threshold "4", startup "0", prompt "1" and button
        /// "1". Because startup is "0", every startup check in this class fails under the fallback
        /// rule.
        /// </summary>
        public Hashtable GetEffaceRule()
        {
            string strEffaceRule = DiscountData.EffaceRule();
            if (strEffaceRule == "")
            {
                strEffaceRule = "1,0,4,0,1,1";
            }
            return DecomposeEffaceRule(strEffaceRule);
        }
        /// <summary>
        /// Maps the comma-separated fields by position into six string entries: type, unit,
        /// threshold, startup, prompt and default-button flag. Fields past the sixth are ignored.
        /// Fewer than six make the indexing throw IndexOutOfRangeException. Values stay strings and
        /// callers convert them with the Tools helpers.
        /// </summary>
        private Hashtable DecomposeEffaceRule(string strEffaceRule)
        {
            Hashtable htbl = new Hashtable();
            htbl.Clear();
            string[] split = strEffaceRule.Split(',');
            htbl.Add("EffaceRuleType", split[0]);
            htbl.Add("EffaceRuleUnit", split[1]);
            htbl.Add("EffaceRuleNumeric", split[2]);
            htbl.Add("EffaceRuleStartup", split[3]);
            htbl.Add("EffaceRuleClew", split[4]);
            htbl.Add("EffaceRuleButton", split[5]);
            return htbl;
        }

        /// <summary>
        /// Rounds an amount by testing one digit of its cent value against a threshold. The amount
        /// is scaled to cents and truncated toward zero. Unit picks the tested digit (0 the cent
        /// digit, 1 the first decimal digit), and every digit from there down is dropped. A digit
        /// at most the threshold cuts the amount down; a larger one raises it by one step. With
        /// unit 0 and threshold 4, 12.34 becomes 12.30 and 12.35 becomes 12.40. With unit 1, 12.34
        /// becomes 12.00 and 12.56 becomes 13.00.
        /// </summary>
        private double DealWithPrice(double douPriceX, string strEffaceRuleUnit, double douEffaceRuleNumericX)
        {
            decimal decPriceX = System.Convert.ToDecimal(douPriceX);
            decimal decEffaceRuleNumericX = System.Convert.ToDecimal(douEffaceRuleNumericX);
            decimal decScale = new decimal(0);
            decimal decOne = new decimal(1);

            string strTempX = "";
            decPriceX = System.Decimal.Multiply(decPriceX, new decimal(100));
            bool neg = decPriceX < 0;
            decPriceX = System.Math.Floor(System.Math.Abs(decPriceX));
            if (neg)
            {
                decPriceX = new decimal(0) - decPriceX;
            }

            strTempX = Tools.GetStringColumnValue(decPriceX);

            // An amount with no more cent characters than the unit rounds to 0: with unit 1, 0.05
            // is "5" and returns 0. For negative amounts the string holds a minus sign, which
            // counts toward this length.
            if (strTempX.Length <= Tools.GetDblColumnValue(strEffaceRuleUnit))
            {
                return 0;
            }

            int iTemp;

            // decOne becomes 10 to the power unit + 1, the step between kept values: 10 cents for
            // unit 0, 100 cents for unit 1.
            for (iTemp = 0; iTemp <= Tools.GetDblColumnValue(strEffaceRuleUnit); iTemp++)
            {
                decOne = System.Decimal.Multiply(decOne, new decimal(10));
            }

            // The tested digit is the first of the last unit + 1 characters. If TryParse fails,
            // decScale is 0 and the amount is cut down.
            strTempX = strTempX.Substring(strTempX.Length - Tools.GetIntColumnValue(strEffaceRuleUnit) - 1);
            if (strTempX.Length > 1)
            {
                strTempX = strTempX.Substring(0, 1);
            }

            decimal.TryParse(strTempX, out decScale);
            // Cut-down branch: dividing by the step, truncating and multiplying back drops the low
            // digits. For example, 1234 cents with step 10 becomes 1230 cents, which is 12.30.
            if (decScale <= decEffaceRuleNumericX)
            {
                decPriceX = System.Decimal.Divide(decPriceX, decOne);

                decPriceX = System.Math.Floor(System.Math.Abs(decPriceX));
                if (neg)
                {
                    decPriceX = new decimal(0) - decPriceX;
                }
                decPriceX = System.Decimal.Multiply(decPriceX, decOne);
                decPriceX = System.Decimal.Divide(decPriceX, new decimal(100));
            }
            else
            {
                // Raise branch: for negative amounts the step is negated, so adding it moves away
                // from zero. For example, -1235 + -10 = -1245; divided by -10 and truncated that
                // gives 124, and times -10 gives -1240 cents, which is -12.40.
                if (decPriceX < 0)
                {
                    decOne = new decimal(0) - decOne;
                }
                decPriceX = System.Decimal.Add(decPriceX, decOne);
                decPriceX = System.Decimal.Divide(decPriceX, decOne);
                decPriceX = System.Math.Floor(System.Math.Abs(decPriceX));
                decPriceX = System.Decimal.Multiply(decPriceX, decOne);
                decPriceX = System.Decimal.Divide(decPriceX, new decimal(100));
            }
            double douPriceXX = 0;
            // The decimal result returns to double through its string form; decimal.ToString and
            // double.TryParse both use the current culture by default.
            double.TryParse(decPriceX.ToString(), out douPriceXX);
            return douPriceXX;

        }


        /// <summary>
        /// Applies rule type "2" to one line. Any efface already on the line is first removed by
        /// CancelDiscountFor, then the line total FactSellMoney, not the unit price, is rounded
        /// with DealWithPrice. Returns false when startup is not "1" or the line is a reference or
        /// promotion-group line. For any other rule type it changes nothing and returns true.
        /// </summary>
        public bool ItemDiscountFor(ref ModelItem objModelItem)
        {
            if (!CancelDiscountFor(ref objModelItem))
            {
                return false;
            }
            string strEffaceRuleStartup = "";
            string strEffaceRuleType = "";
            Hashtable htblEffaceRule = GetEffaceRule();
            strEffaceRuleStartup = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleStartup"]);
            if (!strEffaceRuleStartup.Equals("1"))
            {
                return false;
            }
            bool bolClew = false;
            bool bolButton = false;

            bolClew = Tools.GetBoolColumnValue(htblEffaceRule["EffaceRuleClew"]);
            strEffaceRuleType = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleType"]);
            bolButton = Tools.GetBoolColumnValue(htblEffaceRule["EffaceRuleButton"]);

            ItemData objItemData = objModelItem.ItemData;
            //精选组合不进行单品重计算，重计算只针对有单品金额的操作
            if (objModelItem.IsReferData || !string.IsNullOrEmpty(objModelItem.PromotionGroupId))
            {
                return false;
            }
            string strEffaceRuleUnit = "";
            double douEffaceRuleNumeric = 0;
            double douPriceX = 0;
            strEffaceRuleUnit = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleUnit"]);
            douEffaceRuleNumeric = Tools.GetDblColumnValue(htblEffaceRule["EffaceRuleNumeric"]);
            // Example with unit "0" and threshold 4: FactSellMoney 20.37 becomes 20.40 and
            // EffaceMoney becomes -0.03. DisUnitPrice, DiscountRate and DiscountMoney are then
            // re-derived, and Update writes the model back at its RowIndex.
            if (strEffaceRuleType == "2")
            {
                douPriceX = DealWithPrice(objModelItem.FactSellMoney, strEffaceRuleUnit, douEffaceRuleNumeric);
                objModelItem.AccountReceivable = objModelItem.QuotePrice * objModelItem.Quantity;
                objModelItem.EffaceMoney = objModelItem.FactSellMoney - douPriceX;
                objModelItem.FactSellMoney = douPriceX;
                objModelItem.DisUnitPrice = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.Quantity);
                objModelItem.DiscountRate = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.AccountReceivable) * 100;
                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                objModelItem.ItemData.Update(objModelItem, objModelItem.RowIndex);
            }
            return true;
        }

        /// <summary>
        /// 取消单张抹零
        /// </summary>
        /// <param name="objModelItem"></param>
        /// <returns></returns>
        public bool CancelDiscountFor(ref ModelItem objModelItem)
        {
            // Removes a type "2" efface from one line by adding its EffaceMoney back into
            // FactSellMoney. It returns true on every path, including when startup is not "1" or
            // the line is a reference or promotion-group line. ItemDiscountFor therefore makes
            // those checks again itself.
            string strEffaceRuleStartup = "";
            string strEffaceRuleType = "";
            Hashtable htblEffaceRule = GetEffaceRule();
            strEffaceRuleStartup = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleStartup"]);
            if (!strEffaceRuleStartup.Equals("1"))
            {
                return true;
            }
            bool bolClew = false;
            bool bolButton = false;

            bolClew = Tools.GetBoolColumnValue(htblEffaceRule["EffaceRuleClew"]);
            strEffaceRuleType = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleType"]);
            bolButton = Tools.GetBoolColumnValue(htblEffaceRule["EffaceRuleButton"]);

            ItemData objItemData = objModelItem.ItemData;

            //精选组合不进行单品重计算，重计算只针对有单品金额的操作
            if (objModelItem.IsReferData || !string.IsNullOrEmpty(objModelItem.PromotionGroupId))
            {
                return true;
            }

            string strEffaceRuleUnit = "";
            double douEffaceRuleNumeric = 0;
            strEffaceRuleUnit = Tools.GetStringColumnValue(htblEffaceRule["EffaceRuleUnit"]);
            douEffaceRuleNumeric = Tools.GetDblColumnValue(htblEffaceRule["EffaceRuleNumeric"]);
            // Only a non-zero EffaceMoney under type "2" is undone here. Under other types a
            // line's EffaceMoney is not touched by this method.
            if ((strEffaceRuleType == "2") && objModelItem.EffaceMoney != 0)
            {
                objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;
                objModelItem.FactSellMoney = objModelItem.FactSellMoney + objModelItem.EffaceMoney;
                objModelItem.DiscountRate = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.AccountReceivable) * 100;
                objModelItem.DisUnitPrice = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.Quantity);
                objModelItem.FactSellMoneybyEfface = 0;
                objModelItem.EffaceMoney = 0;
                objModelItem.ItemData.Update(objModelItem, objModelItem.RowIndex);
            }
            return true;
        }
    }
}
