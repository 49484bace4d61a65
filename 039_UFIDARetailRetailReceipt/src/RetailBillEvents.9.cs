/*
 * Imports the ticked rows of an existing retail receipt from a list dialog into the retail entry
 * form. The method is driven by a grid event. It first rejects an empty or invalid selection and
 * fetches stored-value card data online for every checked row. It then copies header fields from
 * the first checked row into the form's model. Each selected row becomes a new line with a fresh
 * detail ID, and its serial numbers, ingredients, electronic gift tokens, stored-value cards and
 * gift tokens are attached as child tables of the DataSet that holds the line table, re-keyed from
 * the original detail ID to the new one. The VIP is then resolved locally or online, the discount
 * model resumes the receipt, and the list closes with OK; any exception is only logged.
 */
using System;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Common;
using System.Windows.Forms;
using System.Xml;
using System.Data;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class RetailBillEvents
    {
        /// <summary>
        /// 导入零售单的时候调用表头和明细
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ExportDetails(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            // Every failure inside this block, including a missing template file or a failed cast,
            // ends in the catch at the bottom, which only logs it; lines already inserted into the
            // retail form stay there and the list dialog stays open.
            try
            {
                // One SQL string variable is reused for every query below, and each ID embedded in
                // a literal has its single quotes doubled first.
                string strSQL = "";

                string strTemplateName = "单据_零售单";
                // The template path is the DataPath system parameter followed by \xml\Receipt\ and
                // the template name with an .xml suffix; its item-fill node is passed to
                // InsertByRowRefer for every imported line.
                string strTemplateFile
                = string.Format(@"{0}\xml\Receipt\{1}.xml",
                        Tools.GetStringSysPara("DataPath"), strTemplateName);
                var doc = new XmlDocument(); //创建一个XML
                doc.Load(strTemplateFile); //打开
                //根据节点的名称来进行查找节点 
                XmlNode itemProcessNode = doc.SelectSingleNode("Root/录入区/商品填充事件"); //读取出节点    
                // The sender must be a control on a frmList whose SourceForm is the FormRetail
                // being filled and whose list grid is an ExPageGrid; each as-cast yields null on a
                // mismatch, and the following member access then throws into the catch.
                Control control = sender as Control;
                frmList list = control.FindForm() as frmList;
                FormRetail formRetail = list.SourceForm as FormRetail;
                ExPageGrid pageGrid = list.Init.ListGrid as ExPageGrid;
                ExUltraGrid gridListData = pageGrid.DataGrid;
                // The grid's checked-row table drives the whole import: header fields come from
                // its first row, and every row whose select column is true becomes one line.
                DataTable dtCheckDatas = gridListData.dtCheckDatas;
                // Starts as null and collects the stored-value card rows of all checked rows
                // during the online-update loop; later it is attached as the DTSavingCardNO table.
                DataTable dtSavingCardRef = null; //储值卡信息
                // Name of the boolean column that marks a row as selected; it is read once per row
                // in the line loop.
                string strSelectColumn = ApplicationConstraints.SelectColumnName;
                #region 导入零售单
                #region 验证单据
                // With no checked rows the user is warned, and the method returns before the
                // retail form is touched.
                if (dtCheckDatas == null || dtCheckDatas.Rows.Count <= 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0182);
                    return;
                }

                // This validator and the three after it receive the first table of the grid's
                // whole data source, not only the checked rows; any false result stops the import
                // with its own warning.
                if (ValidateRetailForPromotion((gridListData.DataSource as System.Data.DataSet).Tables[0]) == false)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0183);
                    return;
                }
                // Stops the import when the change-number check on the grid data fails.
                if (ValidateRetailForChangeNo((gridListData.DataSource as System.Data.DataSet).Tables[0]) == false)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0378);
                    return;
                }

                // ValidateRetailForWXPay reports through the ref flag; the flag is copied onto the
                // form only on the failing branch, just before the warning.
                bool isWXPayBack = false;
                if (ValidateRetailForWXPay((gridListData.DataSource as System.Data.DataSet).Tables[0], ref isWXPayBack) == false)
                {
                    formRetail.IsWXPayBack = isWXPayBack;
                    // The warning says that a receipt paid by WeChat Pay or Alipay can only be
                    // returned in full, so every item row must be ticked.
                    RetailMessageBox.ShowWarning("使用了微信支付或支付宝支付的零售单必须整单全部退货，请勾选全部商品行");
                    return;
                }
                bool isGiftTokenPayBack = false;
                // Same whole-receipt rule for receipts settled with gift tokens: a false result
                // warns and returns before any line is imported.
                if (ValidateRetailForGiftToken((gridListData.DataSource as System.Data.DataSet).Tables[0], ref isGiftTokenPayBack) == false)
                {
                    formRetail.IsWXPayBack = isWXPayBack;
                    RetailMessageBox.ShowWarning("使用了礼券结算的零售单必须整单全部退货，请勾选全部商品行");
                    return;
                }
                #endregion

                #region 储值卡相关进行脱机的在线更新，返回部分成功的储值卡的信息
                // All card checks run before any line is inserted, so a card error aborts the
                // import with the form still unchanged.
                if (dtCheckDatas != null && dtCheckDatas.Rows.Count > 0)
                {
                    for (int r = 0; r < dtCheckDatas.Rows.Count; r++)
                    {
                        DataTable dtCheckResult = new DataTable();
                        // For each checked row this selects the card numbers on the original
                        // detail that no earlier detail pointing back to it through
                        // fchrCoRetailDetailID has already used. It adds a blank fchrErrorInfo
                        // column and a 0.0 flotAmount column for the online update to fill.
                        strSQL = string.Format(@"SELECT * ,'' as fchrErrorInfo, 0.0 as flotAmount FROM ReceiptSavingCardNO WITH(NOLOCK) WHERE  fchrReceiptDetailID = '{0}' AND fchrReceiptID = '{1}' AND fchrSCNO NOT IN( SELECT fchrSCNO FROM ReceiptSavingCardNO rsn WHERE rsn.fchrReceiptDetailID IN(SELECT fchrRetailVouchDetailID FROM RetailVouchDetail rvd WHERE rvd.fchrCoRetailDetailID='{0}'))", dtCheckDatas.Rows[r]["fchrCoRetailDetailID"].ToString().Replace("'", "''"), dtCheckDatas.Rows[r]["fchrRetailVouchID"].ToString().Replace("'", "''"));
                        dtCheckResult = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                        if (dtCheckResult != null && dtCheckResult.Rows.Count > 0)
                        {
                            string errorInfo = "";
                            bool isCheckResult = true;
                            // OnLineUpdateCardAmount gets the row and the result table by ref and
                            // fills them. A false result or any non-empty errorInfo aborts the
                            // whole import: errorInfo is shown when present, otherwise a generic
                            // message asks the user to fix the row.
                            isCheckResult = OnLineUpdateCardAmount(dtCheckDatas.Rows[r], ref dtCheckResult, ref errorInfo);
                            if (isCheckResult == false || errorInfo != "")
                            {
                                if (errorInfo != "")
                                {
                                    RetailMessageBox.ShowWarning(errorInfo);
                                    return;
                                }
                                else
                                {
                                    RetailMessageBox.ShowWarning("储值卡在线取卡信息时，出现错误，请点相应行进行修改！");
                                    return;
                                }
                            }
                            else
                            {
                                // The first successful result is copied to become the accumulator,
                                // and later results are merged into it, so it ends up holding card
                                // rows for every checked row that had any.
                                if (dtSavingCardRef == null)
                                {
                                    dtSavingCardRef = dtCheckResult.Copy();
                                }
                                else
                                {
                                    dtSavingCardRef.Merge(dtCheckResult.Copy());
                                }
                            }
                        }
                    }
                }
                #endregion
                #endregion
                #region 获取表头

                // Header values are read only from row 0 of the checked table, whether or not that
                // row's select column is set.
                if (dtCheckDatas != null && dtCheckDatas.Rows.Count > 0)
                {
                    formRetail.ModelRetailVouch.ChangeNo = dtCheckDatas.Rows[0]["fchrChangeNo"].ToString();
                    formRetail.ModelRetailVouch.ChangeNoItemID = dtCheckDatas.Rows[0]["fchrChangeNoItemID"].ToString();
                    // IsChangeNo is set to 1 only when a change number is present; otherwise it
                    // keeps whatever value the model already had.
                    if (!string.IsNullOrEmpty(formRetail.ModelRetailVouch.ChangeNo))
                    {
                        formRetail.ModelRetailVouch.IsChangeNo = 1;
                    }
                    formRetail.ModelRetailVouch.vipConsumerID = dtCheckDatas.Rows[0]["fchrVipConsumerID"].ToString();
                    formRetail.ModelRetailVouch.vipConsumerID = dtCheckDatas.Rows[0]["fchrVipConsumerID"].ToString();
                    formRetail.ModelRetailVouch.VIPCardClassID = dtCheckDatas.Rows[0]["fchrVIPCardClassID"].ToString();
                    formRetail.ModelRetailVouch.VipCardCode = dtCheckDatas.Rows[0]["VIP卡号"].ToString();
                    // CoRetailVouchID links the new document to the source receipt and is the key
                    // used below to load that receipt's ingredient rows.
                    formRetail.ModelRetailVouch.CoRetailVouchID = dtCheckDatas.Rows[0]["fchrRetailVouchID"].ToString();
                    formRetail.ModelRetailVouch.PointBalance = Tools.GetDblColumnValue(dtCheckDatas.Rows[0]["flotPointBalance"].ToString());
                    formRetail.ModelRetailVouch.YLStoredCardCode = dtCheckDatas.Rows[0]["fchrYLStoredCardCode"].ToString();
                    // Sale type ID and code are copied only when the InputSaleType system
                    // parameter is on.
                    if (Tools.GetBoolSysPara("InputSaleType"))
                    {
                        formRetail.ModelRetailVouch.strReferSaleTypeID = dtCheckDatas.Rows[0]["fchrSaleTypeID"].ToString();
                        formRetail.ModelRetailVouch.strReferSaleTypeCode = dtCheckDatas.Rows[0]["fchrSaleTypeCode"].ToString();
                    }

                    formRetail.ModelRetailVouch.OpenID = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrOpenID"].ToString());
                    formRetail.ModelRetailVouch.WechatID = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fintWechatID"].ToString());



                    // When the source receipt has a credit customer ID, its record is loaded into
                    // a new OweCustomer; if no row matches, the model's oweCustomer is left as it
                    // was.
                    string oweCustomerID = dtCheckDatas.Rows[0]["fchrOweCustID"].ToString();
                    if (!string.IsNullOrEmpty(oweCustomerID))
                    {
                        strSQL = "SELECT fchrOCTID,fchrOweCust,fchrOweCustName,fchrOweCustID,fbitControl FROM OweCustomer WITH(NOLOCK) WHERE fchrOweCustID='" + oweCustomerID.Replace("'", "''") + "'";
                        DataTable dtOweCustomer = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                        if (dtOweCustomer != null && dtOweCustomer.Rows.Count > 0)
                        {
                            formRetail.ModelRetailVouch.oweCustomer = new UFIDA.Retail.Business.Common.OweCustomer();
                            formRetail.ModelRetailVouch.oweCustomer.OweCustID = oweCustomerID;
                            formRetail.ModelRetailVouch.oweCustomer.OCTID = dtOweCustomer.Rows[0]["fchrOCTID"].ToString();
                            formRetail.ModelRetailVouch.oweCustomer.OCTCode = dtOweCustomer.Rows[0]["fchrOweCust"].ToString();
                            formRetail.ModelRetailVouch.oweCustomer.OCTName = dtOweCustomer.Rows[0]["fchrOweCustName"].ToString();
                            formRetail.ModelRetailVouch.oweCustomer.IsControl = Tools.GetBoolColumnValue(dtOweCustomer.Rows[0]["fbitControl"]);
                        }
                    }
                    #region ufDIs160
                    // The user-defined header fields are copied through typed helpers; the two
                    // dates, UH4 and UH6, are assigned only when their text is non-empty, so an
                    // empty source keeps the model's existing date.
                    formRetail.ModelRetailVouch.UH1 = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrUH1"]);
                    formRetail.ModelRetailVouch.UH2 = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrUH2"]);
                    formRetail.ModelRetailVouch.UH3 = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrUH3"]);
                    if (Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fdtmUH4"]).Length > 0)
                    {
                        formRetail.ModelRetailVouch.UH4 = Tools.GetDateTime(Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fdtmUH4"]));
                    }
                    formRetail.ModelRetailVouch.UH5 = Tools.GetIntColumnValue(dtCheckDatas.Rows[0]["fintUH5"]);
                    if (Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fdtmUH6"]).Length > 0)
                    {
                        formRetail.ModelRetailVouch.UH6 = Tools.GetDateTime(Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fdtmUH6"]));
                    }
                    formRetail.ModelRetailVouch.UH7 = Tools.GetDblColumnValue(dtCheckDatas.Rows[0]["flotUH7"]);
                    formRetail.ModelRetailVouch.UH8 = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrUH8"]);
                    formRetail.ModelRetailVouch.UH9 = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrUH9"]);
                    formRetail.ModelRetailVouch.UH10 = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrUH10"]);
                    formRetail.ModelRetailVouch.UH11 = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrUH11"]);
                    formRetail.ModelRetailVouch.UH12 = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrUH12"]);
                    formRetail.ModelRetailVouch.UH13 = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrUH13"]);
                    formRetail.ModelRetailVouch.UH14 = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrUH14"]);
                    formRetail.ModelRetailVouch.UH15 = Tools.GetIntColumnValue(dtCheckDatas.Rows[0]["fintUH15"]);
                    formRetail.ModelRetailVouch.UH16 = Tools.GetDblColumnValue(dtCheckDatas.Rows[0]["flotUH16"]);
                    #endregion
                    // Delivery address and contact person are copied as strings through the same
                    // helper.
                    formRetail.ModelRetailVouch.DELIVERADD = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrdeliveradd"]);
                    formRetail.ModelRetailVouch.CUSPERSON = Tools.GetStringColumnValue(dtCheckDatas.Rows[0]["fchrcusperson"]); ;
                }
                #endregion

                #region 获取行
                if (dtCheckDatas != null && dtCheckDatas.Rows.Count > 0)
                {
                    DataTable dt = null;
                    DataTable dtMix = null;
                    DataRow drNew = null;
                    DataRow[] drSerialno = null;
                    DataRow[] drMix = null;
                    DataRow drMix2 = null;
                    DataRow[] drNews = null;
                    DataTable dtSerialNo = null;
                    // Loads every ingredient row of the source receipt once, before the line loop,
                    // each with a fresh NEWID as its key so the copies do not reuse the source
                    // keys.
                    strSQL = string.Format(@"SELECT NEWID() AS fchrRetailVouchIngredientID, fchrRetailVouchID, fchrRVDetailParentID, fchrRetailVouchDetailID, fchrIngredientName, flotQuantity, flotPrice FROM RetailVouchIngredient WITH(NOLOCK) WHERE fchrRetailVouchID = '{0}'", (formRetail.ModelRetailVouch.CoRetailVouchID ?? "").Replace("'", "''"));
                    dtMix = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);

                    // The line table must belong to a DataSet so the child tables can sit beside
                    // it; if it has none, a new ItemDataDS is created holding it. The same guard
                    // is repeated before each child table is added below.
                    if ((formRetail.ItemData as DataTable).DataSet == null)
                    {
                        formRetail.ItemDataDS = new DataSet();
                        formRetail.ItemDataDS.Tables.Add((formRetail.ItemData as DataTable));

                    }
                    // If a RetailVouchIngredient table already exists, the new rows are appended
                    // to it by value and dtMix is pointed at that shared table, so the lookups
                    // below see both the older rows and the new ones.
                    dtMix.TableName = "RetailVouchIngredient";
                    if (!(formRetail.ItemData as DataTable).DataSet.Tables.Contains("RetailVouchIngredient"))
                    {
                        (formRetail.ItemData as DataTable).DataSet.Tables.Add(dtMix);
                    }
                    else
                    {
                        // Rows are copied through ItemArray because a DataRow cannot be added to a
                        // second table directly.
                        for (int j = 0; j < dtMix.Rows.Count; j++)
                        {
                            (formRetail.ItemData as DataTable).DataSet.Tables["RetailVouchIngredient"].Rows.Add(dtMix.Rows[j].ItemArray);
                        }
                        dtMix = ((formRetail.ItemData as DataTable).DataSet.Tables["RetailVouchIngredient"]);
                    }
                    // Walks every checked row, but only rows whose select column is true are
                    // imported.
                    for (int i = 0; i < dtCheckDatas.Rows.Count; i++)
                    {
                        // Moving to the last row before each import makes CurrentRow.Index the
                        // position where the new line is written.
                        formRetail.myGridView.SelectLastRow(); //选中最后一行
                        bool isSelect = Tools.GetBoolColumnValue(dtCheckDatas.Rows[i][strSelectColumn]);
                        #region 导入选中行
                        if (isSelect == true)
                        {
                            #region 插入行数据
                            // rowIndex addresses this line in the line table for every step that
                            // follows in this iteration.
                            int rowIndex = formRetail.myGridView.CurrentRow.Index;
                            // The source row's id is written into fchrCoRetailDetailID, and every
                            // lookup below uses this value as the original detail ID.
                            dtCheckDatas.Rows[i]["fchrCoRetailDetailID"] = dtCheckDatas.Rows[i]["id"];//回写零售明细ID
                            // InsertByRowRefer fills the line at rowIndex from the source row
                            // using the template node; present type and a new detail GUID are then
                            // set directly, and the GUID is what the child rows are re-keyed to.
                            formRetail.ItemData.InsertByRowRefer(rowIndex, dtCheckDatas.Rows[i], itemProcessNode);
                            (formRetail.ItemData as DataTable).Rows[rowIndex]["ftinPresentType"] = dtCheckDatas.Rows[i]["ftinPresentType"];
                            //退货单每行生成一个新明细id，用于序列号赠券储值卡回写明细关系
                            (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();

                            // DoneBack receives one row per imported line, holding its GUID,
                            // quantity and item ID.
                            drNew = formRetail.DoneBack.NewRow();
                            drNew["GUID"] = (formRetail.ItemData as DataTable).Rows[rowIndex]["GUID"];
                            drNew["Quantity"] = (formRetail.ItemData as DataTable).Rows[rowIndex]["flotQuantity"];
                            drNew["ItemID"] = (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrItemID"];
                            formRetail.DoneBack.Rows.Add(drNew);
                            #endregion
                            #region 获取序列号信息
                            dt = new DataTable();
                            // Fetches the serial numbers of the original detail that no earlier
                            // detail referring back to it has used; matches are added to, or
                            // merged into, the shared DTSerialNo table.
                            strSQL = string.Format(@"SELECT * ,'' as fchrErrorInfo FROM RetailSerialNo WITH(NOLOCK) WHERE fchrReceiptDetailID = '{0}' AND fchrSN NOT IN( SELECT fchrSN FROM RetailSerialNO rsn WHERE rsn.fchrReceiptDetailID IN(SELECT fchrretailvouchDetailID FROM RetailVouchDetail rvd WHERE rvd.fchrCoRetailDetailID='{0}'))", dtCheckDatas.Rows[i]["fchrCoRetailDetailID"].ToString().Replace("'", "''"));
                            dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                            if (dt != null && dt.Rows.Count > 0)
                            {
                                if ((formRetail.ItemData as DataTable).DataSet == null)
                                {
                                    formRetail.ItemDataDS = new DataSet();
                                    formRetail.ItemDataDS.Tables.Add((formRetail.ItemData as DataTable));

                                }
                                dt.TableName = "DTSerialNo";
                                if (!(formRetail.ItemData as DataTable).DataSet.Tables.Contains("DTSerialNo"))
                                {
                                    (formRetail.ItemData as DataTable).DataSet.Tables.Add(dt);
                                }
                                else
                                {
                                    (formRetail.ItemData as DataTable).DataSet.Tables["DTSerialNo"].Merge(dt);
                                }
                            }
                            DataTable dtSerial = (formRetail.ItemData as DataTable).DataSet.Tables["DTSerialNo"];
                            if (dtSerial != null)
                            {
                                // Matching serials, sorted by fchrSN, are joined with commas into
                                // fchrSerialNo; for example, A1, A2 and A3 give "A1,A2,A3", and
                                // with no match the field becomes an empty string.
                                drSerialno = dtSerial.Select("fchrReceiptDetailID='" + dtCheckDatas.Rows[i]["fchrCoRetailDetailID"].ToString() + "'", "fchrSN");
                                string strSerialnoTemp = "";
                                for (int k = 0; k < drSerialno.Length; k++)
                                {
                                    if (strSerialnoTemp.Equals(""))
                                    {
                                        strSerialnoTemp += drSerialno[k]["fchrSN"].ToString();
                                    }
                                    else
                                    {
                                        strSerialnoTemp = strSerialnoTemp + "," + drSerialno[k]["fchrSN"].ToString();
                                    }
                                }
                                (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrSerialNo"] = strSerialnoTemp;
                            }

                            // Re-keying must follow the join above: once each matching serial row
                            // takes the new line's detail ID, it no longer matches the original
                            // detail ID.
                            if ((formRetail.ItemData as DataTable).DataSet != null && (formRetail.ItemData as DataTable).DataSet.Tables["DTSerialNo"] != null && (formRetail.ItemData as DataTable).DataSet.Tables["DTSerialNo"].Rows.Count > 0)
                            {

                                drSerialno = (formRetail.ItemData as DataTable).DataSet.Tables["DTSerialNo"].Select("fchrReceiptDetailID='" + (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrCoRetailDetailID"] + "'");
                                if (drSerialno != null)
                                {
                                    for (int j = 0; j < drSerialno.Length; j++)
                                    {
                                        drSerialno[j]["fchrReceiptDetailID"] = (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrRetailVouchDetailID"];
                                    }
                                }
                            }
                            #endregion
                            #region 获取配料套件信息
                            // Zero-priced ingredient rows whose parent is the original detail are
                            // appended to the item name; for example, Tea with Sugar and Ice
                            // becomes "Tea(Sugar;Ice)".
                            if (dtMix != null && dtMix.Rows.Count > 0)
                            {
                                DataRow rowy;
                                rowy = (formRetail.ItemData as DataTable).Rows[rowIndex];
                                drMix = dtMix.Select("flotPrice=0 and fchrRVDetailParentID='" + Tools.GetStringColumnValue(rowy["fchrCoRetailDetailID"]) + "'");
                                // A name ending in ")" is first cut at its first "(", so a suffix
                                // from an earlier pass is not added twice; for example, "Tea(Ice)"
                                // becomes "Tea".
                                if (Tools.GetStringColumnValue(rowy["fchrItemName"]).EndsWith(")"))
                                {
                                    rowy["fchrItemName"] = Tools.GetStringColumnValue(rowy["fchrItemName"]).Split(new char[] { '(' }, StringSplitOptions.RemoveEmptyEntries)[0];
                                }
                                if (drMix != null && drMix.Length > 0)
                                {
                                    rowy["fchrItemName"] = Tools.GetStringColumnValue(rowy["fchrItemName"]) + "(";
                                    for (int k = 0; k < drMix.Length; k++)
                                    {
                                        if (k != drMix.Length - 1)
                                        {
                                            rowy["fchrItemName"] = Tools.GetStringColumnValue(rowy["fchrItemName"]) + Tools.GetStringColumnValue(drMix[k]["fchrIngredientName"]) + ";";
                                        }
                                        else
                                        {
                                            rowy["fchrItemName"] = Tools.GetStringColumnValue(rowy["fchrItemName"]) + Tools.GetStringColumnValue(drMix[k]["fchrIngredientName"]);
                                        }
                                    }
                                    rowy["fchrItemName"] = Tools.GetStringColumnValue(rowy["fchrItemName"]) + ")";
                                }
                                // If the original detail is itself an ingredient row in the table,
                                // the name is replaced with the (配) prefix plus the ingredient
                                // name; with several matches, the last one wins.
                                drMix = dtMix.Select("fchrRetailVouchDetailID='" + Tools.GetStringColumnValue(rowy["fchrCoRetailDetailID"]) + "'");
                                for (int k = 0; k < drMix.Length; k++)
                                {
                                    rowy["fchrItemName"] = "(配)" + Tools.GetStringColumnValue(drMix[k]["fchrIngredientName"]);
                                }
                            }
                            #endregion
                            #region 获取赠品券信息
                            DataTable dtElecToken = new DataTable();
                            // The absolute quantity becomes the TOP count. Whole values stay as
                            // they are, and any fraction gives Math.Round plus one, so 2.0 stays
                            // 2, 2.3 gives 3 and 2.6 gives 4; a zero quantity returns no tokens.
                            double dQty = Math.Abs(Tools.GetDblColumnValue(dtCheckDatas.Rows[i]["flotQuantity"]));
                            if (Math.Round(dQty, 0) != dQty)
                            {
                                dQty = Math.Round(dQty, 0) + 1;
                            }
                            // Takes up to that many electronic gift tokens of the original detail
                            // that no earlier detail referring back to it has used; results join
                            // the shared RetailVouchElecGiftToken table.
                            strSQL = string.Format(@"SELECT TOP " + dQty + @"  NEWID() AS fchrRetailVouchElecGifttokenID, fchrRetailVouchID, fchrRetailVouchDetailID, fchrGiftTokenCode, flotQuotePrice, fdtmGiftInvalidate FROM RetailVouchElecGiftToken WITH(NOLOCK) WHERE fchrRetailVouchDetailID = '{0}' AND fchrGiftTokenCode NOT IN( SELECT fchrGiftTokenCode FROM RetailVouchElecGiftToken rsn WHERE rsn.fchrRetailvouchDetailID IN(SELECT fchrretailvouchDetailID FROM RetailVouchDetail rvd WHERE rvd.fchrCoRetailDetailID='{0}'))", dtCheckDatas.Rows[i]["fchrCoRetailDetailID"].ToString().Replace("'", "''"));
                            dtElecToken = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                            if (dtElecToken != null && dtElecToken.Rows.Count > 0)
                            {
                                if ((formRetail.ItemData as DataTable).DataSet == null)
                                {
                                    formRetail.ItemDataDS = new DataSet();
                                    formRetail.ItemDataDS.Tables.Add((formRetail.ItemData as DataTable));

                                }
                                dtElecToken.TableName = "RetailVouchElecGiftToken";
                                if (!(formRetail.ItemData as DataTable).DataSet.Tables.Contains("RetailVouchElecGiftToken"))
                                {
                                    (formRetail.ItemData as DataTable).DataSet.Tables.Add(dtElecToken);
                                }
                                else
                                {
                                    (formRetail.ItemData as DataTable).DataSet.Tables["RetailVouchElecGiftToken"].Merge(dtElecToken);
                                }
                            }
                            // Tokens that still carry the original detail ID are moved to the new
                            // line's detail ID.
                            if ((formRetail.ItemData as DataTable).DataSet != null && (formRetail.ItemData as DataTable).DataSet.Tables["RetailVouchElecGiftToken"] != null && (formRetail.ItemData as DataTable).DataSet.Tables["RetailVouchElecGiftToken"].Rows.Count > 0)
                            {
                                drSerialno = (formRetail.ItemData as DataTable).DataSet.Tables["RetailVouchElecGiftToken"].Select("fchrRetailVouchDetailID='" + (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrCoRetailDetailID"] + "'");
                                if (drSerialno != null)
                                {
                                    for (int j = 0; j < drSerialno.Length; j++)
                                    {
                                        drSerialno[j]["fchrRetailVouchDetailID"] = (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrRetailVouchDetailID"];
                                    }
                                }
                            }
                            #endregion
                            #region 储值卡
                            // The card rows collected before the loop are attached as
                            // DTSavingCardNO on every selected row: added when the table is
                            // absent, merged otherwise.
                            if (dtSavingCardRef != null && dtSavingCardRef.Rows.Count > 0)
                            {
                                if ((formRetail.ItemData as DataTable).DataSet == null)
                                {
                                    formRetail.ItemDataDS = new DataSet();
                                    formRetail.ItemDataDS.Tables.Add((formRetail.ItemData as DataTable));

                                }
                                dtSavingCardRef.TableName = "DTSavingCardNO";
                                if (!(formRetail.ItemData as DataTable).DataSet.Tables.Contains("DTSavingCardNO"))
                                {
                                    (formRetail.ItemData as DataTable).DataSet.Tables.Add(dtSavingCardRef);
                                }
                                else
                                {
                                    (formRetail.ItemData as DataTable).DataSet.Tables["DTSavingCardNO"].Merge(dtSavingCardRef);
                                }
                            }
                            DataTable dtSavingCard = (formRetail.ItemData as DataTable).DataSet.Tables["DTSavingCardNO"];
                            if (dtSavingCard != null)
                            {
                                double dAmount = 0.0;
                                // Card numbers for this detail, sorted by fchrSCNO, are
                                // comma-joined; dAmount takes flotAmount from the first card only.
                                // Both are written to the line only when at least one card
                                // matches.
                                drSerialno = dtSavingCard.Select("fchrReceiptDetailID='" + dtCheckDatas.Rows[i]["fchrCoRetailDetailID"].ToString() + "'", "fchrSCNO");
                                string strNOTemp = "";
                                for (int k = 0; k < drSerialno.Length; k++)
                                {
                                    if (strNOTemp.Equals(""))
                                    {
                                        dAmount = Tools.GetDblColumnValue(drSerialno[k]["flotAmount"]);
                                        strNOTemp += drSerialno[k]["fchrSCNO"].ToString();
                                    }
                                    else
                                    {
                                        strNOTemp = strNOTemp + "," + drSerialno[k]["fchrSCNO"].ToString();
                                    }
                                }
                                if (drSerialno.Length > 0)
                                {
                                    (formRetail.ItemData as DataTable).Rows[rowIndex]["flotQuotePrice"] = dAmount;
                                    (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrSavingCardNO"] = strNOTemp;
                                }
                            }

                            // Card rows for this detail are then re-keyed to the new line's detail
                            // ID, after the join above has read them by the original ID.
                            if ((formRetail.ItemData as DataTable).DataSet != null && (formRetail.ItemData as DataTable).DataSet.Tables["DTSavingCardNO"] != null && (formRetail.ItemData as DataTable).DataSet.Tables["DTSavingCardNO"].Rows.Count > 0)
                            {

                                drSerialno = (formRetail.ItemData as DataTable).DataSet.Tables["DTSavingCardNO"].Select("fchrReceiptDetailID='" + (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrCoRetailDetailID"] + "'");
                                if (drSerialno != null)
                                {
                                    for (int j = 0; j < drSerialno.Length; j++)
                                    {
                                        drSerialno[j]["fchrReceiptDetailID"] = (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrRetailVouchDetailID"];
                                    }
                                }
                            }
                            #endregion
                            #region 礼券
                            #region 获取礼券信息
                            DataTable dtGiftToken = new DataTable();
                            // Fetches gift tokens of the original detail that no earlier detail
                            // referring back to it has used, with blank error-info and 0.0 amount
                            // columns, into the shared DTGiftToKenNO table.
                            strSQL = string.Format(@"SELECT * ,'' as fchrErrorInfo, 0.0 as flotAmount FROM ReceiptGiftTokenNO WITH(NOLOCK) WHERE fchrReceiptDetailID = '{0}' AND fchrGTNO NOT IN( SELECT fchrGTNO FROM ReceiptGiftTokenNO rsn WHERE rsn.fchrReceiptDetailID IN(SELECT fchrRetailVouchDetailID FROM RetailVouchDetail rvd WHERE rvd.fchrCoRetailDetailID='{0}'))", dtCheckDatas.Rows[i]["fchrCoRetailDetailID"].ToString().Replace("'", "''"));
                            dtGiftToken = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                            if (dtGiftToken != null && dtGiftToken.Rows.Count > 0)
                            {
                                if ((formRetail.ItemData as DataTable).DataSet == null)
                                {
                                    formRetail.ItemDataDS = new DataSet();
                                    formRetail.ItemDataDS.Tables.Add((formRetail.ItemData as DataTable));

                                }
                                dtGiftToken.TableName = "DTGiftToKenNO";
                                if (!(formRetail.ItemData as DataTable).DataSet.Tables.Contains("DTGiftToKenNO"))
                                {
                                    (formRetail.ItemData as DataTable).DataSet.Tables.Add(dtGiftToken);
                                }
                                else
                                {
                                    (formRetail.ItemData as DataTable).DataSet.Tables["DTGiftToKenNO"].Merge(dtGiftToken);
                                }
                            }
                            #endregion
                            // Each matching gift-token row gets the line's flotQuotePrice, stored
                            // as a string, as its flotAmount; that price may already have been set
                            // by the card step above. Token numbers are comma-joined into
                            // fchrGiftToKenNO when any match.
                            DataTable dtGiftTokenRef = (formRetail.ItemData as DataTable).DataSet.Tables["DTGiftToKenNO"];
                            if (dtGiftTokenRef != null)
                            {
                                double dAmount = 0.0;
                                dAmount = Tools.GetDblColumnValue((formRetail.ItemData as DataTable).Rows[rowIndex]["flotQuotePrice"]);
                                drSerialno = dtGiftTokenRef.Select("fchrReceiptDetailID='" + dtCheckDatas.Rows[i]["fchrCoRetailDetailID"].ToString() + "'", "fchrGTNO");
                                string strNOTemp = "";
                                for (int k = 0; k < drSerialno.Length; k++)
                                {
                                    drSerialno[k]["flotAmount"] = dAmount.ToString();

                                    if (strNOTemp.Equals(""))
                                    {
                                        strNOTemp += drSerialno[k]["fchrGTNO"].ToString();
                                    }
                                    else
                                    {
                                        strNOTemp = strNOTemp + "," + drSerialno[k]["fchrGTNO"].ToString();
                                    }
                                }
                                if (drSerialno.Length > 0)
                                {
                                    (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrGiftToKenNO"] = strNOTemp;
                                }
                            }

                            // Gift-token rows still keyed by the original detail are moved to the
                            // new line's detail ID.
                            if ((formRetail.ItemData as DataTable).DataSet != null && (formRetail.ItemData as DataTable).DataSet.Tables["DTGiftToKenNO"] != null && (formRetail.ItemData as DataTable).DataSet.Tables["DTGiftToKenNO"].Rows.Count > 0)
                            {

                                drSerialno = (formRetail.ItemData as DataTable).DataSet.Tables["DTGiftToKenNO"].Select("fchrReceiptDetailID='" + (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrCoRetailDetailID"] + "'");
                                if (drSerialno != null)
                                {
                                    for (int j = 0; j < drSerialno.Length; j++)
                                    {
                                        drSerialno[j]["fchrReceiptDetailID"] = (formRetail.ItemData as DataTable).Rows[rowIndex]["fchrRetailVouchDetailID"];
                                    }
                                }
                            }
                            #endregion

                            // Moves to the last row again, so the next iteration's CurrentRow
                            // points past this imported line.
                            formRetail.myGridView.SelectLastRow();
                        }
                        #endregion
                    }
                }
                #endregion

                #region VIP处理
                // VIP handling runs only when the header copied a VIP consumer ID.
                if (!string.IsNullOrEmpty(formRetail.ModelRetailVouch.vipConsumerID))
                {
                    bool IsVipOn = false;
                    //先在本地的数据库中查找
                    string strTempSQL = "SELECT fchrVipConsumerID FROM VipConsumer WITH(NOLOCK) WHERE fchrVipConsumerID='" + formRetail.ModelRetailVouch.vipConsumerID.Replace("'", "''") + "'";
                    // The local VipConsumer table is checked first; only when no row is found is
                    // the VIP queried online.
                    object resultVip = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strTempSQL);
                    if (resultVip == null || resultVip == DBNull.Value)
                    {
                        DataSet ds = new DataSet();
                        string strError = "";
                        // An online result other than -1 that holds at least one table marks the
                        // VIP as online and stores the dataset in VipOperate's shared fields; the
                        // point balance is taken from the first row when there is one.
                        int iResult = VIPOnlineOperater.QueryVIPConsumer("", "", formRetail.ModelRetailVouch.vipConsumerID, ref strError, ref ds);
                        if (iResult != -1)
                        {
                            if (ds != null && ds.Tables.Count > 0) //该VIP返回的结果集
                            {
                                IsVipOn = true;
                                if (ds != null && ds.Tables.Count > 0)
                                {
                                    VipOperate.dsVipInfo = ds;
                                    VipOperate.VipOnLine = true;
                                    if (ds.Tables[0].Rows.Count > 0)
                                    {
                                        formRetail.ModelRetailVouch.PointBalance = Tools.GetDblColumnValue(ds.Tables[0].Rows[0]["flotPointBalance"]);
                                        //检购刷新积分余额；
                                        formRetail.ModelDisInfo.VipPoint = formRetail.ModelRetailVouch.PointBalance;
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // For a local VIP, points are refreshed online first when VipPointOnLine
                        // is set. The balance is then the sum of six VipConsumer columns with
                        // nulls as 0; for example, 100, -20, 0, 50, 0 and -10 give 120.
                        IsVipOn = true;
                        if (Tools.GetBoolSysPara("VipPointOnLine"))
                        {
                            string strError = "";
                            VIPOnlineOperater.RefreshVipPoint((IDbTransaction)null, formRetail.ModelRetailVouch.vipConsumerID, ref strError);
                        }
                        strTempSQL = @" SELECT CONVERT(DECIMAL(28,6), ISNULL(dbo.VipConsumer.fintMinusTotal, 0)
                                                      + ISNULL(dbo.VipConsumer.fintReturnTotal, 0) + ISNULL(dbo.VipConsumer.flotInitialTotal, 0) + ISNULL(dbo.VipConsumer.fintTotal, 0)
                                                      + ISNULL(dbo.VipConsumer.fintInitTotal, 0) + ISNULL(dbo.VipConsumer.fintPointPayTotal, 0)) AS flotPointBalance FROM VipConsumer WITH(NOLOCK) WHERE fchrVipConsumerID='" + formRetail.ModelRetailVouch.vipConsumerID.Replace("'", "''") + "'";
                        // When the scalar is returned, the same value is written to both the
                        // discount model's VipPoint and the receipt model's PointBalance.
                        object resultPoint = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strTempSQL);
                        if (resultPoint != null)
                        {
                            formRetail.ModelDisInfo.VipPoint = Tools.GetDblColumnValue(resultPoint);
                            formRetail.ModelRetailVouch.PointBalance = formRetail.ModelDisInfo.VipPoint;
                        }
                    }
                    // The VIP is marked as referenced and VipOperate is initialised for the form
                    // only when the VIP was found locally or returned online.
                    if (IsVipOn)
                    {
                        formRetail.ModelRetailVouch.isReferVip = true;
                        VipOperate vipaction = new VipOperate();
                        vipaction.FormRetail = formRetail;
                        vipaction.VipID = formRetail.ModelRetailVouch.vipConsumerID;
                        vipaction.Init();
                    }
                }
                #endregion        

                // ResumeReceipt is called only after every line and all VIP data are in place;
                // then the list form that raised the event is closed with OK.
                formRetail.ModelDisInfo.ResumeReceipt(formRetail.ModelRetailVouch);
                {
                    frmList ls = (args.HandleEvent.SourceForm as frmList);
                    ls.DialogResult = DialogResult.OK;
                    ls.Close();
                }

            }
            catch (Exception mye)
            {
                // The exception is written to the log with its full text and is not rethrown, so
                // the caller sees a normal return.
                UFIDA.Retail.Utility.Logger.WriteLine("ExportDetails error:" + mye.ToString());
            }

        }
    }
}
