/*
 * Builds and fills the rows of a sales detail table, and splits a sale line over stock batches.
 * setItemBatchProductDate reads the usable stock per batch for the line's item from the database.
 * It assigns batch, production date and position to the line, and inserts extra rows when one
 * batch cannot cover the quantity. InsertByRowRefer and Insert write typed values into an existing
 * row at a given index, taking them from another DataRow or from an XML data node as laid out by
 * an XML structure node. Both then set display flags, IDs and an item-type code, may append a
 * blank row, and return the ModelItem built by IniModelItem. QuoteSqlValue escapes values placed
 * into the batch SQL text.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using System.Text;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 对数据Table的操作类
    /// </summary>
    public partial class ItemData : DataTable
    {
        /// <summary>
        /// Returns false only when the stock-total check finds too little usable stock. Every other
        /// path returns true, including the empty-result and exception paths. It may change
        /// objNewMdlItem, re-point its ItemRow and insert rows into this table.
        /// </summary>
        public bool setItemBatchProductDate(ModelItem objNewMdlItem, bool isModify)
        {
            // 判断负数销售共用代码
            if (objNewMdlItem.Quantity < 0)
            {
                // Lines with a negative quantity get no batch handling at all, so their batch
                // fields stay as they are.
                return true;
            }

            //如果不是修改，显示的批号、生产日期则不用处理
            if (!isModify && objNewMdlItem.ItemRow["fchrBatchCode"] != null && !objNewMdlItem.ItemRow["fchrBatchCode"].ToString().Equals(""))
            {
                // On a fresh entry whose row already shows a batch code, that code is kept and no
                // stock lookup is made.
                return true;
            }

            //如果商品启用批次或有效期，需要重新读取逐行的批次、有效期
            bool blnIsBatch = Tools.GetBoolColumnValue(objNewMdlItem.ItemRow["fbitbatch"]); // 商品是否启用批次
            // When the valid-day flag is set, existing grid rows and stock rows are matched by
            // batch code and production date together, not by batch code alone.
            bool blnIsValidDay = Tools.GetBoolColumnValue(objNewMdlItem.ItemRow["fbitvalidday"]);
            try
            {
                #region 根据商品启用批次还是有效期作相应处理
                // Both system parameters must be on, and the item must have its batch flag set.
                // Otherwise nothing is read or changed and the method falls through to return
                // true.
                if (Tools.GetBoolSysPara("ShowBatchProductDate") && Tools.GetBoolSysPara("ProductManageType"))
                {
                    if (blnIsBatch)
                    {
                        #region 商品启用批次
                        StringBuilder strGetAllBatchSql = new StringBuilder();
                        // flotUseQuantity is the usable quantity per stock row, computed by a
                        // database function from item, position, batch and on-hand quantity. It
                        // drives all the allocation below.
                        strGetAllBatchSql.Append("SELECT *,dbo.GetItemIDUseQuantity(viewItemStocks.fchrItemID,viewItemStocks.fchrPosID,viewItemStocks.fchrBatchCode,viewItemStocks.flotQuantity) AS flotUseQuantity");/*实际可用库存量，根据批次查找*/
                        // The IsCheckItemStocks setting picks the rows. When it is 0, only rows
                        // with positive stock are kept. When it is 1, all rows are kept. If the
                        // setting is missing, neither branch holds and no rows come back.
                        strGetAllBatchSql.Append(" FROM viewItemStocks WHERE (((((select ISNull(fchrValue,1) from Setting where fchrCode='IsCheckItemStocks') =0 and flotQuantity>0)Or (select ISNULL(fchrValue,0)");
                        // Item ID and free-attribute values go through QuoteSqlValue so that an
                        // embedded single quote stays inside the SQL literal.
                        strGetAllBatchSql.Append(string.Format(" from Setting where fchrCode='IsCheckItemStocks') =1) AND ftinItemModel='1' AND fbitNoUsed='0')) AND (fchrItemID='{0}' AND  ISNULL(fchrBatchCode,'') !='' AND dbo.GetItemIDUseQuantity(viewItemStocks.fchrItemID,viewItemStocks.fchrPosID,viewItemStocks.fchrBatchCode,viewItemStocks.flotQuantity)>0 ) ", QuoteSqlValue(objNewMdlItem.ItemID)));
                        // Only the free attributes whose fbitfreeN flag is set on the item (N from
                        // 1 to 8) narrow the stock rows to the matching fchrFreeN value.
                        for (int i = 1; i <= 8; i++)
                        {
                            if (Convert.ToBoolean(objNewMdlItem.ItemRow["fbitfree" + i.ToString()]))
                            {
                                strGetAllBatchSql.Append(string.Format(" and fchrFree{0}='{1}'", i.ToString(), QuoteSqlValue(objNewMdlItem.ItemRow["fchrfree" + i.ToString()])));
                            }
                        }
                        // This order is the order in which the loop below uses up batches: by
                        // fintIsNegative, then production date, batch code, position code, and
                        // larger quantity first.
                        strGetAllBatchSql.Append("ORDER BY fintIsNegative ,IsNull(fdtmProduceDate,'4444-04-04'),fchrBatchCode,fchrPosCode, flotQuantity DESC ");//订货时考虑负库存
                        DataTable dtbAllBatch = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strGetAllBatchSql.ToString());
                        if (dtbAllBatch.Rows.Count <= 0)
                        {
                            // With no stock batches found, the line keeps its current batch
                            // fields.
                            return true;
                        }

                        /*系统参数‘允许库存量为负数销售’ 并且 按输入的数量去修改*/
                        if (!SysPara.GetBoolean("IsCheckItemStocks"))
                        {
                            // Example: batches with usable quantities 5 and 3 give 8. If the
                            // DTDetail rows for the item sum to 10, the warning below fires.
                            double sumUseQuantity = Convert.ToDouble(dtbAllBatch.Compute("sum(flotUseQuantity)", ""));
                            string filter = string.Format("fchrItemId='{0}'", objNewMdlItem.ItemID);
                            for (int i = 1; i <= 8; i++)
                            {
                                if (Convert.ToBoolean(objNewMdlItem.ItemRow["fbitfree" + i.ToString()]))
                                {
                                    filter += string.Format(" and fchrFree{0}='{1}'", i.ToString(), objNewMdlItem.ItemRow["fchrfree" + i.ToString()].ToString());
                                }
                            }
                            // The demand side is read from the sibling table DTDetail in the same
                            // DataSet, not from this table.
                            double sumItemQuantity = Convert.ToDouble(this.DataSet.Tables["DTDetail"].Compute("sum(flotQuantity)", filter));
                            if (sumItemQuantity > sumUseQuantity)
                            {
                                RetailMessageBox.ShowWarning("当前商品的可用量不足！");
                                if (!isModify)
                                {
                                    // Only a newly added line is removed from the grid. A modified
                                    // line stays, and the caller still gets false.
                                    this.Rows.RemoveAt(objNewMdlItem.RowIndex);
                                }
                                return false;
                            }
                        }


                        DataRow[] drsOldBatch;
                        // The row already carries a batch code, so first check whether that same
                        // batch can still cover the quantity.
                        if (!objNewMdlItem.ItemRow["fchrBatchCode"].Equals(""))
                        {//修改商品显示        增行                减行处理                增数量
                            if (blnIsValidDay)
                            {
                                if (objNewMdlItem.ItemRow["fdtmProduceDate"].ToString().Equals(""))
                                {
                                    // With valid-day tracking and no production date on the row,
                                    // the lookup matches by batch code with an empty date
                                    // condition.
                                    drsOldBatch = dtbAllBatch.Select(string.Format("fchrBatchCode='{0}' and fdtmProduceDate=null", objNewMdlItem.ItemRow["fchrBatchCode"].ToString()));
                                }
                                else
                                {
                                    // The production date is formatted with SysPara.FormatDate()
                                    // so that it compares against the stock table's date column as
                                    // text in the same format.
                                    drsOldBatch = dtbAllBatch.Select(string.Format("fchrBatchCode='{0}' and fdtmProduceDate='{1}'", objNewMdlItem.ItemRow["fchrBatchCode"].ToString(), Convert.ToDateTime(objNewMdlItem.ItemRow["fdtmProduceDate"]).ToString(SysPara.FormatDate())));
                                }
                            }
                            else
                            {
                                drsOldBatch = dtbAllBatch.Select(string.Format("fchrBatchCode='{0}'", objNewMdlItem.ItemRow["fchrBatchCode"].ToString()));
                            }

                            if (drsOldBatch.Length > 0)
                            {
                                // The existing batch covers the whole quantity, so the row is left
                                // unchanged.
                                if (Convert.ToDouble(drsOldBatch[0]["flotUseQuantity"]) >= Convert.ToDouble(objNewMdlItem.Quantity))
                                {
                                    return true;
                                }

                                //自动分行
                                DataRow drNew = NewRow();
                                // The new row starts as a full copy of the current row, including
                                // price, item and free-attribute columns. It then gets its own
                                // GUID and the excess quantity.
                                drNew.ItemArray = objNewMdlItem.ItemRow.ItemArray;
                                drNew["GUID"] = Guid.NewGuid().ToString();
                                // Example: quantity 10 against a batch with usable quantity 6
                                // gives a new row of 4. The original line is then capped to 6 at
                                // the assignment further down.
                                drNew["flotQuantity"] = objNewMdlItem.Quantity - Convert.ToDouble(drsOldBatch[0]["flotUseQuantity"]);
                                // Both amount columns of the split row are quote price times the
                                // new quantity. With quote price 12 and quantity 4, each becomes
                                // 48.
                                drNew["flotAccountReceivable"] = Tools.GetDblColumnValue(drNew["flotQuotePrice"]) * Tools.GetDblColumnValue(drNew["flotQuantity"]);
                                drNew["flotMoney"] = Tools.GetDblColumnValue(drNew["flotQuotePrice"]) * Tools.GetDblColumnValue(drNew["flotQuantity"]);
                                // A detail ID is regenerated only when the copied row already had
                                // one, so the two rows never share a non-empty detail ID.
                                if (!drNew["fchrRetailVouchDetailID"].ToString().Equals(""))
                                {
                                    drNew["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();
                                }
                                //清空下面Sql批次信息
                                drNew["fchrBatchCode"] = "";
                                // The split row has its batch, date, stock quantity and position
                                // cleared, so that the batch loop below can assign them.
                                drNew["fdtmProduceDate"] = "";
                                drNew["flotStocksQuantity"] = 0;
                                drNew["fchrPosID"] = "";
                                drNew["fchrPosName"] = "";
                                // The split row goes in at position Count. After the money is
                                // recomputed, ItemRow is re-pointed to the row at Count - 1, and
                                // the loop below continues from that row.
                                this.Rows.InsertAt(drNew, Count);

                                // Capping the quantity requires all three money fields to be
                                // recomputed. With quote 12, discounted unit price 10 and quantity
                                // 6: FactSellMoney 60, DiscountMoney 12, AccountReceivable 72.
                                objNewMdlItem.Quantity = Convert.ToDouble(drsOldBatch[0]["flotUseQuantity"]);
                                objNewMdlItem.FactSellMoney = objNewMdlItem.DisUnitPrice * objNewMdlItem.Quantity;
                                objNewMdlItem.DiscountMoney = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity - objNewMdlItem.FactSellMoney;
                                objNewMdlItem.AccountReceivable = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity;

                                if (Tools.GetBoolSysPara("IsPosManage"))
                                {
                                    // The position is taken from the matched batch only when
                                    // position management is on.
                                    objNewMdlItem.PosID = drsOldBatch[0]["fchrPosID"].ToString();
                                    objNewMdlItem.PosName = drsOldBatch[0]["fchrPosName"].ToString();
                                }

                                //修改原行的ItemRow属性重新指向dataGrid原最后一行
                                objNewMdlItem.ItemRow = this.Rows[Count - 1];
                            }
                            else
                            {
                                // The row's batch no longer exists among usable stock, so its
                                // batch, date, position and stock quantity are cleared. The loop
                                // below then picks a batch afresh.
                                objNewMdlItem.ItemRow["fchrBatchCode"] = "";
                                objNewMdlItem.ItemRow["fdtmProduceDate"] = "";
                                if (Tools.GetBoolSysPara("IsPosManage"))
                                {
                                    objNewMdlItem.ItemRow["fchrPosID"] = "";
                                    objNewMdlItem.PosName = "";
                                }
                                objNewMdlItem.ItemRow["flotStocksQuantity"] = 0;
                                objNewMdlItem.FactSellMoney = objNewMdlItem.DisUnitPrice * objNewMdlItem.Quantity;
                                objNewMdlItem.DiscountMoney = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity - objNewMdlItem.FactSellMoney;
                                objNewMdlItem.AccountReceivable = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity;
                            }
                        }
                        #region 不指定批次时
                        //处理不指定批次时扣库存的操作，是按照发货仓库的不同批次依次进行扣减的；
                        if (dtbAllBatch != null && dtbAllBatch.Rows.Count > 0)
                        {
                            // Batches are walked in query order. Each batch fills either the whole
                            // remaining line or as much as it has left, and in the second case a
                            // new row is split off for the rest.
                            for (int i = 0; i < dtbAllBatch.Rows.Count; i++)
                            {
                                //查询在dataGrid中是否存在相同批次的商品
                                string strSel = "";
                                // This filter finds grid rows already holding this same batch.
                                // With valid-day tracking it also matches the production date,
                                // otherwise it matches rows whose date is empty.
                                if (blnIsValidDay)
                                {
                                    if (!dtbAllBatch.Rows[i]["fdtmProduceDate"].ToString().Equals(""))
                                    {
                                        strSel = string.Format("fchrItemID='{0}' and fchrBatchCode='{1}' and fdtmProduceDate='{2}'",
                                            objNewMdlItem.ItemID, dtbAllBatch.Rows[i]["fchrBatchCode"].ToString(),
                                            Convert.ToDateTime(dtbAllBatch.Rows[i]["fdtmProduceDate"]).ToString(SysPara.FormatDate()));
                                    }
                                    else
                                    {
                                        strSel = string.Format("fchrItemID='{0}' and fchrBatchCode='{1}' and fdtmProduceDate='{2}'",
                                            objNewMdlItem.ItemID, dtbAllBatch.Rows[i]["fchrBatchCode"].ToString(),
                                            dtbAllBatch.Rows[i]["fdtmProduceDate"].ToString());
                                    }
                                }
                                else
                                {
                                    strSel = string.Format("fchrItemID='{0}' and fchrBatchCode='{1}' and fdtmProduceDate='{2}'",
                                        objNewMdlItem.ItemID, dtbAllBatch.Rows[i]["fchrBatchCode"].ToString(),
                                        "");
                                }

                                if (Tools.GetBoolSysPara("IsPosManage"))
                                {
                                    // Under position management, grid rows must also match the
                                    // batch's position name, or an empty name when the batch has
                                    // no position ID.
                                    if (dtbAllBatch.Rows[i]["fchrPosID"] != null && !dtbAllBatch.Rows[i]["fchrPosID"].ToString().Equals(""))
                                        strSel += string.Format(" and fchrPosName='{0}'", dtbAllBatch.Rows[i]["fchrPosName"]);
                                    else
                                        strSel += " and fchrPosName=''";
                                }

                                drsOldBatch = this.Select(strSel);

                                // useQuantity is how much of this batch the grid already holds
                                // across all matching rows.
                                double useQuantity = 0;
                                if (drsOldBatch != null && drsOldBatch.Length > 0)
                                {
                                    foreach (DataRow r in drsOldBatch)
                                    {
                                        useQuantity += Convert.ToDouble(r["flotQuantity"]);
                                    }
                                }

                                // Batches already used up by the grid (held quantity at least
                                // equal to usable quantity) are skipped.
                                if (!(useQuantity >= Convert.ToDouble(dtbAllBatch.Rows[i]["flotUseQuantity"])))
                                {
                                    //自动分行
                                    double fQty = objNewMdlItem.Quantity;
                                    // Remaining capacity is the usable quantity minus the quantity
                                    // already held. Example: usable 6, held 2, line quantity 3
                                    // gives 3 <= 4, so the whole line takes this batch and the
                                    // loop stops.
                                    if (Math.Abs(fQty) <= Convert.ToDouble(dtbAllBatch.Rows[i]["flotUseQuantity"]) - useQuantity)
                                    {
                                        objNewMdlItem.ItemRow["fchrBatchCode"] = dtbAllBatch.Rows[i]["fchrBatchCode"];
                                        if (blnIsValidDay)
                                        {
                                            if (!dtbAllBatch.Rows[i]["fdtmProduceDate"].ToString().Equals(""))
                                            {
                                                objNewMdlItem.ItemRow["fdtmProduceDate"] = Convert.ToDateTime(dtbAllBatch.Rows[i]["fdtmProduceDate"]).ToString(SysPara.FormatDate());
                                            }
                                            else
                                            {
                                                objNewMdlItem.ItemRow["fdtmProduceDate"] = "";
                                            }
                                        }

                                        // The batch's on-hand quantity is written as text into
                                        // flotStocksQuantity.
                                        objNewMdlItem.ItemRow["flotStocksQuantity"] = dtbAllBatch.Rows[i]["flotQuantity"].ToString();
                                        objNewMdlItem.FactSellMoney = objNewMdlItem.DisUnitPrice * objNewMdlItem.Quantity;
                                        objNewMdlItem.DiscountMoney = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity - objNewMdlItem.FactSellMoney;
                                        objNewMdlItem.AccountReceivable = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity;
                                        if (Tools.GetBoolSysPara("IsPosManage"))
                                        {
                                            objNewMdlItem.PosID = dtbAllBatch.Rows[i]["fchrPosID"].ToString();
                                            objNewMdlItem.PosName = dtbAllBatch.Rows[i]["fchrPosName"].ToString();
                                        }
                                        // Once the line fits in one batch, no further batches are
                                        // looked at.
                                        break;
                                    }
                                    else
                                    {
                                        //自动分行
                                        DataRow drNew = NewRow();
                                        drNew.ItemArray = objNewMdlItem.ItemRow.ItemArray;
                                        drNew["GUID"] = Guid.NewGuid().ToString();
                                        // The split row carries what this batch cannot hold.
                                        // Example: line quantity 10, usable 6, held 2 gives
                                        // remaining 4 and a new row of 6.
                                        drNew["flotQuantity"] = objNewMdlItem.Quantity - (Convert.ToDouble(dtbAllBatch.Rows[i]["flotUseQuantity"]) - useQuantity);
                                        drNew["flotAccountReceivable"] = Tools.GetDblColumnValue(drNew["flotQuotePrice"]) * Tools.GetDblColumnValue(drNew["flotQuantity"]);
                                        drNew["flotMoney"] = Tools.GetDblColumnValue(drNew["flotQuotePrice"]) * Tools.GetDblColumnValue(drNew["flotQuantity"]);
                                        if (!drNew["fchrRetailVouchDetailID"].ToString().Equals(""))
                                        {
                                            drNew["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();
                                        }
                                        // The position is cleared first so that, without position
                                        // management, the line is left with no position after the
                                        // split.
                                        objNewMdlItem.PosID = "";
                                        objNewMdlItem.PosName = "";
                                        // As above, the new row is inserted at position Count.
                                        // ItemRow is then re-pointed to Rows[Count - 1], so the
                                        // next batch works on the row that ItemRow now refers to.
                                        this.Rows.InsertAt(drNew, Count);

                                        // The current line keeps exactly the remaining capacity of
                                        // this batch. In the example above that is 4.
                                        objNewMdlItem.Quantity = Math.Abs(Convert.ToDouble(dtbAllBatch.Rows[i]["flotUseQuantity"]) - useQuantity);
                                        objNewMdlItem.ItemRow["fchrBatchCode"] = dtbAllBatch.Rows[i]["fchrBatchCode"];
                                        if (blnIsValidDay)
                                        {
                                            if (!dtbAllBatch.Rows[i]["fdtmProduceDate"].ToString().Equals(""))
                                            {
                                                objNewMdlItem.ItemRow["fdtmProduceDate"] = Convert.ToDateTime(dtbAllBatch.Rows[i]["fdtmProduceDate"]).ToString(SysPara.FormatDate());
                                            }
                                            else
                                            {
                                                objNewMdlItem.ItemRow["fdtmProduceDate"] = "";
                                            }
                                        }
                                        objNewMdlItem.ItemRow["flotStocksQuantity"] = dtbAllBatch.Rows[i]["flotQuantity"].ToString();
                                        objNewMdlItem.FactSellMoney = objNewMdlItem.DisUnitPrice * objNewMdlItem.Quantity;
                                        objNewMdlItem.DiscountMoney = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity - objNewMdlItem.FactSellMoney;
                                        objNewMdlItem.AccountReceivable = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity;
                                        if (Tools.GetBoolSysPara("IsPosManage"))
                                        {
                                            objNewMdlItem.PosID = dtbAllBatch.Rows[i]["fchrPosID"].ToString();
                                            objNewMdlItem.PosName = dtbAllBatch.Rows[i]["fchrPosName"].ToString();
                                        }

                                        //修改原行的ItemRow属性重新指向dataGrid原最后一行
                                        objNewMdlItem.ItemRow = this.Rows[Count - 1];
                                    }
                                }
                            }
                        }
                        #endregion
                        #endregion
                    }
                }
                #endregion
            }
            catch (Exception ex)
            {
                // Any exception inside the batch handling is only logged. The method still returns
                // true, so the caller cannot tell it apart from success.
                Logger.WriteLine("setItemBatchProductDate:" + ex.ToString());
            }

            return true;
        }

        /// <summary>
        /// 将值转换为可安全放入SQL字符串常量的文本
        /// </summary>
        private static string QuoteSqlValue(object value)
        {
            // Doubles every single quote so that the text can sit between SQL single quotes. For
            // example, a'b becomes a''b.
            return Convert.ToString(value).Replace("'", "''");
        }

        /// <summary>
        /// Fills the existing row at intNum from the same-named columns of objSRow, as listed by
        /// the structure node. It then normalises flags and IDs and returns the ModelItem that
        /// IniModelItem builds for that index.
        /// </summary>
        public ModelItem InsertByRowRefer(int intNum, DataRow objSRow, XmlNode xmlStructNode)
        {
            DataRow objNewRow; //新的一行
            string strValue;
            bool blnInsert = false;

            // blnInsert is false when intNum equals Count or Count is not positive. Example: with
            // Count 3, index 3 gives false and a blank row is appended below, while index 1 gives
            // true and nothing is appended.
            blnInsert = intNum.Equals(Count) || Count <= 0 ? false : true;//是插入还是增加

            // The row at intNum must already exist. Its values are overwritten in place, not added
            // to.
            objNewRow = Rows[intNum];

            foreach (XmlElement xmlNode in xmlStructNode.ChildNodes)
            {
                //新生成数据行
                string strGridColumn = xmlNode.GetAttribute("网格列");
                string name = xmlNode.GetAttribute("节点名称");
                string type = xmlNode.GetAttribute("类型");
                // Structure entries whose grid column is absent from the source row are skipped,
                // and the target column keeps its old value.
                if (objSRow.Table.Columns.Contains(strGridColumn))
                {
                    // The source value is read as a string, trimmed, then converted by the
                    // structure's type code. The codes are matched without regard to case.
                    strValue = Tools.GetStringColumnValue(objSRow[strGridColumn]);
                    strValue = strValue.Trim();
                    switch (type.ToLower())
                    {
                        case "b":
                            // An empty value becomes false. bool.Parse accepts only true/false
                            // text in any case, so text such as 1 throws, and nothing here catches
                            // it.
                            objNewRow[strGridColumn] = (strValue == string.Empty) ? false : bool.Parse(strValue);
                            break;
                        case "i":
                            // Empty integer and float values become 0. Non-numeric text makes
                            // Parse throw out of the method.
                            objNewRow[strGridColumn] = (strValue == string.Empty) ? 0 : Int32.Parse(strValue);
                            break;
                        case "f":
                            objNewRow[strGridColumn] = (strValue == string.Empty) ? 0 : double.Parse(strValue);
                            break;
                        case "ui":
                            //添加 判断是否为空值。当为空时，PromotionQuantity与PromotionNumber不能拿来进行类型转换。
                            if (strValue != string.Empty)
                            {
                                // The u-prefixed codes write only non-empty values. An empty
                                // source leaves the target column's previous value, unlike the i
                                // and f codes, which write 0.
                                objNewRow[strGridColumn] = Int32.Parse(strValue);
                            }
                            break;

                        case "ud":
                            if (strValue != string.Empty)
                            {
                                objNewRow[strGridColumn] = double.Parse(strValue);
                            }
                            break;
                        case "udt":
                            if (strValue != string.Empty)
                            {
                                objNewRow[strGridColumn] = DateTime.Parse(strValue);
                            }
                            break;
                        case "d":
                            try
                            {
                                // Type d assigns the trimmed text. If the column rejects it, for
                                // example a typed column that cannot take that text, the column is
                                // set to DBNull instead.
                                objNewRow[strGridColumn] = strValue;
                            }
                            catch
                            {
                                objNewRow[strGridColumn] = System.DBNull.Value;
                            }
                            break;
                        default:
                            objNewRow[strGridColumn] = strValue;
                            break;
                    }
                }
            }

            // The four flag columns are replaced by display text: 是 for true, 否 for false. After
            // this, they hold text rather than booleans.
            if (Tools.GetBoolColumnValue(objNewRow["PriceCanBeModify"]))
            {
                objNewRow["PriceCanBeModify"] = "是";
            }
            else
            {
                objNewRow["PriceCanBeModify"] = "否";

            }

            if (Tools.GetBoolColumnValue(objNewRow["fbitDiscount"]))
            {
                objNewRow["fbitDiscount"] = "是";
            }
            else
            {
                objNewRow["fbitDiscount"] = "否";
            }

            if (Tools.GetBoolColumnValue(objNewRow["fbitVIP"]))
            {
                objNewRow["fbitVIP"] = "是";
            }
            else
            {
                objNewRow["fbitVIP"] = "否";
            }

            if (Tools.GetBoolColumnValue(objNewRow["fbitotc"]))
            {
                objNewRow["fbitotc"] = "是";
            }
            else
            {
                objNewRow["fbitotc"] = "否";
            }

            // The detail ID is set equal to the row's new GUID, so each filled row gets a fresh
            // pair.
            objNewRow["GUID"] = Guid.NewGuid();
            objNewRow["ftinPromotionType"] = 0;//过滤掉后添加的行不增加促销类型表示
            objNewRow["fchrRetailVouchDetailID"] = objNewRow["GUID"];
            // 预售标志置1时（已订数量处理) 并且 先设定处理方式为预售
            if (PresellState == 1 && Tools.GetBoolSysPara("IsPreSale") && Tools.GetBoolSysPara("IsProcessInShop") && objNewRow.Table.Columns.Contains("fintProcess") && Tools.GetStringColumnValue(objNewRow["fintProcess"]) == "1")
            {
                // Only in presell state 1, with both presale parameters on and fintProcess equal
                // to 1, does the row get a processing mode. That mode is the ProMode parameter, or
                // the resource text when the parameter is null or empty.
                if (SysPara.GetString("ProMode") != null && !SysPara.GetString("ProMode").Equals(""))
                {
                    objNewRow["fchrProMode"] = SysPara.GetString("ProMode");
                }
                else
                {
                    objNewRow["fchrProMode"] = UFIDA_Retail_Discount.RES_STR_INFO_0032;
                }
            }

            // fbitSpecial is normalised to an integer level by SetSpecialValue. This happens here
            // but not in Insert.
            objNewRow["fbitSpecial"] = SetSpecialValue( objNewRow["fbitSpecial"]);
            /*
             *产品统一新增销售类型的字段（ftinItemType）,该字段隶属于单据的子项.各销售类型的定义：
             *typeGeneral= 0,typeSN= 1,typeTKGift = 2,typeTKSN=3,plGift=5,noItemSell=6,itemPackage=7,PackageItem=8
             */
            int itemType = 0;
            // These checks run in order and a later match overwrites an earlier one. For example,
            // a row that is both gift token and stored card with a serial number ends as 6, not 2.
            if (Tools.GetBoolColumnValue(objNewRow["fbitIsGiftToken"]) && Tools.GetBoolColumnValue(objNewRow["fbitSerialNo"]))
            {
                itemType = 2;
            }
            if (Tools.GetBoolColumnValue(objNewRow["fbitIsGiftToken"]) && !Tools.GetBoolColumnValue(objNewRow["fbitSerialNo"]))
            {
                itemType = 5;
            }
            if (Tools.GetBoolColumnValue(objNewRow["fbitIsStoredCard"]) && !Tools.GetBoolColumnValue(objNewRow["fbitSerialNo"]))
            {
                itemType = 3;
            }
            if (Tools.GetBoolColumnValue(objNewRow["fbitIsStoredCard"]) && Tools.GetBoolColumnValue(objNewRow["fbitSerialNo"]))
            {
                itemType = 6;
            }
            if (Tools.GetBoolColumnValue(objNewRow["fbitSerialNo"]) && !Tools.GetBoolColumnValue(objNewRow["fbitIsGiftToken"]) && !Tools.GetBoolColumnValue(objNewRow["fbitIsStoredCard"]))
            {
                // A serial number alone (neither gift token nor stored card) gives 1. With none of
                // the three flags, the type stays 0.
                itemType = 1;
            }
            objNewRow["ftinItemType"] = itemType;
            if (!blnInsert)
            {
                // A fresh blank row is appended after the row when it was filled at position Count
                // or the table had no count.
                Rows.Add(NewRow());
            }

            // The ModelItem for this index is set up only after the row and any trailing blank row
            // are in place, and the indexer then returns it.
            IniModelItem(intNum);

            return this[intNum];
        }

        /// <summary>
        /// 将输入 special数据转换为 对应的int值
        /// </summary>
        /// <param name="special"></param>
        /// <returns></returns>
        private int SetSpecialValue(object special)
        {
            // Numeric text is used as it is, for example 3 gives 3 and -1 gives -1. Only
            // non-numeric text goes through the label switch.
            int intSpecial = -1;
            if (!int.TryParse(special.ToString(), out intSpecial))
            {
                // The level labels 一级 to 六级 map to 1 to 6, and 否 maps to 0.
                switch (special.ToString())
                {
                    case "否":
                        intSpecial = 0;
                        break;
                    case "一级":
                        intSpecial = 1;
                        break;
                    case "二级":
                        intSpecial = 2;
                        break;
                    case "三级":
                        intSpecial = 3;
                        break;
                    case "四级":
                        intSpecial = 4;
                        break;
                    case "五级":
                        intSpecial = 5;
                        break;
                    case "六级":
                        intSpecial = 6;
                        break;
                    default:
                        // Any other text, including unknown labels, becomes 0.
                        intSpecial = 0;
                        break;
                }
            }
            return intSpecial;
        }

        /// <summary>
        /// Fills the existing row at intNum from the XML data node, field by field, using the
        /// structure node's names and type codes. It then sets flags, IDs, promotion defaults and
        /// item type, and returns the ModelItem built for that index.
        /// </summary>
        public ModelItem Insert(int intNum, XmlNode xmlDataNode, XmlNode xmlStructNode)
        {
            DataRow objNewRow; //新的一行
            string strValue;
            bool blnInsert = false;

            // Same rule as in InsertByRowRefer: index equal to Count, or Count not positive, means
            // a blank row is appended after filling.
            blnInsert = intNum.Equals(Count) || Count <= 0 ? false : true;//是插入还是增加

            objNewRow = Rows[intNum];

            foreach (XmlElement xmlNode in xmlStructNode.ChildNodes)
            {
                //新生成数据行
                string strGridColumn = xmlNode.GetAttribute("网格列");
                string name = xmlNode.GetAttribute("节点名称");
                string type = xmlNode.GetAttribute("类型");
                // The node name is used as an XPath relative to the data node. When no such child
                // exists, the grid column is left untouched.
                XmlElement xmlElement = (XmlElement)xmlDataNode.SelectSingleNode(name);
                if (xmlElement != null)
                {
                    // The element's inner text, trimmed, is the raw value. Conversion follows the
                    // same type codes and the same empty and parse rules as InsertByRowRefer.
                    strValue = xmlElement.InnerText.Trim();
                    switch (type.ToLower())
                    {
                        case "b":
                            // An empty value becomes false. Any text other than true or false
                            // makes bool.Parse throw out of the method.
                            objNewRow[strGridColumn] = (strValue == string.Empty) ? false : bool.Parse(strValue);
                            break;
                        case "i":
                            objNewRow[strGridColumn] = (strValue == string.Empty) ? 0 : Int32.Parse(strValue);
                            break;
                        case "f":
                            objNewRow[strGridColumn] = (strValue == string.Empty) ? 0 : double.Parse(strValue);
                            break;
                        case "ui":
                            // As in InsertByRowRefer, an empty value leaves the previous column
                            // value in place.
                            if (strValue != string.Empty)
                            {
                                objNewRow[strGridColumn] = Int32.Parse(strValue);
                            }
                            break;

                        case "ud":
                            if (strValue != string.Empty)
                            {
                                objNewRow[strGridColumn] = double.Parse(strValue);
                            }
                            break;
                        case "udt":
                            if (strValue != string.Empty)
                            {
                                objNewRow[strGridColumn] = DateTime.Parse(strValue);
                            }
                            break;
                        case "d":
                            try
                            {
                                // If the column cannot take the text, DBNull is stored instead.
                                objNewRow[strGridColumn] = strValue;
                            }
                            catch
                            {
                                objNewRow[strGridColumn] = System.DBNull.Value;
                            }
                            break;
                        default:
                            objNewRow[strGridColumn] = strValue;
                            break;
                    }
                }
            }

            // The flag columns are turned into the display text 是 or 否 from their boolean reading.
            if (Tools.GetBoolColumnValue(objNewRow["PriceCanBeModify"]))
            {
                objNewRow["PriceCanBeModify"] = "是";
            }
            else
            {
                objNewRow["PriceCanBeModify"] = "否";

            }

            if (Tools.GetBoolColumnValue(objNewRow["fbitDiscount"]))
            {
                objNewRow["fbitDiscount"] = "是";
            }
            else
            {
                objNewRow["fbitDiscount"] = "否";
            }

            if (Tools.GetBoolColumnValue(objNewRow["fbitVIP"]))
            {
                objNewRow["fbitVIP"] = "是";
            }
            else
            {
                objNewRow["fbitVIP"] = "否";
            }

            if (Tools.GetBoolColumnValue(objNewRow["fbitotc"]))
            {
                objNewRow["fbitotc"] = "是";
            }
            else
            {
                objNewRow["fbitotc"] = "否";
            }
            // Each call gives the row a new GUID and uses it as the detail ID as well.
            objNewRow["GUID"] = Guid.NewGuid();
            objNewRow["fchrRetailVouchDetailID"] = objNewRow["GUID"];
            // Unlike InsertByRowRefer, a non-zero promotion or present type read from the XML is
            // kept, and only null or 0 is reset to 0.
            if (objNewRow["ftinPromotionType"] == null || objNewRow["ftinPromotionType"].ToString() == "0")
                objNewRow["ftinPromotionType"] = 0;//默认为0
            if (objNewRow["ftinpresenttype"] == null || objNewRow["ftinpresenttype"].ToString() == "0")
                objNewRow["ftinpresenttype"] = 0;
            // A team number or end-promotion value of 0 is stored as DBNull rather than 0.
            if (objNewRow["fintteamnum"] == null || objNewRow["fintteamnum"].ToString() == "0")
                objNewRow["fintteamnum"] = System.DBNull.Value;
            if (objNewRow["fbitEndPromotion"] == null || objNewRow["fbitEndPromotion"].ToString() == "0")
                objNewRow["fbitEndPromotion"] = System.DBNull.Value;//用于区分手工修订单价后后续如果还有促销促销不变
            // 预售标志置1时（已订数量处理) 并且 先设定处理方式为预售
            if (PresellState == 1 && Tools.GetBoolSysPara("IsPreSale") && Tools.GetBoolSysPara("IsProcessInShop") && objNewRow.Table.Columns.Contains("fintProcess") && Tools.GetStringColumnValue(objNewRow["fintProcess"]) == "1")
            {
                // Same presell rule as in InsertByRowRefer: the ProMode parameter when present,
                // otherwise the resource text.
                if (SysPara.GetString("ProMode") != null && !SysPara.GetString("ProMode").Equals(""))
                {
                    objNewRow["fchrProMode"] = SysPara.GetString("ProMode");
                }
                else
                {
                    objNewRow["fchrProMode"] = UFIDA_Retail_Discount.RES_STR_INFO_0032;
                }
            }

            /*
             *产品统一新增销售类型的字段（ftinItemType）,该字段隶属于单据的子项.各销售类型的定义：
             *typeGeneral= 0,typeSN= 1,typeTKGift = 2,typeTKSN=3,plGift=5,noItemSell=6,itemPackage=7,PackageItem=8
             */
            int itemType = 0;
            // Same ordered classification as in InsertByRowRefer, where a later matching check
            // overwrites the type set by an earlier one.
            if (Tools.GetBoolColumnValue(objNewRow["fbitIsGiftToken"]) && Tools.GetBoolColumnValue(objNewRow["fbitSerialNo"]))
            {
                itemType = 2;
            }
            if (Tools.GetBoolColumnValue(objNewRow["fbitIsGiftToken"]) && !Tools.GetBoolColumnValue(objNewRow["fbitSerialNo"]))
            {
                itemType = 5;
            }
            if (Tools.GetBoolColumnValue(objNewRow["fbitIsStoredCard"]) && !Tools.GetBoolColumnValue(objNewRow["fbitSerialNo"]))
            {
                itemType = 3;
            }
            if (Tools.GetBoolColumnValue(objNewRow["fbitIsStoredCard"]) && Tools.GetBoolColumnValue(objNewRow["fbitSerialNo"]))
            {
                itemType = 6;
            }
            if (Tools.GetBoolColumnValue(objNewRow["fbitSerialNo"]) && !Tools.GetBoolColumnValue(objNewRow["fbitIsGiftToken"]) && !Tools.GetBoolColumnValue(objNewRow["fbitIsStoredCard"]))
            {
                itemType = 1;
            }
            objNewRow["ftinItemType"] = itemType;
            // A blank row is appended only when the row was filled at position Count or the table
            // had no count.
            if (!blnInsert)
            {
                Rows.Add(NewRow());
            }

            // This is a plain substring test on the whole inner XML. It matches whether
            // fbitIsItemGroup appears as an element name or anywhere in the text, whatever its
            // value.
            if (xmlDataNode.InnerXml.IndexOf("fbitIsItemGroup") != -1)
            {
                IniModelItem(intNum, true);
            }
            else
            {
                IniModelItem(intNum, false);
            }

            // The returned ModelItem comes from the indexer after IniModelItem has run for intNum.
            return this[intNum];
        }
    }
}
