/*
 * Adds an item entered through the item reference control to the receipt's detail table and then
 * adjusts it. refItem_OldFillControl parses the item XML and checks that the entry is allowed and
 * that the item mode matches the receipt. It then calls Insert, which builds the model item,
 * applies promotion-group pricing from GetPromotionGroupInfo and records a serial number. After
 * that it runs quantity entry, discounts, display refresh and pricing, and, when AutoSpiltByBatch
 * is on, setItemBatchProductDate, which assigns stock batches and splits the line across them. All
 * of these share objItemData/ItemData, objMdlDisInfo and the xmlDoc configuration.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Interfaces;
using System.IO.Ports;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using System.Xml;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class FormRetail
    {
        #region 批次效期
        /// <summary>
        /// 商品自动分批次分效期
        /// </summary>
        public bool setItemBatchProductDate(ModelItem objNewMdlItem, bool isModify)
        {
            // Presell states 1 and 2 skip batch assignment entirely. Returning true means the line
            // is kept as it is.
            if (ItemData.PresellState == 2 || ItemData.PresellState == 1)
            {
                return true;
            }
            // Negative quantities (returns) keep whatever batch they already carry, and no stock
            // is looked up for them.
            if (objNewMdlItem.Quantity < 0)
            {
                return true;
            }
            // A newly entered line that already has a batch code is left alone. When isModify is
            // true the method goes on even if a batch is set, so that batch can be checked against
            // stock below.
            if (!isModify && objNewMdlItem.ItemRow["fchrBatchCode"] != null && !objNewMdlItem.ItemRow["fchrBatchCode"].ToString().Equals(""))
            {
                return true;
            }

            // Both flags come from the item's own row. isBatch gates the whole allocation, and
            // isValidDay decides whether produce date takes part in batch matching.
            bool isBatch = Tools.GetBoolColumnValue(objNewMdlItem.ItemRow["fbitbatch"]);
            bool isValidDay = Tools.GetBoolColumnValue(objNewMdlItem.ItemRow["fbitvalidday"]);
            try
            {
                // Allocation runs only when both system parameters are on and the item is
                // batch-managed. In every other case control falls through to the final return
                // true.
                if (Tools.GetBoolSysPara("ShowBatchProductDate") && Tools.GetBoolSysPara("ProductManageType") && isBatch)
                {
                    //查询有可用量的批次库存
                    StringBuilder sbSql = new StringBuilder();
                    // Selects batch stock rows with a usable quantity computed by
                    // dbo.GetItemIDUseQuantity. A row passes the stock clause when setting
                    // IsCheckItemStocks is 0 and on-hand quantity is positive, or when the setting
                    // is 1. It must also have item model '1', not be disabled, match the item,
                    // have a non-empty batch code and a usable quantity above zero.
                    sbSql.Append("SELECT *,dbo.GetItemIDUseQuantity(viewItemStocks.fchrItemID,viewItemStocks.fchrPosID,viewItemStocks.fchrBatchCode,viewItemStocks.flotQuantity) AS flotUseQuantity");
                    sbSql.Append(" FROM viewItemStocks WHERE (((((select ISNull(fchrValue,1) from Setting where fchrCode='IsCheckItemStocks') =0 and flotQuantity>0)Or (select ISNULL(fchrValue,0)");
                    sbSql.Append(" from Setting where fchrCode='IsCheckItemStocks') =1) AND ftinItemModel='1' AND fbitNoUsed='0')) AND (fchrItemID=@ItemID AND  ISNULL(fchrBatchCode,'') !='' AND dbo.GetItemIDUseQuantity(viewItemStocks.fchrItemID,viewItemStocks.fchrPosID,viewItemStocks.fchrBatchCode,viewItemStocks.flotQuantity)>0 ) ");
                    SqlCommand cmdStocks = new SqlCommand();
                    cmdStocks.Parameters.AddWithValue("@ItemID", Convert.ToString((object)objNewMdlItem.ItemID));
                    // For each of the eight free-attribute flags set on the item, the stock row
                    // must carry the same attribute value. The parameters are named @Free1 to
                    // @Free8 to match the appended clauses.
                    for (int i = 1; i <= 8; i++)
                    {
                        if (Tools.GetBoolColumnValue(objNewMdlItem.ItemRow["fbitfree" + i.ToString()]))
                        {
                            sbSql.Append(string.Format(" and fchrFree{0}=@Free{0}", i.ToString()));
                            cmdStocks.Parameters.AddWithValue("@Free" + i.ToString(), objNewMdlItem.ItemRow["fchrfree" + i.ToString()].ToString());
                        }
                    }
                    // The order set here is the order in which batches are consumed by the
                    // allocation loop below, so the first row returned is filled first.
                    sbSql.Append(" ORDER BY fintIsNegative ,IsNull(fdtmProduceDate,'4444-04-04'),fchrBatchCode,fchrPosCode, flotQuantity DESC ");

                    DataTable dtStocks = new DataTable();
                    // The using blocks dispose the connection and the adapter, and Fill opens and
                    // closes the connection itself.
                    using (SqlConnection conn = new SqlConnection(SysPara.ConnectionString))
                    {
                        cmdStocks.Connection = conn;
                        cmdStocks.CommandText = sbSql.ToString();
                        using (SqlDataAdapter adapter = new SqlDataAdapter(cmdStocks))
                        {
                            adapter.Fill(dtStocks);
                        }
                    }
                    // With no usable batch stock the line stays without a batch and is still
                    // accepted.
                    if (dtStocks.Rows.Count <= 0)
                    {
                        return true;
                    }

                    //不检查库存时，校验可用量是否足够
                    if (!SysPara.GetBoolean("IsCheckItemStocks"))
                    {
                        // Total usable quantity over all returned batches is compared with the
                        // summed quantity of this item in DTDetail under the same free-attribute
                        // filter, and that sum includes the line just entered. Example: batches of
                        // 5 and 3 give 8, receipt lines of 6 and 4 give 10, so the warning is
                        // shown.
                        double totalUseQuantity = Tools.GetDblColumnValue(dtStocks.Compute("sum(flotUseQuantity)", ""));
                        string filter = string.Format("fchrItemId='{0}'", objNewMdlItem.ItemID);
                        for (int i = 1; i <= 8; i++)
                        {
                            if (Tools.GetBoolColumnValue(objNewMdlItem.ItemRow["fbitfree" + i.ToString()]))
                            {
                                filter += string.Format(" and fchrFree{0}='{1}'", i.ToString(), objNewMdlItem.ItemRow["fchrfree" + i.ToString()].ToString());
                            }
                        }
                        double totalQuantity = Tools.GetDblColumnValue(ItemData.DataSet.Tables["DTDetail"].Compute("sum(flotQuantity)", filter));
                        if (totalQuantity > totalUseQuantity)
                        {
                            RetailMessageBox.ShowWarning("当前商品的可用量不足！");
                            // Only a new entry is removed from the table. A modified line stays in
                            // place, but the method still returns false.
                            if (!isModify)
                            {
                                ItemData.Rows.RemoveAt(objNewMdlItem.RowIndex);
                            }
                            return false;
                        }
                    }

                    //已指定批次
                    if (!objNewMdlItem.ItemRow["fchrBatchCode"].Equals(""))
                    {
                        DataRow[] batchRows;
                        if (isValidDay)
                        {
                            if (objNewMdlItem.ItemRow["fdtmProduceDate"].ToString().Equals(""))
                            {
                                batchRows = dtStocks.Select(string.Format("fchrBatchCode='{0}' and fdtmProduceDate=null", objNewMdlItem.ItemRow["fchrBatchCode"].ToString()));
                            }
                            else
                            {
                                batchRows = dtStocks.Select(string.Format("fchrBatchCode='{0}' and fdtmProduceDate='{1}'", objNewMdlItem.ItemRow["fchrBatchCode"].ToString(), Convert.ToDateTime(objNewMdlItem.ItemRow["fdtmProduceDate"]).ToString(SysPara.FormatDate())));
                            }
                        }
                        else
                        {
                            batchRows = dtStocks.Select(string.Format("fchrBatchCode='{0}'", objNewMdlItem.ItemRow["fchrBatchCode"].ToString()));
                        }

                        // The first matching stock row decides the outcome. If its usable quantity
                        // covers the line, the batch is kept and the method ends.
                        if (batchRows.Length > 0)
                        {
                            double batchUseQuantity = Tools.GetDblColumnValue(batchRows[0]["flotUseQuantity"]);
                            if (batchUseQuantity >= Tools.GetDblColumnValue(objNewMdlItem.Quantity))
                            {
                                return true;
                            }
                            //超出部分拆分为新行
                            DataRow newRow = ItemData.NewRow();
                            newRow.ItemArray = objNewMdlItem.ItemRow.ItemArray;
                            newRow["GUID"] = Guid.NewGuid().ToString();
                            newRow["flotQuantity"] = objNewMdlItem.Quantity - batchUseQuantity;
                            newRow["flotAccountReceivable"] = Tools.GetDblColumnValue(newRow["flotQuotePrice"]) * Tools.GetDblColumnValue(newRow["flotQuantity"]);
                            newRow["flotMoney"] = Tools.GetDblColumnValue(newRow["flotPrice"]) * Tools.GetDblColumnValue(newRow["flotQuantity"]);
                            // A copied detail ID gets a fresh GUID so the two lines do not share
                            // one. An empty ID stays empty.
                            if (!newRow["fchrRetailVouchDetailID"].ToString().Equals(""))
                            {
                                newRow["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();
                            }
                            newRow["fchrBatchCode"] = "";
                            newRow["fdtmProduceDate"] = "";
                            newRow["flotStocksQuantity"] = 0;
                            newRow["fchrPosID"] = "";
                            newRow["fchrPosName"] = "";
                            ItemData.Rows.InsertAt(newRow, ItemData.Count);

                            objNewMdlItem.Quantity = batchUseQuantity;
                            objNewMdlItem.FactSellMoney = objNewMdlItem.DisUnitPrice * objNewMdlItem.Quantity;
                            objNewMdlItem.DiscountMoney = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity - objNewMdlItem.FactSellMoney;
                            objNewMdlItem.AccountReceivable = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity;
                            if (Tools.GetBoolSysPara("IsPosManage"))
                            {
                                objNewMdlItem.PosID = batchRows[0]["fchrPosID"].ToString();
                                objNewMdlItem.PosName = batchRows[0]["fchrPosName"].ToString();
                            }
                            // The model is pointed at the appended remainder line, so the
                            // allocation loop below works on that line rather than on the one
                            // already satisfied.
                            objNewMdlItem.ItemRow = ItemData.Rows[ItemData.Count - 1];
                        }
                        else
                        {
                            // The given batch is not in usable stock, so the line's batch, date
                            // and stock quantity are cleared and its amounts recomputed. The loop
                            // below then picks a batch for it afresh.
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

                    //按批次依次分配数量
                    for (int stockIndex = 0; stockIndex < dtStocks.Rows.Count; stockIndex++)
                    {
                        DataRow stockRow = dtStocks.Rows[stockIndex];
                        string rowFilter = "";
                        if (isValidDay)
                        {
                            if (!stockRow["fdtmProduceDate"].ToString().Equals(""))
                            {
                                rowFilter = string.Format("fchrItemID='{0}' and fchrBatchCode='{1}' and fdtmProduceDate='{2}'", objNewMdlItem.ItemID, stockRow["fchrBatchCode"].ToString(), Tools.GetDateTime(stockRow["fdtmProduceDate"].ToString()).ToString(SysPara.FormatDate()));
                            }
                            else
                            {
                                // An empty produce date is matched against its raw text, which is
                                // ''.
                                rowFilter = string.Format("fchrItemID='{0}' and fchrBatchCode='{1}' and fdtmProduceDate='{2}'", objNewMdlItem.ItemID, stockRow["fchrBatchCode"].ToString(), stockRow["fdtmProduceDate"].ToString());
                            }
                        }
                        else
                        {
                            // Without expiry management, only receipt lines with an empty produce
                            // date count toward this batch.
                            rowFilter = string.Format("fchrItemID='{0}' and fchrBatchCode='{1}' and fdtmProduceDate='{2}'", objNewMdlItem.ItemID, stockRow["fchrBatchCode"].ToString(), "");
                        }
                        if (Tools.GetBoolSysPara("IsPosManage"))
                        {
                            if (stockRow["fchrPosID"] != null && !stockRow["fchrPosID"].ToString().Equals(""))
                            {
                                rowFilter += string.Format(" and fchrPosName='{0}'", stockRow["fchrPosName"]);
                            }
                            else
                            {
                                rowFilter += " and fchrPosName=''";
                            }
                        }

                        //单据中该批次已占用的数量
                        DataRow[] existRows = objItemData.Select(rowFilter);
                        double usedQuantity = 0;
                        if (existRows != null && existRows.Length > 0)
                        {
                            foreach (DataRow existRow in existRows)
                            {
                                usedQuantity += Tools.GetDblColumnValue(existRow["flotQuantity"]);
                            }
                        }

                        double stockUseQuantity = Tools.GetDblColumnValue(stockRow["flotUseQuantity"]);
                        // The batch is already fully taken by other lines, so the next stock row
                        // is tried.
                        if (usedQuantity >= stockUseQuantity)
                        {
                            continue;
                        }

                        double quantity = objNewMdlItem.Quantity;
                        if (Math.Abs(quantity) <= stockUseQuantity - usedQuantity)
                        {
                            //该批次足够
                            objNewMdlItem.ItemRow["fchrBatchCode"] = stockRow["fchrBatchCode"];
                            if (isValidDay)
                            {
                                if (!stockRow["fdtmProduceDate"].ToString().Equals(""))
                                {
                                    objNewMdlItem.ItemRow["fdtmProduceDate"] = Tools.GetDateTime(stockRow["fdtmProduceDate"].ToString()).ToString(SysPara.FormatDate());
                                }
                                else
                                {
                                    objNewMdlItem.ItemRow["fdtmProduceDate"] = "";
                                }
                            }
                            // flotStocksQuantity keeps the batch's on-hand quantity, while
                            // flotUseQuantity and flotQuantityInTime keep what was still free in
                            // the batch when it was assigned.
                            objNewMdlItem.ItemRow["flotStocksQuantity"] = stockRow["flotQuantity"].ToString();
                            objNewMdlItem.FactSellMoney = objNewMdlItem.DisUnitPrice * objNewMdlItem.Quantity;
                            objNewMdlItem.DiscountMoney = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity - objNewMdlItem.FactSellMoney;
                            objNewMdlItem.AccountReceivable = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity;
                            objNewMdlItem.ItemRow["flotUseQuantity"] = stockUseQuantity - usedQuantity;
                            objNewMdlItem.ItemRow["flotQuantityInTime"] = objNewMdlItem.ItemRow["flotUseQuantity"];
                            if (Tools.GetBoolSysPara("IsPosManage"))
                            {
                                objNewMdlItem.PosID = stockRow["fchrPosID"].ToString();
                                objNewMdlItem.PosName = stockRow["fchrPosName"].ToString();
                            }
                            break;
                        }

                        //该批次不足，剩余数量拆分为新行
                        DataRow splitRow = ItemData.NewRow();
                        // The copy is taken before this batch is written to the current line, so
                        // the appended line carries the current line's earlier batch fields.
                        splitRow.ItemArray = objNewMdlItem.ItemRow.ItemArray;
                        splitRow["GUID"] = Guid.NewGuid().ToString();
                        splitRow["flotQuantity"] = objNewMdlItem.Quantity - (stockUseQuantity - usedQuantity);
                        splitRow["flotAccountReceivable"] = Tools.GetDblColumnValue(splitRow["flotQuotePrice"]) * Tools.GetDblColumnValue(splitRow["flotQuantity"]);
                        splitRow["flotMoney"] = Tools.GetDblColumnValue(splitRow["flotPrice"]) * Tools.GetDblColumnValue(splitRow["flotQuantity"]);
                        if (!splitRow["fchrRetailVouchDetailID"].ToString().Equals(""))
                        {
                            splitRow["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();
                        }
                        objNewMdlItem.PosID = "";
                        objNewMdlItem.PosName = "";
                        ItemData.Rows.InsertAt(splitRow, ItemData.Count);

                        // The quantity is set before the batch fields are written, so the amounts
                        // recomputed below use the reduced quantity.
                        objNewMdlItem.Quantity = Math.Abs(stockUseQuantity - usedQuantity);
                        objNewMdlItem.ItemRow["fchrBatchCode"] = stockRow["fchrBatchCode"];
                        if (isValidDay)
                        {
                            if (!stockRow["fdtmProduceDate"].ToString().Equals(""))
                            {
                                objNewMdlItem.ItemRow["fdtmProduceDate"] = Tools.GetDateTime(stockRow["fdtmProduceDate"].ToString()).ToString(SysPara.FormatDate());
                            }
                            else
                            {
                                objNewMdlItem.ItemRow["fdtmProduceDate"] = "";
                            }
                        }
                        objNewMdlItem.ItemRow["flotStocksQuantity"] = stockRow["flotQuantity"].ToString();
                        objNewMdlItem.FactSellMoney = objNewMdlItem.DisUnitPrice * objNewMdlItem.Quantity;
                        objNewMdlItem.DiscountMoney = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity - objNewMdlItem.FactSellMoney;
                        objNewMdlItem.AccountReceivable = objNewMdlItem.QuotePrice * objNewMdlItem.Quantity;
                        objNewMdlItem.ItemRow["flotUseQuantity"] = objNewMdlItem.Quantity;
                        objNewMdlItem.ItemRow["flotQuantityInTime"] = objNewMdlItem.ItemRow["flotUseQuantity"];
                        if (Tools.GetBoolSysPara("IsPosManage"))
                        {
                            objNewMdlItem.PosID = stockRow["fchrPosID"].ToString();
                            objNewMdlItem.PosName = stockRow["fchrPosName"].ToString();
                        }
                        // The model moves to the appended remainder line, which the next stock row
                        // then tries to place. If the stock rows run out, that line stays as
                        // copied.
                        objNewMdlItem.ItemRow = ItemData.Rows[ItemData.Count - 1];
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception is shown and logged, and the method then still returns true, so
                // the caller goes on.
                RetailMessageBox.ShowInformation(ex.ToString());
                Logger.WriteLine("setItemBatchProductDate:" + ex.ToString());
            }
            return true;
        }
        #endregion

        #region 商品填充事件
        /// <summary>
        /// 商品名称框获取焦点事件
        /// </summary>
        private void refItem_OldFillControl(object sender, UFIDA.Retail.Components.gerenalEventAgrs e)
        {
            //老录入
            XmlDocument xmlDataNode = new XmlDocument();
            // e.Xml carries the entered item's data. Its document element is used as the data row
            // for Insert.
            xmlDataNode.LoadXml(e.Xml);

            bool isNewRow = false;
            // isNewRow is true when RowIndex points at an existing row (not at the end of the
            // table). In that case the entry edits that row instead of adding one.
            if (!objItemData.Count.Equals(this.RowIndex) && objItemData.Count > 0)
            {
                isNewRow = true;
            }
            bool issalestate = ItemData.IsSaleState;//是否是零售状态
            // InsertedIndex stays fixed as the target row index for every step below.
            int InsertedIndex = this.RowIndex;//

            DataRow objRow;
            objRow = objItemData.NewRow();

            if (isNewRow)
            {
                //////当前行号不等于商品表的行数时,证明是要修改这一行的数据
                objRow = objItemData.Rows[InsertedIndex];
            }
            bool Oldmodify = false;
            // ItemDistinguish decides whether this entry may go ahead. It can also set Oldmodify,
            // and when it refuses, the entry is cancelled.
            if (!ItemDistinguish(isNewRow, issalestate, ref Oldmodify, objRow, 0))
            {
                e.Cancel = true;
                return;
            }

            // The structure node comes from the shared xmlDoc configuration and tells Insert how
            // to map the XML data into the row.
            XmlNode xmlStructNode = xmlDoc.SelectSingleNode(
              "Root/录入区/商品填充事件");
            XmlNode xmlDataRowNode;
            xmlDataRowNode = xmlDataNode.DocumentElement;

            if (ItemData.Count > 0)
            {
                // The mode check is skipped only when the receipt is empty or the sole existing
                // row is being edited. Otherwise the entered item's 商品模式 must equal the receipt's
                // ItemModel.
                if (!(isNewRow && ItemData.Count.Equals(1)))
                {
                    //如果当前营业状态为零售
                    int ItemModel = Tools.GetIntColumnValue(Tools.GetChildNodeInnerText(xmlDataRowNode, "商品模式"));
                    if (!ItemModel.Equals(ItemData.ItemModel))
                    {
                        // The message code depends on whether the entered mode is 1. Either way
                        // the entry is cancelled and the control cleared.
                        if (ItemModel.Equals(1))
                        {
                            ItemData.MessageBox("修改商品", "XGSP0010");//应付
                        }
                        else
                        {
                            ItemData.MessageBox("修改商品", "XGSP0011");//应付
                        }
                        e.Cancel = true;
                        refItem.Clear();
                        return;
                    }
                }
            }

            ModelItem objNewMdlItem = new ModelItem();
            // Insert fails only when a promotion group is active and no matching promotion row is
            // found, which is why the promotion-group message is shown.
            if (!Insert(InsertedIndex, xmlDataRowNode, xmlStructNode, ref objNewMdlItem))
            {
                e.Cancel = true;
                refItem.Clear();
                ItemData.MessageBox("促销组合", "CXCH0012");
                return;
            }

            // The row is read again from the table at the target index after Insert has written
            // it.
            objRow = objItemData.Rows[InsertedIndex];
            //变量对比与分割
            if (!objItemData.CheckFreeDatas(objNewMdlItem, true))
            {
                //只在不同重设时生效
                InputFreeItems(objRow);
                objNewMdlItem = objItemData.Update(objRow, InsertedIndex);
            }
            //执行数量录入操作
            if (UFIDA.Retail.Common.Tools.GetBoolSysPara("AutoJumpNextLine") || !issalestate)
            {
                InputModifyQuantity(ref objNewMdlItem);
            }

            //更新商品表促销信息
            DisItemOperation(ref objNewMdlItem, ref objMdlDisInfo, objIDiscount);
            //调用函数把数据显示在webbrowser中
            ShowDisplay(0);
            //使GridView定位到最新的一条记录 
            myGridView.SelectLastRow();

            xmlDataNode = null;
            refItem.Clear();
            SetRefItemFocus();

            //第二次调用，触发促销事件，通过事件方式，由面板行为触发的促销优先级要相对较高
            bool PromotionState = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            if (PromotionState)
            {
                objItemData.SetLargessInsert();
            }

            // Lines with negative quantity are recorded in DoneBack by GUID, quantity and item ID.
            if (objNewMdlItem.Quantity < 0)
            {
                DataRow row = DoneBack.NewRow();
                row["GUID"] = objNewMdlItem.ItemRow["GUID"];
                row["Quantity"] = objNewMdlItem.ItemRow["flotQuantity"];
                row["ItemID"] = objNewMdlItem.ItemRow["fchrItemID"];
                DoneBack.Rows.Add(row);
            }

            // Pricing runs before batch splitting, so split lines copy the final prices. The
            // split's return value is not checked, and it is called as a new entry.
            this.setItemPrice(objNewMdlItem);
            //商品自动分批次分效期
            if (SysPara.GetBoolean("AutoSpiltByBatch"))
                setItemBatchProductDate(objNewMdlItem, false);

            // Collects every serial number held for this detail line, sorted by fchrSN, into one
            // comma-separated string. Example: rows "A1" and "B2" give "A1,B2".
            DataTable dtTemp = ItemData.DataSet.Tables["DTSerialNo"];
            if (dtTemp != null)
            {
                DataRow[] rows = dtTemp.Select("fchrReceiptDetailID='" + objNewMdlItem.RetailVouchDetailID + "'", "fchrSN");
                string fchrSN = "";
                for (int i = 0; i < rows.Length; i++)
                {
                    if (fchrSN.Equals(""))
                    {
                        fchrSN += rows[i]["fchrSN"].ToString();
                    }
                    else
                    {
                        fchrSN = fchrSN + "," + rows[i]["fchrSN"].ToString();
                    }
                }
                objNewMdlItem.SerialNO = fchrSN;
            }

            // The grid is repainted only for negative-quantity lines.
            if (objNewMdlItem.Quantity < 0)
                myGridView.Invalidate();
        }

        /// <summary>
        /// 根据单据行插入商品
        /// </summary>
        private bool InsertByRow(int intRowIndex, DataRow objRow, XmlNode xmlStructNode, ref ModelItem objNewMdlItem)
        {
            // The promotion group ID is read before the row is inserted. An empty ID means no
            // promotion group applies.
            string fchrPromotionGroupId = objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID").ToString();
            string fchrItemID = Tools.GetStringColumnValue(objRow["存货id"]);
            // objItemData builds the model item from the given row and the structure node.
            objNewMdlItem = objItemData.InsertByRow(intRowIndex, objRow, xmlStructNode);

            objNewMdlItem.modelRetailVouch = ModelRetailVouch;

            // A sale type of "2" forces quantity and money to 0 on this line.
            if (ItemData.Columns.Contains("fintSaleType") &&
                   //sale类型(促销品)单品不能修改数量
                   Tools.GetStringColumnValue(objNewMdlItem.ItemRow["fintSaleType"]) == "2")
            {
                objNewMdlItem.Quantity = 0;
                objNewMdlItem.ItemRow["flotMoney"] = 0;
            }
            //促销组合
            if (!fchrPromotionGroupId.Equals(""))
            {
                // The promotion row is looked up by item, group and team number. No row makes the
                // method return false.
                string fintTeamNum = objNewMdlItem.TeamNum;
                DataTable dtPromotionGroup = GetPromotionGroupInfo(fchrItemID, fchrPromotionGroupId, fintTeamNum);
                if (dtPromotionGroup.Rows.Count <= 0)
                {
                    return false;
                }
                objNewMdlItem.ItemName = dtPromotionGroup.Rows[0]["fchrItemName"].ToString();

                objNewMdlItem.PromotionGroupId = fchrPromotionGroupId;
                objNewMdlItem.ItemRow["flotrealprice"] = dtPromotionGroup.Rows[0]["flotrealprice"];
                objNewMdlItem.ItemRow["flotQuotePrice"] = dtPromotionGroup.Rows[0]["flotQuotePrice"];
                objNewMdlItem.SalesPromotionPrice = Tools.GetDblColumnValue(dtPromotionGroup.Rows[0]["flotQuotePrice"]);
                objNewMdlItem.DisUnitPrice = Tools.GetDblColumnValue(dtPromotionGroup.Rows[0]["flotQuotePrice"]);
                // Unit, discount and promotion prices all take the group's quote price, and
                // FactSellMoney is that price times the current quantity.
                objNewMdlItem.FactSellMoney = Tools.GetDblColumnValue(dtPromotionGroup.Rows[0]["flotQuotePrice"]) * objNewMdlItem.Quantity;
                objNewMdlItem.Special = dtPromotionGroup.Rows[0]["fbitSpecial"].ToString();

                objNewMdlItem.ItemRow["fbitDiscount"] = dtPromotionGroup.Rows[0]["fbitDiscount"];
                objNewMdlItem.ItemRow["ftinPromotionType"] = dtPromotionGroup.Rows[0]["ftinPromotionType"];
                objNewMdlItem.ItemRow["fintTeamNum"] = dtPromotionGroup.Rows[0]["fintTeamNum"];
            }
            //如果存在特征码
            if (objRow.Table.Columns.Contains("fchrSN") && objRow["fchrSN"] != null && objRow["fchrSN"] != System.DBNull.Value && Tools.GetStringColumnValue(objRow["fchrSN"]).Length > 0 && (objItemData.PresellState != 1 && objItemData.PresellState != 2))
            {
                DataTable dtTemp;
                // The serial-number table is created on first use with five columns. fchrReceiptID
                // and fchrErrorInfo are left unset here.
                if (!objItemData.DataSet.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                {
                    dtTemp = new DataTable(ApplicationConstraints.SerialNoTableName);
                    dtTemp.Columns.Add(new DataColumn("fchrID", typeof(System.Guid)));
                    dtTemp.Columns.Add(new DataColumn("fchrReceiptID", typeof(System.Guid)));
                    dtTemp.Columns.Add(new DataColumn("fchrReceiptDetailID", typeof(System.Guid)));
                    dtTemp.Columns.Add(new DataColumn("fchrSN", typeof(System.String)));
                    dtTemp.Columns.Add(new DataColumn("fchrErrorInfo", typeof(System.String)));
                    objItemData.DataSet.Tables.Add(dtTemp);
                }
                DataRow dr = objItemData.DataSet.Tables[ApplicationConstraints.SerialNoTableName].NewRow();
                dr["fchrSN"] = Tools.GetStringColumnValue(objRow["fchrSN"]);
                // The serial row links to the line through the model's GUID, which must be a valid
                // GUID string or the constructor throws.
                dr["fchrReceiptDetailID"] = new Guid(objNewMdlItem.GUID);
                dr["fchrID"] = System.Guid.NewGuid();
                objItemData.DataSet.Tables[ApplicationConstraints.SerialNoTableName].Rows.Add(dr);
            }

            return true;
        }


        /// <summary>
        /// 执行商品添加
        /// </summary>
        private bool Insert(int intRowIndex, XmlNode xmlDataNode, XmlNode xmlStructNode, ref ModelItem objNewMdlItem)
        {
            // Works like InsertByRow, but reads its values from XML nodes instead of a DataRow.
            // The promotion group ID is read before inserting.
            string fchrPromotionGroupId = objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID").ToString();
            // The item ID comes from the 存货id node, trimmed, and is used only for the promotion
            // lookup.
            string fchrItemID = Tools.GetChildNodeInnerText(xmlDataNode, "存货id").Trim();
            objNewMdlItem = objItemData.Insert(intRowIndex, xmlDataNode, xmlStructNode);
            objNewMdlItem.modelRetailVouch = ModelRetailVouch;
            if (ItemData.Columns.Contains("fintSaleType") &&
                //sale类型(促销品)单品不能修改数量
                Tools.GetStringColumnValue(objNewMdlItem.ItemRow["fintSaleType"]) == "2")
            {
                // Sale type "2" lines get zero quantity and money before any promotion pricing. So
                // a promotion FactSellMoney computed below is also 0.
                objNewMdlItem.Quantity = 0;
                objNewMdlItem.ItemRow["flotMoney"] = 0;
            }

            //促销组合
            if (!fchrPromotionGroupId.Equals(""))
            {
                string fintTeamNum = objNewMdlItem.TeamNum;
                // When no promotion row matches the item, group and team number, false is returned
                // and the caller cancels the entry.
                DataTable dtPromotionGroup = GetPromotionGroupInfo(fchrItemID, fchrPromotionGroupId, fintTeamNum);
                if (dtPromotionGroup.Rows.Count <= 0)
                {
                    return false;
                }
                objNewMdlItem.ItemName = dtPromotionGroup.Rows[0]["fchrItemName"].ToString();

                objNewMdlItem.PromotionGroupId = fchrPromotionGroupId;
                objNewMdlItem.ItemRow["flotrealprice"] = dtPromotionGroup.Rows[0]["flotrealprice"];
                objNewMdlItem.ItemRow["flotQuotePrice"] = dtPromotionGroup.Rows[0]["flotQuotePrice"];
                objNewMdlItem.SalesPromotionPrice = Tools.GetDblColumnValue(dtPromotionGroup.Rows[0]["flotQuotePrice"]);
                objNewMdlItem.DisUnitPrice = Tools.GetDblColumnValue(dtPromotionGroup.Rows[0]["flotQuotePrice"]);
                objNewMdlItem.FactSellMoney = Tools.GetDblColumnValue(dtPromotionGroup.Rows[0]["flotQuotePrice"]) * objNewMdlItem.Quantity;
                objNewMdlItem.Special = dtPromotionGroup.Rows[0]["fbitSpecial"].ToString();

                objNewMdlItem.ItemRow["fbitDiscount"] = dtPromotionGroup.Rows[0]["fbitDiscount"];
                objNewMdlItem.ItemRow["ftinPromotionType"] = dtPromotionGroup.Rows[0]["ftinPromotionType"];
                objNewMdlItem.ItemRow["fintTeamNum"] = dtPromotionGroup.Rows[0]["fintTeamNum"];
            }
            // A trimmed, non-empty fchrSN node adds one serial row linked to the line's GUID,
            // except in presell states 1 and 2.
            string fchrSerialNo = Tools.GetChildNodeInnerText(xmlDataNode, "fchrSN").Trim();
            if (!string.IsNullOrEmpty(fchrSerialNo) && (objItemData.PresellState != 1 && objItemData.PresellState != 2))
            {
                DataTable dtTemp;
                if (!objItemData.DataSet.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                {
                    // The table is created only if the data set does not have it yet, so repeated
                    // entries append rows to the same table.
                    dtTemp = new DataTable(ApplicationConstraints.SerialNoTableName);
                    dtTemp.Columns.Add(new DataColumn("fchrID", typeof(System.Guid)));
                    dtTemp.Columns.Add(new DataColumn("fchrReceiptID", typeof(System.Guid)));
                    dtTemp.Columns.Add(new DataColumn("fchrReceiptDetailID", typeof(System.Guid)));
                    dtTemp.Columns.Add(new DataColumn("fchrSN", typeof(System.String)));
                    dtTemp.Columns.Add(new DataColumn("fchrErrorInfo", typeof(System.String)));
                    objItemData.DataSet.Tables.Add(dtTemp);
                }
                DataRow dr = objItemData.DataSet.Tables[ApplicationConstraints.SerialNoTableName].NewRow();
                dr["fchrSN"] = fchrSerialNo;
                dr["fchrReceiptDetailID"] = new Guid(objNewMdlItem.GUID);
                dr["fchrID"] = System.Guid.NewGuid();
                objItemData.DataSet.Tables[ApplicationConstraints.SerialNoTableName].Rows.Add(dr);
            }
            return true;
        }
        #endregion

        #region Vip相关函数

        /// <summary>
        /// Returns the AutoPopVipImport attribute of Root/VipConsumer as a boolean, or false when
        /// the attribute is absent. The loop reads the node's attributes directly.
        /// </summary>
        private bool IsAutoPopVipImport()
        {
            bool IsAutoPop = false;
            XmlNode xmlStructNode = xmlDoc.SelectSingleNode(
              "Root/VipConsumer");
            for (int i = 0; i < xmlStructNode.Attributes.Count; i++)
            {
                if (xmlStructNode.Attributes[i].Name.Equals("AutoPopVipImport"))
                {
                    IsAutoPop = Tools.GetBoolColumnValue(xmlStructNode.Attributes[i].Value);
                    break;
                }
            }
            return IsAutoPop;
        }

        #endregion

        #region 私有函数（Private)
        /// <summary>
        /// 获取促销单品的值
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <param name="promotionGroupID"></param>
        /// <param name="fintTeamNum"></param>
        /// <returns></returns>
        private DataTable GetPromotionGroupInfo(string fchrItemID, string promotionGroupID, string fintTeamNum)
        {
            SqlConnection conn = new SqlConnection();
            // The connection string comes from the SysConn system parameter and replaces the
            // connection created on the line above.
            conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
            DataTable dtPromotionGroup = new DataTable();
            // Reads with NOLOCK from ViewItemForPromotion, matching item, promotion ID and team
            // number as parameters. Null arguments are sent as empty strings.
            string sql = "SELECT * FROM ViewItemForPromotion WITH(NOLOCK) WHERE fchrItemID=@ItemID AND fchrPromotionID=@PromotionID AND fintTeamNum=@TeamNum;";
            try
            {
                SqlCommand cmd = new SqlCommand(sql, conn);
                cmd.Parameters.AddWithValue("@ItemID", fchrItemID ?? string.Empty);
                cmd.Parameters.AddWithValue("@PromotionID", promotionGroupID ?? string.Empty);
                cmd.Parameters.AddWithValue("@TeamNum", fintTeamNum ?? string.Empty);
                DataSet ds = new DataSet();
                using (SqlDataAdapter adapter = new SqlDataAdapter(cmd))
                {
                    // The adapter opens and closes the connection during Fill.
                    adapter.Fill(ds);
                }
                if (ds.Tables.Count > 0)
                {
                    dtPromotionGroup = ds.Tables[0];
                }
            }
            catch
            {
                // Any failure yields an empty table, which callers treat the same as finding no
                // promotion row.
                dtPromotionGroup = new DataTable();
            }
            return dtPromotionGroup;
        }
        #endregion
    }
}
