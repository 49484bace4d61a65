/*
 * Restores a suspended retail bill, or loads a bill for shipment, from the database into the
 * retail sales form. DealSuspendDetailReceipt and ShipmentDetailReceipt both load the voucher
 * through SQLSource and make the first main-table row the form's voucher model. Both then copy the
 * detail rows into a fresh ItemData through FiltrateColumn and SetResumeData, swap that ItemData
 * into the form and rebind the grid. GetSalesPromotion then rebuilds the gift token and largess
 * hashtables of the new ItemData from the promotions stored for the bill. The resume path goes
 * further and restores VIP, OweCustomer, shipment store, batch stock, serial number, ingredient,
 * electronic gift token, saving card and gift token data, attaching the side tables to the
 * ItemData's DataSet. FormRetail must be set before either load method runs.
 */
using System;
using System.Windows.Forms;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Common;
using System.Text;
namespace UFIDA.Retail.RetailReceipt
{

    /// <summary>
    /// 处理挂单操作类
    /// </summary>
    public class DealSuspendBillOperate
    {
        #region DealSuspendBillOperate 成员

        /// <summary>
        /// The sales form that every method reads and writes. DealSuspendDetailReceipt returns
        /// without doing anything while it is null, but ShipmentDetailReceipt and the helpers use
        /// it directly, so it must be set first.
        /// </summary>
        private FormRetail objFormRetail;
        /// <summary>
        /// SetResumeData sets this to true when a resumed line keeps a sales promotion. Nothing in
        /// this class sets it back to false, so once true it stays true for this instance, and
        /// later resumes no longer switch the promotion discount state off.
        /// </summary>
        private bool isPromotionflag = false;

        #endregion

        /// <summary>
        /// Callers assign the sales form here before loading a bill.
        /// </summary>
        public FormRetail FormRetail
        {
            get
            {
                return objFormRetail;
            }
            set
            {
                objFormRetail = value;
            }
        }

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            // Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. a'b
            // becomes a''b. Null becomes an empty string, so the query then filters on an empty
            // key.
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// 解挂单据信息,并更新相应的界面控件
        /// </summary>
        public void DealSuspendDetailReceipt(string ReceiptID)
        {
            // Without a form there is nowhere to put the bill, so the method does nothing.
            if (objFormRetail == null)
            {
                return;
            }

            string ConsumerClassID = "";
            string UserName = "";
            string sqlTxt = "";
            object scalarObj;


            SQLSource sqlSource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
            DataSet dsResumeReceipt = new DataSet("Main");
            // Loads the main, detail and side tables of the voucher into dsResumeReceipt. The main
            // and detail table names are read later from its ExtendedProperties.
            sqlSource.GetOneVoucherData("<Root TemplateName='retailvouch' KeyValue='" + ReceiptID + "'/>", dsResumeReceipt, out UserName);

            // If the load returns a non-empty user name, message JGDJ0003 is shown and the method
            // stops before the form is changed.
            if (!UserName.Equals(""))
            {
                ItemData.MessageBox(@"解挂单据", "JGDJ0003");
                return;
            }
            // Only the first row of the main table is used. The model wraps that DataRow.
            ModelRetailVouch objModelRetailVouch1 = new ModelRetailVouch(dsResumeReceipt.Tables[dsResumeReceipt.ExtendedProperties["MainTableName"].ToString()].Rows[0]);

            // The original ID, code and date are kept on the form before the model's ID is
            // blanked. DealSuspendID is the key the ingredient and electronic gift token queries
            // below filter on.
            this.objFormRetail.DealSuspendID = objModelRetailVouch1.RetailVouchID;
            this.objFormRetail.DealSuspendCode = objModelRetailVouch1.Code;
            this.objFormRetail.DealSuspendDate = objModelRetailVouch1.Date;

            // With the ID cleared, the model no longer carries the suspended voucher's key.
            objModelRetailVouch1.RetailVouchID = "";

            this.objFormRetail.ModelRetailVouch = objModelRetailVouch1;
            // The discount info is rebuilt and seeded from the resumed voucher before any line is
            // processed, because SetResumeData reads and writes its discount nodes.
            this.objFormRetail.ModelDisInfo.CreateNewMdlDisInfo(true);
            this.objFormRetail.ModelDisInfo.ResumeReceipt(objModelRetailVouch1);
            ItemData objResumeReceiptItemData = new ItemData();
            ModelItem objItem = new ModelItem();

            // The new ItemData borrows the current one's XML item node, reference control and grid
            // view. It therefore has the columns and UI hooks that FiltrateColumn and the copy
            // loop rely on.
            objResumeReceiptItemData.XmlItemNode = this.objFormRetail.ItemData.XmlItemNode;
            objResumeReceiptItemData.RefControl = this.objFormRetail.refItem;
            objResumeReceiptItemData.ItemGridView = this.objFormRetail.myGridView;
            objResumeReceiptItemData.Rows.Clear();

            DataTable resumeItemData = dsResumeReceipt.Tables[dsResumeReceipt.ExtendedProperties["DetailTableName"].ToString()];
            // Drops detail columns that ItemData lacks. Without this, assigning newRow[columnName]
            // for an unknown column would throw.
            FiltrateColumn(ref resumeItemData, objResumeReceiptItemData);

            string columnName = "";
            DataRow newRow;

            // Looks up the VIP card type of the consumer's card class in one nested query. The
            // value stays empty when the voucher has no VIP or nothing is found, and SetResumeData
            // then skips the VIP discount setup.
            if (objModelRetailVouch1.vipConsumerID != "")
            {
                sqlTxt = string.Format("Select Top 1 fchrVIPCardTypeID From VIPCardClass WITH(nolock) "
                    + "\r\n                                    Where fchrVIPCardClassID = ( Select TOP 1 fchrVIPCardClassID From VipConsumer WITH(nolock) "
                    + "\r\n                                    Where fchrvipconsumerid ='{0}') ", EscapeSqlValue(objModelRetailVouch1.vipConsumerID));
                scalarObj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sqlTxt);
                if (scalarObj != null)
                {
                    ConsumerClassID = Tools.GetStringColumnValue(scalarObj);
                }
            }

            // Runs one pass more than there are detail rows. Passes 0 to Count-1 copy a detail row
            // by column name, and the last pass appends an empty row. With 3 detail rows, 4 rows
            // are added and the last one is blank.
            for (int k = 0; k <= resumeItemData.Rows.Count; k++)
            {
                newRow = objResumeReceiptItemData.NewRow();

                if (!k.Equals(resumeItemData.Rows.Count))
                {
                    for (int j = 0; j < resumeItemData.Columns.Count; j++)
                    {
                        columnName = resumeItemData.Columns[j].ColumnName;
                        newRow[columnName] = resumeItemData.Rows[k][columnName];
                    }
                }

                objResumeReceiptItemData.Rows.Add(newRow);
                // At this point only rows that carry an item ID get a fresh GUID.
                if (objResumeReceiptItemData.Rows[k]["fchrItemID"] != null && !objResumeReceiptItemData.Rows[k]["fchrItemID"].ToString().Equals(""))
                {
                    objResumeReceiptItemData.Rows[k]["GUID"] = System.Guid.NewGuid().ToString();
                }
                // Each pass works on the item one position behind the row just added. Every copied
                // detail row is therefore finished once its successor, or the trailing blank row,
                // exists. On the first pass the table holds one row, and SetResumeData returns at
                // once.
                objItem = objResumeReceiptItemData[k - 1];



                // A sold line with present type 7 is restored without its promotion ploy ID.
                if (objItem.Quantity > 0 && objItem.ItemRow["ftinPresentType"].ToString().Equals("7") && !objItem.ItemRow["fchrPromotionPloyID"].ToString().Equals(""))
                {
                    objItem.ItemRow["fchrPromotionPloyID"] = "";
                }
                SetResumeData(objItem, ConsumerClassID);
            }

