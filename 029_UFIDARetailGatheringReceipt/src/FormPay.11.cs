/*
 * Checks whether a sales row's quantity is covered by available stock, and applies stock changes
 * when a retail receipt is saved. GetUseQuantity and RowsStocks build SQL from the row's item,
 * position, batch, production date and enabled free items, run it with SqlAccess.ExecuteScalar on
 * SysPara.ConnectionString, and subtract quantity already claimed by other vouchers or by earlier
 * rows of the same grid. A shortfall is reported through ShowRowStocksFailed. FreeFilter supplies
 * the shared free-item condition plus a readable list of free values, and SqlText doubles quotes
 * in every value spliced into SQL. AdjustStock runs the stock procedure inside the caller's
 * transaction, except for presell states that must leave stock alone.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Text;

using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Report;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DataAccess;

namespace UFIDA.Retail.GatheringReceipt
{
    public partial class FormPay : UFormBaseNew,ICheckableForm
    {
        /// <summary>
        /// Returns true when the available quantity is at least the row's flotQuantity. Otherwise
        /// it shows the shortage message and returns false. index is the row's position in its own
        /// table, and only rows before it are treated as already claiming stock. strError gets the
        /// free-item values appended by FreeFilter and is not cleared first.
        /// </summary>
        public static bool GetUseQuantity(DataRow currentRow, ref string strError, int presellState, int index)
        {
            string itemId = Tools.GetStringColumnValue(currentRow["fchritemid"]);
            string fchrECOrderDetailID = Tools.GetStringColumnValue(currentRow["fchrECOrderDetailID"]);
            string retailVouchDetailID = Tools.GetStringColumnValue(currentRow["fchrRetailVouchDetailID"]);
            string position = Tools.GetStringColumnValue(currentRow["fchrPosID"]);
            StringBuilder comdText = new StringBuilder();
            //查询出数据库存量及事先单增量
            string qualityWhere = FreeFilter(currentRow, ref strError);
            var batchcode = string.Empty;
            var producedate = string.Empty;
            var posWhere = string.Empty;
            var notPosWhere = string.Empty;
            var notBatchWhere = string.Empty;
            var notProducedateWhere = string.Empty;
            double currentQty = 0;
            double posQty = 0;
            string sqlStock = string.Empty;
            // Each filter comes in a pair. The first clause matches the row's own position, batch
            // or production date. The "not" clause starts with OR and matches stock at any other
            // value. An empty value is matched as NULL, or as NULL-or-empty for batch and date.
            posWhere = !string.IsNullOrEmpty(position) ? " AND fchrPosID='" + SqlText(position) + "'" : " AND fchrPosID IS NULL ";
            notPosWhere = !string.IsNullOrEmpty(position) ? " OR fchrPosID <> '"+ SqlText(position) + "'" : " OR fchrPosID IS NOT NULL ";
            batchcode = !string.IsNullOrEmpty(Tools.GetStringColumnValue(currentRow["fchrBatchCode"])) ? " AND fchrbatchcode='" + SqlText(Tools.GetStringColumnValue(currentRow["fchrBatchCode"])) + "'" : " AND ((fchrbatchcode is null)or(fchrbatchcode ='')) ";
            notBatchWhere = !string.IsNullOrEmpty(Tools.GetStringColumnValue(currentRow["fchrBatchCode"])) ? " OR fchrbatchcode<>'" + SqlText(Tools.GetStringColumnValue(currentRow["fchrBatchCode"])) + "'" : " OR ((fchrbatchcode is NOT null)or(fchrbatchcode <>'')) ";
            producedate = !string.IsNullOrEmpty(Tools.GetStringColumnValue(currentRow["fdtmProduceDate"])) ? " AND fdtmproducedate='" + SqlText(Tools.GetStringColumnValue(currentRow["fdtmProduceDate"])) + "'" : " AND ((fdtmproducedate is null)or(fdtmproducedate ='')) ";
            notProducedateWhere = !string.IsNullOrEmpty(Tools.GetStringColumnValue(currentRow["fdtmProduceDate"])) ? " OR fdtmproducedate<>'" + SqlText(Tools.GetStringColumnValue(currentRow["fdtmProduceDate"])) + "'" : " OR ((fdtmproducedate is not null)or(fdtmproducedate <>'')) ";
            // For WaitModify and WaitCancel, stock is summed per item and free items only,
            // ignoring position, batch and production date. Configured claims are then subtracted.
            if (presellState == (int)EnumPresellBillState.WaitModify || presellState == (int)EnumPresellBillState.WaitCancel)
            {
                // The inner UNION ALL parts each return one sum. The claim parts are negated, so
                // the outer SUM gives stock minus claims.
                comdText.Append("SELECT  Sum(flotQuantity) as flotQuantity From ");
                comdText.AppendFormat("(SELECT Sum(flotQuantity) as flotQuantity from ItemStocks Where fchrItemID='{0}' {1}", SqlText(itemId), qualityWhere);
                // With ReceiveMethod "1", non-EC, non-negative voucher lines reduce stock when
                // they are neither presell nor paid, or when their presell state is 3.
                if (Tools.GetStringSysPara("ReceiveMethod") == "1")
                {
                    comdText.AppendFormat(" UNION ALL SELECT Sum(flotQuantity*(-1)) as flotQuantity from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{0}' {1} AND ", SqlText(itemId), qualityWhere);
                    comdText.AppendFormat(" ((IsNull(fintPresellState,0)=0 AND IsNull(ftinPayment,0)=0) OR IsNull(fintPresellState,0)=3) AND fbitNegative=0  AND ISNULL(fbitECOrder,0) = 0 ");
                }

                // With OrderControlCalcItem "2", open EC order lines are subtracted, excluding
                // this row's own EC order detail so it does not count against itself.
                if (Tools.GetStringSysPara("OrderControlCalcItem") == "2")
                {
                    comdText.AppendFormat(" UNION ALL SELECT Sum(flotQuantity*(-1)) as flotQuantity from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{0}' {1} AND ", SqlText(itemId), qualityWhere);
                    comdText.AppendFormat(" fbitECOrder=1 AND ISNULL(ftinSource,0) =0 AND ISNULL(fintECState,0)=0 AND fchrECOrderDetailID<>'{0}' ", SqlText(fchrECOrderDetailID));
                }


                // With PreRetailCalcBalance "1", source-1, state-0 non-EC presell lines in state 1
                // or 2 are subtracted, excluding this row's own retail voucher detail.
                if (Tools.GetStringSysPara("PreRetailCalcBalance") == "1")
                {
                    comdText.AppendFormat(" UNION ALL SELECT Sum(flotQuantity*(-1)) as flotQuantity from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{0}' {1} AND ", SqlText(itemId), qualityWhere);
                    comdText.AppendFormat(" ftinSource =1 AND ftinState=0 AND ISNULL(fbitECOrder,0) = 0 AND fchrRetailVouchDetailId <> '{0}' AND (IsNull(fintPresellState,0)=1 OR IsNull(fintPresellState,0)=2 )"
                        , SqlText(retailVouchDetailID));
                }

                // Closes the derived table. SQL Server requires the alias on a subquery in FROM.
                comdText.Append(" ) as TempTable ");

                currentQty = Tools.GetDblColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, comdText.ToString()));

                // Walks earlier grid rows from the nearest one backwards. Rows with zero or
                // negative quantity, or another item, are skipped. The rest add to posQty when all
                // ten fchrFree values match, so the table must have fchrFree1 to fchrFree10. For
                // example, earlier rows of 2 and 3 of the same item give posQty 5.
                for (int i = index - 1; i >= 0; i--)
                {
                    DataRow prevRow = currentRow.Table.Rows[i];
                    if (Tools.GetDblColumnValue(prevRow["flotQuantity"]) <= 0 || Tools.GetStringColumnValue(prevRow["fchrItemID"]) != itemId)
                        continue;
                    bool sameFree = true;
                    // The "&& sameFree" in the loop condition stops comparing at the first free
                    // value that differs.
                    for (int j = 1; j <= 10 && sameFree; j++)
                    {
                        sameFree = Tools.GetStringColumnValue(prevRow["fchrFree" + j]) == Tools.GetStringColumnValue(currentRow["fchrFree" + j]);
                    }
                    if (sameFree)
                        posQty += Tools.GetDblColumnValue(prevRow["flotQuantity"]);
                }
            }
            else
            {
                //表单要数重库存加表单
                string sqlStockBatch = @" SELECT SUM(flotQuantity) AS flotQuantity
                                        FROM (
                                        SELECT 
                                        fchrItemID,fchrPosID,flotQuantity,  fchrBatchCode, fdtmProduceDate, fdtmInvalidDate, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10
                                        FROM ItemStocks WITH(NOLOCK) WHERE fchrItemID='{0}' {1} AND ( {2} {3} {4})
                                        UNION ALL
                                        SELECT 
                                        fchrItemID,fchrPosID,0-flotQuantity AS flotQuantity,  fchrBatchCode, fdtmProduceDate, fdtmInvalidDate, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10
                                        FROM viewRetailVouchDetail
                                        WHERE EXISTS(SELECT 1 FROM Setting WHERE fchrCode='OrderControlCalcItem' AND fchrValue='2') 
                                        AND fchrItemID='{0}' {1} AND fbitECOrder=1 AND ISNULL(ftinSource,0) =0 AND ISNULL(fintECState,0)=0 AND fchrECOrderDetailID<>'{5}' 
                                        UNION ALL
                                        SELECT 
                                        fchrItemID,fchrPosID,0-flotQuantity AS flotQuantity,  fchrBatchCode, fdtmProduceDate, fdtmInvalidDate, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10
                                        FROM viewRetailVouchDetail
                                        WHERE EXISTS(SELECT 1 FROM Setting WHERE fchrCode='PreRetailCalcBalance' AND fchrValue='1') 
                                        and fchrItemID='{0}' {1} and ftinSource =1 AND ftinState=0 AND ISNULL(fbitECOrder,0) = 0 AND fchrRetailVouchDetailId <> '{6}' AND (IsNull(fintPresellState,0)=1 OR IsNull(fintPresellState,0)=2 )
                                        AND (fchrShipmentStoreID IS NULL OR fchrShipmentStoreID='{7}')
                                        ) B
                                        --GROUP BY fchrItemID,fchrPosID,  fchrBatchCode, fdtmProduceDate, fdtmInvalidDate, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10
                                        ";
                // Stock at the row's exact position, batch and production date, minus unpaid or
                // state-3 non-EC voucher lines at that same slot. This row's own voucher detail is
                // excluded. {2} to {4} begin with AND, so they attach directly to the item and
                // free-item filter.
                var RetailVouchDetailSql = @" SELECT SUM(flotQuantity) AS flotQuantity
                                        FROM (
                                        SELECT 
                                        fchrItemID,fchrPosID,flotQuantity,  fchrBatchCode, fdtmProduceDate, fdtmInvalidDate, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10
                                        FROM ItemStocks WITH(NOLOCK) WHERE fchrItemID='{0}' {1}  {2} {3} {4}
                                        UNION ALL
                                        SELECT 
                                        fchrItemID,fchrPosID,0-flotQuantity AS flotQuantity,  fchrBatchCode, fdtmProduceDate, fdtmInvalidDate, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10
                                        FROM RetailVouchDetail WITH(NOLOCK) INNER JOIN RetailVouch WITH(NOLOCK) ON RetailVouchDetail.fchrRetailVouchID = RetailVouch.fchrRetailVouchID
                                        WHERE fchrItemID='{0}' {1} {2} {3} {4}
and ((IsNull(fintPresellState,0)=0 AND IsNull(ftinPayment,0)=0) OR IsNull(fintPresellState,0)=3) AND fbitNegative=0  AND ISNULL(fbitECOrder,0) = 0 AND fchrRetailVouchDetailID <> '{5}' {6} 
                                        ) A
                                        --GROUP BY fchrItemID,fchrPosID,  fchrBatchCode, fdtmProduceDate, fdtmInvalidDate, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10
                                        ";
                // The last argument adds an exclusion of the row's EC order detail only when the
                // row has one. Otherwise no extra clause is inserted.
                sqlStock = string.Format(RetailVouchDetailSql, SqlText(itemId), qualityWhere, posWhere, batchcode, producedate, SqlText(retailVouchDetailID), string.IsNullOrEmpty(fchrECOrderDetailID) ? fchrECOrderDetailID : " AND fchrECOrderDetailID <> '" + SqlText(fchrECOrderDetailID) + "' ");
                currentQty = Tools.GetDblColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sqlStock));
                // sqlStockBatch sums stock for the item at any other position, batch or production
                // date. Replace drops the leading OR so the parenthesised group opens with the
                // position condition. EC and presell claims are then subtracted, switched on in
                // SQL by the Setting rows that the first branch reads through GetStringSysPara.
                // Presell claims are limited to no shipment store or the current StoreId.
                string sqlStockDesiloads=string.Format(sqlStockBatch, SqlText(itemId), qualityWhere, notPosWhere.Replace("OR", ""), notBatchWhere, notProducedateWhere, SqlText(fchrECOrderDetailID), SqlText(retailVouchDetailID), SqlText(Tools.GetStringSysPara("StoreId")));
                double otherQty = Tools.GetDblColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sqlStockDesiloads));
                // Only a net deficit elsewhere is applied: claims there beyond stock there eat
                // into this slot. A surplus elsewhere is not added. For example, 10 here with -3
                // elsewhere gives 7, while 10 with +4 stays 10.
                if (otherQty < 0)
                {
                    currentQty += otherQty;
                }

                // Same backward walk as above. Here position, batch and production date must also
                // match, because currentQty now refers to that exact slot.
                for (int i = index - 1; i >= 0; i--)
                {
                    DataRow prevRow = currentRow.Table.Rows[i];
                    if (Tools.GetDblColumnValue(prevRow["flotQuantity"]) <= 0 || Tools.GetStringColumnValue(prevRow["fchrItemID"]) != itemId)
                        continue;
                    bool sameFree = true;
                    for (int j = 1; j <= 10 && sameFree; j++)
                    {
                        sameFree = Tools.GetStringColumnValue(prevRow["fchrFree" + j]) == Tools.GetStringColumnValue(currentRow["fchrFree" + j]);
                    }
                    if (sameFree
                        && Tools.GetStringColumnValue(prevRow["fchrPosID"]) == Tools.GetStringColumnValue(currentRow["fchrPosID"])
                        && Tools.GetStringColumnValue(prevRow["fchrBatchCode"]) == Tools.GetStringColumnValue(currentRow["fchrBatchCode"])
                        && Tools.GetStringColumnValue(prevRow["fdtmproducedate"]) == Tools.GetStringColumnValue(currentRow["fdtmproducedate"]))
                        posQty += Tools.GetDblColumnValue(prevRow["flotQuantity"]);
                }
            }
            // Earlier grid rows are deducted except in WaitDelete and WaitRetailcommit, and only
            // for rows without an EC order detail. For example, currentQty 7 and posQty 5 leave 2,
            // so a row quantity of 3 fails.
            if (presellState != (int)EnumPresellBillState.WaitDelete 
                && presellState != (int)EnumPresellBillState.WaitRetailcommit 
                && string.IsNullOrEmpty(fchrECOrderDetailID))
            {
                //当前行(这一行已经验证可用量了)
                currentQty -= posQty;
            }

            var qty = Tools.GetDblColumnValue(currentRow["flotQuantity"]);
            // The comparison is strict, so a quantity exactly equal to what is available passes.
            if (currentQty < qty)
            {
                ShowRowStocksFailed(currentRow);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds and shows the shortage message for a row. The position name is looked up only
        /// when the row has a position ID.
        /// </summary>
        public static void ShowRowStocksFailed(DataRow row)
        {
            string position_Name = string.Empty;
            string positionid = Tools.GetStringColumnValue(row["fchrPosID"]);
            string item_Code = Tools.GetStringColumnValue(row["fchrItemCode"]);
            string item_Name = Tools.GetStringColumnValue(row["fchrItemName"]);
            string quality = string.Empty;
            if (!string.IsNullOrEmpty(positionid))
            {
                string comdText = "select fchrPosName from Position WITH(NOLOCK) where fchrPosID='" + SqlText(positionid) + "'";
                position_Name = Tools.GetStringColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, comdText));
            }
            // Called only to fill quality with the enabled free values joined by "、". The returned
            // filter text is discarded.
            FreeFilter(row, ref quality);

            // {0} is the bracketed position tag, {1} the item code, {2} the item name and {3} the
            // free values in parentheses. Empty parts become empty strings.
            const string strInfo = @"{0}({1}){2}{3}的可用量不足！";
            string resultStr = string.Format(strInfo,
               string.IsNullOrEmpty(position_Name) ? "" : string.Format("[货位：{0}]", position_Name),
               item_Code,
               item_Name,
               string.IsNullOrEmpty(quality) ? "" : "(" + quality + ")");
            RetailMessageBox.ShowExclamation(resultStr);
        }

        /// <summary>
        /// Returns the raw ItemStocks total for the item at the row's position, or at no position.
        /// The total is narrowed by free items and, when those columns exist in the table, by batch
        /// and production date. No voucher claims are subtracted.
        /// </summary>
        public static double GetItemStocksQuantity(DataRow currentRow, int presellState)
        {
            StringBuilder comdText = new StringBuilder();
            string strFilter = string.Empty;
            string strPro = string.Empty;
            double stocks_qty = 0;
            var position = Tools.GetStringColumnValue(currentRow["fchrPosID"]);
            var itemId = Tools.GetStringColumnValue(currentRow["fchrItemID"]);

            if (!string.IsNullOrEmpty(position))
            {
                comdText.Append(string.Format("SELECT SUM(flotQuantity) FROM ITEMSTOCKS WHERE fchrItemID='{0}' and  fchrPosID='{1}' ", SqlText(itemId), SqlText(position)));
            }
            else
            {
                comdText.Append(string.Format("SELECT SUM(flotQuantity) FROM ITEMSTOCKS WHERE fchrItemID='{0}' AND fchrPosID IS NULL", SqlText(itemId)));
            }
            strPro = FreeFilter(currentRow, ref strFilter);

            if (!strPro.Equals(""))
            {
                comdText.Append(strPro);
            }
            // If the table has no batch column, no batch filter is added, so stock over all
            // batches is summed. The production-date check below works the same way.
            if (currentRow.Table.Columns.IndexOf("fchrbatchcode") != -1)
            {
                strPro = Tools.GetStringColumnValue(currentRow["fchrbatchcode"]);
                if (strPro.Equals(""))
                {
                    comdText.Append(" AND ((fchrbatchcode is null)or(fchrbatchcode ='')) ");
                }
                else
                {
                    comdText.Append(string.Format(" AND (fchrbatchcode='{0}')", SqlText(strPro)));
                }
            }
            if (currentRow.Table.Columns.IndexOf("fdtmproducedate") != -1)
            {
                strPro = Tools.GetStringColumnValue(currentRow["fdtmproducedate"]);
                if (strPro.Equals(""))
                {
                    comdText.Append(" AND ((fdtmProduceDate is null)or(fdtmProduceDate =''))");
                }
                else
                {
                    comdText.Append(string.Format(" AND (fdtmproducedate='{0}')", SqlText(strPro)));
                }
            }

            stocks_qty = Tools.GetDblColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, comdText.ToString()));
            
            return stocks_qty;
        }

        /// <summary>
        /// 验证单条单据，可用量 
        /// </summary>
        private double RowsStocks(DataRow objRow, ref double flotQuantity, string retailVouchID,ref string strError)
        {
            // Model-2 rows skip every query. Their own quantity is written to flotQuantity and
            // also returned as the usable quantity.
            if (Tools.GetStringColumnValue(objRow["ftinItemModel"]) == "2")
            {
                // 固定件组合商品 直接返回
                flotQuantity = Tools.GetDblColumnValue(objRow["flotQuantity"]);
                return flotQuantity;
            }
            string itemId = Tools.GetStringColumnValue(objRow["fchritemid"]);
            string position2 = Tools.GetStringColumnValue(objRow["fchrPosID"]);
            string positionTemp = "";
            string batchCodeTemp = "";
            // Three builders get the same conditions. comdText is a DataTable.Select filter over
            // the grid, comdText1 sums ItemStocks, and comdText2 sums claims from other vouchers.
            StringBuilder comdText = new StringBuilder();
            StringBuilder comdText1 = new StringBuilder();
            StringBuilder comdText2 = new StringBuilder();
            comdText.Append(String.Format(@"(fchritemid ='{0}')", SqlText(itemId)));
            if (!string.IsNullOrEmpty(position2))
            {
                positionTemp = "fchrPosID='" + SqlText(position2) + "'";
                comdText1.Append(string.Format("SELECT SUM(flotQuantity) FROM ITEMSTOCKS WHERE ITEMSTOCKS.fchrItemID='{0}' and {1} ", SqlText(itemId), positionTemp));
                // The in-memory filter gets a position condition only when the row has a position.
                // Without one, grid rows at every position are summed.
                comdText.Append(string.Format(" AND (fchrPosID ='{0}')", SqlText(position2)));
            }
            else
            {
                comdText1.Append(string.Format("SELECT SUM(flotQuantity) FROM ITEMSTOCKS WHERE fchrItemID='{0}' and fchrPosID is NULL", SqlText(itemId)));
            }
            comdText2.Append(@"SELECT	SUM(flotquantity) AS flotQuantity
                                        FROM	dbo.RetailVouchDetail LEFT JOIN
                                                dbo.RetailVouch ON dbo.RetailVouchDetail.fchrRetailVouchID = dbo.RetailVouch.fchrRetailVouchID WHERE ");
            comdText2.Append(@" ((IsNull(ftinPayment,0)<2 and fbitIsOwe = 0) or (IsNull(ftinPayment,0)=0 and fbitIsOwe = 1))  and (IsNull(fintPresellState,0)=0 Or IsNull(fintPresellState,0)=3 Or  IsNull(fintPresellState,0)=4) ");
            comdText2.AppendFormat(@" AND fbitNegative=0 AND dbo.RetailVouchDetail.fchrItemID='{0}'  AND RetailVouchDetail.fchrRetailVouchID<>'{1}' ", SqlText(itemId), SqlText(retailVouchID));
            // Claims are narrowed to the row's position only when IsPosManage is on. Otherwise
            // claims at all positions are subtracted.
            if (SysPara.GetBoolean("IsPosManage"))
            {
                positionTemp = string.IsNullOrEmpty(position2) ? " AND dbo.RetailVouchDetail.fchrPosID is NULL" : " AND dbo.RetailVouchDetail.fchrPosID='" + SqlText(position2) + "'";
                comdText2.Append(positionTemp);
            }
            if (objRow.Table.Columns.IndexOf("fchrbatchcode") != -1)
            {
                batchCodeTemp = Tools.GetStringColumnValue(objRow["fchrbatchcode"]);
                if (batchCodeTemp.Equals(""))
                {
                    comdText.Append(" AND ((fchrbatchcode is null)or(fchrbatchcode ='')) ");
                    comdText1.Append(" AND ((fchrbatchcode is null)or(fchrbatchcode ='')) ");
                    // ISNULL(col,'')='' expresses the same NULL-or-empty match used for the other
                    // two builders.
                    comdText2.Append(" AND ISNULL(fchrbatchcode,'')='' ");
                }
                else
                {
                    comdText.Append(string.Format(" AND (fchrbatchcode='{0}')", SqlText(batchCodeTemp)));
                    comdText1.Append(string.Format(" AND (fchrbatchcode='{0}')", SqlText(batchCodeTemp)));
                    comdText2.Append(string.Format(" AND (fchrbatchcode='{0}')", SqlText(batchCodeTemp)));
                }
            }
            if (objRow.Table.Columns.IndexOf("fdtmproducedate") != -1)
            {
                if (objRow["fdtmproducedate"].ToString().Equals(""))
                {
                    batchCodeTemp = "";
                }
                else
                {
                    // The production date is parsed and reformatted with SysPara.FormatDate, so
                    // all three filters compare against the same text.
                    batchCodeTemp = Tools.GetDateTime(objRow["fdtmproducedate"].ToString()).ToString(SysPara.FormatDate());
                }
                if (batchCodeTemp.Equals(""))
                {
                    comdText.Append(" AND ((fdtmProduceDate is null)or(fdtmProduceDate =''))");
                    comdText1.Append(" AND ((fdtmProduceDate is null)or(fdtmProduceDate =''))");
                    comdText2.Append(" AND  ISNULL(fdtmProduceDate,'')=''");
                }
                else
                {
                    comdText.Append(string.Format(" AND (fdtmproducedate='{0}')", SqlText(batchCodeTemp)));
                    comdText1.Append(string.Format(" AND (fdtmproducedate='{0}')", SqlText(batchCodeTemp)));
                    comdText2.Append(string.Format(" AND (fdtmproducedate='{0}')", SqlText(batchCodeTemp)));
                }
            }
            // batchCodeTemp now holds the free-item filter. Its emptiness later decides which
            // error text is built.
            batchCodeTemp = FreeFilter(objRow, ref strError);
            if (!batchCodeTemp.Equals(""))
            {
                comdText.Append(batchCodeTemp);
                comdText1.Append(batchCodeTemp);
                comdText2.Append(batchCodeTemp);
            }

            DataRow[] drResult = null;
            // Select runs against the row's own table, so the row itself is included. flotQuantity
            // returns the grid total, for example 2 + 3 = 5 for two matching rows.
            drResult = objRow.Table.Select(comdText.ToString());
            flotQuantity = 0;
            foreach (DataRow drTemp in drResult)
            {
                flotQuantity += Tools.GetDblColumnValue(drTemp["flotquantity"]);
            }
            double positive_nostatus_qty = 0;
            double negative_nostatus_qty = 0;

            object objTemp1 = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, comdText1.ToString());
            object objTemp2 = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, comdText2.ToString());
            // A null scalar leaves that quantity at 0.
            if (objTemp1 != null)
                positive_nostatus_qty = Tools.GetDblColumnValue(objTemp1);
            if (objTemp2 != null)
                negative_nostatus_qty = Tools.GetDblColumnValue(objTemp2);
            // usableQty is stock minus other vouchers' claims, for example 20 - 12 = 8. The grid
            // total is returned separately through flotQuantity for the caller to compare.
            double usableQty = positive_nostatus_qty - negative_nostatus_qty;
            string item_code = Tools.GetStringColumnValue(objRow["fchritemcode"]);
            string item_name = Tools.GetStringColumnValue(objRow["fchritemname"]);
            // With free items enabled, message 0128 includes the free values collected in
            // strError. Otherwise 0129 uses only the code and name.
            if (!batchCodeTemp.Equals(""))
                strError = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0128, item_code, item_name, strError);
            else
                strError = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0129, item_code, item_name);
            string comdText3 = "";
            // The position name is looked up and prefixed as "[name]" only when IsPosManage is
            // off.
            if (!SysPara.GetBoolean("IsPosManage"))
            {
                if (!string.IsNullOrEmpty(position2))
                    comdText3 = "select fchrPosName from position WITH(NOLOCK) where fchrPosID='" + SqlText(position2) + "'";
                else
                    comdText3 = "select fchrPosName from position WITH(NOLOCK) where fchrPosID is NULL";
                object posTemp = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, comdText3);
                if (posTemp != null && posTemp.ToString().Length > 0)
                    strError = "[" + posTemp + "]" + strError;
            }
            return usableQty;
        }

        /// <summary>
        /// 自由项过滤条件
        /// </summary>
        private static string FreeFilter(DataRow objRow,ref string strError)
        {
            // For N from 1 to 10, a condition is added only when the fbitfreeN column exists and
            // is true and the fchrfreeN column exists. An empty value still yields ='' . For
            // example, enabled free1 "Red" and free3 "XL" give " AND(fchrfree1='Red')
            // AND(fchrfree3='XL')", and an empty strError becomes "Red、XL".
            StringBuilder strFilter = new StringBuilder();
            string selectEx = "";
            string selectFree = "";
            string valueFree = "";
            for (int i = 1; i <= 10; i++)
            {
                selectEx = "fbitfree" + i;
                selectFree = "fchrfree" + i;
                if (objRow.Table.Columns.IndexOf(selectEx) != -1)
                {
                    if (Tools.GetBoolColumnValue(objRow[selectEx])) // 启用自由项
                    {
                        if (objRow.Table.Columns.IndexOf(selectFree) != -1)
                        {
                            valueFree = Tools.GetStringColumnValue(objRow[selectFree]);
                            if (strError == "")
                                strError = valueFree;
                            else
                                strError = string.Format("{0}、{1}", strError, valueFree);
                            strFilter.Append(string.Format(" AND({0}='{1}')", selectFree, SqlText(valueFree)));
                        }
                    }
                }
            }
            return strFilter.ToString();
        }

        private static string SqlText(string value)
        {
            // Doubles each single quote so the value stays inside a SQL string literal, for
            // example a'b becomes a''b. Null or empty input is returned unchanged.
            return string.IsNullOrEmpty(value) ? value : value.Replace("'", "''");
        }

        #region 库存更新及审核零售单

        /// <summary>
        /// 更新库存
        /// </summary>
        protected bool AdjustStock(string ReceiptID, IDbTransaction objITransaction, ref bool IsSubsequent)
        {
            // These presell states return success without changing stock.
            if (this.PresellBillState == (int)EnumPresellBillState.WaitModify || this.PresellBillState == (int)EnumPresellBillState.WaitCancel
                || this.PresellBillState == (int)EnumPresellBillState.WaitCancelReceived || this.PresellBillState == (int)EnumPresellBillState.Drafts)
            {
                return true;
            }

            bool boolResult = false;
            try
            {
                // Runs sp_ModifyItemStocks for the receipt on the caller's transaction. Commit or
                // rollback is left to the caller.
                string sqlText = string.Format("Exec [sp_ModifyItemStocks] @ReceiptID='{0}',@ReceiptType='RetailVouch'", SqlText(ReceiptID));
                SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, sqlText);
                boolResult = true;
            }
            catch (Exception ex)
            {
                // The exception is logged and not rethrown. The caller sees false, with
                // IsSubsequent set to true.
                boolResult = false;
                IsSubsequent = true;
                Logger.WriteLine(ex.Message);
            }
            return boolResult;
        }
        #endregion

    }
}
