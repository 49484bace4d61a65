/*
 * Validates the serial numbers on a document DataSet before it is saved, and supplies the database
 * lookups those checks use. The checks read the DataSet's "Detail", "Main" and serial-number
 * tables. They recover deleted or edited rows through copies whose changes are rejected, then ask
 * the database whether a serial number is already recorded against an in/out voucher, position
 * adjustment, profit-and-loss or retail report document. Problems are not thrown: each one appends
 * a newline plus a formatted resource message to the caller's ErrDesc, and the retail check also
 * writes into fchrErrorInfo on the serial row. Every query is built as SQL text, with values
 * passed through ToSqlLiteral, and runs on SysPara.ConnectionString.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using System.Text;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.DataAccess
{
    public partial class Data
    {
        /// <summary>
        /// 检查
        /// </summary>
        /// <param name="ds">要保存的DataSet</param>
        /// <param name="strDetailPrimaryKey">
        /// 业务单据明细表的主键
        /// </param>
        private void CheckDelDetailSerial(DataSet ds, string strDetailPrimaryKey, ref string ErrDesc)
        {

            // Copy keeps each row's RowState and original values. The copy goes into a fresh
            // DataSet because HasChanges is asked of a DataSet, and working on a copy keeps the
            // RejectChanges calls below from touching the caller's Detail rows.
            DataTable dataTable = ds.Tables["Detail"].Copy();
            DataSet myDataSet = new DataSet();
            myDataSet.Tables.Add(dataTable);

            if (dataTable.DataSet.HasChanges(DataRowState.Deleted))
            {
                DataTable newTable = null;
                // GetChanges(Deleted) returns a new table holding only the deleted rows. Reading a
                // column of a deleted row throws, so RejectChanges turns these copied rows back
                // into unchanged rows whose item id and detail key can be read.
                newTable = dataTable.GetChanges(DataRowState.Deleted);
                //恢复原先的样式
                newTable.RejectChanges();
                if (newTable != null)
                {
                    for (int i = 0; i < newTable.Rows.Count; i++)
                    {
                        DataRow dr = newTable.Rows[i];
                        // Asks whether the deleted line's item is serial-tracked. Only a non-null
                        // result that reads as true leads to the serial checks, so an item missing
                        // from Item skips the row.
                        string strSQL = string.Format("SELECT fbitSerialNo FROM Item WHERE fchrItemID='{0}'", ToSqlLiteral(dr["fchrItemID"]));
                        object RetVal = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
                        if (RetVal != null && Tools.GetBoolColumnValue(RetVal))
                        {
                            // The check runs only when ds carries the serial-number table, the
                            // InOutVouchCtrlSN_Status parameter is on, and a Main table is
                            // present; otherwise the deleted row passes silently.
                            if (ds.Tables.Contains(ApplicationConstraints.SerialNoTableName) && UFIDA.Retail.Common.SysPara.GetBoolean("InOutVouchCtrlSN_Status") && ds.Tables.Contains("Main"))
                            {
                                DataTable mainTable = ds.Tables["Main"];
                                if (mainTable.Rows.Count == 0)
                                {
                                    // An empty Main table returns from the whole method, so any
                                    // later deleted rows are not examined either.
                                    return;
                                }

                                bool isInput = false;  //判断是否是收入
                                if (mainTable.Columns.Contains("fchrVouchType"))
                                {
                                    // Voucher type E01 also returns from the method, ending the
                                    // check for every remaining deleted row, not just this one.
                                    if (mainTable.Rows[0]["fchrVouchType"].ToString() == "E01")   //外购入库
                                    {
                                        return;
                                    }
                                    isInput = this.IsInput(mainTable.Rows[0]["fchrVouchType"].ToString());
                                    if (mainTable.Columns.Contains("fchrProfitAndLossID"))
                                    {
                                        // When Main also has a profit-and-loss column, the result
                                        // of GetProfitAndLossType replaces the voucher-type
                                        // result. Such a document then counts as input only when
                                        // its stored type label matches the overflow label.
                                        isInput = this.GetProfitAndLossType(mainTable.Rows[0]["fchrProfitAndLossID"].ToString());
                                    }

                                }
                                else if (mainTable.Columns.Contains("fchrAdjustPositionID"))
                                {
                                    // Adjustment documents reach this branch only when Main has no
                                    // fchrVouchType column. The serial table is copied, and its
                                    // deleted rows restored, in the same way as Detail above.
                                    DataTable dataTable3 = ds.Tables[ApplicationConstraints.SerialNoTableName].Copy();
                                    DataSet myDataSet3 = new DataSet();
                                    myDataSet3.Tables.Add(dataTable3);
                                    if (dataTable3.DataSet.HasChanges(DataRowState.Deleted))
                                    {
                                        DataTable newTable3 = null;
                                        newTable3 = dataTable3.GetChanges(DataRowState.Deleted);
                                        //恢复原先的样式
                                        newTable3.RejectChanges();
                                        if (newTable3 != null)
                                        {
                                            // This loop covers every deleted serial row in the
                                            // table, not only those whose fchrReceiptDetailID
                                            // belongs to dr. dr only supplies the detail key used
                                            // in the lookup below.
                                            foreach (DataRow drSerial in newTable3.Rows)
                                            {
                                                if (mainTable.Columns.Contains("fchrAdjustPositionID") && mainTable.Rows[0]["fchrAdjustPositionID"].ToString() != String.Empty)
                                                {
                                                    // DataViewRowState.CurrentRows excludes deleted
                                                    // rows, so an empty result means this serial number
                                                    // is no longer present under dr's detail key in what
                                                    // will be saved. Example: serial X removed from
                                                    // detail D1 and not re-entered gives zero rows, so
                                                    // the database is consulted.
                                                    DataRow[] ziDataRow3 = ds.Tables[ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", dr[strDetailPrimaryKey], drSerial["fchrSN"]), String.Empty, DataViewRowState.CurrentRows);
                                                    if (ziDataRow3.Length == 0)
                                                    {
                                                        // When the saved adjustment already holds this
                                                        // serial number, its removal is reported with
                                                        // RES_STR_INFO_0034. Messages accumulate, so three
                                                        // such serials add three lines to ErrDesc.
                                                        if (this.IsExitsAdjustPositionSerialNO(mainTable.Rows[0]["fchrAdjustPositionID"].ToString(), drSerial["fchrSN"].ToString()))
                                                        {
                                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, drSerial["fchrSN"].ToString());
                                                            continue;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }

                                }
                                // isInput stays false for adjustment documents and for every
                                // voucher type IsInput does not map to true. Only input voucher
                                // types, or profit-and-loss documents whose type label matches,
                                // enter this block.
                                if (isInput)   //收入类
                                {
                                    DataTable dataTable2 = ds.Tables[ApplicationConstraints.SerialNoTableName].Copy();
                                    DataSet myDataSet2 = new DataSet();
                                    myDataSet2.Tables.Add(dataTable2);
                                    if (dataTable2.DataSet.HasChanges(DataRowState.Deleted))
                                    {
                                        DataTable newTable2 = null;
                                        newTable2 = dataTable2.GetChanges(DataRowState.Deleted);
                                        //恢复原先的样式
                                        newTable2.RejectChanges();
                                        if (newTable2 != null)
                                        {
                                            // Unlike the adjustment branch, only deleted serial
                                            // rows that belonged to dr's detail key are examined
                                            // here.
                                            DataRow[] row = newTable2.Select(string.Format("fchrReceiptDetailID='{0}'", dr[strDetailPrimaryKey]), String.Empty);
                                            foreach (DataRow drSerial in row)
                                            {
                                                if (mainTable.Columns.Contains("fchrInOutVouchID") && mainTable.Rows[0]["fchrInOutVouchID"].ToString() != String.Empty)
                                                {
                                                    // Searches the current serial rows by serial number
                                                    // alone, across all details. This shows whether the
                                                    // number was moved to another line rather than
                                                    // dropped.
                                                    DataRow[] ziDataRow2 = ds.Tables[ApplicationConstraints.SerialNoTableName].Select(string.Format(" fchrSN='{0}'", drSerial["fchrSN"]), String.Empty, DataViewRowState.CurrentRows);
                                                    bool blnSaveOld = false;
                                                    // blnSaveOld marks the old serial as really being
                                                    // removed. It is set only when dr is not an Added
                                                    // row, and when one of three things holds: the
                                                    // number is gone from the current rows, its current
                                                    // detail id matches no Detail row, or IsEquals says
                                                    // the matching Detail row is not dr's key.
                                                    if (dr.RowState != DataRowState.Added)
                                                    {
                                                        if (ziDataRow2.Length == 0)
                                                        {
                                                            blnSaveOld = true;
                                                        }
                                                        else
                                                        {
                                                            // Example: X moved from D1 to D2. ziDataRow2 finds X
                                                            // under D2, this Select finds the D2 Detail row, and
                                                            // IsEquals(D2 row, "D1") decides whether the move
                                                            // counts as removal.
                                                            DataRow[] detailDataRow = ds.Tables["Detail"].Select(string.Format("fchrInOutVouchDetailID='{0}'", ziDataRow2[0]["fchrReceiptDetailID"]));
                                                            if (detailDataRow.Length == 0)
                                                            {
                                                                blnSaveOld = true;
                                                            }
                                                            else
                                                            {
                                                                if (!this.IsEquals(detailDataRow[0], Tools.GetStringColumnValue(dr[strDetailPrimaryKey])))
                                                                {
                                                                    blnSaveOld = true;
                                                                }
                                                            }
                                                        }
                                                    }
                                                    // The error is raised only when the voucher in Main
                                                    // already has this serial number stored. The
                                                    // continue skips the profit-and-loss check below for
                                                    // the same serial.
                                                    if (blnSaveOld && this.IsExitsSerialNO(mainTable.Rows[0]["fchrInOutVouchID"].ToString(), drSerial["fchrSN"].ToString()))
                                                    {
                                                        ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, drSerial["fchrSN"].ToString());
                                                        continue;
                                                    }
                                                }
                                                // For profit-and-loss documents the serial counts as
                                                // removed only when no current row keeps the same
                                                // detail key and serial number. This is the same
                                                // rule the adjustment branch uses.
                                                if (mainTable.Columns.Contains("fchrProfitAndLossID") && mainTable.Rows[0]["fchrProfitAndLossID"].ToString() != String.Empty)
                                                {
                                                    DataRow[] ziDataRow2 = ds.Tables[ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", dr[strDetailPrimaryKey], drSerial["fchrSN"]), String.Empty, DataViewRowState.CurrentRows);
                                                    if (ziDataRow2.Length == 0)
                                                    {
                                                        //序列号是否已保存
                                                        if (this.IsExitsProfitSerialNO(mainTable.Rows[0]["fchrProfitAndLossID"].ToString(), drSerial["fchrSN"].ToString()))
                                                        {
                                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, drSerial["fchrSN"].ToString());
                                                            continue;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Precondition: mainTable must have at least one row and an fchrAdjustPositionID column,
        /// since both are read by index without checks. Deleted serial rows of dr's detail are
        /// checked first, then edited ones.
        /// </summary>
        private void CheckAdjustPositionSerial(DataSet ds, DataRow dr, DataTable mainTable, string strDetailPrimaryKey, ref string ErrDesc)
        {
            DataTable dataTable = ds.Tables[ApplicationConstraints.SerialNoTableName].Copy();
            DataSet myDataSet = new DataSet();
            myDataSet.Tables.Add(dataTable);
            if (dataTable.DataSet.HasChanges(DataRowState.Deleted))
            {
                DataTable newTable = null;
                newTable = dataTable.GetChanges(DataRowState.Deleted);
                //恢复原先的样式
                newTable.RejectChanges();
                if (newTable != null)
                {
                    // Only deleted serial rows whose restored fchrReceiptDetailID equals dr's
                    // detail key are checked.
                    DataRow[] row = newTable.Select(string.Format("fchrReceiptDetailID='{0}'", dr[strDetailPrimaryKey]), String.Empty);
                    foreach (DataRow drSerial in row)
                    {
                        if (mainTable.Rows[0]["fchrAdjustPositionID"].ToString() != String.Empty)
                        {
                            // An empty result means neither the same detail nor any other current
                            // row under that detail still carries this serial number, so it is
                            // being taken out of the adjustment.
                            DataRow[] ziDataRow3 = ds.Tables[ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", dr[strDetailPrimaryKey], drSerial["fchrSN"]), String.Empty, DataViewRowState.CurrentRows);
                            if (ziDataRow3.Length == 0)
                            {
                                if (this.IsExitsAdjustPositionSerialNO(mainTable.Rows[0]["fchrAdjustPositionID"].ToString(), drSerial["fchrSN"].ToString()))
                                {
                                    ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, drSerial["fchrSN"].ToString());
                                    continue;
                                }
                            }
                        }
                    }
                }
            }
            // The earlier RejectChanges acted only on the GetChanges copy, so dataTable still
            // holds its modified rows here.
            if (dataTable.DataSet.HasChanges(DataRowState.Modified))
            {
                DataTable newTable = null;
                newTable = dataTable.GetChanges(DataRowState.Modified);
                //恢复原先的样式 
                newTable.RejectChanges();
                if (newTable != null)
                {
                    DataRow[] row = newTable.Select(string.Format("fchrReceiptDetailID='{0}'", dr[strDetailPrimaryKey]), String.Empty);
                    foreach (DataRow drSerial in row)
                    {
                        if (mainTable.Rows[0]["fchrAdjustPositionID"].ToString() != String.Empty)
                        {
                            DataRow[] ziDataRow3 = ds.Tables[ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", dr[strDetailPrimaryKey], drSerial["fchrSN"]), String.Empty, DataViewRowState.CurrentRows);
                            if (ziDataRow3.Length == 0)
                            {
                                if (this.IsExitsAdjustPositionSerialNO(mainTable.Rows[0]["fchrAdjustPositionID"].ToString(), drSerial["fchrSN"].ToString()))
                                {

                                    // Each edited serial still recorded on the saved adjustment
                                    // adds one RES_STR_INFO_0034 line.
                                    ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, drSerial["fchrSN"].ToString());
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 检查保存的DataSet,含有序列号的，不能存在重复序列号
        /// </summary>
        /// <param name="ds">要保存的DataSet</param>
        /// <param name="dr">实体表对象的一行</param>
        private void CheckReportSerial(DataSet ds, DataRow dr, DataTable mainTable, string strDetailPrimaryKey, ref string ErrDesc)  //判断负零售的序列号必须是原销售序列号，正零售的序列号不能重
        {
            //1查询负零售是否存在这个序列号
            //获取负零售单据
            string fchrRetailReportID = Tools.GetStringColumnValue(dr["fchrRetailReportID"]);
            // The report is looked up through dr's own fchrRetailReportID, not Main's. Only the
            // first joined row's fbitNegative is read, and a report that is not found leaves
            // fbitNegative false, so it is checked as a normal sale.
            string strSQLSale = string.Format("select * from RetailReport,retailreportdetail where retailreport.fchrRetailReportID=retailreportdetail.fchrRetailReportID and retailreport.fchrRetailReportID='{0}' ", ToSqlLiteral(fchrRetailReportID));
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQLSale);
            bool fbitNegative = false;
            if (dt != null && dt.Rows.Count > 0)
            {
                fbitNegative = Tools.GetBoolColumnValue(dt.Rows[0]["fbitNegative"]);
            }
            if (fbitNegative)
            {
                // CurrentRows returns the added, modified and unchanged serial rows of this
                // detail. These rows belong to ds itself, so writing fchrErrorInfo below changes
                // the caller's data.
                DataRow[] detailDataRow = ds.Tables[ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}'", dr[strDetailPrimaryKey]), string.Empty, DataViewRowState.CurrentRows);
                foreach (DataRow drSerial in detailDataRow)
                {
                    if (mainTable.Columns.Contains("fchrRetailReportID") && mainTable.Rows[0]["fchrRetailReportID"].ToString() != String.Empty)  //传入负零售单据主表ID 判断是否存在
                    {
                        // A serial number already stored on this same report is accepted with no
                        // further check, so re-saving an existing report does not flag its own
                        // serials.
                        if (this.IsSaveRetailReport(mainTable.Rows[0]["fchrRetailReportID"].ToString(), drSerial["fchrSN"].ToString()))  //如果存在 可以用它自己的序列号 ，不需要验证，如果不存在需要验证其存在性
                        {
                            continue;
                        }
                    }
                    string serialNo = drSerial["fchrSN"].ToString();
                    //序列号是否已保存 
                    if (this.SNIsExists(serialNo))
                    {
                        if (ds.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                        {
                            // fchrErrorInfo is filled only when the serial table has that column;
                            // ErrDesc gets the message in either case.
                            drSerial["fchrErrorInfo"] = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0030, serialNo);
                        }

                        ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0030, serialNo);
                    }
                }
                // Returning here keeps negative reports out of the positive-sale checks below.
                return;
            }
            DataRow[] detailRDataRow = ds.Tables[ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}'", dr[strDetailPrimaryKey]), string.Empty, DataViewRowState.CurrentRows);
            foreach (DataRow drSerial in detailRDataRow)
            {
                string serialNO = drSerial["fchrSN"].ToString();
                //商品是否已保存
                string fchritemid = Tools.GetStringColumnValue(dr["fchritemid"]);
                string fchrfree1 = Tools.GetStringColumnValue(dr["fchrfree1"]);
                string fchrfree2 = Tools.GetStringColumnValue(dr["fchrfree2"]);
                string fchrfree3 = Tools.GetStringColumnValue(dr["fchrfree3"]);
                string fchrfree4 = Tools.GetStringColumnValue(dr["fchrfree4"]);
                string fchrfree5 = Tools.GetStringColumnValue(dr["fchrfree5"]);
                string fchrfree6 = Tools.GetStringColumnValue(dr["fchrfree6"]);
                string fchrfree7 = Tools.GetStringColumnValue(dr["fchrfree7"]);
                string fchrfree8 = Tools.GetStringColumnValue(dr["fchrfree8"]);
                string fchrfree9 = Tools.GetStringColumnValue(dr["fchrfree9"]);
                string fchrfree10 = Tools.GetStringColumnValue(dr["fchrfree10"]);
                string fchrbatchcode = Tools.GetStringColumnValue(dr["fchrbatchcode"]);
                string fdtmProduceDate = Tools.GetStringColumnValue(dr["fdtmproducedate"]);
                if (SysPara.GetBoolean("IsPosManage"))  //posid
                {
                    // Under POS management a Detail table without fchrPosID or fchrRetailReportID
                    // gets no serial check at all.
                    if (ds.Tables["Detail"].Columns.Contains("fchrPosID") && ds.Tables["Detail"].Columns.Contains("fchrRetailReportID"))
                    {
                        if (mainTable.Columns.Contains("fchrRetailReportID") && mainTable.Rows[0]["fchrRetailReportID"].ToString() != String.Empty)  //传入负销售单据主表ID 判断是否存在
                        {
                            // A serial already saved on this report for the same POS is accepted
                            // without further lookup.
                            if (this.IsSaveRetailReport(mainTable.Rows[0]["fchrRetailReportID"].ToString(),
                              drSerial["fchrSN"].ToString(), dr["fchrPosID"].ToString()))  //如果存在 可以用它自己的序列号 ，不需要验证，如果不存在需要验证其存在性
                            {
                                continue;
                            }
                        }
                        // The rule is the reverse of the negative case. Here the serial is
                        // reported with RES_STR_INFO_0031 when SNIsExistsByPosID returns false for
                        // this POS and these goods.
                        if (!this.SNIsExistsByPosID(serialNO, dr["fchrPosID"].ToString(), fchritemid, fchrfree1, fchrfree2,
                            fchrfree3, fchrfree4, fchrfree5, fchrfree6, fchrfree7, fchrfree8, fchrfree9, fchrfree10, fchrbatchcode, fdtmProduceDate))
                        {
                            if (ds.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                            {
                                drSerial["fchrErrorInfo"] = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0031, serialNO);
                            }

                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0031, serialNO);

                        }
                    }
                }
                else
                {
                    if (mainTable.Columns.Contains("fchrRetailReportID") && mainTable.Rows[0]["fchrRetailReportID"].ToString() != String.Empty)  //传入负零售单据主表ID 判断是否存在
                    {
                        if (this.IsSaveRetailReport(mainTable.Rows[0]["fchrRetailReportID"].ToString(), drSerial["fchrSN"].ToString()))  //如果存在 可以用它自己的序列号 ，不需要验证，如果不存在需要验证其存在性
                        {
                            continue;
                        }
                    }

                    // Without POS management the same rule applies through this SNIsExists
                    // overload, and a failure is reported with RES_STR_INFO_0032.
                    if (!this.SNIsExists(serialNO, fchritemid, fchrfree1, fchrfree2, fchrfree3, fchrfree4, fchrfree5, fchrfree6, fchrfree7,
                        fchrfree8, fchrfree9, fchrfree10, fchrbatchcode, fdtmProduceDate))
                    {
                        if (ds.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                        {
                            drSerial["fchrErrorInfo"] = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0032, serialNO);
                        }

                        ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0032, serialNO);
                    }
                }
            }
        }


        /// <summary>
        /// 判断vouchType是否是收入类
        /// </summary>
        /// <param name="vouchTypeName"></param>
        /// <returns></returns>
        private bool IsInput(string vouchTypeName)
        {
            // Codes in the second group return true. Every other code, including the first group
            // and any unlisted one, returns false. Example: "C18" gives true, "C01" gives false,
            // and an unknown "C99" also gives false.
            bool isInput = false;
            switch (vouchTypeName)
            {
                case "C01":   //零售

                case "C03":   //批发退回

                case "C07":  //委托代销退回

                case "C08":   //定金

                case "C10":   //单位内部退货
                case "C32":   //零售退回
                case "C31":   //批发退回
                    isInput = false;
                    break;
                case "C30":  //入库参考
                case "E01":    //外购入库
                case "C15":  //交换入库
                case "C18":   //其他入库
                case "C20":   //盘点
                    isInput = true;
                    break;
            }
            return isInput;
        }
        /// <summary>
        /// 根据序列号和进出ID判断是否序列号单据是否已经保存过
        /// </summary>
        /// <param name="fchrInOutVouchID"></param>
        /// <param name="fchrSN"></param>
        /// <returns></returns>
        private bool IsSave(string fchrInOutVouchID, string fchrSN, string fchrItemID, string fchrFree1, string fchrFree2,
               string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7,
               string fchrFree8, string fchrFree9, string fchrFree10, string fchrbatchcode, string fdtmProduceDate)
        {
            // GetSQLText supplies extra conditions for item, free columns, batch code and
            // production date, appended after the voucher and serial filter.
            bool isSave = false;
            string strSQLText = GetSQLText(fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7,
               fchrFree8, fchrFree9, fchrFree10, fchrbatchcode, fdtmProduceDate);
            string strSQL = string.Format("select fbitTempSave from InOutSerialNO ,InOutVouch,InOutVouchDetail where fchrReceiptID=InOutVouch.fchrInOutVouchID and fchrReceiptDetailID=InOutVouchDetail.fchrInOutVouchDetailID and InOutVouch.fchrInOutVouchID = '{0}' and fchrSN='{1}'  {2} ", ToSqlLiteral(fchrInOutVouchID), ToSqlLiteral(fchrSN), strSQLText);

            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
            // Returns true only when a matching row exists and the first row's fbitTempSave reads
            // false. A temp-saved row or no row gives false.
            if (dt != null && dt.Rows.Count > 0)
            {
                if (!Tools.GetBoolColumnValue(dt.Rows[0][0]))
                {
                    isSave = true;
                }
            }
            return isSave;
        }

        private bool IsSave(string fchrInOutVouchID, string fchrSN, string fchrItemID, string fchrFree1, string fchrFree2,
                 string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7,
                 string fchrFree8, string fchrFree9, string fchrFree10)
        {
            bool isSave = false;
            // Same rule as the overload above, without batch code and production date. This query
            // relates InOutVouchDetail only through fchrReceiptDetailID.
            string strSQLText = GetSQLText(fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7,
               fchrFree8, fchrFree9, fchrFree10);
            string strSQL = string.Format("select fbitTempSave from InOutSerialNO ,InOutVouch,InOutVouchDetail where fchrReceiptID=InOutVouch.fchrInOutVouchID and fchrReceiptDetailID=InOutVouchDetail.fchrInOutVouchDetailID and InOutVouch.fchrInOutVouchID = '{0}' and fchrSN='{1}'  {2} ", ToSqlLiteral(fchrInOutVouchID), ToSqlLiteral(fchrSN), strSQLText);

            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
            if (dt != null && dt.Rows.Count > 0)
            {
                if (!Tools.GetBoolColumnValue(dt.Rows[0][0]))
                {
                    isSave = true;
                }
            }
            return isSave;
        }
        private bool IsSave(string fchrInOutVouchID, string fchrSN, string fchrPosID, string fchrItemID, string fchrFree1, string fchrFree2,
               string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7,
               string fchrFree8, string fchrFree9, string fchrFree10, string fchrbatchcode, string fdtmProduceDate)
        {
            bool isSave = false;
            string strSQL = string.Empty;
            string strSQLText = GetSQLText(fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8,
           fchrFree9, fchrFree10, fchrbatchcode, fdtmProduceDate);
            // A non-empty POS id filters on that POS, while an empty one matches rows whose
            // fchrPosID is null. A null argument is not equal to string.Empty, so it takes the
            // first branch, where ToSqlLiteral turns it into an empty literal.
            if (fchrPosID != string.Empty)
            {

                strSQL = string.Format("select fbitTempSave from InOutSerialNO ,InOutVouch,InOutVouchDetail where fchrReceiptID=InOutVouch.fchrInOutVouchID " +
                    " and InOutVouch.fchrInOutVouchID=InOutVouchDetail.fchrInOutVouchID and fchrReceiptDetailID=InOutVouchDetail.fchrInOutVouchDetailID " +
                    " and InOutVouch.fchrInOutVouchID = '{0}' and fchrSN='{1}' and fchrPosID='{2}' {3}", ToSqlLiteral(fchrInOutVouchID), ToSqlLiteral(fchrSN), ToSqlLiteral(fchrPosID), strSQLText);
            }
            else
            {
                strSQL = string.Format("select fbitTempSave from InOutSerialNO ,InOutVouch,InOutVouchDetail where fchrReceiptID=InOutVouch.fchrInOutVouchID " +
                    " and InOutVouch.fchrInOutVouchID=InOutVouchDetail.fchrInOutVouchID and fchrReceiptDetailID=InOutVouchDetail.fchrInOutVouchDetailID " +
                    "and InOutVouch.fchrInOutVouchID = '{0}' and fchrSN='{1}' and fchrPosID is null  {2}", ToSqlLiteral(fchrInOutVouchID), ToSqlLiteral(fchrSN), strSQLText);
            }

            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
            if (dt != null && dt.Rows.Count > 0)
            {
                // Only the first returned row's fbitTempSave is read. A saved row ranked after a
                // temp-saved one is not considered.
                if (!Tools.GetBoolColumnValue(dt.Rows[0][0]))
                {
                    isSave = true;
                }
            }

            return isSave;

        }

        private bool IsSave(string fchrInOutVouchID, string fchrSN, string fchrPosID, string fchrItemID, string fchrFree1, string fchrFree2,
              string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7,
              string fchrFree8, string fchrFree9, string fchrFree10)
        {
            bool isSave = false;
            string strSQL = string.Empty;
            string strSQLText = GetSQLText(fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8,
           fchrFree9, fchrFree10);
            // POS filtering works as in the overload above: empty means fchrPosID is null.
            if (fchrPosID != string.Empty)
            {

                strSQL = string.Format("select fbitTempSave from InOutSerialNO ,InOutVouch,InOutVouchDetail where fchrReceiptID=InOutVouch.fchrInOutVouchID " +
                    " and InOutVouch.fchrInOutVouchID=InOutVouchDetail.fchrInOutVouchID and fchrReceiptDetailID=InOutVouchDetail.fchrInOutVouchDetailID " +
                    " and InOutVouch.fchrInOutVouchID = '{0}' and fchrSN='{1}' and fchrPosID='{2}' {3}", ToSqlLiteral(fchrInOutVouchID), ToSqlLiteral(fchrSN), ToSqlLiteral(fchrPosID), strSQLText);
            }
            else
            {
                strSQL = string.Format("select fbitTempSave from InOutSerialNO ,InOutVouch,InOutVouchDetail where fchrReceiptID=InOutVouch.fchrInOutVouchID " +
                    " and InOutVouch.fchrInOutVouchID=InOutVouchDetail.fchrInOutVouchID and fchrReceiptDetailID=InOutVouchDetail.fchrInOutVouchDetailID " +
                    "and InOutVouch.fchrInOutVouchID = '{0}' and fchrSN='{1}' and fchrPosID is null  {2}", ToSqlLiteral(fchrInOutVouchID), ToSqlLiteral(fchrSN), strSQLText);
            }

            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
            if (dt != null && dt.Rows.Count > 0)
            {
                // True only for a first row that is not temp-saved, as in the other IsSave
                // overloads.
                if (!Tools.GetBoolColumnValue(dt.Rows[0][0]))
                {
                    isSave = true;
                }
            }

            return isSave;

        }
        /// <summary>
        /// 根据序列号和业务 ID判断是否已经保存,损益的
        /// </summary>
        /// <param name="fchrProfitAndLossID"></param>
        /// <param name="fchrSN"></param>
        /// <returns></returns>
        private bool IsSaveProfitAndLoss(string fchrProfitAndLossID, string fchrSN)
        {
            bool isSave = false;
            // Unlike the voucher checks, any joined row makes this true. No temp-save flag is
            // read.
            string strSQL = string.Format("select * from ProfitAndLoss,ProfitAndLossSerialNO where ProfitAndLoss.fchrProfitAndLossID=ProfitAndLossSerialNO.fchrReceiptID " +
                " and fchrProfitAndLossID = '{0}' and fchrSN='{1}' ", ToSqlLiteral(fchrProfitAndLossID), ToSqlLiteral(fchrSN));
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);

            if (dt != null && dt.Rows.Count > 0)
            {
                isSave = true;
            }
            return isSave;
        }

        private bool IsSaveProfitAndLoss(string fchrProfitAndLossID, string fchrSN, string fchrPosName)
        {
            bool isSave = false;
            string strSQL = string.Empty;
            // A non-empty POS name joins Position and matches by name. An empty name limits the
            // search to detail rows with no POS.
            if (fchrPosName != string.Empty)
            {
                strSQL = string.Format("select * from ProfitAndLoss,ProfitAndLossSerialNO,ProfitAndLossDetail ,Position " +
                    " where ProfitAndLoss.fchrProfitAndLossID=ProfitAndLossSerialNO.fchrReceiptID " +
                    " and ProfitAndLoss.fchrProfitAndLossID=ProfitAndLossDetail.fchrProfitAndLossID " +
                    " and ProfitAndLossDetail.fchrPosID=Position.fchrPosID " +
                    " and ProfitAndLoss.fchrProfitAndLossID = '{0}' and fchrSN='{1}' and fchrPosName='{2}' ", ToSqlLiteral(fchrProfitAndLossID), ToSqlLiteral(fchrSN),
                    ToSqlLiteral(fchrPosName));
            }
            else
            {
                strSQL = string.Format("select * from ProfitAndLoss,ProfitAndLossSerialNO,ProfitAndLossDetail " +
                    " where ProfitAndLoss.fchrProfitAndLossID=ProfitAndLossSerialNO.fchrReceiptID " +
                    " and ProfitAndLoss.fchrProfitAndLossID=ProfitAndLossDetail.fchrProfitAndLossID " +
                    " and ProfitAndLoss.fchrProfitAndLossID = '{0}' and fchrSN='{1}' and fchrPosID is null ", ToSqlLiteral(fchrProfitAndLossID), ToSqlLiteral(fchrSN));
            }

            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);

            // Any row found returns true.
            if (dt != null && dt.Rows.Count > 0)
            {
                isSave = true;
            }

            return isSave;

        }

        /// <summary>
        /// 根据序列号和业务 ID判断是否已经保存,调整的
        /// </summary>
        /// <param name="fchrAdjustPositionID"></param>
        /// <param name="fchrSN"></param>
        /// <returns></returns>
        private bool IsSavechrAdjustPosition(string fchrAdjustPositionID, string fchrSN)
        {
            bool isSave = false;
            // True only when the first row's fbitTempSave reads false. No matching row, or a
            // temp-saved one, returns false.
            string strSQL = string.Format("select fbitTempSave from AdjustPosition,AdjustPositionSerialNO where AdjustPosition.fchrAdjustPositionID=AdjustPositionSerialNO.fchrReceiptID " +
                " and fchrAdjustPositionID = '{0}' and fchrSN='{1}' ", ToSqlLiteral(fchrAdjustPositionID), ToSqlLiteral(fchrSN));
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);

            if (dt != null && dt.Rows.Count > 0)
            {

                if (!Tools.GetBoolColumnValue(dt.Rows[0][0]))
                {
                    isSave = true;
                }
            }
            return isSave;
        }

        private bool IsSavechrAdjustPosition(string fchrAdjustPositionID, string fchrSN, string fchrOutPosID)
        {
            bool isSave = false;
            string strSQL = string.Empty;
            // A non-empty out-POS id filters on it, and an empty one matches detail rows with a
            // null fchrOutPosID.
            if (fchrOutPosID != string.Empty)
            {
                strSQL = string.Format("select fbitTempSave from AdjustPosition,AdjustPositionSerialNO ,AdjustPositionDetail " +
                    "where AdjustPosition.fchrAdjustPositionID=AdjustPositionSerialNO.fchrReceiptID " +
                    " and AdjustPosition.fchrAdjustPositionID=AdjustPositionDetail.fchrAdjustPositionID " +
                    " and AdjustPosition.fchrAdjustPositionID = '{0}' and fchrSN='{1}' and fchrOutPosID='{2}' ", ToSqlLiteral(fchrAdjustPositionID), ToSqlLiteral(fchrSN), ToSqlLiteral(fchrOutPosID));
            }
            else
            {
                strSQL = string.Format("select fbitTempSave from AdjustPosition,AdjustPositionSerialNO ,AdjustPositionDetail " +
                    " where AdjustPosition.fchrAdjustPositionID=AdjustPositionSerialNO.fchrReceiptID " +
                    " and AdjustPosition.fchrAdjustPositionID=AdjustPositionDetail.fchrAdjustPositionID " +
                    " and AdjustPosition.fchrAdjustPositionID = '{0}' and fchrSN='{1}' and fchrOutPosID is null ", ToSqlLiteral(fchrAdjustPositionID), ToSqlLiteral(fchrSN));
            }

            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);

            if (dt != null && dt.Rows.Count > 0)
            {

                // Same temp-save rule as the overload above.
                if (!Tools.GetBoolColumnValue(dt.Rows[0][0]))
                {
                    isSave = true;
                }

            }
            return isSave;

        }
        /// <summary>
        /// 根据序列号和业务 ID判断是否已经保存,零售单据的
        /// </summary>
        /// <param name="fchrRetailReportID"></param>
        /// <param name="fchrSN"></param>
        /// <returns></returns>
        private bool IsSaveRetailReport(string fchrRetailReportID, string fchrSN)
        {
            bool isSave = false;
            StringBuilder builder = new StringBuilder();
            // The three-table join means the serial must be attached to a detail line of that
            // report, not merely to the report header.
            builder.Append(" select * from RetailReport,retailreportdetail, RetailReportSerialNO  where retailreport.fchrRetailReportID=retailreportdetail.fchrretailReportID ");
            builder.Append(" and RetailReportSerialNO.fchrReceiptID=retailreport.fchrRetailReportID and RetailReportSerialNO.fchrReceiptDetailID=retailreportdetail.fchrRetailReportDetailID ");
            builder.Append(string.Format(" and RetailReport.fchrRetailReportID='{0}'", ToSqlLiteral(fchrRetailReportID)));
            builder.Append(string.Format(" and fchrSN='{0}'", ToSqlLiteral(fchrSN)));

            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, builder.ToString());

            // Any matching row makes the serial count as already saved on the report.
            if (dt != null && dt.Rows.Count > 0)
            {
                isSave = true;
            }

            return isSave;
        }

        private bool IsSaveRetailReport(string fchrRetailReportID, string fchrSN, string fchrPosID)
        {
            bool isSave = false;
            StringBuilder builder = new StringBuilder();
            builder.Append(" select * from RetailReport,retailreportdetail, RetailReportSerialNO  where retailreport.fchrRetailReportID=retailreportdetail.fchrretailReportID ");
            builder.Append(" and RetailReportSerialNO.fchrReceiptID=retailreport.fchrRetailReportID and RetailReportSerialNO.fchrReceiptDetailID=retailreportdetail.fchrRetailReportDetailID ");
            builder.Append(string.Format(" and RetailReport.fchrRetailReportID='{0}'", ToSqlLiteral(fchrRetailReportID)));
            builder.Append(string.Format(" and fchrSN='{0}'", ToSqlLiteral(fchrSN)));
            // A non-empty POS id must match, and an empty one matches only detail rows whose
            // fchrPosID is null.
            if (fchrPosID != string.Empty)
            {
                builder.Append(string.Format(" and fchrPosID='{0}'", ToSqlLiteral(fchrPosID)));
            }
            else
            {
                builder.Append(" and fchrPosID is null ");
            }
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, builder.ToString());

            if (dt != null && dt.Rows.Count > 0)
            {
                isSave = true;
            }

            return isSave;

        }
        /// <summary>
        /// 查看是否盘盈
        /// </summary>
        /// <param name="fchrProfitAndLossID"></param>
        /// <returns></returns>
        private bool GetProfitAndLossType(string fchrProfitAndLossID)
        {
            bool isOverFlow = false;
            // Reads the type label of the profit-and-loss document from viewProfitAndLoss.
            string strSQL = string.Format("select ProfitAndLossType from viewProfitAndLoss where fchrProfitAndLossID = '{0}'", ToSqlLiteral(fchrProfitAndLossID));
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
            if (dt != null && dt.Rows.Count > 0)
            {
                // The label is compared with both spellings, in simplified and traditional
                // characters. A missing document or any other label returns false.
                if (Tools.GetStringColumnValue(dt.Rows[0][0]) == "盘盈" || Tools.GetStringColumnValue(dt.Rows[0][0]) == "盤盈")
                {
                    isOverFlow = true;
                }
            }
            return isOverFlow;
        }
        /// <summary>
        /// 检查序列号是否已存在
        /// </summary>
        /// <param name="fchrSN"></param>
        /// <returns></returns>
        private bool SNIsExists(string fchrSN)
        {
            bool isExists = false;
            // Any row in viewSerialNoInVouch with this serial number counts, whatever document or
            // item it belongs to.
            string strSQL = string.Format("select fchrSN from viewSerialNoInVouch where fchrSN = '{0}'", ToSqlLiteral(fchrSN));
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);

            if (dt != null && dt.Rows.Count > 0)
            {
                isExists = true;
            }
            return isExists;
        }

        /// <summary>
        /// 转义SQL字符串常量中的单引号
        /// </summary>
        private static string ToSqlLiteral(object value)
        {
            // Convert.ToString turns null and DBNull into an empty string, and each single quote
            // is doubled so the value can sit inside a quoted SQL literal. Example: a'b becomes
            // a''b.
            return Convert.ToString(value).Replace("'", "''");
        }
    }
}