            // The rebuilt lines are swapped in only after every row has been processed. The loops
            // below read them through the form.
            this.objFormRetail.ItemData = objResumeReceiptItemData;

            // SetResumeData sets isPromotionflag while the rows are processed. If no line kept a
            // promotion, the promotion discount state is switched off.
            if (!isPromotionflag)
            {
                this.objFormRetail.ModelDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "False");
            }
            // DoneSale is rebuilt from scratch, while DoneBack is only appended to here. The loop
            // stops before the last row, which is the blank one appended above.
            this.objFormRetail.DoneSale.Clear();
            for (int m = 0; m < this.objFormRetail.ItemData.Rows.Count - 1; m++)
            {
                // A line with present type 7 is recorded in DoneSale with its GUID, item and
                // quantity. Its present type is then reset to 0, so the next check, which needs a
                // type above 7, no longer matches it.
                if (this.objFormRetail.ItemData.Rows[m]["ftinPresentType"].ToString().Equals("7") && Convert.ToDecimal(this.objFormRetail.ItemData.Rows[m]["ftinPresentType"]) >= 0)
                {
                    DataRow row = this.objFormRetail.DoneSale.NewRow();
                    row["GUID"] = this.objFormRetail.ItemData.Rows[m]["GUID"].ToString();
                    row["ItemID"] = this.objFormRetail.ItemData.Rows[m]["fchrItemID"].ToString();
                    row["Quantity"] = this.objFormRetail.ItemData.Rows[m]["flotQuantity"].ToString();
                    this.objFormRetail.DoneSale.Rows.Add(row);
                    this.objFormRetail.ItemData.Rows[m]["ftinPresentType"] = 0;
                }
                // A present type above 7 carries a returned quantity: the excess over 7 is
                // negated, so type 10 gives a DoneBack quantity of -3. The type is then reset to
                // 0.
                if ((!this.objFormRetail.ItemData.Rows[m]["ftinPresentType"].ToString().Equals("")) && (Convert.ToDecimal(this.objFormRetail.ItemData.Rows[m]["ftinPresentType"]) > 7.0M))
                {
                    DataRow row2 = this.objFormRetail.DoneBack.NewRow();
                    row2["GUID"] = this.objFormRetail.ItemData.Rows[m]["GUID"].ToString();
                    row2["Quantity"] = 0.0M - ((Convert.ToDecimal(this.objFormRetail.ItemData.Rows[m]["ftinPresentType"]) - 7.0M));
                    row2["ItemID"] = this.objFormRetail.ItemData.Rows[m]["fchrItemID"].ToString();
                    this.objFormRetail.DoneBack.Rows.Add(row2);
                    this.objFormRetail.ItemData.Rows[m]["ftinPresentType"] = 0;
                }
                else if (Convert.ToDouble(this.objFormRetail.ItemData.Rows[m]["flotQuantity"]) < 0.0)
                {
                    // Otherwise, a line with a negative quantity goes to DoneBack with that
                    // quantity unchanged, e.g. -2 stays -2.
                    DataRow row3 = this.objFormRetail.DoneBack.NewRow();
                    row3["GUID"] = this.objFormRetail.ItemData.Rows[m]["GUID"].ToString();
                    row3["Quantity"] = Convert.ToDouble(this.objFormRetail.ItemData.Rows[m]["flotQuantity"]);
                    row3["ItemID"] = this.objFormRetail.ItemData.Rows[m]["fchrItemID"].ToString();
                    this.objFormRetail.DoneBack.Rows.Add(row3);
                    this.objFormRetail.ItemData.Rows[m]["ftinPresentType"] = 0;
                }
            }


            // The grid is rebound so it shows the new lines instead of the previous ItemData.
            this.objFormRetail.myGridView.DataSource = this.objFormRetail.ItemData;

            //预售
            //解挂单时预售信息
            this.objFormRetail.ItemData.PresellState = objModelRetailVouch1.PresellState;
            // Presell, shipment store and memo values go onto the new ItemData after the swap,
            // because assigning ItemData replaced the object that held them.
            this.objFormRetail.ItemData.PlanShipmentDate = objModelRetailVouch1.PlanShipmentDate;
            this.objFormRetail.ItemData.ShipementStoreDefineID = objModelRetailVouch1.ShipmentStoreID;
            this.objFormRetail.ItemData.Memo = objModelRetailVouch1.Memo;

            this.objFormRetail.ModelRetailVouch.PreSellType = objModelRetailVouch1.PreSellType;
            this.objFormRetail.ModelRetailVouch.ShipmentStoreID = objModelRetailVouch1.ShipmentStoreID;

