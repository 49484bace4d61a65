/*
 * Adds one scanned item to the detail grid of a real-stock count document. The constructor picks a
 * mode from the config node's param attribute, reads the check setout code once from a form
 * control, and sets the reference template path. BeforeProcessCheck lets a scan through only when
 * the barcode is non-empty and the grid's DataSet has tables. BindGrid takes the item DataSet
 * parsed from the barcode and refuses serial numbers already in the grid. Where the CheckSameHint
 * parameter is on, it asks the user before adding an item that matches an existing row. It then
 * builds a detail row, checks the item range, records the serial number under a fresh GUID,
 * appends the row and selects it.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Components;
using UFIDA.Retail.Barcode;
using UFIDA.Retail.Common;
using UFIDA.Retail.Check;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.BarcodeInput
{
    public class BarcodeInputForRealStocks : BarcodeInputBase
    {
        #region 共享枚举传参

            
        /// <summary>
        /// Mode passed in through the config node. Any param value other than exactly
        /// "RealCheckDetail", including a missing attribute, gives RealCheck.
        /// </summary>
        public enum RealCheckType { RealCheck, RealCheckDetail }

        #endregion

        #region 实盘单商品明细专用,内部存货盘点单

        private RealCheckType realCheckType;
        /// <summary>
        /// Read once in the constructor. Later edits to the form control are not seen by the range
        /// check in BindGrid.
        /// </summary>
        private string fchrCheckSetoutCode;

        public BarcodeInputForRealStocks(ExternalMethodCallArgs arg) : base(arg)
        {
            string strParam = Tools.GetStringAttribute(MethodArgs.ConfigNode as XmlElement,"param");
            if (strParam == "RealCheckDetail")
            {
                realCheckType = RealCheckType.RealCheckDetail;
            }
            else
            {
                realCheckType = RealCheckType.RealCheck;
            }

            // The same control name is looked up first as a RefControl, taking its trimmed text.
            // Otherwise it is treated as an ExLabel, taking its ControlValue.
            RefControl rfGuid = HandleEventHelper.FindControl("fchrCheckSetoutCode", handleEvent.InitFormClass.MainForm) as RefControl;
            if (rfGuid != null)
            {
                fchrCheckSetoutCode = rfGuid.TextBox.Text.Trim();
            }
            else
            {
                ExLabel guid = HandleEventHelper.FindControl("fchrCheckSetoutCode", handleEvent.InitFormClass.MainForm) as ExLabel;
                fchrCheckSetoutCode = guid.ControlValue;
            }
            // The reference template lives under the folder given by the DataPath system
            // parameter, in its xml\Refer subfolder.
            this.templateFilePath = SysPara.GetSysPara("DataPath") + "\\xml\\Refer\\Ref_ScanBarCodeAllItem.xml";

        }
        #region CheckInputItemRange
        /// <summary>
        /// Returns true with an empty message when CheckUtility accepts the item for this setout
        /// code. On rejection, any message the utility wrote is replaced by one of two resource
        /// strings. The CheckInputItemRange system parameter picks it: a value of 1 gives
        /// RES_STR_INFO_0010, and any other value gives RES_STR_INFO_0011.
        /// </summary>
        private bool CheckInputItemRange(string fchrCode, DataRow objRow, out string strErrorMessage)
        {
            strErrorMessage = "";
            string fchrItemID = Tools.GetStringColumnValue(objRow["fchrItemID"]);
            if (CheckUtility.CheckRealStockInputItemRange(fchrCode, fchrItemID, ref strErrorMessage))
            {
                strErrorMessage = "";
                
                return true;
            }
            else
            {
                if (SysPara.GetInteger("CheckInputItemRange") == 1)
                {
                    strErrorMessage = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0010;
                }
                else
                {
                    strErrorMessage = UFIDA_Retail_BarcodeInput.RES_STR_INFO_0011;
                }
                return false;
            }

        }
        #endregion
        /// <summary>
        /// Returning false here leaves errInfo untouched, so an empty barcode or a grid DataSet
        /// with no tables fails without a message.
        /// </summary>
        protected override bool BeforeProcessCheck(string barCode, ref string errInfo)
        {
            if (barCode.Length == 0) return false;
            DataSet dgSource = dataGrid.DataSource as DataSet;
            if (dgSource.Tables.Count == 0) return false;

            return true;
        }


        /// <summary>
        /// Only row 0 of each table in dsItems is used. Table 0 is the item row, and an optional
        /// table 1 overrides matching columns. dblNumber multiplies the quantity. Returns false
        /// with errInfo set on rejection, and in that case no detail row is added.
        /// </summary>
        public override bool BindGrid(DataSet dsItems, string barCode, double dblNumber, ref string errInfo)
        {
            #region 绑定录入信息明细
            DataTable dtItems = dsItems.Tables[0];
            DataTable dtDetail = (dataGrid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
            DataTable dtitem = null;
            if (dsItems.Tables.Count > 1)
            {
                dtitem = dsItems.Tables[1];
            }

            if (dsItems.Tables.Contains(ApplicationConstraints.SerialNoTableName))
            {
                DataSet srcDataSet = dataGrid.DataSource as DataSet;
                // When more than one unit is scanned with a serial number, the user is warned and
                // the count is forced to 1, and the method carries on. This errInfo text is later
                // overwritten by the range check's out parameter if the row gets that far.
                if (dblNumber > 1 && dsItems.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count > 0)
                {
                    RetailMessageBox.ShowWarning(string.Format("解析出{0}的序列号{1}与已有行重复。", dtItems.Rows[0]["fchrItemName"],
                      dsItems.Tables[ApplicationConstraints.SerialNoTableName].Rows[0]["fchrSN"]));
                    errInfo = string.Format("解析出{0}的序列号{1}与已有行重复。", dtItems.Rows[0]["fchrItemName"],
                        dsItems.Tables[ApplicationConstraints.SerialNoTableName].Rows[0]["fchrSN"]);
                    dblNumber = 1;
                }
                else if (srcDataSet.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                {
                    // Only the first parsed serial number is compared against every serial already
                    // in the grid. A match rejects the scan before anything is added.
                    int rowCount = srcDataSet.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count;
                    for (int i = 0; i < rowCount; i++)
                    {
                        if (Tools.GetStringColumnValue(srcDataSet.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrSN"]) == Tools.GetStringColumnValue(dsItems.Tables[ApplicationConstraints.SerialNoTableName].Rows[0]["fchrSN"]))
                        {
                            RetailMessageBox.ShowWarning(string.Format("解析出{0}的序列号{1}与已有行重复。", dtItems.Rows[0]["fchrItemName"],
                  dsItems.Tables[ApplicationConstraints.SerialNoTableName].Rows[0]["fchrSN"]));
                            errInfo = string.Format("解析出{0}的序列号{1}与已有行重复。", dtItems.Rows[0]["fchrItemName"],
                                dsItems.Tables[ApplicationConstraints.SerialNoTableName].Rows[0]["fchrSN"]);
                            return false;
                        }
                    }
                }
            }

            if (Tools.GetBoolSysPara("CheckSameHint") == true)
            {
                // AcceptChanges commits pending edits and removes rows marked Deleted, so the row
                // numbers shown in the prompt count only remaining rows. It also clears the
                // Added/Modified state of every detail row.
                dtDetail.AcceptChanges();
                int dtDetailCount = dtDetail.Rows.Count;
                for (int i = 0; i < dtDetailCount; i++)
                {
                    if (dtDetail.Rows[i].RowState != DataRowState.Deleted)
                    {
                        // A free field of the scanned item stays empty when table 0 has no such
                        // column.
                        string fchrFree1 = ""; string fchrFree2 = ""; string fchrFree3 = ""; string fchrFree4 = "";
                        string fchrFree5 = ""; string fchrFree6 = ""; string fchrFree7 = ""; string fchrFree8 = "";
                        string fchrFree9 = ""; string fchrFree10 = "";

                        if (dtItems.Columns.Contains("fchrFree1"))
                        {
                            fchrFree1 = Tools.GetStringColumnValue(dtItems.Rows[0]["fchrFree1"]);
                        }

                        if (dtItems.Columns.Contains("fchrFree2"))
                        {
                            fchrFree2 = Tools.GetStringColumnValue(dtItems.Rows[0]["fchrFree2"]);
                        }

                        if (dtItems.Columns.Contains("fchrFree3"))
                        {
                            fchrFree3 = Tools.GetStringColumnValue(dtItems.Rows[0]["fchrFree3"]);
                        }

                        if (dtItems.Columns.Contains("fchrFree4"))
                        {
                            fchrFree4 = Tools.GetStringColumnValue(dtItems.Rows[0]["fchrFree4"]);
                        }

                        if (dtItems.Columns.Contains("fchrFree5"))
                        {
                            fchrFree5 = Tools.GetStringColumnValue(dtItems.Rows[0]["fchrFree5"]);
                        }

                        if (dtItems.Columns.Contains("fchrFree6"))
                        {
                            fchrFree6 = Tools.GetStringColumnValue(dtItems.Rows[0]["fchrFree6"]);
                        }

                        if (dtItems.Columns.Contains("fchrFree7"))
                        {
                            fchrFree7 = Tools.GetStringColumnValue(dtItems.Rows[0]["fchrFree7"]);
                        }

                        if (dtItems.Columns.Contains("fchrFree8"))
                        {
                            fchrFree8 = Tools.GetStringColumnValue(dtItems.Rows[0]["fchrFree8"]);
                        }

                        if (dtItems.Columns.Contains("fchrFree9"))
                        {
                            fchrFree9 = Tools.GetStringColumnValue(dtItems.Rows[0]["fchrFree9"]);
                        }

                        if (dtItems.Columns.Contains("fchrFree10"))
                        {
                            fchrFree10 = Tools.GetStringColumnValue(dtItems.Rows[0]["fchrFree10"]);
                        }

                        // Values from table 1 override those read from table 0, matched by exact,
                        // case-sensitive column name.
                        if (dtitem != null)
                        {
                            for (int n = 0; n < dtitem.Columns.Count; n++)
                            {
                                if (dtitem.Columns[dtitem.Columns[n].ColumnName].ToString() == "fchrFree1")
                                {
                                    fchrFree1 = Tools.GetStringColumnValue(dtitem.Rows[0][n]);
                                }

                                if (dtitem.Columns[dtitem.Columns[n].ColumnName].ToString() == "fchrFree2")
                                {
                                    fchrFree2 = Tools.GetStringColumnValue(dtitem.Rows[0][n]);
                                }

                                if (dtitem.Columns[dtitem.Columns[n].ColumnName].ToString() == "fchrFree3")
                                {
                                    fchrFree3 = Tools.GetStringColumnValue(dtitem.Rows[0][n]);
                                }

                                if (dtitem.Columns[dtitem.Columns[n].ColumnName].ToString() == "fchrFree4")
                                {
                                    fchrFree4 = Tools.GetStringColumnValue(dtitem.Rows[0][n]);
                                }

                                if (dtitem.Columns[dtitem.Columns[n].ColumnName].ToString() == "fchrFree5")
                                {
                                    fchrFree5 = Tools.GetStringColumnValue(dtitem.Rows[0][n]);
                                }

                                if (dtitem.Columns[dtitem.Columns[n].ColumnName].ToString() == "fchrFree6")
                                {
                                    fchrFree6 = Tools.GetStringColumnValue(dtitem.Rows[0][n]);
                                }

                                if (dtitem.Columns[dtitem.Columns[n].ColumnName].ToString() == "fchrFree7")
                                {
                                    fchrFree7 = Tools.GetStringColumnValue(dtitem.Rows[0][n]);
                                }

                                if (dtitem.Columns[dtitem.Columns[n].ColumnName].ToString() == "fchrFree8")
                                {
                                    fchrFree8 = Tools.GetStringColumnValue(dtitem.Rows[0][n]);
                                }

                                if (dtitem.Columns[dtitem.Columns[n].ColumnName].ToString() == "fchrFree9")
                                {
                                    fchrFree9 = Tools.GetStringColumnValue(dtitem.Rows[0][n]);
                                }

                                if (dtitem.Columns[dtitem.Columns[n].ColumnName].ToString() == "fchrFree10")
                                {
                                    fchrFree10 = Tools.GetStringColumnValue(dtitem.Rows[0][n]);
                                }
                            }
                        }

                        // A duplicate needs the same item ID and all ten free-field values equal
                        // as strings.
                        if (Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrItemID"]) == Tools.GetStringColumnValue(dtItems.Rows[0]["fchrItemID"])
                            && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree1"]) == fchrFree1
                            && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree2"]) == fchrFree2
                            && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree3"]) == fchrFree3
                            && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree4"]) == fchrFree4
                            && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree5"]) == fchrFree5
                            && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree6"]) == fchrFree6
                            && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree7"]) == fchrFree7
                            && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree8"]) == fchrFree8
                            && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree9"]) == fchrFree9
                            && Tools.GetStringColumnValue(dtDetail.Rows[i]["fchrFree10"]) == fchrFree10)
                        {
                            // The prompt shows a 1-based row number, so i = 0 appears as row 1.
                            DialogResult dialogResult = RetailMessageBox.ShowQuestion(string.Format("解析出的{0}（{1}）与已有第{2}行商品重复，是否继续？",
                                dtDetail.Rows[i]["fchrItemName"], dtDetail.Rows[i]["fchrItemCode"], (i + 1).ToString()));
                            if (DialogResult.Yes == dialogResult)
                            {
                                // Yes stops the search at the first duplicate and goes on to add
                                // the new row, so later duplicates are not prompted.
                                break;
                            }
                            else
                            {
                                errInfo = string.Format("解析出的{0}（{1}）与已有第{2}行商品重复", dtDetail.Rows[i]["fchrItemName"],
                                    dtDetail.Rows[i]["fchrItemCode"], (i + 1).ToString());
                                return false;
                            }
                        }
                    }
                }
            }
            // The new row is built detached and added only near the end, so every early return
            // leaves the detail table unchanged.
            DataRow newRow = dtDetail.NewRow();
            try
            {
                for (int i = 0; i < dtDetail.Columns.Count; i++)
                {
                    for (int j = 0; j < dtItems.Columns.Count; j++)
                    {
                        // Column names are matched trimmed and uppercased, so "FCHRITEMID " fills
                        // "fchrItemID". When several columns match, the last one copied wins, and
                        // the table 1 pass runs second.
                        if (dtDetail.Columns[dtDetail.Columns[i].ColumnName].ToString().Trim().ToUpper() ==
                            dtItems.Columns[dtItems.Columns[j].ColumnName].ToString().Trim().ToUpper())
                        {
                            newRow[i] = dtItems.Rows[0][j];
                        }
                    }
                }

                if (dtitem != null)
                {
                    for (int i = 0; i < dtDetail.Columns.Count; i++)
                    {
                        for (int j = 0; j < dtitem.Columns.Count; j++)
                        {
                            if (dtDetail.Columns[dtDetail.Columns[i].ColumnName].ToString().Trim().ToUpper() ==
                                dtitem.Columns[dtitem.Columns[j].ColumnName].ToString().Trim().ToUpper())
                            {
                                newRow[i] = dtitem.Rows[0][j];
                            }
                        }
                    }
                }


                
                if (newRow.Table.Columns.Contains("flotQuantity"))
                {
                    // The scanned quantity is scaled by the count. For example, 2 per barcode with
                    // dblNumber 3 gives 6.
                    double quantity = Tools.GetDblColumnValue(newRow["flotQuantity"]) * dblNumber;
                    newRow["flotQuantity"] = quantity;
                }
                if (newRow.Table.Columns.Contains("flotmoney"))
                {
                    // Uses the already scaled quantity, so 6 × a quote price of 1.5 gives 9. If
                    // the flotQuotePrice column is missing, the indexer throws, and the catch
                    // below returns false with that message.
                    newRow["flotmoney"] = Tools.GetDblColumnValue(newRow["flotQuantity"]) * Tools.GetDblColumnValue(newRow["flotQuotePrice"]);
                }
                // Position is looked up by item ID only when table 1 did not supply fchrPosID. An
                // empty lookup result stores DBNull rather than an empty string.
                if ((dtitem == null || !dtitem.Columns.Contains("fchrPosID")))
                {
                    if ((newRow.Table.Columns.Contains("fchrPosID")))
                    {
                        string fchrPosID = GetPositionID(Tools.GetStringColumnValue(newRow["fchrItemID"]));
                        if (String.IsNullOrEmpty(fchrPosID))
                        {
                            newRow["fchrPosID"] = DBNull.Value;
                        }
                        else
                        {
                            newRow["fchrPosID"] = fchrPosID;
                        }

                    }
                    if (newRow.Table.Columns.Contains("fchrPosName"))
                    {
                        string strPosName = GetPositionName(Tools.GetStringColumnValue(newRow["fchrItemID"]));
                        newRow["fchrPosName"] = strPosName;
                    }
                }

               
                // The range check runs on the filled row before any serial number is recorded, so
                // a rejected item leaves no serial entry behind. On success it sets errInfo to
                // empty.
                if (!CheckInputItemRange(fchrCheckSetoutCode, newRow, out errInfo))
                {
                    return false;
                }

                if (dsItems.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                {
                    // 处理序列号
                    DataSet srcDataSet = dataGrid.DataSource as DataSet;

                    // One GUID in "D" format links the serial-number row to the detail row, both
                    // through the serial table's detail-ID column and through the form's detail
                    // primary key.
                    string infoGuid = Guid.NewGuid().ToString("D");
                    DataRow infoSerialNo = dsItems.Tables[ApplicationConstraints.SerialNoTableName].Rows[0];
                    // Written into the parsed serial row first, so both the field-by-field copy
                    // and the whole-table copy below carry it.
                    infoSerialNo[ApplicationConstraints.SNRECEIPTDETAILIDNAME] = infoGuid;

                    if (srcDataSet.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                    {
                        // When the grid already has a serial table, only these four fields are
                        // copied into a new row of it.
                        DataRow row = srcDataSet.Tables[ApplicationConstraints.SerialNoTableName].NewRow();
                        row[ApplicationConstraints.SNIDNAME] = infoSerialNo[ApplicationConstraints.SNIDNAME];
                        row[ApplicationConstraints.SETIALNONAME] = infoSerialNo[ApplicationConstraints.SETIALNONAME];
                        row[ApplicationConstraints.SNRECEIPTIDNAME] = infoSerialNo[ApplicationConstraints.SNRECEIPTIDNAME];
                        row[ApplicationConstraints.SNRECEIPTDETAILIDNAME] = infoSerialNo[ApplicationConstraints.SNRECEIPTDETAILIDNAME];
                        srcDataSet.Tables[ApplicationConstraints.SerialNoTableName].Rows.Add(row);
                    }
                    else
                    {
                        // A DataTable can belong to only one DataSet, so the parsed table is added
                        // as a copy.
                        srcDataSet.Tables.Add(dsItems.Tables[ApplicationConstraints.SerialNoTableName].Copy());
                    }

                    // The detail key column is named by the main form's DetailPrimaryKey property,
                    // read by reflection. It is set only when the form has that property and the
                    // detail table has the column it names.
                    if (handleEvent.InitFormClass.MainForm.GetType().GetProperty("DetailPrimaryKey") != null)
                    {
                        String strDetailPrimaryKey = handleEvent.InitFormClass.MainForm.GetType().InvokeMember("DetailPrimaryKey",
                            System.Reflection.BindingFlags.GetProperty, null,
                            handleEvent.InitFormClass.MainForm, null) as String;

                        if (dtDetail.Columns.Contains(strDetailPrimaryKey))
                        {
                            newRow[strDetailPrimaryKey] = infoGuid;
                        }
                    }
                }
                dtDetail.Rows.Add(newRow);
                ///绑定明细指针
                int rowIndex = 0;
                // The row's position after the add is used to move the grid's selection and
                // current row onto it.
                rowIndex = dtDetail.Rows.IndexOf(newRow);

                // Refresh comes first so the grid shows the new row before it is selected.
                dataGrid.Refresh();
                dataGrid.UnSelectAll();
                dataGrid.Select(rowIndex);
                dataGrid.CurrentRowIndex = rowIndex;

                return true;
            }
            catch (Exception exce)
            {
                // Any exception is logged and returned as errInfo with false. If it is thrown
                // before the add, the new row is not in the table.
                Logger.WriteLine(exce.Message);
                errInfo = exce.Message;
                return false;
                
            }
            #endregion

        }

        #endregion

    }
}
