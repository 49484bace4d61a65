/*
 * Builds the set of receipt rows a promotion applies to, working on a copy of the receipt. It
 * filters the copy by the promotion's item-area SQL after formula resolution and sorts it by
 * promotion ID. Rows the promotion mode excludes are dropped, as are rows with quantity of 0 or
 * less and rows with item model 0. Each kept row goes into a fresh ItemData with the receipt's
 * layout, adjusted for the VIP rule. One blank row is then appended before totals are computed for
 * the caller.
 */
using System;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Common.Actions;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    public class ItemArea
    {
        public ItemArea()
        {
        }

        /// <summary>
        /// 特价后的商品区域计算和此商品参与方式的过滤商品判断
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlQuomodo"></param>
        /// <returns></returns>
        public ItemData GetSelectItemArea(ItemData objItemData, ModelPreferentialQuomodo objMdlQuomodo, string vipPriceRule)
        {
            string strItemAreaSQL = objMdlQuomodo.ItemAreaSQL;
            string strCondition = objMdlQuomodo.Condition;
            string strQuomodoMode = objMdlQuomodo.QuomodoMode;
            string strDiscountTag = "";

            ItemData cloneData = new ItemData();
            // ItemData.IsSaleState is static; its value is saved before assigning XmlItemNode and
            // removing row 0, and written back afterwards, so it leaves this block unchanged.
            bool oldFlag = ItemData.IsSaleState;
            cloneData.XmlItemNode = objItemData.XmlItemNode;
            // The row at index 0 is removed before any selected rows are copied in.
            cloneData.Rows.RemoveAt(0);
            ItemData.IsSaleState = oldFlag;
            DataView dvw = new DataView();
            dvw = objItemData.Copy().DefaultView;
            try
            {
                // If the resolved condition is not a valid DataView filter or sort, the catch
                // shows a message and returns cloneData before any rows are copied, the trailing
                // blank row is added or totals are run.
                dvw.RowFilter = FormulaResolver.GetFormulaResolvedBy(strItemAreaSQL, FormulaType.Sql);
                dvw.Sort = "fchrPromotionID";
            }
            catch
            {
                ItemData.MessageBox("促销活动", "ZXHD0007"/*优惠条件解析出错！*/);
                return cloneData;
            }

            DataTable dtbSelectItem = new DataTable();
            dtbSelectItem = dvw.ToTable();
            //刨除参与方式为终止优惠的商品的促销活动
            for (int i = 0; i < dtbSelectItem.Rows.Count; i++)
            {
                strDiscountTag = dtbSelectItem.Rows[i]["DiscountTag"].ToString();//促销类型的折扣标记

                // A row is kept only when IsDiscountQuomodoExist returns false for its
                // DiscountTag, its quantity is above 0 and its item model is non-zero.
                if (!Utility.IsDiscountQuomodoExist(strQuomodoMode,
                    strCondition, strDiscountTag))
                {
                    if( Tools.GetDblColumnValue(dtbSelectItem.Rows[i]["flotQuantity"]) > 0 && 
                        Tools.GetIntColumnValue(dtbSelectItem.Rows[i]["ftinItemModel"]) !=0 )//商品数量大于0
                    {
                        DataRow dr = cloneData.NewRow();
                        for (int j = 0; j < cloneData.Columns.Count; j++)
                        {
                            // Columns are copied by name from the filtered copy, so every column
                            // of cloneData must also exist in the receipt table or the DataRow
                            // indexer throws.
                            dr[cloneData.Columns[j].ColumnName] = dtbSelectItem.Rows[i][cloneData.Columns[j].ColumnName];
                        }
                        this.VipPriceRule(ref dr, vipPriceRule);
                        cloneData.Rows.Add(dr);
                    }
                }
            }
            // The blank row is added after all selected rows, then DataTotals runs over the whole
            // result.
            cloneData.Rows.Add(cloneData.NewRow());
            cloneData.DataTotals();
            return cloneData;
        }

        /// <summary>
        /// The reset applies only when the rule equals resource RES_STR_INFO_0033, the row's VIP
        /// level is above 0 and IsSalesPromotion is false. Prices then return to the quote price
        /// and money to the receivable amount, card-type and VIP discount amounts become 0, and the
        /// card-type rate becomes 100.
        /// </summary>
        private void VipPriceRule(ref DataRow objRow, string vipPriceRule)
        {
            //属性“是否允许VIP客户再打折”，其中“True: 允许VIP客户享受折扣”，
            //当设置为“无折扣商品”时，执行运算前先判断，
            //当是VIP且该商品无商品类型折扣时候，将置该商品为原价（取消原商品折扣与系统折扣操作），
            //结算在return前事先插入操作无效销售单让impl进行结算运算即可
            if (vipPriceRule.Equals(UFIDA_Retail_Discount.RES_STR_INFO_0033)//"无折扣商品"
                && Tools.GetIntColumnValue(objRow["fintVipLevel"]) > 0
                && !Tools.GetBoolColumnValue(objRow["IsSalesPromotion"])
                )
            {
                objRow["flotPromotionPloyPrice"] = objRow["flotQuotePrice"];
                objRow["flotPrice"] = objRow["flotQuotePrice"];
                objRow["flotMoney"] = objRow["flotAccountReceivable"];
                objRow["flotCardTypeDisMoney"] = 0d;
                objRow["CardTypeDisRate"] = 100d;
                objRow["flotVipDiscountMoney"] = 0d;
                
            }
        }

    }
}
