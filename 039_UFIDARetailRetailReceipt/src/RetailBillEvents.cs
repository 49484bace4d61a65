/*
 * Handles two actions on the retail receipt: deleting the current grid line and resuming a
 * suspended receipt. DeleteGridLine runs a chain of guards (DeleteDistinguish,
 * DeleteSalesPromotion, DeletePromotionGroup and several whole-receipt cases) before it undoes
 * largess, gift-token and DoneBack/DoneSale bookkeeping for the row. It then checks the operator's
 * delete right through HasDeleteRowPower and removes the row with DeleteRowOperator, which
 * cascades into ingredient, serial-number, saving-card and gift-token tables in the same DataSet.
 * Afterwards it may rebuild stock-usage and promotion quantities for rows of the same item.
 * ResumeReceipt suspends a non-empty receipt, or opens a selection dialog and resumes the chosen
 * one. Every method works through the shared objFormRetail, which must be assigned through
 * FormRetail first.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Security.Cryptography;
using UFIDA.Retail.Common;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Discount;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.DBResource;
using System.Xml; 
using System.Collections.Generic;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Data; 
using Infragistics.Win.UltraWinGrid;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class RetailBillEvents
    {  
        /// <summary>
        /// The sales form whose ItemData table, RowIndex, DoneBack and DoneSale tables and discount
        /// model every handler reads and changes; stays null until the FormRetail property is set.
        /// </summary>
        FormRetail objFormRetail = null;

        /// <summary>
        /// Calls SetPrintTemplate(true) once per instance, so it has run before any handler on this
        /// object is used.
        /// </summary>
        public RetailBillEvents()
        {
            SetPrintTemplate(true); 
        }

        DealSuspendBillOperate objDealSuspendBillOperate = new DealSuspendBillOperate();
        /// <summary>
        /// Default print-template model; callers may replace it through the MdlPrintTemplate
        /// property.
        /// </summary>
        MdlPrintTemplate objMdlPrintTemplate = new MdlPrintTemplate();
        public MdlPrintTemplate MdlPrintTemplate
        {
            set { objMdlPrintTemplate = value; }
            get { return objMdlPrintTemplate; }
        }
         
        /// <summary>
        /// Must be assigned before any handler runs, because each handler dereferences
        /// objFormRetail without a null check.
        /// </summary>
        public FormRetail FormRetail
        {
            set { objFormRetail = value; }
            get { return objFormRetail; }
        }
        /// <summary>
        /// 删除当前行
        /// </summary>
        public void DeleteGridLine()
        {
            // Any exception in the chain is shown as a warning and logged, not rethrown; changes
            // made before the throw stay in the tables.
            try
            {
                // A receipt that already used IsPointPayExecuted is locked against line deletion,
                // so the method stops before touching any data.
                if (IsPointPayExecuted())
                {
                    UFIDA.Retail.Discount.ItemData.MessageBox("积分抵款", "JFDK0009");
                    return;
                }
                bool bDlgResult = false;
                // The line to delete is always the one at the form's current RowIndex.
                UFIDA.Retail.Discount.ModelItem objItem = objFormRetail.ItemData[objFormRetail.RowIndex];
                // Quantity, item id and the ten free attributes are read now because the row is
                // gone by the time the stock-recalculation region needs them to find rows of the
                // same item.
                double dblQuantity = Tools.GetDblColumnValue(objItem.ItemRow["flotQuantity"]);
                string itemid = Tools.GetStringColumnValue(objItem.ItemRow["fchrItemID"]);
                string free1 = Tools.GetStringColumnValue(objItem.ItemRow["fchrFree1"]);
                string free2 = Tools.GetStringColumnValue(objItem.ItemRow["fchrFree2"]);
                string free3 = Tools.GetStringColumnValue(objItem.ItemRow["fchrFree3"]);
                string free4 = Tools.GetStringColumnValue(objItem.ItemRow["fchrFree4"]);
                string free5 = Tools.GetStringColumnValue(objItem.ItemRow["fchrFree5"]);
                string free6 = Tools.GetStringColumnValue(objItem.ItemRow["fchrFree6"]);
                string free7 = Tools.GetStringColumnValue(objItem.ItemRow["fchrFree7"]);
                string free8 = Tools.GetStringColumnValue(objItem.ItemRow["fchrFree8"]);
                string free9 = Tools.GetStringColumnValue(objItem.ItemRow["fchrFree9"]);
                string free10 = Tools.GetStringColumnValue(objItem.ItemRow["fchrFree10"]);

                //先判断能否删除商品
                bDlgResult = DeleteDistinguish(objItem);
                // DeleteDistinguish rejects empty grids, presell states, a cursor past the last
                // row and a line whose sign does not match the sale or return state.
                if (!bDlgResult)
                {
                    return;
                }

                // False here also covers the case where the promotion was recalculated instead of
                // the line being removed, so deletion stops in both cases.
                bDlgResult = DeleteSalesPromotion(objItem);
                if (!bDlgResult)
                {
                    return;
                }

                //序列号代销组合 删除组合商品 BUG62974
                if (!string.IsNullOrEmpty(objItem.ChangeNo))
                {
                    // A line with a ChangeNo belongs to a group that can only be removed as a
                    // whole; the method returns whether or not the user confirms.
                    if (UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0011", objItem.ChangeNo).Equals(DialogResult.Yes))
                    {
                        objFormRetail.ItemData.DeleteChangeNoGroup(objItem.ChangeNo);
                        // Removing the group can empty the grid, and an empty grid is reset
                        // through DoClearReceipt.
                        if (objFormRetail.ItemData.Count.Equals(0))
                        {
                            DoClearReceipt();
                        }
                    }
                    return;
                }
                // During self pick-up single lines cannot be removed; confirming clears the whole
                // receipt, and declining leaves it as is.
                if (objFormRetail.PickUpSelfDoing)
                {
                    if (UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0012").Equals(DialogResult.Yes))
                    {
                       
                                DoClearReceipt();
                      
                       
                        if (objFormRetail.ItemData.Count.Equals(0))
                        {
                            DoClearReceipt();
                        }
                    }
                    return;
                }
                //微信退货，只能整张单据删除
                if (objFormRetail.IsWXPayBack && objItem.IsReferData)
                {
                    // For an IsWXPayBack receipt a referenced line cannot be removed alone;
                    // confirming removes every line copied from the source bill in one step.
                    if (UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0013").Equals(DialogResult.Yes))
                    {
                        //删除时，只能删除原单中的商品，门店新增的不给删除
                        DataTable dt = ((DataTable)objFormRetail.ItemData).Copy();
                        // Iterates a copy because ItemData.Delete changes the live rows; lines
                        // with an empty fchrCoRetailDetailID, those added in the store, are kept.
                        for (int i = 0; i < dt.Rows.Count; i++)
                        {
                            if (Tools.GetStringColumnValue(dt.Rows[i]["fchrCoRetailDetailID"]).Length > 0)
                            {
                                objFormRetail.ItemData.Delete(dt.Rows[i]["GUID"].ToString());
                            }
                        }
                        if (objFormRetail.ItemData.Count.Equals(0))
                        {
                            DoClearReceipt();
                        }
                    }
                    return;
                }

                // DeletePromotionGroup returns true when the row closes a named promotion group,
                // whatever the user answers, and false otherwise.
                bool bCandelGroup = DeletePromotionGroup(objItem);
               
                 // Only a row outside such a group reaches the per-row undo and delete steps
                 // below; a group row skips straight to the refresh.
                 if (!bCandelGroup)//主辅型产品删除的情况
                {
                    //解决套组合促销，造成组合促销重复计算的问题
                    if (objItem.IsLargess && !string.IsNullOrEmpty(objItem.PreferentialQuomodoIDs))
                    {
                        // Ids are comma separated; only the first id found in
                        // hashPromotionAndPriceArea has its largess price removed, then the loop
                        // stops.
                        string[] strPTids = objItem.PreferentialQuomodoIDs.Split(',');
                        foreach (string preferentialQuomodoID in strPTids)
                        {
                            if (objItem.ItemData.hashPromotionAndPriceArea.ContainsKey(preferentialQuomodoID))
                            {
                                objItem.ItemData.RemoveALargessPrice(preferentialQuomodoID, objItem.QuotePrice, objItem.Quantity, objItem.RowIndex);
                                break;
                            }
                        }
                    }
                    

                    // LargessType below 3 marks an ordinary largess line; 3 and above is handled
                    // as a gift token, matching the split in DeleteSalesPromotion.
                    if (objItem.LargessType < 3)
                    {
                        objItem.ItemData.SetLargessInsert();
                    }
                    else
                    {
                        objItem.ItemData.SetGiftTokenInsert();
                    }

                    // DeleteGridLineDetail reads sibling tables through DataSet, so it is only
                    // called when the table belongs to one.
                    if (((DataTable)objItem.ItemData).DataSet != null)
                    {
                        DeleteGridLineDetail(objItem.ItemData, objItem.RetailVouchDetailID);
                    }

                    //删除受赠品影响的剩余商品
                    DataRow[] rows =
                            objFormRetail.DoneBack.Select("GUID='" + ((DataTable)objFormRetail.ItemData).Rows[objFormRetail.RowIndex]["GUID"].ToString() + "'");
                    // A DoneBack entry with this row's GUID means the row took part in an earlier
                    // largess pairing that has to be unwound first.
                    if (rows != null && rows.Length > 0)
                    {
                        // This finds the current row again in ItemData by the same GUID, giving
                        // its item id, price and money for the next filter.
                        DataRow[] fromRow = ((DataTable)objFormRetail.ItemData).Select(string.Format("GUID='{0}'", rows[0]["GUID"].ToString()));
                        if (fromRow.Length > 0)
                        {
                            //将所有赠品过滤出来
                            //主辅型---正常商品
                            StringBuilder strNormal = new StringBuilder();
                            // Matches other rows of the same item whose price equals this row's
                            // price and whose money equals its absolute money, e.g. price 5 and
                            // money -10 matches rows with price 5 and money 10.
                            strNormal.Append(string.Format("GUID<>'{0}' and fchrItemID='{1}'", fromRow[0]["GUID"].ToString(), fromRow[0]["fchritemid"].ToString()));
                            strNormal.Append(string.Format("and flotPrice={0} and flotMoney={1} ",
                                                 fromRow[0]["flotPrice"], Math.Abs(Tools.GetDblColumnValue(fromRow[0]["flotMoney"]))));
                            DataRow[] toRow = ((DataTable)objFormRetail.ItemData).Select(strNormal.ToString());
                            if (toRow.Length > 0)
                            {
                                foreach (DataRow r in toRow)
                                {
                                    // Only matched rows that also appear in DoneSale are restored
                                    // to list price, so unrelated lines of the same item keep
                                    // their prices.
                                    DataRow[] drs = objFormRetail.DoneSale.Select("GUID='" + r["GUID"].ToString() + "'");
                                    if(drs != null && drs.Length > 0)
                                    {
                                        // Resets to list price with no discount: quote price 12
                                        // and quantity 3 give money 36, discount 36 - 36 = 0 and
                                        // receivable 36; promotion ids are cleared and the marker
                                        // is stripped from the name.
                                        r["flotPrice"] = r["flotQuotePrice"];
                                        r["flotPromotionPloyPrice"] = r["flotPrice"];
                                        r["flotDiscountRate"] = 100;
                                        r["flotMoney"] = Tools.GetDblColumnValue(r["flotPrice"]) * Tools.GetDblColumnValue(r["flotQuantity"]);
                                        r["flotDiscount"] = Tools.GetDblColumnValue(r["flotQuotePrice"]) * Tools.GetDblColumnValue(r["flotQuantity"])
                                                            - Tools.GetDblColumnValue(r["flotMoney"]);
                                        r["fchrPromotionID"] = "";
                                        r["fchrPromotionPloyID"] = "";
                                        r["flotAccountReceivable"] = Tools.GetDblColumnValue(r["flotQuotePrice"]) * Tools.GetDblColumnValue(r["flotQuantity"]);
                                        r["fchrItemName"] = r["fchrItemName"].ToString().Replace("(促)", "");
                                        r["PriceCanBeModify"] = "否";
                                        r["fbitSpecialShow"] = "否";
                                    }
                                }
                            }
                        }
                        // The DoneBack entry is removed once its paired rows are restored, so a
                        // later deletion does not unwind them again.
                        objFormRetail.DoneBack.Rows.Remove(rows[0]);
                    }

                    // If this row is in DoneSale, its quantity is given back to the first DoneBack
                    // entry of the same ItemID that can absorb it.
                    DataRow[] rowSale =
                        objFormRetail.DoneSale.Select("GUID='" + ((DataTable)objFormRetail.ItemData).Rows[objFormRetail.RowIndex]["GUID"].ToString() + "'");
                    if (rowSale != null && rowSale.Length > 0)
                    {
                        string itemID = rowSale[0]["ItemID"].ToString();
                        for (int i = 0; i < objFormRetail.DoneBack.Rows.Count; i++)
                        {
                            if (objFormRetail.DoneBack.Rows[i]["ItemID"].ToString().Equals(itemID))
                            {
                                DataRow[] doneBackInDone = ((DataTable)objFormRetail.ItemData).Select("GUID='" + objFormRetail.DoneBack.Rows[i]["GUID"].ToString() + "'");
                                // The matching ItemData row must cover both quantities: DoneBack 3
                                // and sale 2 need at least 5; then the DoneBack quantity drops to
                                // 3 - 2 = 1.
                                if (doneBackInDone != null && doneBackInDone.Length > 0 && Math.Abs(Convert.ToDecimal(doneBackInDone[0]["flotQuantity"])) >=
                                    Math.Abs(Convert.ToDecimal(objFormRetail.DoneBack.Rows[i]["Quantity"])) + Math.Abs(Convert.ToDecimal(rowSale[0]["Quantity"])))
                                {
                                    objFormRetail.DoneBack.Rows[i]["Quantity"] = Convert.ToDecimal(objFormRetail.DoneBack.Rows[i]["Quantity"]) - Math.Abs(Convert.ToDecimal(rowSale[0]["Quantity"]));
                                    break;
                                }
                            }
                        }
                    }
                    // The logged-in operator's name is the key HasDeleteRowPower looks up in the
                    // Operator table.
                    string strOperator = Tools.GetStringSysPara("操作员名称");
                    // Without the right, another operator can authorise through frmInputOperator;
                    // if either prompt is declined the method returns, but the undo steps above
                    // have already run and stay applied.
                    if (HasDeleteRowPower(strOperator))
                    {
                        DeleteRowOperator();
                    }
                    else
                    {
                        if (UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0014", strOperator).Equals(DialogResult.Yes))
                        {
                            frmInputOperator dlg = new frmInputOperator(UsingType.ForDeleteRow);
                            if (dlg.ShowDialog() == DialogResult.OK)
                            {
                                DeleteRowOperator();
                            }
                            else
                            {
                                return;
                            }
                        }
                        else
                        {
                            return;
                        }
                    }
                }               //end
                // Deletion can leave the grid empty, and an empty grid is reset to a new receipt.
                if (objFormRetail.ItemData.Count.Equals(0))
                {
                    DoClearReceipt();
                }

                // Refreshes the customer display and item panel after the row set has changed.
                objFormRetail.ShowDisplay(0);
                objFormRetail.ShowItemInfo(false);

                // When no plain, non-promotion line still carries an on-site discount, the
                // discount model's state for that discount type is switched off.
                DataRow[] mainrows = objFormRetail.ItemData.Select("LEN(ISNULL(fchrPromotionID,''))=0 AND LEN(ISNULL(fchrItemID,'')) > 0 AND flotLocaleDiscount <> 0");
                if (mainrows != null && mainrows.Length == 0)
                {
                    objFormRetail.ModelDisInfo.SetDisNodeAttributeValue("现场折扣", "折扣状态", "false");
                }

                #region 减少剩余数量

                //判断是否进行即时库存检查
                if (!Tools.GetBoolSysPara("IsCheckItemStocks"))
                    return;

                if (!Tools.GetBoolSysPara("IsCheckItemStocks") && Tools.GetBoolSysPara("PreRetailCalcBalance") && Tools.GetStringSysPara("OrderControlCalcItem") != "2")
                    return;


                //不启用预订模式,但存在赠品时,也需要进行库存检查
                if (!Tools.GetBoolSysPara("PreRetailCalcBalance"))
                {
                    // Without PreRetailCalcBalance, presell and backup receipts skip the stock
                    // recalculation.
                    if (objFormRetail.ItemData.PresellState == (int)PreRetailState.Presell ||
                        objFormRetail.ItemData.PresellState == (int)PreRetailState.Backup)
                        return;
                }

                //判断是否为预订
                if (objFormRetail.ItemData.PresellState == (int)PreRetailState.Sale ||
                    objFormRetail.ItemData.PresellState == (int)PreRetailState.Wholesale)
                    return;

                // Only deleting a positive (sale) quantity frees stock; a return line changes
                // nothing here.
                if (dblQuantity > 0)
                {
                    // Collects used quantities as a string; GetUseQuantity fills it by ref and the
                    // promotion calls below read it.
                    string strUseQuantity = string.Empty;
                    //去掉自己多余的数量
                    for (int i = 0; i < objFormRetail.ItemData.Count; i++)
                    {
                        // Counts only stocked rows with positive quantity: ftinItemModel must be
                        // non-zero and not KeyBomAndComponent.
                        if (Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["ftinItemModel"]) != 0 &&
                            Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["flotquantity"]) > 0 &&
                            Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["ftinItemModel"]) != (int)AccessoryType.KeyBomAndComponent)
                        {
                            // Instant-sale rows are left out when IsInstantSaleCheckStocks is set;
                            // the same skip is repeated in each loop below.
                            if (Tools.GetBoolColumnValue(objFormRetail.ItemData.Rows[i]["fbitInstantSale"]) && Tools.GetBoolSysPara("IsInstantSaleCheckStocks"))
                            {
                                continue;
                            }
                            // A row counts as the same item only when its item id and all ten free
                            // attributes equal those of the deleted line.
                            if (Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["flotQuantity"]) > 0 &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrItemID"]) == itemid &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree1"]) == free1 &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree2"]) == free2 &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree3"]) == free3 &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree4"]) == free4 &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree5"]) == free5 &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree6"]) == free6 &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree7"]) == free7 &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree8"]) == free8 &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree9"]) == free9 &&
                                Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree10"]) == free10)
                                {
                                   UFIDA.Retail.Discount.DiscountData.GetUseQuantity(objFormRetail.ItemData.Rows[i],
                                        ref strUseQuantity, objFormRetail.ItemData,true,i);
                                }
                        }
                    }


                    //去掉其它商品多余的数量

                    #region 促销政策自己算

                    //计算全场行程和单独占用的可用量
                    //首先去掉主件的全场钱数
                    for (int i = 0; i < objFormRetail.ItemData.Count; i++)
                    {
                        // Second pass: re-evaluates main-item quantities and whole-store promotion
                        // totals for every remaining stocked row.
                        if (Tools.GetBoolColumnValue(objFormRetail.ItemData.Rows[i]["fbitInstantSale"]) && Tools.GetBoolSysPara("IsInstantSaleCheckStocks"))
                        {
                            continue;
                        }
                        // DoMainQuantityJudge in mode 0 acts as a test; only a non-negative result
                        // leads to the mode-1 call that applies the quantity.
                        if (objFormRetail.ItemData.DoMainQuantityJudge(0, objFormRetail.ItemData.Rows[i], false, i) >= 0)
                        {
                            if (Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["ftinItemModel"]) != 0 &&
                                Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["flotquantity"]) > 0 &&
                                Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["ftinItemModel"]) != (int)AccessoryType.KeyBomAndComponent)
                            {
                                if (Tools.GetBoolColumnValue(objFormRetail.ItemData.Rows[i]["fbitInstantSale"]) && Tools.GetBoolSysPara("IsInstantSaleCheckStocks"))
                                {
                                    continue;
                                }
                                objFormRetail.ItemData.DoMainQuantityJudge(1, objFormRetail.ItemData.Rows[i], false, i);

                                //全场满送累计
                                if (Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrPromotionPloyID"]) != "")//比对单据时用到此判断
                                {
                                    string[] strData = { Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrPromotionPloyID"]), itemid, Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree1"]), Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree2"]),
            Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree3"]),Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree4"]), Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree5"]),Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree6"]),
            Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree7"]), Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree8"]), Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree9"]),Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree10"])};
                                    // Gathers rows sharing this row's promotion ploy id and free
                                    // attributes but the deleted line's item id, whose quota money
                                    // is summed below.
                                    DataRow[] rFull = objFormRetail.ItemData.Select("fchrPromotionPloyID='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrPromotionPloyID"])
                                        + "' and fchrItemID='" + itemid + "'"
                        + " and fchrFree1='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree1"])
                        + "' and fchrFree2='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree2"])
                        + "' and fchrFree3='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree3"])
                        + "' and fchrFree4='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree4"])
                        + "' and fchrFree5='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree5"])
                        + "' and fchrFree6='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree6"])
                        + "' and fchrFree7='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree7"])
                        + "' and fchrFree8='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree8"])
                        + "' and fchrFree9='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree9"])
                        + "' and fchrFree10='" + Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrFree10"]) + "'");
                                    if (rFull.Length > 0)
                                    {
                                        decimal decExcess = 0;
                                        decimal decSum = 0;
                                        for (int j = 0; j < rFull.Length; j++)
                                        {
                                            // The global available-quantity setting is read again
                                            // for each row and passed through unchanged.
                                            decimal decServerExcess = Tools.GetDecSysPara("SystemAvailableQty");

                                            decSum += rFull[j].IsNull("flotquomodomoney") ? 0 : Convert.ToDecimal(rFull[j]["flotquomodomoney"]);
                                            // decExcess is the rounding remainder of the running
                                            // sum at the money precision, e.g. 2 digits and sum
                                            // 12.345 round to 12.34 (banker's rounding), giving
                                            // -0.005; the int cast then passes 0.
                                            decExcess = Convert.ToDecimal(Decimal.Round(decSum, Tools.SysParaMoneyDigit) - decSum);
                                            m_objItemData.SetCanUsedDiscountQuantity(rFull[j], (int)decExcess,
                                                decServerExcess, strUseQuantity, 0, true);
                                        }
                                    }

                                }


                                //全场满赠--无组合,可以叠加
                                DataRow[] rQZ = objFormRetail.ItemData.Select("fchrPromotionID='" + objFormRetail.ItemData.Rows[i]["fchrPromotionID"]
                    + "' and fchrItemID='" + objFormRetail.ItemData.Rows[i]["fchrItemID"]
                    + "' and fchrFree1='" + objFormRetail.ItemData.Rows[i]["fchrFree1"]
                    + "' and fchrFree2='" + objFormRetail.ItemData.Rows[i]["fchrFree2"]
                    + "' and fchrFree3='" + objFormRetail.ItemData.Rows[i]["fchrFree3"]
                    + "' and fchrFree4='" + objFormRetail.ItemData.Rows[i]["fchrFree4"]
                    + "' and fchrFree5='" + objFormRetail.ItemData.Rows[i]["fchrFree5"]
                    + "' and fchrFree6='" + objFormRetail.ItemData.Rows[i]["fchrFree6"]
                    + "' and fchrFree7='" + objFormRetail.ItemData.Rows[i]["fchrFree7"]
                    + "' and fchrFree8='" + objFormRetail.ItemData.Rows[i]["fchrFree8"]
                    + "' and fchrFree9='" + objFormRetail.ItemData.Rows[i]["fchrFree9"]
                    + "' and fchrFree10='" + objFormRetail.ItemData.Rows[i]["fchrFree10"] + "' and len(fchrLargessID)>0");
                                // Largess rows of the same promotion and item are adjusted only in
                                // TotalPromotionMode "0".
                                if (rQZ.Length > 0 && Tools.GetStringSysPara("TotalPromotionMode") == "0")
                                {
                                    for (int j = 0; j < rQZ.Length; j++)
                                    {
                                        // A null quota money is set to 0 first so the subtraction
                                        // below has a number to work on.
                                        if (rQZ[j].IsNull("flotquomodomoney"))
                                        {
                                            rQZ[j]["flotquomodomoney"] = 0d;
                                        }
                                        // Removes this row's money from the largess quota: quota
                                        // 50 and row money 20 leave 30, which is then passed as an
                                        // int.
                                        rQZ[j]["flotquomodomoney"] = Convert.ToDecimal(rQZ[j]["flotquomodomoney"])
                                            - Tools.GetDecColumnValue(objFormRetail.ItemData.Rows[i]["flotMoney"]);
                                        m_objItemData.SetCanUsedDiscountQuantity(rQZ[j],
                                            Tools.GetIntColumnValue(rQZ[j]["flotquomodomoney"]), Tools.GetDecSysPara("SystemAvailableQty"),
                                            strUseQuantity, 0, true);
                                    }
                                }

                            }
                        }
                    }

                    //去掉单品的优惠
                    for (int i = 0; i < objFormRetail.ItemData.Count; i++)
                    {
                        // Third pass applies the mode-1 main-quantity judgement to every remaining
                        // stocked row, whether or not it matches the deleted item.
                        if (Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["ftinItemModel"]) != 0 &&
                            Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["flotquantity"]) > 0 &&
                            Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["ftinItemModel"]) != (int)AccessoryType.KeyBomAndComponent)
                        {
                            if (Tools.GetBoolColumnValue(objFormRetail.ItemData.Rows[i]["fbitInstantSale"]) && Tools.GetBoolSysPara("IsInstantSaleCheckStocks"))
                            {
                                continue;
                            }
                            objFormRetail.ItemData.DoMainQuantityJudge(1, objFormRetail.ItemData.Rows[i], false, i);
                        }
                    }

                    #endregion 促销政策自己算

                #endregion
                }
             }
            catch (Exception ex)
            {
                // The message goes to the user, the full exception to the log.
                RetailMessageBox.ShowWarning(ex.Message.ToString());
                Logger.WriteLine(ex.ToString());
            }
        }
       /// <summary>
        ///如果输入的操作员具有删除权限请删除当前行的所有的检查信息。
        /// </summary>
        public void DeleteRowOperator()
        { 
                // DeleteIngredient must run first, because it reads fbitIngredient and the detail
                // id of the row still at RowIndex.
                DeleteIngredient(objFormRetail.RowIndex, objFormRetail.ItemData);
                objFormRetail.ItemData.Delete(objFormRetail.RowIndex);                      //删除当前行

                ((DataTable)objFormRetail.ItemData).AcceptChanges();
                // IsDeleteAllLargess is set elsewhere when this deletion means every largess line
                // has to go too.
                if (objFormRetail.ItemData.IsDeleteAllLargess)
                {
                    // Every row with a largess id is removed together with its serial, saving-card
                    // and gift-token details.
                    DataRow[] dr = ((DataTable)objFormRetail.ItemData).Select("fchrLargessID is not null");
                    if (dr.Length > 0)
                    {
                        foreach (DataRow i in dr)
                        {
                            // Details are removed before the row, because the detail id is read
                            // from the row.
                            DeleteGridLineDetail(objFormRetail.ItemData, i["fchrRetailVouchDetailID"].ToString());
                            ((DataTable)objFormRetail.ItemData).Rows.Remove(i);
                        }
                    }
                    ((DataTable)objFormRetail.ItemData).AcceptChanges();
                    // The flag is reset so the next deletion does not remove largess lines again.
                    objFormRetail.ItemData.IsDeleteAllLargess = false;
                }

                // Rebinds the grid so it shows the table after rows were removed and changes
                // accepted.
                objFormRetail.myGridView.DataSource = objFormRetail.ItemData; 
            
        }

        

        #region 删除商品相关private方法

        /// <summary>
        /// 判断输入的操作员是否有删除行的权限
        /// </summary>
        /// <returns></returns>
        private bool HasDeleteRowPower(string fchrName)
        {
            // Single quotes in the name are doubled for the SQL literal; a null name becomes empty
            // and matches no operator in most data.
            string strSql = string.Format("select fbitRetailDelete from Operator where fchrName = '{0}'", (fchrName ?? string.Empty).Replace("'", "''"));
            try
            {
                // Connection string comes from the SysConn system parameter.
                string strConn = SysPara.GetSysPara("SysConn").ToString();

                    object o = SqlAccess.ExecuteScalar(strConn, CommandType.Text, strSql);
                    // No matching operator gives a null scalar, which means no right.
                    if (o != null)
                    {
                        // The stored value is read as a string and converted through
                        // Tools.GetBoolColumnValue.
                        if (Tools.GetBoolColumnValue(o.ToString()))
                        {
                            return true;
                        }
                        return false;
                    }
                    return false;
               
            }
            catch (SqlException)
            {

            }
            // A SqlException is swallowed and counts as no right; other exceptions reach the
            // caller's catch.
            return false;
        }
        

        /// <summary>
        /// 删除当前行 序列号、会员储值、礼券 子明细参照
        /// </summary>
        /// <param name="objItem"></param>
        /// <param name="strRetailVouchDetailID"></param>
        private void DeleteGridLineDetail(UFIDA.Retail.Discount.ItemData objItem, string strRetailVouchDetailID)
        {      //序列号
            // Each child table is optional; a missing or empty table is skipped.
            DataTable dt = ((DataTable)objItem).DataSet.Tables["DTSerialNo"];
            if (dt != null && dt.Rows.Count > 0)
            {
                // Committing first turns Added rows into Unchanged ones, so Delete below only
                // marks rows instead of removing them, and the index-based loop does not skip
                // rows.
                dt.AcceptChanges();
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    if (strRetailVouchDetailID == Tools.GetStringColumnValue(dt.Rows[i]["fchrReceiptDetailID"]))
                    {
                        // Marks every child row whose fchrReceiptDetailID equals the given detail
                        // id.
                        dt.Rows[i].Delete();
                    }
                }
                // This second commit physically removes the marked rows.
                dt.AcceptChanges();
            }

            //会员储值
            DataTable dtSavingCard = ((DataTable)objItem).DataSet.Tables["DTSavingCardNO"];
            // Same two-commit pattern for saving-card numbers linked to the line.
            if (dtSavingCard != null && dtSavingCard.Rows.Count > 0)
            {
                dtSavingCard.AcceptChanges();
                for (int i = 0; i < dtSavingCard.Rows.Count; i++)
                {
                    if (strRetailVouchDetailID == Tools.GetStringColumnValue(dtSavingCard.Rows[i]["fchrReceiptDetailID"]))
                    {
                        dtSavingCard.Rows[i].Delete();
                    }
                }
                dtSavingCard.AcceptChanges();
            }

            // Same pattern for gift-token numbers linked to the line.
            DataTable dtGiftToken = ((DataTable)objItem).DataSet.Tables["DTGiftToKenNO"];
            if (dtGiftToken != null && dtGiftToken.Rows.Count > 0)
            {
                dtGiftToken.AcceptChanges();
                for (int i = 0; i < dtGiftToken.Rows.Count; i++)
                {
                    if (strRetailVouchDetailID == Tools.GetStringColumnValue(dtGiftToken.Rows[i]["fchrReceiptDetailID"]))
                    {
                        dtGiftToken.Rows[i].Delete();
                    }
                }
                dtGiftToken.AcceptChanges();
            }
        }


        /// <summary>
        /// Removes ingredient links for the row at currentIndex: all children of a kit parent, or
        /// the row's own entry when it is a component.
        /// </summary>
        private void DeleteIngredient(int currentIndex, DataTable itemData)
        {
            DataTable objTable = itemData.DataSet.Tables[UFrmItemPicker.ingredientTableName];

            // Receipts without an ingredient table have nothing to cascade.
            if (objTable == null)
                return;

            DataRow[] currItems = null;

            //获取主商品对应的配件 erp需求替换套件配件商品，配件数据取自套件商品时，不从套件配件字表里删掉，但必须删除主表里的该套件
            string RetailVouchDetailIDOfspareItem = string.Empty;

            // fbitIngredient marks a kit parent whose components are linked through
            // fchrRVDetailParentID.
            if (Tools.GetBoolColumnValue(itemData.Rows[currentIndex]["fbitIngredient"]) && itemData.DataSet.Tables.Contains(UFrmItemPicker.ingredientTableName))
            {
                // Children are found by the parent row's detail id.
                currItems = objTable.Select(string.Format("fchrRVDetailParentID='{0}'", Tools.GetStringColumnValue(itemData.Rows[currentIndex]["fchrRetailVouchDetailID"])));
                if (currItems != null && currItems.Length > 0)
                {
                    foreach (DataRow row in currItems)
                    {
                        RetailVouchDetailIDOfspareItem = Tools.GetStringColumnValue(row["fchrRetailVouchDetailID"]);

                        if (!string.IsNullOrEmpty(RetailVouchDetailIDOfspareItem))
                        {
                            // The component's own line in the main table is deleted too; only the
                            // first match by detail id is removed.
                            DataRow[] spareitems = itemData.Select(string.Format("fchrRetailVouchDetailID='{0}'", RetailVouchDetailIDOfspareItem));
                            if (spareitems != null && spareitems.Length > 0)
                            {
                                spareitems[0].Delete();
                            }
                        }

                        // The link row is deleted after its main-table line.
                        row.Delete();
                    }

                    // Both tables are committed so the marked rows are really removed.
                    itemData.AcceptChanges();
                    itemData.DataSet.Tables[UFrmItemPicker.ingredientTableName].AcceptChanges();
                }
            }

            //与套件商品类似，如果选中配件商品，暂不删除对应的孙件
            currItems = objTable.Select(string.Format("fchrRetailVouchDetailID='{0}'", Tools.GetStringColumnValue(itemData.Rows[currentIndex]["fchrRetailVouchDetailID"])));
            // When the current row is itself a component, only its own link row is removed; links
            // below it stay.
            if (currItems != null && currItems.Length > 0)
            {
                foreach (DataRow row in currItems)
                {
                    row.Delete();
                }
                itemData.DataSet.Tables[UFrmItemPicker.ingredientTableName].AcceptChanges();
            }

        }

        /// <summary>
        /// 尝试删除序列号、代销商品.
        /// </summary>
        /// <param name="objItem"></param>
        /// <returns>根据删除与否返回,true 删除成功; false 删除失败.</returns>
        private bool DeleteDistinguish(UFIDA.Retail.Discount.ModelItem objItem)
        {
            // An empty grid has nothing to delete.
            int intRow = objFormRetail.ItemData.Count;
            if (intRow.Equals(0))
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0001");
                return false;
            }
            // Lines of a presell receipt that is still being reserved cannot be deleted one by
            // one.
            if (objFormRetail.ItemData.PresellState == (int)PreRetailState.SalePreser ||
                objFormRetail.ItemData.PresellState == (int)PreRetailState.WholesalePreser)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("预订", "YD0027");
                return false;
            }
            // Same for a receipt that is taking over a presell order for sale or wholesale.
            if (objFormRetail.ItemData.PresellState == (int)PreRetailState.Sale ||
                objFormRetail.ItemData.PresellState == (int)PreRetailState.Wholesale)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("预订", "YD0028");
                return false;
            }
            int intCount = objFormRetail.ItemData.Count;
            // RowIndex equal to Count means the cursor is on the position after the last line,
            // which holds no item.
            if (intCount.Equals(objFormRetail.RowIndex))   //当前行
            {
                if (!objFormRetail.RowIndex.Equals(0))     //不是第一行
                {
                    UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0002");
                    return false;
                }
            }

            #region 判断是否退货状态
            // A line's sign must match the receipt state: a sale receipt refuses negative lines, a
            // return receipt positive ones; a zero quantity passes both checks.
            if (UFIDA.Retail.Discount.ItemData.IsSaleState && objItem.Quantity < 0)//销售状态不允许删除退货商品
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0003");
                return false;
            }
            else if (!UFIDA.Retail.Discount.ItemData.IsSaleState && objItem.Quantity > 0)//退货状态不允许删除销售商品
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0004");
                return false;
            }
            #endregion

            // Passing all checks only allows deletion; nothing has been changed yet.
            return true;
        }

        /// <summary>
        /// 去掉红色的提示框，恢复正常
        /// </summary>
        public void UndoPromotionCheckBoxState()
        {
            // Passes straight through to SalesPromotion.UndoCheckBoxState.
            UFIDA.Retail.Discount.SalesPromotion.UndoCheckBoxState();
        }
        /// <summary>
        /// 重新匹配促销活动
        /// </summary>
        public void AutoCancelSalePromotion()
        {
            // Copies into locals because properties cannot be passed by ref; a reference the
            // callee replaces stays in these locals and is not written back to the form.
            UFIDA.Retail.Discount.ModelDiscountInfo ModelDisInfo = objFormRetail.ModelDisInfo;
            UFIDA.Retail.Discount.ItemData ItemData = objFormRetail.ItemData;

            //调用重新匹配促销活动刷新商品
            UFIDA.Retail.Discount.SalesPromotion.AutoCancelSalePromotion(ref ItemData, ref ModelDisInfo);
        }

        /// <summary>
        /// 删除赠品
        /// </summary>
        /// <param name="objItem"></param>
        private bool DeleteSalesPromotion(UFIDA.Retail.Discount.ModelItem objItem)
        {
            // When the promotion activity is not on, the line needs no promotion handling and true
            // is returned.
            bool boolResult = Tools.GetBoolColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            if (boolResult)
            {
                //销售商品为赠品时
                if (objItem.IsSalesPromotion)
                {
                    // A promotion line that is not a largess is not removed; promotions are
                    // recalculated and false stops the caller.
                    if (objItem.IsLargess == false)
                    {
                        AutoCancelSalePromotion();
                        return false;
                    }
                    // LargessType below 3 is an ordinary largess, removed through DeleteLargesses;
                    // otherwise a gift token, removed through DeleteGiftToken.
                    if (objItem.LargessType < 3)
                    {
                        //赠品ID 为空时 给出提示
                        if (objItem.LargessID.Equals(""))
                        {
                            // A largess without a LargessID cannot be matched to its promotion, so
                            // the deletion is refused.
                            UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0007");
                            return false;
                        }
                        objItem.ItemData.DeleteLargesses(objItem);     //删除赠品
                    }
                    else
                    {
                        if (objItem.LargessID.Equals(""))
                        {
                            UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0008");
                            return false;
                        }
                        // Removes the gift token tied to this line's LargessID.
                        objItem.ItemData.DeleteGiftToken(objItem);
                    }
                }
                else
                {
                    // Ordinary lines in an active promotion also trigger a recalculation and stop
                    // the caller.
                    AutoCancelSalePromotion();
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// 删除组合商品
        /// </summary>
        /// <param name="objItem">ppsItem 对象</param>
        /// <returns>true 没有删除 false 删除</returns>
        public bool DeletePromotionGroup(UFIDA.Retail.Discount.ModelItem objItem)
        {
            // False tells the caller the row is not a group row and must be deleted normally.
            bool boolResult = false;/*无组合商品*/
            // Only the row that ends a promotion group starts group handling; other rows return
            // false.
            if (objItem.ItemData.IsEndPromotionGroup(objItem.RowIndex))
            {////自建的组合促销 无组合类型为0，或者对未关联组合促销 或者已关联组合促销但取消不予提示
                // A group without an id is treated as no group, so the row is deleted normally.
                if (objItem.PromotionGroupId.Equals(""))
                {
                    return boolResult;
                }

                //用户选择不能取消或者提单取消取消成功
                if (UFIDA.Retail.Discount.ItemData.MessageBox("删除商品", "SCSP0006").Equals(DialogResult.Yes))
                {
                    // Removes every row of the group, not only the current one.
                    objItem.ItemData.DeletePromotionGroup(objItem.PromotionGroupId, objItem.RowIndex); //删除组合促销，
                    // Checks whether any other promotion-group row is left on the receipt.
                    for (int i = 0; i < objFormRetail.ItemData.Count; i++)
                    {
                        if (objFormRetail.ItemData[i].IsPromotionGroup)
                        {//有组合 退出循环
                            boolResult = true;
                            break;
                        }
                    }
                    // With no group left, the entry control and discount model go back to plain
                    // barcode sale.
                    if (!boolResult)
                    {//没有组合商品 清除促销组合
                        objFormRetail.refItem.RefName = "Ref_BarCodeForSale";
                        objFormRetail.refItem.BackText = "";
                        XmlDocument xml = new XmlDocument();
                        // Configures the entry lookup to list only sellable items, fbitCanSale=1.
                        xml.LoadXml("<Data><ShowIcon Value='ture'/><Template Value='Ref_BarCodeForSale'/><ParentCondition Value=' (fbitCanSale=1) '/></Data>");
                        objFormRetail.refItem.InitControl(xml.DocumentElement);
                        objFormRetail.refItem.ShowIcon = true;
                        objFormRetail.refItem.ShowBtnClear = false;
                        objFormRetail.refItem.Focus();
                        // Clears the group id, turns its discount state off and enables group
                        // entry again.
                        objFormRetail.ModelDisInfo.SetDisNodeAttributeValue("促销组合", "促销组合ID", "");
                        objFormRetail.ModelDisInfo.SetDisNodeAttributeValue("促销组合", "折扣状态", "False");
                        objFormRetail.ModelDisInfo.SetDisNodeAttributeValue("促销组合", "是启用组合", "True");
                    }
                }
                // True even when the user declined, so the caller skips normal deletion of a group
                // row.
                boolResult = true;
            }
            return boolResult;
        }
           
        #endregion
         
        //处理挂起的数据
        public void ResumeReceipt()
        {
            #region 状态判断
            // A receipt still being reserved as presell cannot resume another bill.
            if (objFormRetail.ItemData.PresellState == (int)PreRetailState.SalePreser
                ||
                objFormRetail.ItemData.PresellState == (int)PreRetailState.WholesalePreser)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("预订", "YD0025");
                return;
            }
            // Neither can one that is taking over a presell order.
            if (objFormRetail.ItemData.PresellState == (int)PreRetailState.Sale
                ||
                objFormRetail.ItemData.PresellState == (int)PreRetailState.Wholesale)
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("预订", "YD0026");
                return;
            }
            // A backup-state receipt tied to a presell bill id is refused as well.
            if (objFormRetail.ItemData.PresellState == (int)PreRetailState.Backup
                &&
                !objFormRetail.ItemData.PresellBillID.Equals(""))
            {
                UFIDA.Retail.Discount.ItemData.MessageBox("预订", "YD0037");
                return;
            }

            #endregion

            //当前若还有商品，则挂单
            if (objFormRetail.ItemData.Count > 0)
            {
                // With lines on the grid this action suspends them instead; IsSuspendReceipt
                // records that a suspension, not a resume, took place.
                SuspendReceipt();
                IsSuspendReceipt = true;
                return;
            }

            // Builds the lookup settings: the suspended-receipt template, 20 rows per page,
            // starting at page 1.
            XmlDocument xml = new XmlDocument();
            xml.LoadXml("<Data TemplateID='ref_零售单解挂'  PageSize='20'  PageNumber='1' KeyValue=''></Data>");
            // No preselected key, and MustShowForm makes the list appear even when it might be
            // resolved without it.
            xml.DocumentElement.SetAttribute("KeyValue", "");
            xml.DocumentElement.SetAttribute("MustShowForm", "1");
            //点击解挂取顶置是否只显示自己；if true:只显示自己 else：根据权限设置去分公司或门店级数据
            if (Tools.GetBoolSysPara("UnfreezeRetailOnlyWithSelf"))
            {
                string strSysPara = "操作员名称";
                // With UnfreezeRetailOnlyWithSelf on, the list is limited to receipts whose
                // fchrmaker is the current operator.
                xml.DocumentElement.SetAttribute("ParentCondition", String.Format(" fchrmaker='{0}'", SysPara.GetSysPara(strSysPara).ToString()));
            }
            // Master-detail keys the lookup uses to join RetailVouch with RetailVouchDetail.
            xml.DocumentElement.SetAttribute("MainPrimaryKey", "fchrRetailVouchID");
            xml.DocumentElement.SetAttribute("MainTableName", "RetailVouch");
            xml.DocumentElement.SetAttribute("DetailForeignKey", "fchrRetailVouchID");
            xml.DocumentElement.SetAttribute("DetailTableName", "RetailVouchDetail");
            xml.DocumentElement.SetAttribute("MainPrimaryKeyAlias", "主表id");
            xml.DocumentElement.SetAttribute("ShowDeleteButton", "1");
            //解挂参照模板
            UFIDA.Retail.Components.frmSelect dlg = new UFIDA.Retail.Components.frmSelect(xml);

            // Only a confirmed selection resumes a receipt; any other result just disposes the
            // dialog and refreshes the bill head.
            if (dlg.DialogResult == DialogResult.OK)
            {
                ReceiptID = dlg.RefID;
                // A confirmed dialog with no id is reported and ends here, so the dialog is
                // disposed before returning.
                if (ReceiptID.Equals(""))
                {
                    UFIDA.Retail.Discount.ItemData.MessageBox("解挂单据", "JGDJ0002");
                    dlg.Dispose();
                    return;
                }

                //xml 读取   
                XmlDocument itemXml = new XmlDocument();
                // ResultXml must hold a fchrVipConsumerID element under its root; SelectSingleNode
                // returns null otherwise and reading InnerText would throw.
                itemXml.LoadXml(dlg.ResultXml);
                XmlNode rootNode = itemXml.DocumentElement.SelectSingleNode("fchrVipConsumerID");
                //获得会员编号
                string strFchrVipConsumerID = rootNode.InnerText;
                // Keeps the member id of the suspended receipt so the resume logic can compare it
                // or restore it.
                FormerVipConsumerID = strFchrVipConsumerID;

                //点击 菜单解挂按钮 进入解挂流程
                formRetail = objFormRetail;
                // formRetail and isDoChedkPromotion mark that resuming was started from the menu.
                isDoChedkPromotion = true;

                // When member information is required and the receipt had a member, the user is
                // sent to the member field; ConfirmResumeReceipt is not called on this path.
                if (Tools.GetBoolSysPara("VIPInfoMustInput"))
                {
                    if (!string.IsNullOrEmpty(strFchrVipConsumerID))
                    {
                        // IsResumeReceipt is set so the resume can go on once member input is
                        // finished.
                        IsResumeReceipt = true;
                        UFIDA.Retail.Discount.ItemData.MessageBox("挂单据", "GDJ0014");
                        IsNeedShowSettleMessage = false;
                        FormRetail.IsMoveCursorToVip = true;
                        FormRetail.ClearVipInfo();
                    }
                    else
                    {
                        // A receipt without a member is resumed at once and the stored
                        // OweSearchValue is copied back into the search field.
                        formRetail.ClearVipInfo();
                        ConfirmResumeReceipt();
                        FormRetail.OweSearch.Value = OweSearchValue;
                    }
                }
                else
                {
                    // Without the member requirement the receipt is always resumed right away.
                    formRetail.ClearVipInfo();
                    FormerVipConsumerID = strFchrVipConsumerID;
                    ConfirmResumeReceipt();
                    FormRetail.OweSearch.Value = OweSearchValue;

                }
            }

            // Reached after both a resume and a cancelled dialog; the bill header is shown again
            // in both cases.
            dlg.Dispose();
            objFormRetail.SetBillHead(true);

        }
         

        private string m_sRefName = "";
        private string m_sRefNo = "";
        private string m_sRefID = "";
        public UFIDA.Retail.Business.Common.VipCustomer vipCustomer = new UFIDA.Retail.Business.Common.VipCustomer();
        private UFIDA.Retail.Components.URefControl refControl;
        private refControl_FillControl refControl_FillControlHandler;

        /// <summary>
        /// Discount item-data model whose SetCanUsedDiscountQuantity the stock recalculation in
        /// DeleteGridLine calls.
        /// </summary>
        private UFIDA.Retail.Discount.ItemData m_objItemData = null;

         private UFIDA.Retail.Discount.ModelPrint m_objModelPrint = null;

        private bool isExistReferData = false;

        /// <summary>
        /// Value copied into FormRetail.OweSearch after a receipt is resumed.
        /// </summary>
        public string OweSearchValue = string.Empty;
    }


}