            this.objFormRetail.ModelRetailVouch.IsAllowGiftToken = objModelRetailVouch1.IsAllowGiftToken;
            this.objFormRetail.ModelRetailVouch.IsAllowStoreCard = objModelRetailVouch1.IsAllowStoreCard;
            this.objFormRetail.ModelRetailVouch.VIPCardClassID = objModelRetailVouch1.VIPCardClassID;
            this.objFormRetail.ModelRetailVouch.CanModify = objModelRetailVouch1.CanModify;
            this.objFormRetail.ModelRetailVouch.ProfitTo = objModelRetailVouch1.ProfitTo;
            this.objFormRetail.ModelRetailVouch.WechatID = objModelRetailVouch1.WechatID;
            this.objFormRetail.ModelRetailVouch.OpenID = objModelRetailVouch1.OpenID;
            this.objFormRetail.ModelRetailVouch.VIPMobilePhone = objModelRetailVouch1.VIPMobilePhone;
            // resumeOnLineVip becomes true when the consumer exists in the local VipConsumer
            // table, or when an online query returns at least one table. The VIP operator is
            // initialised only in those cases.
            bool resumeOnLineVip = false;
            if (!string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.vipConsumerID))
            {
                sqlTxt = "SELECT 1 FROM VipConsumer WITH(NOLOCK) WHERE fchrVipConsumerID='"
                    + EscapeSqlValue(objFormRetail.ModelRetailVouch.vipConsumerID) + "'";
                scalarObj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sqlTxt);
                if (scalarObj == null || scalarObj == DBNull.Value)
                {
                    DataSet dsVipQuery = new DataSet();
                    string errorString = "";
                    // When the consumer is not found locally, it is queried online. On success,
                    // the result and the online flag go into VipOperate's static members, which
                    // are shared through the type rather than held per form.
                    int queryResult = VIPOnlineOperater.QueryVIPConsumer("", "", objFormRetail.ModelRetailVouch.vipConsumerID, ref errorString, ref dsVipQuery);
                    if (queryResult != -1 && dsVipQuery != null && dsVipQuery.Tables.Count > 0 && dsVipQuery != null && dsVipQuery.Tables.Count > 0)
                    {
                        resumeOnLineVip = true;
                        VipOperate.dsVipInfo = dsVipQuery;
                        VipOperate.VipOnLine = true;
                    }
                }
                else
                {
                    resumeOnLineVip = true;
                }
                if (resumeOnLineVip)
                {
                    // A temporary VipOperate is bound to the form and initialised with the
                    // consumer ID.
                    VipOperate vipOperateTmp = new VipOperate();
                    vipOperateTmp.FormRetail = objFormRetail;
                    vipOperateTmp.VipID = objFormRetail.ModelRetailVouch.vipConsumerID;
                    vipOperateTmp.Init();
                }
            }
            // A positive point payment marks the sale as paid by VIP points and sets
            // computeSumOutSide on the new ItemData.
            if (objFormRetail.ModelRetailVouch.PointPay > 0)
            {
                objFormRetail.IsSaleByVipPoint = true;
                objFormRetail.ItemData.computeSumOutSide = true;
            }
            // The OweCustomer is rebuilt from the OweCustomer table. With no ID, an empty
            // OweCustomer is assigned. With an ID that is not found, the model's existing
            // oweCustomer is left as it is.
            string owedCustomerID = dsResumeReceipt.Tables[dsResumeReceipt.ExtendedProperties["MainTableName"].ToString()].Rows[0]["fchrOweCustID"].ToString();
            if (!string.IsNullOrEmpty(owedCustomerID))
            {
                sqlTxt = "SELECT fchrOCTID,fchrOweCust,fchrOweCustName,fchrOweCustID,fbitControl FROM OweCustomer WITH(NOLOCK) WHERE fchrOweCustID='" + EscapeSqlValue(owedCustomerID) + "'";
                DataTable dtDataTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlTxt);
                if (dtDataTable != null && dtDataTable.Rows.Count > 0)
                {
                    objFormRetail.ModelRetailVouch.oweCustomer = new OweCustomer();
                    objFormRetail.ModelRetailVouch.oweCustomer.OweCustID = owedCustomerID;
                    objFormRetail.ModelRetailVouch.oweCustomer.OCTID = dtDataTable.Rows[0]["fchrOCTID"].ToString();
                    objFormRetail.ModelRetailVouch.oweCustomer.OCTCode = dtDataTable.Rows[0]["fchrOweCust"].ToString();
                    objFormRetail.ModelRetailVouch.oweCustomer.OCTName = dtDataTable.Rows[0]["fchrOweCustName"].ToString();
                    objFormRetail.ModelRetailVouch.oweCustomer.IsControl = Tools.GetBoolColumnValue(dtDataTable.Rows[0]["fbitControl"]);
                }
            }
            else
            {
                objFormRetail.ModelRetailVouch.oweCustomer = new OweCustomer();
            }
            // The shipment store's code and name are looked up only when a store ID was restored.
            // They are left untouched when no row matches.
            if (!string.IsNullOrEmpty(objFormRetail.ItemData.ShipementStoreDefineID))
            {
                sqlTxt = "SELECT fchrStoreCode,fchrStoreName FROM ShipmentStoreDefine WITH(NOLOCK) WHERE fchrStoreDefineID='" + EscapeSqlValue(objFormRetail.ItemData.ShipementStoreDefineID) + "'";
                DataTable shipmentStoreTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlTxt);
                if (shipmentStoreTable != null && shipmentStoreTable.Rows.Count > 0)
                {
                    objFormRetail.ItemData.StoreCode = Tools.GetStringColumnValue(shipmentStoreTable.Rows[0]["fchrStoreCode"]);
                    objFormRetail.ItemData.StoreName = Tools.GetStringColumnValue(shipmentStoreTable.Rows[0]["fchrStoreName"]);
                }
            }
            ModelItem itemResume = new ModelItem();
            bool resumeOperatorFlag = false;
            // Walks the lines from the highest index down. Each line's FactSellMoney becomes the
            // discounted unit price times the quantity, e.g. 12.5 × 2 = 25, and its stock is read
            // again.
            for (int i = objFormRetail.ItemData.Count - 1; i >= 0; i--)
            {
                itemResume = objFormRetail.ItemData[i];
                itemResume.FactSellMoney = itemResume.DisUnitPrice * itemResume.Quantity;
                itemResume.StocksQuantity = objFormRetail.ItemData.RowsStocks(i);
                var operatorID = Tools.GetStringSysPara("营业员ID");
                // A line with no employee gets the current operator from the system parameters,
                // unless the bill is for another store or no operator ID is set.
                if (string.IsNullOrEmpty(objFormRetail.ItemData[i].EmployeeID) && !objFormRetail.ItemData.IsForOtherStore
                    && !string.IsNullOrEmpty(operatorID))
                {
                    objFormRetail.ItemData[i].EmployeeCode = SysPara.GetString("EmployeeCode");
                    objFormRetail.ItemData[i].EmployeeID = operatorID;
                    objFormRetail.ItemData[i].EmployeeName = Tools.GetStringSysPara("营业员名称");
                }
                // Only the first line visited, the one with the highest index, sets the bill-level
                // employee, and it does so after any operator default above has been applied.
                if (!resumeOperatorFlag)
                {
                    objFormRetail.ItemData.EmployeeID = objFormRetail.ItemData[i].EmployeeID;
                    objFormRetail.ItemData.EmployeeCode = objFormRetail.ItemData[i].EmployeeCode;
                    objFormRetail.ItemData.EmployeeName = objFormRetail.ItemData[i].EmployeeName;
                    resumeOperatorFlag = true;
                }
            }

            // The order matters. Promotions rebuild the hashtables first, then GetItemStocks fills
            // the batch stock, then FillCounter sets the gift token and largess areas on the
            // form's ItemData, which was assigned objResumeReceiptItemData above.
            GetSalesPromotion(ReceiptID, objResumeReceiptItemData);
            GetItemStocks(objResumeReceiptItemData);
            FillCounter(objFormRetail.ItemData);
            // If every line is a returned item, the shared ItemData.IsSaleState flag is cleared.
            if (objResumeReceiptItemData.IsAllBackItem)
            {
                ItemData.IsSaleState = false;
            }
            // The side tables below are attached to ItemData.DataSet. That property is null for a
            // table that belongs to no DataSet, so a new DataSet is created to hold the table
            // first.
            if (this.objFormRetail.ItemData.DataSet == null)
            {
                objFormRetail.ItemDataDS = new DataSet();
                objFormRetail.ItemDataDS.Tables.Add(this.objFormRetail.ItemData);
            }
            // A DataTable can belong to only one DataSet, so the serial number table is copied out
            // of dsResumeReceipt before it is attached.
            DataTable dtDTSerialNo = dsResumeReceipt.Tables["DTSerialNo"].Copy();
            if (dtDTSerialNo != null && dtDTSerialNo.Rows.Count > 0)
            {
                dtDTSerialNo.TableName = "DTSerialNo";
                this.objFormRetail.ItemData.DataSet.Tables.Add(dtDTSerialNo);
            }
            // For a bill with a CoRetailVouchID, that voucher's serial numbers are kept in
            // frmFreeItems.dtOldSerialNo, with an empty fchrErrorInfo column added.
            if (!string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.CoRetailVouchID))
            {
                sqlTxt = "SELECT '' as fchrErrorInfo, * FROM RetailSerialNo WITH(NOLOCK) WHERE fchrReceiptID = '"
                    + EscapeSqlValue(objFormRetail.ModelRetailVouch.CoRetailVouchID) + "'";
                frmFreeItems.dtOldSerialNo = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlTxt);
            }
            #region 添加食品指项信息

            // Ingredients with a positive price come back with a '(配)' prefix on their name. The
            // rest keep the plain name.
            DataTable dtIngredient = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "select fchrRetailVouchIngredientID,fchrRetailVouchID,fchrRVDetailParentID,fchrRetailVouchDetailID,CASE WHEN flotPrice>0 THEN '(配)'+fchrIngredientName ELSE fchrIngredientName END AS fchrIngredientName,flotQuantity,flotPrice FROM RetailVouchIngredient WITH(NOLOCK) WHERE fchrRetailVouchID='"
                                    + EscapeSqlValue(objFormRetail.DealSuspendID) + "'");
            if (dtIngredient != null && dtIngredient.Rows.Count > 0)
            {
                dtIngredient.TableName = "RetailVouchIngredient";
                this.objFormRetail.ItemData.DataSet.Tables.Add(dtIngredient);
                DataRow[] dr = null;
                DataRow row = null;
                for (int i = 0; i < objFormRetail.ItemData.Count; i++)
                {
                    row = objFormRetail.ItemData.Rows[i];
                    // For each line, the zero-priced ingredients whose parent is this detail are
                    // appended to its name.
                    dr = dtIngredient.Select("flotPrice=0 and fchrRVDetailParentID='" + Tools.GetStringColumnValue(row["fchrRetailVouchDetailID"]) + "'");
                    // A name ending in ')' is first cut back to the text before its first '(', so
                    // a suffix from an earlier pass is not repeated. For example, 'Tea(Ice)'
                    // becomes 'Tea'.
                    if (Tools.GetStringColumnValue(row["fchrItemName"]).EndsWith(")"))
                    {
                        row["fchrItemName"] = Tools.GetStringColumnValue(row["fchrItemName"]).Split("(".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)[0];
                    }
                    // Each ingredient adds its own bracket pair, and every ingredient except the
                    // last gets a trailing ';'. With Ice and Sugar, 'Tea' becomes
                    // 'Tea(Ice;)(Sugar)'.
                    for (int j = 0; j < dr.Length; j++)
                    {
                        row["fchrItemName"] = Tools.GetStringColumnValue(row["fchrItemName"]) + "(";
                        if (j != dr.Length - 1)
                        {
                            row["fchrItemName"] = Tools.GetStringColumnValue(row["fchrItemName"]) + Tools.GetStringColumnValue(dr[j]["fchrIngredientName"]) + ";";
                        }
                        else
                        {
                            row["fchrItemName"] = Tools.GetStringColumnValue(row["fchrItemName"]) + Tools.GetStringColumnValue(dr[j]["fchrIngredientName"]);

                        }
                        row["fchrItemName"] = Tools.GetStringColumnValue(row["fchrItemName"]) + ")";
                    }
                    // A line that is itself an ingredient row takes the ingredient's name,
                    // including any prefix. With several matches, the last one wins.
                    dr = dtIngredient.Select("fchrRetailVouchDetailID='" + Tools.GetStringColumnValue(row["fchrRetailVouchDetailID"]) + "'");
                    for (int j = 0; j < dr.Length; j++)
                    {
                        row["fchrItemName"] = Tools.GetStringColumnValue(dr[j]["fchrIngredientName"]);
                    }
                }
            }
            #endregion

            #region 电子券
            // Electronic gift tokens are queried by the original suspended ID and attached only
            // when found.
            DataTable dtElecGiftToken = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString,
                "select fchrRetailVouchElecGifttokenID, fchrRetailVouchID, fchrRetailVouchDetailID, fchrGiftTokenCode, flotQuotePrice, fdtmGiftInvalidate FROM RetailVouchElecGiftToken WITH(NOLOCK) WHERE fchrRetailVouchID='" + EscapeSqlValue(objFormRetail.DealSuspendID) + "'");
            if (dtElecGiftToken != null && dtElecGiftToken.Rows.Count > 0)
            {
                dtElecGiftToken.TableName = "RetailVouchElecGiftToken";
                this.objFormRetail.ItemData.DataSet.Tables.Add(dtElecGiftToken);
            }
            #endregion

            #region 储值卡
            string error = "";
            bool result = true;
            // Starts from a copy of the loaded DTSavingCardNO table. That copy is replaced by a
            // fresh query whenever ReceiptID is non-empty.
            DataTable dtSavingCard = dsResumeReceipt.Tables["DTSavingCardNO"].Copy();
            if (!string.IsNullOrEmpty(ReceiptID))
            {
                // The query adds an empty fchrErrorInfo column and a zero flotAmount column for
                // OnLineUpdateCardAmount to fill.
                sqlTxt = "SELECT '' as fchrErrorInfo, 0.0 as flotAmount, * FROM ReceiptSavingCardNO WITH(NOLOCK) WHERE fchrReceiptID = '"
                    + EscapeSqlValue(ReceiptID) + "'";
                dtSavingCard = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlTxt);
                dtSavingCard.TableName = "DTSavingCardNO";
                // If the online refresh fails or reports an error, JGDJ0004 is shown and the
                // method returns. The lines, grid and side tables set above stay on the form, but
                // the gift token table and the final Refresh are skipped.
                result = OnLineUpdateCardAmount(ref dtSavingCard, ref error);
                if (!result || error != "")
                {
                    ItemData.MessageBox(@"解挂单据", "JGDJ0004", error);
                    return;
                }
                this.objFormRetail.ItemData.DataSet.Tables.Add(dtSavingCard);
                
            }
            //来源订零售单时，从零售单查储值卡信息
            if (!string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.CoRetailVouchID))
            {
                // For a bill with a CoRetailVouchID, that voucher's saving cards are refreshed
                // online in the same way. They are kept in frmFreeItems.dtOldSavingCardNO instead
                // of being attached.
                dtSavingCard = null;
                result = true;
                sqlTxt = "SELECT '' as fchrErrorInfo, 0.0 as flotAmount, * FROM ReceiptSavingCardNO WITH(NOLOCK) WHERE fchrReceiptID = '"
                    + EscapeSqlValue(objFormRetail.ModelRetailVouch.CoRetailVouchID) + "'";
                dtSavingCard = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlTxt);
                result = OnLineUpdateCardAmount(ref dtSavingCard, ref error);
                if (!result || error != "")
                {
                    ItemData.MessageBox(@"解挂单据", "JGDJ0004", error);
                    return;
                }
                frmFreeItems.dtOldSavingCardNO = dtSavingCard;
            }

            #endregion

            // The gift token number table is copied out of the loaded set and attached only when
            // it has rows.
            DataTable dtliftGiftTokenNO = dsResumeReceipt.Tables["DTGiftTokenNO"].Copy();
            if (dtliftGiftTokenNO != null && dtliftGiftTokenNO.Rows.Count > 0)
            {
                dtliftGiftTokenNO.TableName = "DTGiftTokenNO";
                this.objFormRetail.ItemData.DataSet.Tables.Add(dtliftGiftTokenNO);
            }

            // Repaints the form once all the data is in place.
            this.objFormRetail.Refresh();
        }

        /// <summary>
        /// 填充换购计数器
        /// </summary>
        /// <param name="itemData"></param>
        private void FillCounter(ItemData itemData)
        {
            // Sets up the gift token and largess areas first. It then registers each largess line
            // once per ID in its comma-separated PreferentialQuomodoIDs, so 'A,B' gives two
            // AddALargessPrice calls with the same quote price, quantity and row index.
            // Non-largess lines are skipped.
            itemData.SetGiftTokenArea();
            itemData.SetLargessArea();
            for (int i = 0; i < itemData.Rows.Count; i++)
            {
                ModelItem item = itemData[i];
                if (!string.IsNullOrEmpty(item.PreferentialQuomodoIDs))
                {
                    string[] ids = item.PreferentialQuomodoIDs.Split(",".ToCharArray());
                    foreach (string id in ids)
                    {
                        if (item.IsLargess)
                        {
                            itemData.AddALargessPrice(id, item.QuotePrice, item.Quantity, i);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 提取零售单立即出库的详细信息,并更新相应的界面控件
        /// </summary>
        public bool ShipmentDetailReceipt(string ReceiptID, PresellOption presellOption)
        {
            string strUserName = "";

            SQLSource sqlSource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
            DataSet dsResumeReceipt = new DataSet("Main");
            sqlSource.GetOneVoucherData("<Root TemplateName='retailvouch' KeyValue='" + ReceiptID + "'/>", dsResumeReceipt, out strUserName);

            // The voucher is loaded as on resume. A non-empty user name shows JGDJ0003 with that
            // name, and the method returns false.
            if (!strUserName.Equals(""))
            {
                ItemData.MessageBox(@"解挂单据", "JGDJ0003", strUserName);
                return false;
            }
            var objModelRetailVouch1 = new ModelRetailVouch(dsResumeReceipt.Tables[dsResumeReceipt.ExtendedProperties["MainTableName"].ToString()].Rows[0]);
            var detailTable = dsResumeReceipt.Tables[dsResumeReceipt.ExtendedProperties["DetailTableName"].ToString()];
            // The stored detail rows are counted directly from RetailVouchDetail. If the loaded
            // detail table has fewer rows, message YD0054 is shown and false is returned before
            // the form is changed.
            var oldVoucherDetailTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM RetailVouchDetail WHERE fchrRetailVouchID='" + EscapeSqlValue(ReceiptID) + "'");
            if (detailTable.Rows.Count < oldVoucherDetailTable.Rows.Count)
            { 
                ItemData.MessageBox("预订", "YD0054");
                return false;
            }
            this.objFormRetail.DealSuspendID = objModelRetailVouch1.RetailVouchID;
            this.objFormRetail.DealSuspendCode = objModelRetailVouch1.Code;
            this.objFormRetail.DealSuspendDate = objModelRetailVouch1.Date;

            objModelRetailVouch1.RetailVouchID = "";

            this.objFormRetail.ModelRetailVouch = objModelRetailVouch1;
            this.objFormRetail.ModelDisInfo.CreateNewMdlDisInfo(true);
            this.objFormRetail.ModelDisInfo.ResumeReceipt(objModelRetailVouch1);
            var objResumeReceiptItemData = new ItemData();
            var objItem = new ModelItem();

            objResumeReceiptItemData.XmlItemNode = this.objFormRetail.ItemData.XmlItemNode;
            objResumeReceiptItemData.RefControl = this.objFormRetail.refItem;
            objResumeReceiptItemData.ItemGridView = this.objFormRetail.myGridView;
            objResumeReceiptItemData.Rows.Clear();

            FiltrateColumn(ref detailTable, objResumeReceiptItemData);

            string columnName = "";
            DataRow newRow;

            string ConsumerClassID = "";
            // Here the card type comes from the voucher's VIP card class, not from the consumer
            // lookup used on resume.
            if (!string.IsNullOrEmpty(objModelRetailVouch1.VIPCardClassID))
            {
                ConsumerClassID = DiscountData.GetVIPCardTypeIDByCardClass(objModelRetailVouch1.VIPCardClassID);
            }

            // Uses the same copy pattern as on resume, with one extra blank row at the end and
            // each item finished one pass late. This path has no GUID assignment and no present
            // type 7 handling.
            for (int k = 0; k <= detailTable.Rows.Count; k++)
            {
                newRow = objResumeReceiptItemData.NewRow();

                if (!k.Equals(detailTable.Rows.Count))
                {
                    for (int j = 0; j < detailTable.Columns.Count; j++)
                    {
                        columnName = detailTable.Columns[j].ColumnName;
                        newRow[columnName] = detailTable.Rows[k][columnName];
                    }
                }

                objResumeReceiptItemData.Rows.Add(newRow);
                objItem = objResumeReceiptItemData[k - 1];

                SetResumeData(objItem, ConsumerClassID);
            }
            // The repair bill settings are read from the current ItemData before it is replaced,
            // otherwise they would be lost.
            objResumeReceiptItemData.IsRepairBill = this.objFormRetail.ItemData.IsRepairBill;
            objResumeReceiptItemData.RepairBillDate = this.objFormRetail.ItemData.RepairBillDate;
            this.objFormRetail.ItemData = objResumeReceiptItemData;
            this.objFormRetail.myGridView.DataSource = this.objFormRetail.ItemData;

            //预售
            //解挂单时预售信息
            this.objFormRetail.ItemData.PresellState = objModelRetailVouch1.PresellState;
            this.objFormRetail.ItemData.PlanShipmentDate = objModelRetailVouch1.PlanShipmentDate;
            this.objFormRetail.ItemData.ShipementStoreDefineID = objModelRetailVouch1.ShipmentStoreID;
            this.objFormRetail.ItemData.Memo = objModelRetailVouch1.Memo;

            this.objFormRetail.ModelRetailVouch.PreSellType = objModelRetailVouch1.PreSellType;
            this.objFormRetail.ModelRetailVouch.ShipmentStoreID = objModelRetailVouch1.ShipmentStoreID;
            // Department and squad IDs come from the current system parameters, not from the
            // stored voucher.
            this.objFormRetail.ModelRetailVouch.DepartmentID = Tools.GetStringSysPara("部门ID");
            this.objFormRetail.ModelRetailVouch.SquadID = Tools.GetStringSysPara("班次ID");
            this.objFormRetail.ModelRetailVouch.RetailVouchID = objModelRetailVouch1.RetailVouchID;
            // When the discount info has a VIP consumer, a new VipOperate is kept on the form,
            // with its card number read from the VIP discount node.
            if(!string.IsNullOrEmpty(objFormRetail.ModelDisInfo.VipConsumerID))
            {
                objFormRetail.vipOperator = new VipOperate();
                objFormRetail.vipOperator.FormRetail = objFormRetail;
                objFormRetail.vipOperator.VipID = objFormRetail.ModelDisInfo.VipConsumerID;
                objFormRetail.vipOperator.VipCode = (objFormRetail.ModelDisInfo.GetDisNodeAttributeValue(@"VIP折扣", "VIP卡号")).ToString();
                objFormRetail.vipOperator.Init();
            }
            ModelItem itemResume = new ModelItem();
            bool resumeOperatorFlag = false;
            // Walks the lines from the highest index down, as on resume. The first line visited
            // sets the bill-level employee.
            for (int i = objFormRetail.ItemData.Count - 1; i >= 0; i--)
            {
                itemResume = objFormRetail.ItemData[i];
                // A line without a position gets one only for an immediate shipment. The two
                // database functions return the outgoing position ID and name for the item.
                if (string.IsNullOrEmpty(itemResume.PosID))
                {
                    //是否立即出库
                    string strSql = "";
                    if (presellOption == PresellOption.Shipment)
                    {
                        strSql = string.Format("select dbo.f_GetOutPosID('{0}'),dbo.f_GetOutPosName('{0}')", EscapeSqlValue(itemResume.ItemID));
                        IDataReader dr = SqlAccess.ExecuteReader(SysPara.ConnectionString, CommandType.Text, strSql);
                        if (dr.Read())
                        {
                            itemResume.PosID = dr[0].ToString();  //立即出库的取出库PosID
                            itemResume.PosName = dr[1].ToString();
                            dr.Close();
                            dr = null;
                        }
                    }

                }
                itemResume.StocksQuantity = objFormRetail.ItemData.RowsStocks(i);
                var operatorID = Tools.GetStringSysPara("营业员ID");
                // Same operator default as on resume, but without the other-store condition.
                if (string.IsNullOrEmpty(objFormRetail.ItemData[i].EmployeeID) && !string.IsNullOrEmpty(operatorID))
                {
                    objFormRetail.ItemData[i].EmployeeCode = SysPara.GetString("EmployeeCode");
                    objFormRetail.ItemData[i].EmployeeID = operatorID;
                    objFormRetail.ItemData[i].EmployeeName = Tools.GetStringSysPara("营业员名称");
                }
                if (!resumeOperatorFlag)
                {
                    objFormRetail.ItemData.EmployeeID = objFormRetail.ItemData[i].EmployeeID;
                    objFormRetail.ItemData.EmployeeCode = objFormRetail.ItemData[i].EmployeeCode;
                    objFormRetail.ItemData.EmployeeName = objFormRetail.ItemData[i].EmployeeName;
                    resumeOperatorFlag = true;
                }

                // A largess line is registered only once, under the first of its IDs that exists
                // in hashPromotionAndPriceArea. Later IDs are ignored.
                if (itemResume.IsLargess && !string.IsNullOrEmpty(itemResume.PreferentialQuomodoIDs))
                {
                    string[] ids = itemResume.PreferentialQuomodoIDs.Split(",".ToCharArray());
                    foreach (string id in ids)
                    {
                        if (itemResume.ItemData.hashPromotionAndPriceArea.ContainsKey(id))
                        {
                            objResumeReceiptItemData.AddALargessPrice(id, itemResume.QuotePrice, itemResume.Quantity, i);
                            break;
                        }
                    }
                }
            }
            // This path ends after promotions, without the stock, counter, side table and refresh
            // steps of the resume path.
            GetSalesPromotion(ReceiptID, objResumeReceiptItemData);
            if (objResumeReceiptItemData.IsAllBackItem)
            {
                ItemData.IsSaleState = false;
            }
            return true;
        }

        /// <summary>
        /// 处理促销活动信息
        /// </summary>
        /// <param name="receiptID"></param>
        /// <param name="objItemData"></param>
        public void GetSalesPromotion(string receiptID, ItemData objItemData)
        {
            // Sorts the bill's stored promotions into four fresh hashtables keyed by gift token or
            // largess ID. Rows of type 0 are gift tokens and any other type is largess. A
            // flotAddMoney above 0 selects the add-money table, so 5 goes to add-money while 0 or
            // -1 goes to no-money.
            DataTable dtSalesPromotion = DiscountData.GetSalesPromotion(receiptID);
            System.Collections.Hashtable objHashPromoAddAreaGift = new System.Collections.Hashtable(); //换购区域，加钱换购券
            System.Collections.Hashtable objHashPromoNoAddAreaGift = new System.Collections.Hashtable(); //换购区域，不加钱换购券

            System.Collections.Hashtable objHashPromoAddAreaLargess = new System.Collections.Hashtable(); //赠送区域，加钱赠送品
            System.Collections.Hashtable objHashPromoNoAddAreaLargess = new System.Collections.Hashtable(); //赠送区域，不加钱赠送品

            int ii;
            for (ii = 0; ii < dtSalesPromotion.Rows.Count; ii++)
            {
                int fintSalesPromotionType = Tools.GetIntColumnValue(dtSalesPromotion.Rows[ii]["fintSalesPromotionType"]); //(0:换购券;1:赠送活动)
                double addMoney = Tools.GetDblColumnValue(dtSalesPromotion.Rows[ii]["flotAddMoney"]); //(正数表示加钱，负数表示不加钱)
                if (fintSalesPromotionType == 0) //换购券
                {
                    ModelGiftToken objModelGiftToken = new ModelGiftToken();
                    objModelGiftToken.SetDataValue(dtSalesPromotion.Rows[ii]);

                    if (addMoney > 0) //加钱换购
                    {
                        // A Hashtable returns null for a missing key, so this check keeps the
                        // first row per ID and stops Add from throwing on a duplicate.
                        if (objHashPromoAddAreaGift[objModelGiftToken.GiftTokenID] == null)
                        {
                            objHashPromoAddAreaGift.Add(objModelGiftToken.GiftTokenID, objModelGiftToken);
                        }
                    }
                    else//不加钱换购
                    {
                        if (objHashPromoNoAddAreaGift[objModelGiftToken.GiftTokenID] == null)
                        {
                            objHashPromoNoAddAreaGift.Add(objModelGiftToken.GiftTokenID, objModelGiftToken);
                        }
                    }
                }
                else//赠送类
                {
                    ModelLargess objModelLargess = new ModelLargess();
                    objModelLargess.SetDataValue(dtSalesPromotion.Rows[ii]);

                    if (addMoney > 0) //加钱赠送
                    {
                        if (objHashPromoAddAreaLargess[objModelLargess.LargessID] == null)
                        {
                            objHashPromoAddAreaLargess.Add(objModelLargess.LargessID, objModelLargess);
                        }
                    }
                    else //不加钱赠送
                    {
                        if (objHashPromoNoAddAreaLargess[objModelLargess.LargessID] == null)
                        {
                            objHashPromoNoAddAreaLargess.Add(objModelLargess.LargessID, objModelLargess);
                        }
                    }
                    // For a selectable largess, if any line already has a largess ID, the ItemData
                    // is marked finished and multi-select. The first such promotion row's
                    // preferential ID fills an empty PromotionPloyDetailID, and the form's
                    // LargessQuantityDt is cleared.
                    if (objModelLargess.IsSelectLargess)
                    {
                        if (objItemData.Select("fchrLargessID is not null").Length > 0)
                        {
                            objItemData.IsFinishedLargess = true;
                            objItemData.IsMutilLargessSelect = true;
                            if (objItemData.PromotionPloyDetailID.Equals(""))
                            {
                                objItemData.PromotionPloyDetailID = dtSalesPromotion.Rows[ii]["fchrPreferentialQuomodoID"].ToString();
                            }
                            objFormRetail.LargessQuantityDt = null;
                        }
                    }
                }
            }
            // The new tables replace any existing ones on the ItemData, so a bill with no
            // promotions leaves all four empty.
            objItemData.HashGiftTokenAddMoney = objHashPromoAddAreaGift;	//换购区域，加钱换购券
            objItemData.HashGiftTokenNoMoney = objHashPromoNoAddAreaGift; //换购区域，不加钱换购券
            objItemData.HashLargessAddMoney = objHashPromoAddAreaLargess;	//赠送区域，加钱赠送品
            objItemData.HashLargessNoMoney = objHashPromoNoAddAreaLargess; //赠送区域，不加钱赠送品
        }

        /// <summary>
        /// 筛选存在的列
        /// </summary>
        /// <param name="objResumeData"></param>
        /// <param name="objItem"></param>
        /// <returns></returns>
        private void FiltrateColumn(ref DataTable objResumeData, ItemData objItem)
        {
            string columnName = "";
            bool isContinue = false;
            // Iterates a copy, so columns can be removed from the passed table without shifting
            // the index being walked. Names match ignoring case: with ItemData holding FCHRITEMID,
            // fchrItemID is kept, while any column ItemData lacks is removed. The passed table is
            // changed in place.
            DataTable resumeItemData = objResumeData.Copy();

            for (int k = 0; k < resumeItemData.Columns.Count; k++)
            {
                columnName = resumeItemData.Columns[k].ColumnName;
                isContinue = false;
                for (int m = 0; m < objItem.Columns.Count; m++)
                {
                    if (columnName.ToUpper().Equals(objItem.Columns[m].ColumnName.ToUpper()))
                    {
                        isContinue = true;
                        break;
                    }
                }
                if (!isContinue)
                {
                    objResumeData.Columns.Remove(columnName);
                }
            }
        }

        /// <summary>
        /// 处理解挂单后的数据
        /// </summary>
        /// <param name="objItem"></param>
        private void SetResumeData(ModelItem objItem, string fchrVIPCardTypeID)
        {
            //为以前的挂单时补足Free、ItemCDef、Year、Quarter的值
            //如果数据集中的记录数为1的话不需要补足模型中的属性,因为数据初始化时已经赋上值,此记录是空记录	
            if (objItem.ItemData.Rows.Count.Equals(1))
            {
                return;
            }

            // Each of the 16 ItemCDef columns and 10 free columns whose value prints as empty is
            // set to an empty string. This turns DBNull into '', because DBNull prints as empty.
            int k = 0;
            for (; k < 16; k++)
            {
                if (objItem.ItemRow["fchrItemCDef" + (k + 1).ToString()].ToString().Equals(""))
                {
                    objItem.ItemRow["fchrItemCDef" + (k + 1).ToString()] = "";
                }
            }

            for (k = 0; k < 10; k++)
            {
                if (objItem.ItemRow["fchrfree" + (k + 1).ToString()].ToString().Equals(""))
                {
                    objItem.ItemRow["fchrfree" + (k + 1).ToString()] = "";
                }
            }

            if (objItem.Quarter == "")
            {
                objItem.Quarter = "";
            }
            if (objItem.Year == "")
            {
                objItem.Year = "";
            }

            // A line with no promotion price uses its discounted unit price instead.
            if (objItem.SalesPromotionPrice == 0)
            {
                objItem.SalesPromotionPrice = objItem.DisUnitPrice;
            }

            // The receivable is quantity times quote price, e.g. 3 × 20 = 60. Every rate below
            // divides by it, and each one guards against a zero receivable.
            objItem.AccountReceivable = objItem.Quantity * objItem.QuotePrice;
            // Each processed line gets a new GUID. A promotion line replaces it further down.
            objItem.GUID = System.Guid.NewGuid().ToString();

            //产品日期转化为日期格式
            objItem.ProduceDate = objItem.ProduceDate.Split("".ToCharArray())[0];

            //对卡类折扣和会员折扣进行设置
            if (objItem.DiscountCardMoney > 0)
            {
                // Splitting on an empty separator array splits on white space, so the produce date
                // above keeps only the text before its first space. A positive card discount gives
                // a card rate from ItemData.Mod of the remaining and full receivable, times 100; a
                // zero receivable gives rate 0.
                if (objItem.AccountReceivable != 0)
                {
                    objItem.DiscountCardRate = (ItemData.Mod(objItem.AccountReceivable - objItem.DiscountCardMoney, objItem.AccountReceivable) * 100);
                }
                else
                {
                    objItem.DiscountCardRate = 0;
                }
                objItem.IsDiscountCard = true;
            }
            else
            {
                // With no card discount, the rate is 100 and the card flag is off.
                objItem.DiscountCardRate = 100;
                objItem.IsDiscountCard = false;
            }

            //解挂单时数量为负的商品不参加现场折扣
            if (objItem.SceneDiscountRate < 100
                && objItem.SceneDiscountRate > 0)
            {
                // A scene rate strictly between 0 and 100 marks only lines with positive quantity,
                // and turns the scene discount node on. For a line with zero or negative quantity,
                // the stored rate and money are left unchanged.
                if (objItem.Quantity > 0)
                {
                    objItem.IsSceneDiscount = true;
                    objFormRetail.ModelDisInfo.SetDisNodeAttributeValue(@"现场折扣", "折扣状态", "True");
                }
            }
            else
            {
                // A scene rate of 0, 100 or outside that range resets the scene discount to rate
                // 100 with no money.
                objItem.IsSceneDiscount = false;
                objItem.SceneDiscountMoney = 0;
                objItem.SceneDiscountRate = 100;
            }
            // VIP values are set only when a card type was found. With positive VIP money the rate
            // is the share left, e.g. a receivable of 60 and money of 6 give 90.
            if (!string.IsNullOrEmpty(fchrVIPCardTypeID))
            {
                if (objItem.ModelVIP.VipDiscountMoney > 0)
                {
                    if (objItem.AccountReceivable != 0)
                    {
                        objItem.ModelVIP.VipDiscountRate = ((objItem.AccountReceivable - objItem.ModelVIP.VipDiscountMoney) / objItem.AccountReceivable) * 100;    //解决重整情况下，会员卡折扣取整的问题 
                    }
                    else
                    {
                        objItem.ModelVIP.VipDiscountRate = 0;
                    }
                    objItem.ModelVIP.VipDiscountLevelID = fchrVIPCardTypeID;
                    objItem.ModelVIP.IsVIP = true;
                }
                else//过服装店商品解挂单后金额折扣无法计算
                {
                    // Without VIP money, a false promotion discount state forces the rate to 100.
                    // A rate that is still not 100 is recomputed from the VIP money, and the line
                    // is marked VIP with the card type.
                    bool isVipDiscountRateExisted = Tools.GetBoolColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
                    if (isVipDiscountRateExisted == false)
                    {
                        objItem.ModelVIP.VipDiscountRate = 100;
                    }
                    if (objItem.ModelVIP.VipDiscountRate != 100)
                    {
                        if (objItem.AccountReceivable != 0)
                        {
                            objItem.ModelVIP.VipDiscountRate = ((objItem.AccountReceivable - objItem.ModelVIP.VipDiscountMoney) / objItem.AccountReceivable) * 100;    //解决重整情况下，会员卡折扣取整的问题
                        }
                        objItem.ModelVIP.VipDiscountLevelID = fchrVIPCardTypeID;
                        objItem.ModelVIP.IsVIP = true;
                    }
                }
            }

            // The combined card-type figures add card money and VIP money. A receivable of 60 with
            // card 3 and VIP 6 gives 9 and a rate of 85.
            objItem.CardTypeDisMoney = objItem.DiscountCardMoney + objItem.ModelVIP.VipDiscountMoney;
            if (objItem.AccountReceivable != 0)
            {
                objItem.CardTypeDisRate = ((objItem.AccountReceivable - objItem.CardTypeDisMoney) / objItem.AccountReceivable) * 100;
            }
            else
            {
                objItem.CardTypeDisRate = 0;
            }
            // A promotion line whose present type is empty or below 7 is marked as a promotion and
            // gets a GUID with the 'ZXZH+' prefix in place of the plain one above. It also sets
            // isPromotionflag.
            if (!objItem.SalesPromotionID.Equals(""))
            {
                if (objItem.ItemRow["ftinPresentType"].ToString().Equals("") ||
                    Convert.ToDouble(objItem.ItemRow["ftinPresentType"]) < 7)
                {
                    objItem.IsSalesPromotion = true;
                    objItem.GUID = "ZXZH+" + System.Guid.NewGuid().ToString();
                    isPromotionflag = true;
                }
            }

            if (objItem.LargessType > 0)
            {
                objItem.IsSalesPromotion = true;
            }
            if (!objItem.PromotionGroupId.Equals(""))
            {
                objFormRetail.ModelDisInfo.SetDisNodeAttributeValue(@"促销组合", "折扣状态", "True");
            }
            // Price modifiability and the discount, VIP and otc flags are written to the row as
            // yes/no text. Each flag's boolean is read before its cell is overwritten.
            if (CommonOperator.ItemPriceCanBeModify(objItem.ItemID))
            {
                objItem.ItemRow["PriceCanBeModify"] = "是";
            }
            else
            {
                objItem.ItemRow["PriceCanBeModify"] = "否";
            }
            if (Tools.GetBoolColumnValue(objItem.ItemRow["fbitDiscount"]))
            {
                objItem.ItemRow["fbitDiscount"] = "是";
            }
            else
            {
                objItem.ItemRow["fbitDiscount"] = "否";
            }

            if (Tools.GetBoolColumnValue(objItem.ItemRow["fbitVIP"]))
            {
                objItem.ItemRow["fbitVIP"] = "是";
            }
            else
            {
                objItem.ItemRow["fbitVIP"] = "否";
            }

            if (Tools.GetBoolColumnValue(objItem.ItemRow["fbitotc"]))
            {
                objItem.ItemRow["fbitotc"] = "是";
            }
            else
            {
                objItem.ItemRow["fbitotc"] = "否";
            }

            // The stock is read by the line's own row index, now that its row exists in ItemData.
            objItem.StocksQuantity = objItem.ItemData.RowsStocks(objItem.RowIndex);
        }

        /// <summary>
        /// 处理促销活动信息
        /// </summary>
        /// <param name="objItem"></param>
        private void SetSalesPromotion(ModelItem objItem)
        {
            // Same promotion marking as in SetResumeData, but without the present type check and
            // without setting isPromotionflag.
            if (!objItem.SalesPromotionID.Equals(""))
            {
                objItem.IsSalesPromotion = true;
                objItem.GUID = "ZXZH+" + System.Guid.NewGuid().ToString();
            }

            if (objItem.LargessType > 0)
            {
                objItem.IsSalesPromotion = true;
            }
        }
        private void GetItemStocks(ItemData itemData)
        {
            // Runs only when both ShowBatchProductDate and ProductManageType are on, and only for
            // lines that have both an item ID and a batch code. Each such line gets one query.
            if (Tools.GetBoolSysPara("ShowBatchProductDate") && Tools.GetBoolSysPara("ProductManageType"))
            {
                for (int i = 0; i < itemData.Rows.Count; i++)
                {
                    if (!itemData.Rows[i]["fchritemid"].ToString().Equals("") && !itemData.Rows[i]["fchrBatchCode"].ToString().Equals(""))
                    {
                        //取得货位批次库存
                        StringBuilder strSql = new StringBuilder();
                        strSql.Append("SELECT *,dbo.GetItemIDUseQuantity(viewItemStocks.fchrItemID,viewItemStocks.fchrPosID,viewItemStocks.fchrBatchCode,viewItemStocks.flotQuantity) AS flotUseQuantity");
                        strSql.Append(" FROM viewItemStocks WHERE (((((select ISNull(fchrValue,1) from Setting where fchrCode='IsCheckItemStocks') =0 and flotQuantity>0)Or (select ISNULL(fchrValue,0)");
                        strSql.Append(" from Setting where fchrCode='IsCheckItemStocks') =1) AND ftinItemModel='1' AND fbitNoUsed='0')) AND (fchrItemID='{0}' AND  ISNULL(fchrBatchCode,'') !='' ) ");
                        // The fixed text is formatted with the item ID before any value-bearing
                        // filters are appended, so braces in later values cannot be read as format
                        // placeholders.
                        strSql = new StringBuilder(string.Format(strSql.ToString(), EscapeSqlValue(itemData.Rows[i]["fchritemid"].ToString())));
                        // Free attributes 1 to 8 filter the stock only when the line's matching
                        // fbitfree flag is true.
                        for (int j = 1; j <= 8; j++)
                        {
                            if (Convert.ToBoolean(itemData.Rows[i]["fbitfree" + j.ToString()]))
                            {
                                strSql.Append(string.Format(" and fchrFree{0}='{1}'", j.ToString(), EscapeSqlValue(itemData.Rows[i]["fchrfree" + j.ToString()].ToString())));
                            }
                        }
                        if (itemData.Rows[i]["fdtmProduceDate"].ToString().Equals(""))
                        {
                            strSql.Append(string.Format(" and fchrBatchCode='{0}' and fdtmProduceDate=null", EscapeSqlValue(itemData.Rows[i]["fchrBatchCode"].ToString())));
                        }
                        else
                        {
                            // A non-empty produce date is rewritten in the row in the system date
                            // format, and that same text is used in the filter.
                            itemData.Rows[i]["fdtmProduceDate"] = Convert.ToDateTime(itemData.Rows[i]["fdtmProduceDate"]).ToString(SysPara.FormatDate());
                            strSql.Append(string.Format(" and fchrBatchCode='{0}' and fdtmProduceDate='{1}'", EscapeSqlValue(itemData.Rows[i]["fchrBatchCode"].ToString()), Convert.ToDateTime(itemData.Rows[i]["fdtmProduceDate"]).ToString(SysPara.FormatDate())));
                        }
                        //存在负库存相关的则优先处理
                        strSql.Append(" ORDER BY fintIsNegative ,IsNull(fdtmProduceDate,'4444-04-04'),fchrBatchCode,fchrPosCode, flotQuantity DESC ");
                        // The order sorts on fintIsNegative first and uses a fixed placeholder for
                        // a missing produce date. The first row's quantity becomes the line's
                        // stock; with no rows, the stock stays unchanged.
                        DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql.ToString());

                        if (dt.Rows.Count > 0)
                        {
                            itemData.Rows[i]["flotStocksQuantity"] = Tools.GetDblColumnValue(dt.Rows[0]["flotQuantity"]);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 挂单解挂时取最新储值卡的金额
        /// </summary>
        /// <param name="dtSavingCard"></param>
        /// <returns></returns>
        private bool OnLineUpdateCardAmount(ref DataTable dtSavingCard, ref string errorString)
        {
            DataTable dtOnlineSavingCard = null;
            errorString = "";
            // A null or empty table returns true untouched. Otherwise the two columns are added if
            // absent, and all cards are queried online by fchrSCNO in one call.
            if (dtSavingCard != null && dtSavingCard.Rows.Count > 0)
            {
                if (!dtSavingCard.Columns.Contains("flotAmount"))
                {
                    dtSavingCard.Columns.Add("flotAmount", typeof(System.Double));
                }
                if (!dtSavingCard.Columns.Contains("fchrErrorInfo"))
                {
                    dtSavingCard.Columns.Add("fchrErrorInfo", typeof(string));
                }
                dtOnlineSavingCard = CardOnLineHelper.MulCardQuery(dtSavingCard, "fchrSCNO", ref errorString);
                // Any error text from the query fails the refresh. An empty result fails with its
                // own message.
                if (errorString != "")
                {
                    return false;
                }
                if (dtOnlineSavingCard == null || dtOnlineSavingCard.Rows.Count <= 0)
                {
                    errorString = "解挂单据时，在线取卡信息出错！";
                    return false;
                }
                DataRow[] dr;
                // Each online row's amount is copied to every local row whose fchrSCNO equals its
                // fchrStoredCardCode. For example, an online code with amount 50 sets 50 on all
                // local rows with that code. Local rows with no match keep their amount.
                foreach (DataRow row in dtOnlineSavingCard.Rows)
                {
                    dr = dtSavingCard.Select("fchrSCNO='" + row["fchrStoredCardCode"] + "'");
                    foreach (DataRow row1 in dr)
                    {
                        row1["flotAmount"] = Tools.GetDblColumnValue(row["flotAmount"]);
                    }
                }
                // AcceptChanges marks the filled rows as unchanged, so the amounts do not show up
                // as pending edits.
                dtSavingCard.AcceptChanges();
            }
            return true;
        }
    }
}
