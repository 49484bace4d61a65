/*
 * Prepares sale and return lines of the item table for the discount logic, and steers the
 * follow-up input of free items and gift tokens. IniModelItem normalises one row: it sets the sign
 * of quantities and amounts from IsSaleState, defaults discount rates, fills in employee and
 * position data, recomputes prices, then passes the line to EffaceMoney. The Update overloads
 * either copy row values or recompute receivable and discount amounts, matching rows by index or
 * by the GUID column. The largess part reads two hashtables of ModelLargess entries, compares
 * LargessQuantity with LargessCount, and drives RefControl. RefControl's Tag carries the selected
 * largess IDs between SetLargessInsert, SetLargessGiftToken and UpdatLargessGiftTokenItem, and
 * ResetRefItem empties it once nothing is left to enter.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Common.Actions;

namespace UFIDA.Retail.Discount
{
    public partial class ItemData : DataTable
    {
        /// <summary>
        /// 初始化商品行（商品组）
        /// </summary>
        public void IniModelItem(int intNum, bool isItemGroup)
        {
            // When isItemGroup is false, the single-line path below does all the work. The rest of
            // this method handles item-group lines: these take FactSellMoney as given and derive
            // the unit price from it, instead of pricing from QuotePrice.
            if (!isItemGroup)
            {
                IniModelItem(intNum);
                return;
            }
            ModelItem objModelItem = this[intNum];
            // Every line with a zero quantity gets 1 here, EC orders included. This means Quantity
            // is non-zero when FactSellMoney is divided by it further down.
            if (objModelItem.Quantity == 0)
            {
                objModelItem.Quantity = 1;
            }
            // In return state (IsSaleState false), both quantity and amount are negated, e.g.
            // quantity 2 and amount 30 become -2 and -30. The single-line path negates only the
            // quantity.
            objModelItem.Quantity = IsSaleState ? objModelItem.Quantity : -objModelItem.Quantity;
            objModelItem.FactSellMoney = IsSaleState ? objModelItem.FactSellMoney : -objModelItem.FactSellMoney;
            // Reference lines keep a copy of their quantity and unit price in the Refer fields,
            // taken after the sign change.
            if (objModelItem.IsReferData)
            {
                objModelItem.ReferQuantity = objModelItem.Quantity;
                objModelItem.ReferPrice = objModelItem.DisUnitPrice;
            }
            // For non-reference lines the VIP code and discount money are cleared, and every rate
            // that is still 0 becomes 100. At a rate of 100, the single-line pricing QuotePrice *
            // DiscountRate / 100 leaves the price equal to the quote.
            if (!objModelItem.IsReferData)
            {
                objModelItem.ModelVIP.VIPCode = string.Empty;
                objModelItem.DiscountMoney = 0;
                if (objModelItem.DiscountRate == 0)
                {
                    objModelItem.DiscountRate = 100;
                }
                if (objModelItem.SceneDiscountRate == 0)
                {
                    objModelItem.SceneDiscountRate = 100;
                }
                if (objModelItem.DiscountCardRate == 0)
                {
                    objModelItem.DiscountCardRate = 100;
                }
                if (objModelItem.CardTypeDisRate == 0)
                {
                    objModelItem.CardTypeDisRate = 100;
                }
                if (objModelItem.ModelVIP.VipDiscountRate == 0)
                {
                    objModelItem.ModelVIP.VipDiscountRate = 100;
                }
                if (objModelItem.FirstSceneDiscountRate == 0)
                {
                    objModelItem.FirstSceneDiscountRate = 100;
                }
                // Promotion and scene prices both start from the current DisUnitPrice, because in
                // this path QuotePrice is only set from DisUnitPrice further down.
                objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                objModelItem.SceneDiscountPrice = objModelItem.DisUnitPrice;
            }
            else
            {
                // Reference lines keep their scene price; only the promotion price is aligned with
                // DisUnitPrice.
                objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
            }
            // An empty Special flag becomes "0", and PromotionPriceSpecial ends up equal to
            // Special either way.
            if (objModelItem.Special.Equals(""))
            {
                objModelItem.Special = "0";
                objModelItem.PromotionPriceSpecial = objModelItem.Special;
                objModelItem.Special = objModelItem.Special;
            }
            else
            {
                objModelItem.PromotionPriceSpecial = objModelItem.Special;
            }
            // The line takes the table's current EmployeeID, code and name in most cases. It keeps
            // its own employee only when all of these hold: PresellState is 1, a shipment store is
            // set, that store differs from the StoreId system parameter, and
            // mainRetailVouch.ProfitTo is non-zero. Reference lines are never reassigned.
            if (!objModelItem.IsReferData)
            {
                if (PresellState != 1 || string.IsNullOrEmpty(ShipementStoreDefineID) ||
                    ShipementStoreDefineID == Tools.GetStringSysPara("StoreId") || mainRetailVouch.ProfitTo == 0)
                {
                    objModelItem.EmployeeID = EmployeeID;
                    objModelItem.EmployeeCode = EmployeeCode;
                    objModelItem.EmployeeName = EmployeeName;
                }
            }
            // Position data is looked up only outside PresellState 1, and only for rows whose
            // ftinItemModel column is not "0". In PresellState 1 both position fields are cleared
            // instead.
            if (PresellState != 1)
            {
                if (Rows[intNum]["ftinItemModel"].ToString() != "0")
                {
                    // The item ID goes through ToSqlLiteral into a quoted literal for the two
                    // database functions. The result is used only when exactly one row comes back;
                    // otherwise the position fields stay as they were.
                    string strSQL = string.Format("SELECT dbo.f_GetPosID('{0}'),dbo.f_GetPosName('{0}')",
                                                  ToSqlLiteral(objModelItem.ItemID));
                    DataTable dtPos = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                    if (dtPos != null && dtPos.Rows.Count == 1)
                    {
                        // Non-reference return lines take their position straight from this first
                        // query. Other lines run a second query through the f_GetOut functions,
                        // but only in PresellState 0, with the IsPosManage system parameter on and
                        // no PosID yet. That second result follows the same one-row rule.
                        if (!IsSaleState && !objModelItem.IsReferData)
                        {
                            objModelItem.PosID = dtPos.Rows[0][0].ToString();
                            objModelItem.PosName = dtPos.Rows[0][1].ToString();
                        }
                        else if (PresellState == 0 && Tools.GetBoolSysPara("IsPosManage") &&
                                 string.IsNullOrEmpty(objModelItem.PosID))
                        {
                            strSQL = string.Format("SELECT dbo.f_GetOutPosID('{0}'),dbo.f_GetOutPosName('{0}')",
                                                   ToSqlLiteral(objModelItem.ItemID));
                            dtPos = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                            if (dtPos != null && dtPos.Rows.Count == 1)
                            {
                                objModelItem.PosID = dtPos.Rows[0][0].ToString();
                                objModelItem.PosName = dtPos.Rows[0][1].ToString();
                            }
                        }
                    }
                }
            }
            else
            {
                objModelItem.PosID = "";
                objModelItem.PosName = "";
            }
            // StocksQuantity is refreshed from RowsStocks for this row index on every call.
            objModelItem.StocksQuantity = RowsStocks(intNum);
            // Any exception in this block is swallowed, so the steps after it still run. A missing
            // fchrItemCDef1 to fchrItemCDef16 or fchrfree1 to fchrfree10 column in ItemRow is one
            // such case; the checks after the failing one are skipped.
            try
            {
                for (int i = 1; i <= 16; i++)
                {
                    if (objModelItem.ItemRow["fchrItemCDef" + i.ToString()].ToString().Equals(""))
                    {
                        objModelItem.ItemRow["fchrItemCDef" + i.ToString()] = "";
                    }
                }
                for (int i = 1; i <= 10; i++)
                {
                    if (objModelItem.ItemRow["fchrfree" + i.ToString()].ToString().Equals(""))
                    {
                        objModelItem.ItemRow["fchrfree" + i.ToString()] = "";
                    }
                }
                if (objModelItem.Quarter == "")
                {
                    objModelItem.Quarter = "";
                }
                if (objModelItem.Year == "")
                {
                    objModelItem.Year = "";
                }
                if (objModelItem.BatchCode == "")
                {
                    objModelItem.BatchCode = "";
                }
                if (objModelItem.ProduceDate == "")
                {
                    objModelItem.ProduceDate = "";
                }
            }
            catch
            {
            }
            // Promotion-group lines get DiscountRate 100 and have the current promotion code and
            // name written into their row. In this path the rate is overwritten again a few steps
            // below.
            if (objModelItem.IsPromotionGroup)
            {
                objModelItem.DiscountRate = 100;
                objModelItem.ItemRow["fchrPromotionCode"] = CurrentPromotionCode;
                objModelItem.ItemRow["fchrPromotionName"] = CurrentPromotionName;
            }
            // QuotePrice is taken from DisUnitPrice before DisUnitPrice is rederived, so the quote
            // keeps the incoming unit price. DiscountRate then comes from Mod of FactSellMoney and
            // AccountReceivable, times 100.
            objModelItem.QuotePrice = objModelItem.DisUnitPrice;
            objModelItem.DiscountRate = Mod(objModelItem.FactSellMoney, objModelItem.AccountReceivable) * 100;
            // The new unit price is the amount per unit, e.g. FactSellMoney -30 over Quantity -3
            // gives 10. Quantity cannot be zero here because of the default to 1 above.
            if (objModelItem.Quantity != 0 || !objModelItem.IsECOrder)
            {
                objModelItem.DisUnitPrice = objModelItem.FactSellMoney / objModelItem.Quantity;
            }
            // Update recomputes AccountReceivable, DiscountMoney and DiscountRate only while
            // RefControl's Tag is empty. Once Tag has been set, for example to largess IDs by
            // SetLargessInsert, this step is skipped.
            if (RefControl.Tag.ToString().Equals(""))
            {
                Update(objModelItem, objModelItem.RowIndex);
            }
            objModelItem.QuotePrice = objModelItem.QuotePrice;
            objModelItem.VIPPrice1 = objModelItem.VIPPrice1;
            objModelItem.VIPPrice2 = objModelItem.VIPPrice2;
            objModelItem.VIPPrice3 = objModelItem.VIPPrice3;
            objModelItem.VIPPrice4 = objModelItem.VIPPrice4;
            objModelItem.VIPPrice5 = objModelItem.VIPPrice5;
            objModelItem.VIPPrice6 = objModelItem.VIPPrice6;
            // ItemDiscountFor receives the line by ref, so it may replace objModelItem. The loop
            // below works with whatever object it leaves there.
            EffaceMoney objEffaceMoney = new EffaceMoney();
            objEffaceMoney.ItemDiscountFor(ref objModelItem);
            // The back ID goes to every row of the item's ItemData table that has an item ID but
            // no fchrBackID, not just to the current row. Rows that already carry a back ID are
            // left alone.
            foreach (DataRow objRow in objModelItem.ItemData.Rows)
            {
                if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(objRow["fchrItemID"])) &&
                    string.IsNullOrEmpty(Tools.GetStringColumnValue(objRow["fchrBackID"])))
                {
                    objRow["fchrBackID"] = objModelItem.BackItemID;
                }
            }
        }

        /// <summary>
        /// 初始化商品行
        /// </summary>
        private void IniModelItem(int intNum)
        {
            ModelItem objModelItem = this[intNum];
            // A zero quantity defaults to 1, except on EC orders, which may keep quantity 0. Later
            // steps test IsECOrder together with Quantity so that this zero is not used in
            // pricing.
            if (objModelItem.Quantity == 0 && !objModelItem.IsECOrder)
            {
                objModelItem.Quantity = 1;
            }
            objModelItem.Quantity = IsSaleState ? objModelItem.Quantity : -objModelItem.Quantity;
            // A barcode amount becomes both FactSellMoney and AccountReceivable, and the quantity
            // is replaced. The sign is applied again here because the negation above gets
            // overwritten.
            if (objModelItem.BarcodeMoney != 0)
            {
                objModelItem.FactSellMoney = objModelItem.BarcodeMoney;
                objModelItem.AccountReceivable = objModelItem.BarcodeMoney;
                if (objModelItem.BarcodeQuantity != 0)
                {
                    // The unit price is amount over barcode quantity, e.g. 25.5 / 1.5 gives 17.
                    // That price is used for the quote, promotion, unit and scene prices, discount
                    // money is zeroed and every rate becomes 100.
                    double dblPrice = objModelItem.BarcodeMoney / objModelItem.BarcodeQuantity;
                    objModelItem.Quantity = IsSaleState ? objModelItem.BarcodeQuantity : -objModelItem.BarcodeQuantity;
                    objModelItem.QuotePrice = dblPrice;
                    objModelItem.SalesPromotionPrice = dblPrice;
                    objModelItem.DisUnitPrice = dblPrice;
                    objModelItem.SceneDiscountPrice = dblPrice;
                    objModelItem.DiscountMoney = 0;
                    objModelItem.DiscountRate = 100;
                    objModelItem.SceneDiscountRate = 100;
                    objModelItem.DiscountCardRate = 100;
                    objModelItem.CardTypeDisRate = 100;
                    objModelItem.ModelVIP.VipDiscountRate = 100;
                    objModelItem.FirstSceneDiscountRate = 100;
                }
                else
                {
                    // Without a barcode quantity, the quantity is derived from the quote instead,
                    // e.g. 30 / 12 gives 2.5, and the prices stay as they were.
                    double dblQuantity = objModelItem.BarcodeMoney / objModelItem.QuotePrice;
                    objModelItem.Quantity = IsSaleState ? dblQuantity : -dblQuantity;
                }
            }
            // Reference lines record quantity and unit price after the sign and barcode
            // adjustments above.
            if (objModelItem.IsReferData)
            {
                objModelItem.ReferQuantity = objModelItem.Quantity;
                objModelItem.ReferPrice = objModelItem.DisUnitPrice;
            }
            // Defaults apply only to lines that are not reference data, not EC orders and have no
            // barcode quantity. For those, VIP code and discount money are cleared, zero rates
            // become 100, and all three working prices restart from QuotePrice.
            if (!objModelItem.IsReferData && !objModelItem.IsECOrder && objModelItem.BarcodeQuantity == 0)
            {
                objModelItem.ModelVIP.VIPCode = string.Empty;
                objModelItem.DiscountMoney = 0;
                if (objModelItem.DiscountRate == 0)
                {
                    objModelItem.DiscountRate = 100;
                }
                if (objModelItem.SceneDiscountRate == 0)
                {
                    objModelItem.SceneDiscountRate = 100;
                }
                if (objModelItem.DiscountCardRate == 0)
                {
                    objModelItem.DiscountCardRate = 100;
                }
                if (objModelItem.CardTypeDisRate == 0)
                {
                    objModelItem.CardTypeDisRate = 100;
                }
                if (objModelItem.ModelVIP.VipDiscountRate == 0)
                {
                    objModelItem.ModelVIP.VipDiscountRate = 100;
                }
                if (objModelItem.FirstSceneDiscountRate == 0)
                {
                    objModelItem.FirstSceneDiscountRate = 100;
                }
                objModelItem.SalesPromotionPrice = objModelItem.QuotePrice;
                objModelItem.DisUnitPrice = objModelItem.QuotePrice;
                objModelItem.SceneDiscountPrice = objModelItem.QuotePrice;
            }
            else
            {
                // All other lines keep DisUnitPrice and only align the promotion price with it.
                objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
            }
            // Amounts are rebuilt from prices, except for EC orders with zero quantity and for
            // barcode-amount lines, whose amounts were set above. Example: DisUnitPrice 9,
            // QuotePrice 10 and Quantity -2 give FactSellMoney -18 and AccountReceivable -20.
            if (!objModelItem.IsECOrder || objModelItem.Quantity != 0)
            {
                if (objModelItem.BarcodeMoney == 0)
                {
                    objModelItem.FactSellMoney = objModelItem.DisUnitPrice * objModelItem.Quantity;
                    objModelItem.AccountReceivable = objModelItem.QuotePrice * objModelItem.Quantity;
                }
            }
            // For EC orders, when SysPara.IsBackSystemU8SCM() is true, AccountReceivable is set
            // equal to FactSellMoney. The DiscountMoney computed in sale state below then comes
            // out as 0.
            if (objModelItem.IsECOrder && SysPara.IsBackSystemU8SCM())
            {
                objModelItem.AccountReceivable = objModelItem.FactSellMoney;
            }
            if (objModelItem.Special.Equals(""))
            {
                objModelItem.Special = "0";
                objModelItem.PromotionPriceSpecial = objModelItem.Special;
                objModelItem.Special = objModelItem.Special;
            }
            else
            {
                objModelItem.PromotionPriceSpecial = objModelItem.Special;
            }
            // Same employee rule as in the item-group path.
            if (!objModelItem.IsReferData)
            {
                if (PresellState != 1 || string.IsNullOrEmpty(ShipementStoreDefineID) ||
                    ShipementStoreDefineID == Tools.GetStringSysPara("StoreId") || mainRetailVouch.ProfitTo == 0)
                {
                    objModelItem.EmployeeID = EmployeeID;
                    objModelItem.EmployeeCode = EmployeeCode;
                    objModelItem.EmployeeName = EmployeeName;
                }
            }
            // EC orders always take the table's current employee, whatever the presell and
            // shipment-store conditions above decided.
            if (objModelItem.IsECOrder)
            {
                objModelItem.EmployeeID = EmployeeID;
                objModelItem.EmployeeCode = EmployeeCode;
                objModelItem.EmployeeName = EmployeeName;
            }
            // Unlike the item-group path, this lookup runs only when the line has no PosID yet.
            // Outside PresellState 1, an existing position is therefore kept.
            if (PresellState != 1)
            {
                if (Rows[intNum]["ftinItemModel"].ToString() != "0" && string.IsNullOrEmpty(objModelItem.PosID))
                {
                    string strSQL = string.Format("SELECT dbo.f_GetPosID('{0}'),dbo.f_GetPosName('{0}')",
                                                  ToSqlLiteral(objModelItem.ItemID));
                    DataTable dtPos = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                    if (dtPos != null && dtPos.Rows.Count == 1)
                    {
                        // Non-reference return lines use the first query. Other lines need
                        // PresellState 0 and the IsPosManage parameter before the f_GetOut
                        // functions are queried. Both results are used only when exactly one row
                        // comes back.
                        if (!IsSaleState && !objModelItem.IsReferData)
                        {
                            objModelItem.PosID = dtPos.Rows[0][0].ToString();
                            objModelItem.PosName = dtPos.Rows[0][1].ToString();
                        }
                        else if (PresellState == 0 && Tools.GetBoolSysPara("IsPosManage"))
                        {
                            strSQL = string.Format("SELECT dbo.f_GetOutPosID('{0}'),dbo.f_GetOutPosName('{0}')",
                                                   ToSqlLiteral(objModelItem.ItemID));
                            dtPos = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                            if (dtPos != null && dtPos.Rows.Count == 1)
                            {
                                objModelItem.PosID = dtPos.Rows[0][0].ToString();
                                objModelItem.PosName = dtPos.Rows[0][1].ToString();
                            }
                        }
                    }
                }
            }
            else
            {
                objModelItem.PosID = "";
                objModelItem.PosName = "";
            }
            objModelItem.StocksQuantity = RowsStocks(intNum);
            // As in the item-group path, any exception from these column reads and writes is
            // swallowed.
            try
            {
                for (int i = 1; i <= 16; i++)
                {
                    if (objModelItem.ItemRow["fchrItemCDef" + i.ToString()].ToString().Equals(""))
                    {
                        objModelItem.ItemRow["fchrItemCDef" + i.ToString()] = "";
                    }
                }
                for (int i = 1; i <= 10; i++)
                {
                    if (objModelItem.ItemRow["fchrfree" + i.ToString()].ToString().Equals(""))
                    {
                        objModelItem.ItemRow["fchrfree" + i.ToString()] = "";
                    }
                }
                if (objModelItem.Quarter == "")
                {
                    objModelItem.Quarter = "";
                }
                if (objModelItem.Year == "")
                {
                    objModelItem.Year = "";
                }
                if (objModelItem.BatchCode == "")
                {
                    objModelItem.BatchCode = "";
                }
                if (objModelItem.ProduceDate == "")
                {
                    objModelItem.ProduceDate = "";
                }
            }
            catch
            {
            }
            // Promotion-group lines start at DiscountRate 100. The sale-state pricing below turns
            // that into a DisUnitPrice equal to QuotePrice.
            if (objModelItem.IsPromotionGroup)
            {
                objModelItem.DiscountRate = 100;
                objModelItem.ItemRow["fchrPromotionCode"] = CurrentPromotionCode;
                objModelItem.ItemRow["fchrPromotionName"] = CurrentPromotionName;
            }
            // In sale state, ordinary lines (not EC, no barcode amount) may first refresh
            // QuotePrice through DiscountData.GetQuotePrice, when ItemModel is non-zero and
            // PromotionGroupId is empty. They are then priced at QuotePrice times DiscountRate /
            // 100, and FactSellMoney is that price times Quantity.
            if (IsSaleState)
            {
                if (!objModelItem.IsECOrder && objModelItem.BarcodeMoney == 0)
                {
                    if (objModelItem.ItemModel != 0 && objModelItem.PromotionGroupId.Equals(""))
                    {
                        DiscountData.GetQuotePrice(objModelItem);
                    }
                    objModelItem.DisUnitPrice = objModelItem.QuotePrice * (objModelItem.DiscountRate / 100);
                    objModelItem.FactSellMoney = objModelItem.DisUnitPrice * objModelItem.Quantity;
                }
                // AccountReceivable still holds the value set before any GetQuotePrice refresh.
                // Update below recomputes it only while Tag is empty.
                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                objModelItem.SceneDiscountPrice = objModelItem.QuotePrice;
            }
            else if (!objModelItem.IsReferData && objModelItem.Quantity != 0)
            {
                if (objModelItem.ItemModel != 0 && objModelItem.PromotionGroupId.Equals(""))
                {
                    DiscountData.GetQuotePrice(objModelItem);
                }
                objModelItem.DiscountMoney = 0;
                objModelItem.SalesPromotionPrice = objModelItem.QuotePrice;
                objModelItem.DisUnitPrice = objModelItem.QuotePrice;
                objModelItem.FactSellMoney = objModelItem.Quantity * objModelItem.DisUnitPrice;
                objModelItem.SceneDiscountPrice = objModelItem.QuotePrice;
            }
            // Update runs only while RefControl.Tag is empty, and it also skips EC orders and zero
            // quantities itself.
            if (RefControl.Tag.ToString().Equals(""))
            {
                Update(objModelItem, objModelItem.RowIndex);
            }
            objModelItem.QuotePrice = objModelItem.QuotePrice;
            objModelItem.VIPPrice1 = objModelItem.VIPPrice1;
            objModelItem.VIPPrice2 = objModelItem.VIPPrice2;
            objModelItem.VIPPrice3 = objModelItem.VIPPrice3;
            objModelItem.VIPPrice4 = objModelItem.VIPPrice4;
            objModelItem.VIPPrice5 = objModelItem.VIPPrice5;
            objModelItem.VIPPrice6 = objModelItem.VIPPrice6;
            // ItemDiscountFor runs for every non-EC line and may replace objModelItem through the
            // ref parameter.
            if (!objModelItem.IsECOrder)
            {
                EffaceMoney objEffaceMoney = new EffaceMoney();
                objEffaceMoney.ItemDiscountFor(ref objModelItem);
            }
            // When a return type other than the default is active and a backID is held, the line
            // is linked to it through BackItemID.
            if (CurReturnType != default(ReturnType) && !string.IsNullOrEmpty(backID))
            {
                objModelItem.BackItemID = backID;
            }
        }

        /// <summary>
        /// 更新赠品、赠券商品行
        /// </summary>
        public void UpdatLargessGiftTokenItem(ModelItem objModelItem)
        {
            // Both blocks test RefControl.Tag, which SetLargessInsert fills with largess IDs. Each
            // block runs its own update on the line, then registers a price for each promotion ID.
            // If both tests pass, both blocks run one after the other.
            if (IsLargessInsert(RefControl.Tag.ToString()))
            {
                ItemLargessesUpdate(ref objModelItem);
                if (!string.IsNullOrEmpty(objModelItem.PreferentialQuomodoIDs))
                {
                    // PreferentialQuomodoIDs is split on commas and handled one ID at a time. Only
                    // lines whose IsLargess flag is set after the update call are processed.
                    foreach (string strPromotionID in objModelItem.PreferentialQuomodoIDs.Split(','))
                    {
                        if (objModelItem.IsLargess)
                        {
                            if (!string.IsNullOrEmpty(objModelItem.PreferentialQuomodoIDs) &&
                                objModelItem.ItemData.hashPromotionAndPriceArea.ContainsKey(strPromotionID))
                            {
                                // When the item's ItemData maps this promotion in
                                // hashPromotionAndPriceArea, GetLargessQuantity derives a quantity
                                // from it and QuotePrice; a negative result leaves Quantity
                                // unchanged. A quantity set for one ID carries over to the next.
                                // For example, with "P1,P2", if P1 yields 3 and P2 is not mapped,
                                // both AddALargessPrice calls get 3.
                                double dblQuantity = objModelItem.ItemData.GetLargessQuantity(strPromotionID,
                                                                                              objModelItem.QuotePrice, 0.0);
                                if (dblQuantity >= 0)
                                {
                                    objModelItem.Quantity = dblQuantity;
                                }
                            }
                            // The quote passed on is read from the flotQuotePrice column of
                            // ItemRow, not from the QuotePrice property. It goes out with the
                            // quantity as it now stands and the line's row index.
                            AddALargessPrice(strPromotionID, Tools.GetDblColumnValue(objModelItem.ItemRow["flotQuotePrice"]),
                                             objModelItem.Quantity, objModelItem.RowIndex);
                        }
                    }
                }
            }
            if (IsGiftTokenInsert(RefControl.Tag.ToString()))
            {
                // The gift-token block mirrors the largess block; only the update call differs.
                ItemGiftTokenUpdate(ref objModelItem);
                if (!string.IsNullOrEmpty(objModelItem.PreferentialQuomodoIDs))
                {
                    foreach (string strPromotionID in objModelItem.PreferentialQuomodoIDs.Split(','))
                    {
                        if (objModelItem.IsLargess)
                        {
                            if (!string.IsNullOrEmpty(objModelItem.PreferentialQuomodoIDs) &&
                                objModelItem.ItemData.hashPromotionAndPriceArea.ContainsKey(strPromotionID))
                            {
                                double dblQuantity = objModelItem.ItemData.GetLargessQuantity(strPromotionID,
                                                                                              objModelItem.QuotePrice, 0.0);
                                if (dblQuantity >= 0)
                                {
                                    objModelItem.Quantity = dblQuantity;
                                }
                            }
                            AddALargessPrice(strPromotionID, Tools.GetDblColumnValue(objModelItem.ItemRow["flotQuotePrice"]),
                                             objModelItem.Quantity, objModelItem.RowIndex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 设置赠品、赠券录入
        /// </summary>
        public void SetLargessGiftToken()
        {
            // Tag is read again for each check, so a call that changes it affects the checks after
            // it. Once Tag is non-empty, the two empty-Tag checks below no longer pass. With Tag
            // empty, IsAddLargesses and IsAddGiftToken decide whether more input is needed, and
            // IsAddLargesses may also select a row through SelecteGuidRow.
            if (IsLargessInsert(RefControl.Tag.ToString()))
            {
                SetLargessInsert();
            }
            if (IsGiftTokenInsert(RefControl.Tag.ToString()))
            {
                SetGiftTokenInsert();
            }
            if (IsAddLargesses && RefControl.Tag.ToString().Equals(""))
            {
                SetLargessInsert();
            }
            if (IsAddGiftToken && RefControl.Tag.ToString().Equals(""))
            {
                SetGiftTokenInsert();
            }
        }

        /// <summary>
        /// Recomputes the receivable from quantity and quote, then the discount from it. Example:
        /// Quantity 2, QuotePrice 10 and FactSellMoney 18 give AccountReceivable 20 and
        /// DiscountMoney 2. DiscountRate is Mod of the two amounts times 100. EC orders and zero
        /// quantities are left untouched.
        /// </summary>
        public void Update(ModelItem objModelItem, int intNum)
        {
            if (objModelItem.Quantity != 0 && !objModelItem.IsECOrder)
            {
                objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;
                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                objModelItem.DiscountRate = Mod(objModelItem.FactSellMoney, objModelItem.AccountReceivable) * 100;
            }
        }

        /// <summary>
        /// Copies every column of objRow by name into row intNum, so each of those column names
        /// must exist in this table or the DataRow indexer throws. It then re-reads the line
        /// through the indexer, syncs PromotionPriceSpecial with Special, refreshes StocksQuantity
        /// and recomputes amounts. An index outside 0 to Rows.Count-1 changes nothing and returns a
        /// new ModelItem.
        /// </summary>
        public ModelItem Update(DataRow objRow, int intNum)
        {
            if (Rows.Count > intNum && intNum > -1)
            {
                for (int i = 0; i < objRow.Table.Columns.Count; i++)
                {
                    Rows[intNum][objRow.Table.Columns[i].ColumnName] = objRow[objRow.Table.Columns[i].ColumnName];
                }
                ModelItem objModelItem = this[intNum];
                objModelItem.PromotionPriceSpecial = objModelItem.Special;
                objModelItem.Special = objModelItem.Special;
                objModelItem.StocksQuantity = RowsStocks(intNum);
                Update(objModelItem, intNum);
                return this[intNum];
            }
            return new ModelItem();
        }

        /// <summary>
        /// Finds the first row whose GUID column text equals objRow's, copies all of objRow's
        /// columns into it by name, and returns that row of this table. When no GUID matches,
        /// objRow itself comes back unchanged.
        /// </summary>
        public DataRow Update(DataRow objRow)
        {
            int intIndex = -1;
            for (int i = 0; i < Rows.Count; i++)
            {
                if (Rows[i]["GUID"].ToString().Equals(objRow["GUID"].ToString()))
                {
                    intIndex = i;
                    break;
                }
            }
            if (intIndex != -1)
            {
                for (int i = 0; i < objRow.Table.Columns.Count; i++)
                {
                    Rows[intIndex][objRow.Table.Columns[i].ColumnName] = objRow[objRow.Table.Columns[i].ColumnName];
                }
                return Rows[intIndex];
            }
            return objRow;
        }

        /// <summary>
        /// Matches the line by GUID, first match only, and recomputes amounts on the ModelItem
        /// passed in. Returns true only when a matching row exists.
        /// </summary>
        public bool Update(ModelItem objModelItem)
        {
            int intIndex = -1;
            bool blnResult = false;
            for (int i = 0; i < Rows.Count; i++)
            {
                if (Rows[i]["GUID"].ToString().Equals(objModelItem.GUID))
                {
                    intIndex = i;
                    break;
                }
            }
            if (intIndex != -1)
            {
                Update(objModelItem, intIndex);
                blnResult = true;
            }
            return blnResult;
        }

        /// <summary>
        /// An index at or beyond Count returns false with nothing removed. After RemoveAt,
        /// AcceptChanges commits every pending change in the table, so all remaining rows report
        /// RowState Unchanged. An exception is written to Logger together with the index and Count.
        /// </summary>
        public bool Delete(int intNum)
        {
            try
            {
                if (intNum >= Count)
                {
                    return false;
                }
                Rows.RemoveAt(intNum);
                AcceptChanges();
                return true;
            }
            catch (Exception except)
            {
                Logger.WriteLine(string.Concat("intNum=", intNum, "  this.Count", Count, except.ToString()));
                return true;
            }
        }

        /// <summary>
        /// The search stops at the first row whose GUID equals strGUID. An empty table shows
        /// message SCSP0001 and returns false. Otherwise the row at intIndex is removed and the
        /// table's changes are accepted.
        /// </summary>
        public bool Delete(string strGUID)
        {
            int intIndex = 0;
            for (int i = 0; i < Rows.Count; i++)
            {
                if (Rows[i]["GUID"].ToString().Equals(strGUID))
                {
                    intIndex = i;
                    break;
                }
            }
            if (Count == 0)
            {
                MessageBox("删除商品", "SCSP0001");
                return false;
            }
            if (Count == intIndex && intIndex != 0)
            {
                MessageBox("删除商品", "SCSP0002");
                return false;
            }
            Rows.RemoveAt(intIndex);
            AcceptChanges();
            return true;
        }

        /// <summary>
        /// Removes all rows; unlike Delete, it does not call AcceptChanges.
        /// </summary>
        public void CLEAR()
        {
            Rows.Clear();
        }

        /// <summary>
        /// Both hashtables must hold ModelLargess values only: the getters below cast every value
        /// to ModelLargess and throw InvalidCastException for anything else.
        /// </summary>
        public Hashtable HashLargessAddMoney
        {
            get { return hashLargessAddMoney; }
            set
            {
                hashLargessAddMoney = value;
            }
        }

        public Hashtable HashLargessNoMoney
        {
            get { return hashLargessNoMoney; }
            set
            {
                hashLargessNoMoney = value;
            }
        }

        /// <summary>
        /// 录入赠券/赠品信息是否全
        /// </summary>
        public bool SaveCheckAddLargesses
        {
            // Walks only hashLargessNoMoney and decides on the first entry that matters. An entry
            // with IsSelectLargess gives false; an entry with LargessQuantity above LargessCount
            // selects a row via SelecteGuidRow(Count) and gives true; if none matches, the result
            // is false. Hashtable order is not defined, so with mixed entries the answer depends
            // on which one comes first.
            get
            {
                ModelLargess objModelItem = new ModelLargess();
                foreach (object objModelLargess in hashLargessNoMoney.Values)
                {
                    objModelItem = (ModelLargess) objModelLargess;
                    if (objModelItem.IsSelectLargess == true)
                    {
                        return false;
                    }
                    if (objModelItem.LargessQuantity > objModelItem.LargessCount)
                    {
                        SelecteGuidRow(Count);
                        return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// 是否还需录入赠券/赠品
        /// </summary>
        public bool IsAddLargesses
        {
            // Checks hashLargessAddMoney first: any entry with LargessQuantity above LargessCount
            // selects a row and returns true. In hashLargessNoMoney, an entry marked
            // IsSelectLargess returns the negation of IsFinishedLargess; otherwise the same
            // quantity-above-count test applies. Reading this property can call SelecteGuidRow.
            get
            {
                ModelLargess objModelItem = new ModelLargess();
                foreach (object objIndex in hashLargessAddMoney.Values)
                {
                    objModelItem = (ModelLargess) objIndex;
                    if (objModelItem.LargessQuantity > objModelItem.LargessCount)
                    {
                        SelecteGuidRow(Count);
                        return true;
                    }
                }
                foreach (object objIndex in hashLargessNoMoney.Values)
                {
                    objModelItem = (ModelLargess) objIndex;
                    if (objModelItem.IsSelectLargess == true && IsFinishedLargess == true)
                    {
                        return false;
                    }
                    if (objModelItem.IsSelectLargess == true && IsFinishedLargess == false)
                    {
                        return true;
                    }
                    if (objModelItem.LargessQuantity > objModelItem.LargessCount)
                    {
                        SelecteGuidRow(Count);
                        return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Writes each hashLargessNoMoney entry's LargessQuantity into the line's flotquantity
        /// column. It also marks the entry complete by setting LargessCount to that quantity. With
        /// several entries, the column keeps the quantity of the last one enumerated.
        /// </summary>
        public void SetMdlLargessQuantity(ModelItem objModelItem)
        {
            ModelLargess objModelItem1 = new ModelLargess();
            foreach (object objIndex in hashLargessNoMoney.Values)
            {
                objModelItem1 = (ModelLargess) objIndex;
                //查找对应的赠券数量
                objModelItem.ItemRow["flotquantity"] = objModelItem1.LargessQuantity;
                objModelItem1.LargessCount = objModelItem1.LargessQuantity;
            }
        }

        /// <summary>
        /// Returns the reference control to plain item entry. The largess filter, name, back text
        /// and Tag are cleared, and MultiSelect is reloaded from the IsRetailMultiSelect system
        /// parameter; when that is 0 the selected panel is hidden. Both price arrays are dropped.
        /// The empty Tag is what the empty-Tag checks elsewhere look for.
        /// </summary>
        private void ResetRefItem()
        {
            LargessAreaSQL = "";
            RefControl.RefName = "";
            RefControl.BackText = "";
            RefControl.Tag = "";
            RefControl.MultiSelect = Tools.GetIntSysPara("IsRetailMultiSelect");
            if (RefControl.MultiSelect == 0)
            {
                RefControl.SelectedPanelVisible = false;
            }
            
            priceArray = null;
            priceArrayWithLargess = null;
        }

        /// <summary>
        /// 设置赠券，赠品插入
        /// </summary>
        public bool SetLargessInsert()
        {
            // Opens the reference control for the next largess entry still to be entered and
            // returns true. When nothing remains, it resets the control and returns false.
            // hashLargessNoMoney is handled first, then hashLargessAddMoney, and within each table
            // Hashtable order decides which entry comes first.
            ModelLargess objLargess = new ModelLargess();
            foreach (object objIndex in hashLargessNoMoney.Keys)
            {
                objLargess = (ModelLargess) hashLargessNoMoney[objIndex.ToString()];
                // An entry flagged IsSelectLargess stops the first loop if IsFinishedLargess is
                // set. Otherwise it opens one multi-entry selection for all entries that share its
                // PreferentialQuomodoID.
                if (objLargess.IsSelectLargess == true)
                {
                    if (IsFinishedLargess == true)
                    {
                        break;
                    }
                    List<ModelLargess> ListModelLargess = new List<ModelLargess>(100);
                    PromotionPloyDetailID = objLargess.PreferentialQuomodoID;
                    foreach (object item in hashLargessNoMoney.Keys)
                    {
                        if (((ModelLargess) hashLargessNoMoney[item.ToString()]).PreferentialQuomodoID ==
                            objLargess.PreferentialQuomodoID)
                        {
                            ListModelLargess.Add((ModelLargess) hashLargessNoMoney[item.ToString()]);
                        }
                    }
                    string strSQL = "";
                    string strLargessID = "";
                    // The matching entries' range filters are joined with " or " and their IDs
                    // with commas. Example: filters A and B with IDs L1 and L2 give "A or B" and
                    // "L1,L2".
                    foreach (ModelLargess item in ListModelLargess)
                    {
                        if (strSQL.Equals(""))
                        {
                            strSQL += item.LargessAreaSQL;
                            strLargessID += item.LargessID;
                        }
                        else
                        {
                            strSQL = strSQL + " or " + item.LargessAreaSQL;
                            strLargessID = strLargessID + "," + item.LargessID;
                        }
                    }

                    // The control is built from an XML template whose ParentCondition attribute
                    // receives the combined filter before InitControl reads it. Tag then carries
                    // the ID list that IsLargessInsert checks later, and IsMutilLargessSelect is
                    // set.
                    XmlDocument xmldocument = new XmlDocument();
                    RefControl.RefName = "";
                    RefControl.BackText = UFIDA_Retail_Discount.RES_STR_INFO_0026;
                    xmldocument.LoadXml(
                        @"<Data><ShowIcon Value='true'/><Template Value='Ref_BarCodeForSale'/><ParentCondition Value='' /></Data>");
                    xmldocument.DocumentElement.SelectSingleNode("/Data/ParentCondition").Attributes["Value"].Value =
                        strSQL;
                    RefControl.InitControl(xmldocument.DocumentElement);
                    ItemRangeSQL = strSQL;
                    LargessAreaSQL = strSQL;
                    RefControl.Tag = strLargessID;
                    IsMutilLargessSelect = true;
                    RefControl.Focus();
                    return true;
                }
                // An entry that is not flagged for selection but has LargessQuantity above
                // LargessCount opens the control for itself alone. It sets its own filter, puts
                // its ID in Tag, sets MultiSelect to 1, and applies the six-argument AddFilter to
                // txtRefControl.
                if (objLargess.LargessQuantity > objLargess.LargessCount)
                {
                    XmlDocument xmldocument = new XmlDocument();
                    RefControl.RefName = "";
                    RefControl.BackText = UFIDA_Retail_Discount.RES_STR_INFO_0026;
                    xmldocument.LoadXml(
                        @"<Data><ShowIcon Value='true'/><Template Value='Ref_BarCodeForSale'/><ParentCondition Value='' /></Data>");
                    xmldocument.DocumentElement.SelectSingleNode("/Data/ParentCondition").Attributes["Value"].Value =
                        objLargess.LargessAreaSQL;
                    RefControl.InitControl(xmldocument.DocumentElement);
                    RefControl.ShowIcon = true;
                    RefControl.ShowBtnClear = false;
                    ItemRangeSQL = objLargess.LargessAreaSQL;
                    LargessAreaSQL = objLargess.LargessAreaSQL;
                    RefControl.MultiSelect = 1;
                    RefControl.Tag = objLargess.LargessID;
                    AddFilter(ref txtRefControl, objLargess.PreferentialQuomodoID, objLargess.LargessQuantity, 0, 0,
                              objLargess.LargessQuantity);
                    RefControl.Focus();
                    return true;
                }
            }
            string strLargessMessageNoMoney = string.Empty;
            // Entries in hashLargessAddMoney that still need input are handled one at a time.
            foreach (object objIndex in hashLargessAddMoney.Keys)
            {
                objLargess = (ModelLargess) hashLargessAddMoney[objIndex.ToString()];
                if (objLargess.LargessQuantity > objLargess.LargessCount)
                {
                    // An entry already partly entered (LargessCount above 0) reopens the control
                    // at once, without asking again.
                    if (objLargess.LargessCount > 0)
                    {
                        #region 优惠活动

                        //促销
                        XmlDocument xmldocument = new XmlDocument();
                        RefControl.RefName = "";
                        RefControl.BackText = UFIDA_Retail_Discount.RES_STR_INFO_0026;
                        xmldocument.LoadXml(
                            @"<Data><ShowIcon Value='true'/><Template Value='Ref_BarCodeForSale'/><ParentCondition Value='' /></Data>");
                        xmldocument.DocumentElement.SelectSingleNode("/Data/ParentCondition").Attributes["Value"].Value =
                            objLargess.LargessAreaSQL;
                        RefControl.InitControl(xmldocument.DocumentElement);
                        RefControl.ShowIcon = true;
                        RefControl.ShowBtnClear = false;
                        ItemRangeSQL = objLargess.LargessAreaSQL;
                        LargessAreaSQL = objLargess.LargessAreaSQL;
                        RefControl.Tag = objLargess.LargessID;

                        AddFilter(ref txtRefControl, objLargess.PreferentialQuomodoID, objLargess.LargessQuantity, 0, 0,
                                  objLargess.LargessQuantity);
                        RefControl.MultiSelect = 1;
                        RefControl.SelectedPanelVisible = true;
                        RefControl.Focus();
                        return true;

                        #endregion
                    }
                    // Before the first pick the user is asked. Message ZXHD0022 is used when
                    // LargessQuantity equals 888888888, and ZXHD0006 otherwise; both get the
                    // add-money amount and the quantity, formatted with the system money and
                    // quantity formats.
                    if (objLargess.LargessQuantity == 888888888)
                    {
                        strLargessMessageNoMoney = "ZXHD0022";
                    }
                    else
                    {
                        strLargessMessageNoMoney = "ZXHD0006";
                    }
                    // Answering Yes opens the control in the same way as for a partly entered
                    // entry.
                    if (MessageBox("促销活动", strLargessMessageNoMoney,
                                   objLargess.LargessAddMoney.ToString(SysPara.FormatMoney()),
                                   objLargess.LargessQuantity.ToString(SysPara.FormatQuantity())).Equals(DialogResult.Yes))
                    {
                        #region 优惠活动

                        //促销
                        XmlDocument xmldocument = new XmlDocument();
                        RefControl.RefName = "";
                        RefControl.BackText = UFIDA_Retail_Discount.RES_STR_INFO_0026;
                        xmldocument.LoadXml(
                            @"<Data><ShowIcon Value='true'/><Template Value='Ref_BarCodeForSale'/><ParentCondition Value='' /></Data>");
                        xmldocument.DocumentElement.SelectSingleNode("/Data/ParentCondition").Attributes["Value"].Value =
                            objLargess.LargessAreaSQL;
                        RefControl.InitControl(xmldocument.DocumentElement);
                        RefControl.ShowIcon = true;
                        RefControl.ShowBtnClear = false;
                        ItemRangeSQL = objLargess.LargessAreaSQL;
                        LargessAreaSQL = objLargess.LargessAreaSQL;
                        RefControl.Tag = objLargess.LargessID;

                        AddFilter(ref txtRefControl, objLargess.PreferentialQuomodoID, objLargess.LargessQuantity, 0, 0,
                                  objLargess.LargessQuantity);
                        RefControl.MultiSelect = 1;

                        RefControl.SelectedPanelVisible = true;
                        RefControl.Focus();
                        return true;

                        #endregion
                    }
                    // Any other answer marks the entry complete, stores it back, and starts over
                    // with a fresh call; the loop is not continued after the write. A declined
                    // entry no longer passes the quantity-above-count test, so the nesting depth
                    // is at most the number of entries in hashLargessAddMoney.
                    objLargess.LargessCount = objLargess.LargessQuantity;
                    hashLargessAddMoney[objIndex.ToString()] = objLargess;
                    return SetLargessInsert();
                }
            }
            // Nothing is left to enter, so the control goes back to plain item entry.
            ResetRefItem();
            return false;
        }

        /// <summary>
        /// Rewrites the control's ParentCondition text in place. Each "8888888888" is replaced by
        /// the result of GetLargessMaxPrice and each "6666666666" by GetLargessMinPrice, both for
        /// the given promotion detail and type 0. A condition containing neither string is left as
        /// it is.
        /// </summary>
        private void AddFilter(ref UFIDA.Retail.Components.RefControl refControl, string fchrPreferentialQuomodoID)
        {
            if (refControl.ParentCondition.IndexOf("8888888888", System.StringComparison.CurrentCultureIgnoreCase) != -1)
            {
                refControl.ParentCondition =
                    refControl.ParentCondition.Replace("8888888888",
                                                       GetLargessMaxPrice(fchrPreferentialQuomodoID, 0).ToString());
            }
            if (refControl.ParentCondition.IndexOf("6666666666", System.StringComparison.CurrentCultureIgnoreCase) != -1)
            {
                refControl.ParentCondition =
                    refControl.ParentCondition.Replace("6666666666",
                                                       GetLargessMinPrice(fchrPreferentialQuomodoID, 0).ToString());
            }
        }

        /// <summary>
        /// 获得赠券最低价
        /// </summary>
        private double GetLargessMinPrice(string fchrPreferentialQuomodoID, int iType)
        {
            // Reads fchrItemRangeSql for the promotion detail from promotionploydetail and
            // resolves it with FormulaResolver. The result serves as the filter of
            // DataTable.Compute over this table's rows: iType 0 takes the minimum flotQuotePrice,
            // 1 the minimum flotPrice, and any other value returns 0.0. Any failure is shown
            // through RetailMessageBox and gives 0.0.
            try
            {
                System.Text.StringBuilder sqlLargess = new System.Text.StringBuilder();
                sqlLargess.AppendFormat(
                    "SELECT fchrItemRangeSql FROM promotionploydetail WHERE fchrPPDetailID='{0}'",
                    ToSqlLiteral(fchrPreferentialQuomodoID));
                object oItemRangeSQL = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sqlLargess.ToString());
                object oMinPrice = 0.0;
                if (iType == 0)
                {
                    oMinPrice = Compute("min(flotQuotePrice)",
                                        FormulaResolver.GetFormulaResolvedBy(oItemRangeSQL.ToString(), FormulaType.AssDirect));
                }
                else if (iType == 1)
                {
                    oMinPrice = Compute("min(flotPrice)",
                                        FormulaResolver.GetFormulaResolvedBy(oItemRangeSQL.ToString(), FormulaType.AssDirect));
                }
                // The unboxing cast needs Compute to return a boxed double. Any other result, such
                // as the DBNull that Compute returns when no row matches, fails here and ends in
                // the catch.
                double dblLargessMaxPrice = (double) oMinPrice;
                return dblLargessMaxPrice;
            }
            catch (Exception except)
            {
                RetailMessageBox.ShowException(except.Message);
                return 0.0;
            }
        }

        /// <summary>
        /// 转换为SQL字符串常量内容
        /// </summary>
        private static string ToSqlLiteral(object value)
        {
            // Doubles every single quote so the value can sit inside a quoted T-SQL literal, e.g.
            // a'b becomes a''b. Convert.ToString turns null into an empty string.
            return Convert.ToString(value).Replace("'", "''");
        }
    }
}
