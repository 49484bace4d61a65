/*
 * Supplies the handler methods the retail input framework calls, with a sender control and
 * ExternalMethodCallArgs, for the adjust-position bill. Each detail row of that bill moves stock
 * of an item from an out position to an in position. Each handler reads the bill's detail
 * DataTable through args.HandleEvent or a grid's DataSource. It then either fills display columns,
 * or shows a message, selects the offending grid row and returns false. UpdateItemPositionInfo
 * writes flotInquantity and flotOutquantity from ItemStocks, and CheckOutQuantity later reads
 * flotOutquantity. CheckItemStocks nets the whole bill per item, free fields, batch, date and
 * position in session temp tables and compares the result against dbo.f_GetItemUseQuantity.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 调整库存损益信息外部方法类
    /// </summary>
    public class AdjustPosition
    {
        public AdjustPosition()
        {
        }

        #region 更新调整库存损益单单据的出入仓位信息

        /// <summary>
        /// Writes, for each non-empty detail row, the stock on the row's in position into
        /// flotInquantity and on its out position into flotoutquantity. The IsEdit attribute of the
        /// config node selects the path. Without the attribute nothing happens. When it is false,
        /// the ItemStocks quantity is copied as is. When it is true, the effect of the bill as
        /// stored is taken back out, so the figure shows stock without that stored bill. Any
        /// exception is logged and swallowed, so rows already processed keep their new values and
        /// later rows keep their old ones.
        /// </summary>
        public void UpdateItemPositionInfo(Object sender, ExternalMethodCallArgs args)
        {
            bool bitIsEdit = false;
            double dblInQuantity = 0;
            double dblOutQuantity = 0;

            XmlNode configNode = args.ConfigNode;
            try
            {
                // A missing config node or IsEdit attribute ends the method before any row is
                // touched, so both quantity columns keep whatever they held.
                if (configNode == null || configNode.Attributes["IsEdit"] == null)
                {
                    return;
                }

                bitIsEdit = Tools.GetBoolColumnValue(configNode.Attributes["IsEdit"].Value);
                if (bitIsEdit)
                {
                    // The sender is taken as a control. When it sits on a frmDetail form, the bill
                    // ID control is searched on that form's Owner instead, because the search
                    // below starts from myForm.
                    Control btn = sender as Control;
                    Form myForm = btn.FindForm();
                    if (myForm is frmDetail)
                    {
                        myForm = myForm.Owner;
                    }

                    Control fchrAdjustPositionID = HandleEventHelper.FindControl("fchrAdjustPositionID", myForm);
                    string fchrAdjustPositionIDValue = HandleEventHelper.GetControlValue(fchrAdjustPositionID);

                    // Loads the stored detail rows of this bill, but only when the stored header
                    // has fbitTempSave null or 0. For a bill that is only temporarily saved, or
                    // not stored at all, tempTable is empty and no correction is applied below.
                    // The same quoted ID fills both {0} places.
                    string strSql = string.Format("Select * from AdjustPositionDetail Where fchrAdjustPositionID='{0}' and  exists(select fbitTempSave from  AdjustPosition where fchradjustpositionid = '{0}' and IsNull(fbitTempSave,0) =0  ) ",
                        SqlText(fchrAdjustPositionIDValue));
                    // The stored rows are read once, before the loop, and afterwards only filtered
                    // in memory for each row.
                    DataSet myDataSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql);
                    DataTable tempTable = myDataSet.Tables[0];

                    // These are the rows as edited in the form. Their own in and out positions,
                    // not the stored ones, decide which stock row is read.
                    DataTable dataTable = args.HandleEvent.GetDetailTable();
                    for (int rowIndex = 0; rowIndex < dataTable.Rows.Count; rowIndex++)
                    {
                        // Both totals restart at zero for every row, so no value carries over from
                        // the previous row.
                        dblInQuantity = 0;
                        dblOutQuantity = 0;
                        if (HandleEvent.IsEmptyRow(dataTable.Rows[rowIndex]))
                        {
                            continue;
                        }

                        // Three filters share one prefix. sqlWhere2 goes to ItemStocks as SQL and
                        // tests fchrPosID. sqlWhere3 runs against tempTable and matches stored
                        // rows whose in position is this position. sqlWhere4 runs against
                        // tempTable and matches stored rows whose out position is this position.
                        StringBuilder sqlComm2 = new StringBuilder();
                        StringBuilder sqlWhere2 = new StringBuilder();
                        StringBuilder sqlWhere3 = new StringBuilder();
                        StringBuilder sqlWhere4 = new StringBuilder();

                        sqlComm2.Append(" SELECT IsNull(flotQuantity,0) as flotQuantity ");
                        sqlComm2.Append(" FROM ItemStocks WHERE ");
                        // Item, the ten free fields and the batch code must all match. SqlText
                        // turns null or DBNull into an empty string, and IsNull on the column side
                        // maps null to an empty string, so a blank value in the row matches a null
                        // column.
                        sqlWhere2.AppendFormat(" fchritemid='{0}'", SqlText(dataTable.Rows[rowIndex]["fchritemid"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree1,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree1"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree2,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree2"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree3,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree3"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree4,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree4"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree5,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree5"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree6,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree6"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree7,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree7"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree8,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree8"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree9,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree9"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree10,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree10"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrBatchCode,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrBatchCode"]));
                        // sqlWhere3 and sqlWhere4 start as copies of the shared prefix. The date
                        // and position parts appended next differ between the three filters.
                        sqlWhere3.Append(sqlWhere2.ToString());
                        sqlWhere4.Append(sqlWhere2.ToString());

                        // A blank production date must match a null date. Otherwise the SQL filter
                        // compares both sides converted to datetime with style 121. The two
                        // in-memory filters instead compare the date column with the row's text
                        // through ISNULL, which DataTable.Select expressions support.
                        if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dataTable.Rows[rowIndex]["fdtmProduceDate"])))
                        {
                            sqlWhere2.Append(" And fdtmProduceDate IS NULL");
                            sqlWhere3.Append(" And fdtmProduceDate IS NULL");
                            sqlWhere4.Append(" And fdtmProduceDate IS NULL");
                        }
                        else
                        {
                            sqlWhere2.AppendFormat(" And Convert(datetime,IsNull(fdtmProduceDate,''),121)=Convert(datetime,IsNull('{0}',''),121) ", SqlText(dataTable.Rows[rowIndex]["fdtmProduceDate"]));
                            sqlWhere3.AppendFormat(" And ISNULL(fdtmProduceDate,'') ='{0}'", SqlText(dataTable.Rows[rowIndex]["fdtmProduceDate"]));
                            sqlWhere4.AppendFormat(" And ISNULL(fdtmProduceDate,'') ='{0}'", SqlText(dataTable.Rows[rowIndex]["fdtmProduceDate"]));
                        }
                        // An empty in position stands for stock held without a position, so each
                        // filter then requires its position column to be null.
                        if (string.IsNullOrEmpty(dataTable.Rows[rowIndex]["fchrInPosID"].ToString()))
                        {
                            sqlWhere2.Append(" And fchrPosID IS NULL");
                            sqlWhere3.Append(" And fchrInPosID IS NULL");
                            sqlWhere4.Append(" And fchrOutPosID IS NULL");
                        }
                        else
                        {
                            sqlWhere2.AppendFormat(" And fchrPosID='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrInPosID"]));
                            sqlWhere3.AppendFormat(" And fchrInPosID='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrInPosID"]));
                            sqlWhere4.AppendFormat(" And fchrOutPosID='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrInPosID"]));
                        }
                        // Only sqlWhere2 becomes SQL; the other two stay as DataTable.Select
                        // filters on tempTable.
                        sqlComm2.Append(sqlWhere2.ToString());

                        // Only the first ItemStocks row is used, and with no matching row the
                        // stock counts as 0.
                        DataSet dataSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sqlComm2.ToString());
                        DataTable dataTableQty = dataSet.Tables[0];
                        if (dataTableQty.Rows.Count > 0)
                        {
                            dblInQuantity = Tools.GetDblColumnValue(dataTableQty.Rows[0]["flotQuantity"]);
                        }
                        else
                        {
                            dblInQuantity = 0;
                        }

                        // Removes the stored bill's effect from the stock figure. Example:
                        // ItemStocks shows 10 on position A, and the stored bill moved 3 into A on
                        // one row and 2 out of A on another. The 3 is subtracted for the row whose
                        // fchrInPosID is A and the 2 is added back for the row whose fchrOutPosID
                        // is A, giving 10 - 3 + 2 = 9.
                        DataRow[] drs = tempTable.Select(sqlWhere3.ToString());
                        foreach (DataRow dr in drs)
                        {
                            dblInQuantity = dblInQuantity - Tools.GetDblColumnValue(dr["flotQuantity"]);
                        }

                        DataRow[] drs1 = tempTable.Select(sqlWhere4.ToString());
                        foreach (DataRow dr in drs1)
                        {
                            dblInQuantity = dblInQuantity + Tools.GetDblColumnValue(dr["flotQuantity"]);
                        }
                        // A DataRow column lookup falls back to a case-insensitive match when the
                        // name is unambiguous, so flotInquantity here and the other spellings in
                        // this class address the same column.
                        dataTable.Rows[rowIndex]["flotInquantity"] = dblInQuantity;

                        #region //出仓位
                        // Same computation for the out position. The three filters are rebuilt
                        // from scratch with fchrOutPosID, and the result goes to flotoutquantity.
                        // Stored rows are again subtracted when their in position equals this out
                        // position and added back when their out position does.
                        sqlComm2 = new StringBuilder();
                        sqlWhere2 = new StringBuilder();
                        sqlWhere3 = new StringBuilder();
                        sqlWhere4 = new StringBuilder();

                        sqlComm2.Append(" SELECT IsNull(flotQuantity,0) as flotQuantity ");
                        sqlComm2.Append(" FROM ItemStocks WHERE ");
                        sqlWhere2.AppendFormat(" fchritemid='{0}'", SqlText(dataTable.Rows[rowIndex]["fchritemid"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree1,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree1"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree2,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree2"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree3,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree3"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree4,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree4"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree5,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree5"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree6,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree6"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree7,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree7"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree8,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree8"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree9,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree9"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrFree10,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree10"]));
                        sqlWhere2.AppendFormat(" And IsNull(fchrBatchCode,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrBatchCode"]));
                        sqlWhere3.Append(sqlWhere2.ToString());
                        sqlWhere4.Append(sqlWhere2.ToString());

                        if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dataTable.Rows[rowIndex]["fdtmProduceDate"])))
                        {
                            sqlWhere2.Append(" And fdtmProduceDate IS NULL");
                            sqlWhere3.Append(" And fdtmProduceDate IS NULL");
                            sqlWhere4.Append(" And fdtmProduceDate IS NULL");
                        }
                        else
                        {
                            sqlWhere2.AppendFormat(" And Convert(datetime,IsNull(fdtmProduceDate,''),121)=Convert(datetime,IsNull('{0}',''),121) ", SqlText(dataTable.Rows[rowIndex]["fdtmProduceDate"]));
                            sqlWhere3.AppendFormat(" And ISNULL(fdtmProduceDate,'') ='{0}'", SqlText(dataTable.Rows[rowIndex]["fdtmProduceDate"]));
                            sqlWhere4.AppendFormat(" And ISNULL(fdtmProduceDate,'') ='{0}'", SqlText(dataTable.Rows[rowIndex]["fdtmProduceDate"]));
                        }
                        if (string.IsNullOrEmpty(dataTable.Rows[rowIndex]["fchrOutPosID"].ToString()))
                        {
                            sqlWhere2.Append(" And fchrPosID IS NULL");
                            sqlWhere3.Append(" And fchrInPosID IS NULL");
                            sqlWhere4.Append(" And fchrOutPosID IS NULL");
                        }
                        else
                        {
                            sqlWhere2.AppendFormat(" And fchrPosID='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrOutPosID"]));
                            sqlWhere3.AppendFormat(" And fchrInPosID='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrOutPosID"]));
                            sqlWhere4.AppendFormat(" And fchrOutPosID='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrOutPosID"]));
                        }
                        sqlComm2.Append(sqlWhere2.ToString());

                        // The out-position stock read follows the same connection and first-row
                        // rule as the in position.
                        dataSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sqlComm2.ToString());
                        dataTableQty = dataSet.Tables[0];
                        if (dataTableQty.Rows.Count > 0)
                        {
                            dblOutQuantity = Tools.GetDblColumnValue(dataTableQty.Rows[0]["flotQuantity"]);
                        }
                        else
                        {
                            dblOutQuantity = 0;
                        }

                        // Example: stock on position B is 4 and the stored bill moved 4 out of B.
                        // No stored row has B as its in position and one has it as its out
                        // position, so 4 + 4 = 8 is shown, the quantity before the stored bill
                        // took effect.
                        DataRow[] drs2 = tempTable.Select(sqlWhere3.ToString());
                        foreach (DataRow dr2 in drs2)
                        {
                            dblOutQuantity = dblOutQuantity - Tools.GetDblColumnValue(dr2["flotQuantity"]);
                        }

                        DataRow[] drs3 = tempTable.Select(sqlWhere4.ToString());
                        foreach (DataRow dr3 in drs3)
                        {
                            dblOutQuantity = dblOutQuantity + Tools.GetDblColumnValue(dr3["flotQuantity"]);
                        }
                        dataTable.Rows[rowIndex]["flotoutquantity"] = dblOutQuantity;

                        #endregion
                    }
                }
                else
                {
                    // Not in edit mode: both columns receive the plain ItemStocks quantity, with
                    // no correction for any stored version of the bill, and 0 when no stock row
                    // matches.
                    DataTable dataTable = args.HandleEvent.GetDetailTable();
                    for (int rowIndex = 0; rowIndex < dataTable.Rows.Count; rowIndex++)
                    {
                        if (HandleEvent.IsEmptyRow(dataTable.Rows[rowIndex]))
                        {
                            continue;
                        }

                        StringBuilder sqlComm2 = new StringBuilder();

                        sqlComm2.Append(" SELECT IsNull(flotQuantity,0) as flotQuantity ");
                        sqlComm2.Append(" FROM ItemStocks");
                        sqlComm2.AppendFormat(" WHERE fchritemid='{0}'", SqlText(dataTable.Rows[rowIndex]["fchritemid"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree1,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree1"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree2,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree2"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree3,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree3"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree4,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree4"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree5,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree5"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree6,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree6"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree7,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree7"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree8,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree8"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree9,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree9"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree10,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree10"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrBatchCode,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrBatchCode"]));
                        // Here the position condition is appended before the date condition, which
                        // makes no difference to the SQL result.
                        if (string.IsNullOrEmpty(dataTable.Rows[rowIndex]["fchrInPosID"].ToString()))
                        {
                            sqlComm2.Append(" And fchrPosID IS NULL");
                        }
                        else
                        {
                            sqlComm2.AppendFormat(" And fchrPosID='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrInPosID"]));
                        }
                        if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dataTable.Rows[rowIndex]["fdtmProduceDate"])))
                        {
                            sqlComm2.Append(" And fdtmProduceDate IS NULL");
                        }
                        else
                        {
                            sqlComm2.AppendFormat(" And Convert(datetime,IsNull(fdtmProduceDate,''),121)=Convert(datetime,IsNull('{0}',''),121) ", SqlText(dataTable.Rows[rowIndex]["fdtmProduceDate"]));
                        }

                        // One query per position per row, each on SysPara.ConnectionString.
                        DataSet dataSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sqlComm2.ToString());
                        DataTable dataTableQty = dataSet.Tables[0];
                        if (dataTableQty.Rows.Count > 0)
                        {
                            // The stored value is the object returned by the query, already forced
                            // to a number by IsNull in the select list.
                            dataTable.Rows[rowIndex]["flotInquantity"] = dataTableQty.Rows[0]["flotQuantity"];
                        }
                        else
                        {
                            dataTable.Rows[rowIndex]["flotInquantity"] = 0;
                        }

                        #region //出仓位
                        // The out position repeats the lookup with fchrOutPosID in place of
                        // fchrInPosID and writes flotOutquantity.
                        sqlComm2 = new StringBuilder();

                        sqlComm2.Append(" SELECT IsNull(flotQuantity,0) as flotQuantity ");
                        sqlComm2.Append(" FROM ItemStocks");
                        sqlComm2.AppendFormat(" WHERE fchritemid='{0}'", SqlText(dataTable.Rows[rowIndex]["fchritemid"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree1,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree1"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree2,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree2"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree3,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree3"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree4,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree4"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree5,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree5"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree6,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree6"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree7,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree7"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree8,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree8"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree9,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree9"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrFree10,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrFree10"]));
                        sqlComm2.AppendFormat(" And IsNull(fchrBatchCode,'')='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrBatchCode"]));
                        if (string.IsNullOrEmpty(dataTable.Rows[rowIndex]["fchrOutPosID"].ToString()))
                        {
                            sqlComm2.Append(" And fchrPosID IS NULL");
                        }
                        else
                        {
                            sqlComm2.AppendFormat(" And fchrPosID='{0}'", SqlText(dataTable.Rows[rowIndex]["fchrOutPosID"]));
                        }
                        if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dataTable.Rows[rowIndex]["fdtmProduceDate"])))
                        {
                            sqlComm2.Append(" And fdtmProduceDate IS NULL");
                        }
                        else
                        {
                            sqlComm2.AppendFormat(" And Convert(datetime,IsNull(fdtmProduceDate,''),121)=Convert(datetime,IsNull('{0}',''),121) ", SqlText(dataTable.Rows[rowIndex]["fdtmProduceDate"]));
                        }

                        dataSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sqlComm2.ToString());
                        dataTableQty = dataSet.Tables[0];
                        if (dataTableQty.Rows.Count > 0)
                        {
                            dataTable.Rows[rowIndex]["flotOutquantity"] = dataTableQty.Rows[0]["flotQuantity"];
                        }
                        else
                        {
                            dataTable.Rows[rowIndex]["flotOutquantity"] = 0;
                        }
                        #endregion
                    }
                }
            }
            catch (Exception ex)
            {
                // A failing query or missing column ends the whole loop here. Only a log line is
                // written and the caller sees no error.
                Logger.WriteLine("[InputData.AdjustPosition][UpdateItemPositionInfo]" + ex.Message);
            }
        }
        #endregion

        #region 检查出、入仓位是否相同
        /// <summary>
        /// Returns false at the first non-empty detail row whose in and out positions compare equal
        /// as strings, after a warning and selecting that row; otherwise returns true. Two empty
        /// positions also compare equal, so a row with neither position filled fails. The table row
        /// index i is used directly as the grid row index.
        /// </summary>
        public bool CheckInOutPosition(Object sender, ExternalMethodCallArgs args)
        {
            HandleEvent he = args.HandleEvent;
            DataTable dtPsInOutDetail = he.GetDetailTable();
            ExUltraGrid dgDetail = he.InitFormClass.DGrid;
            for (int i = 0; i < dtPsInOutDetail.Rows.Count; i++)
            {
                if (!HandleEvent.IsEmptyRow(dtPsInOutDetail.Rows[i]))
                {
                    if (dtPsInOutDetail.Rows[i]["fchrInPosID"].ToString() == dtPsInOutDetail.Rows[i]["fchrOutPosID"].ToString())
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0001);
                        dgDetail.UnSelectAll();
                        dgDetail.Select(i);
                        dgDetail.CurrentRowIndex = i;
                        return false;
                    }
                }
            }
            return true;
        }
        #endregion

        #region 检查出、入仓位单据商品数量
        /// <summary>
        /// Rejects a duplicated row among rows that leave the in or out position blank. For each
        /// such non-empty row it builds a DataTable.Select filter on item, free fields, batch, both
        /// positions and date, then counts the matches in the same table. The count includes the
        /// row itself, so more than one match means another row shares its key, and the first such
        /// row is reported and selected. Rows with both positions filled are never checked here.
        /// </summary>
        public bool CheckItemInfo(Object sender, ExternalMethodCallArgs args)
        {
            HandleEvent he = args.HandleEvent;
            DataTable dtPsInOutDetail = he.GetDetailTable();
            ExUltraGrid dgDetail = he.InitFormClass.DGrid;
            for (int i = 0; i < dtPsInOutDetail.Rows.Count; i++)
            {
                if (HandleEvent.IsEmptyRow(dtPsInOutDetail.Rows[i]))
                {
                    continue;
                }
                // Only rows with a blank in position or a blank out position go through the
                // duplicate test.
                if (string.IsNullOrEmpty(dtPsInOutDetail.Rows[i]["fchrInPosID"].ToString()) ||
                    string.IsNullOrEmpty(dtPsInOutDetail.Rows[i]["fchrOutPosID"].ToString()))
                {
                    StringBuilder sbQuery = new StringBuilder();

                    sbQuery.AppendFormat(" fchritemid='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchritemid"]));
                    sbQuery.AppendFormat(" And IsNull(fchrFree1,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrFree1"]));
                    sbQuery.AppendFormat(" And IsNull(fchrFree2,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrFree2"]));
                    sbQuery.AppendFormat(" And IsNull(fchrFree3,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrFree3"]));
                    sbQuery.AppendFormat(" And IsNull(fchrFree4,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrFree4"]));
                    sbQuery.AppendFormat(" And IsNull(fchrFree5,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrFree5"]));
                    sbQuery.AppendFormat(" And IsNull(fchrFree6,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrFree6"]));
                    sbQuery.AppendFormat(" And IsNull(fchrFree7,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrFree7"]));
                    sbQuery.AppendFormat(" And IsNull(fchrFree8,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrFree8"]));
                    sbQuery.AppendFormat(" And IsNull(fchrFree9,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrFree9"]));
                    sbQuery.AppendFormat(" And IsNull(fchrFree10,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrFree10"]));
                    sbQuery.AppendFormat(" And IsNull(fchrBatchCode,'')='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrBatchCode"]));
                    // An empty position in this row matches null or an empty string in the other
                    // rows, so both count as the same blank position.
                    if (string.IsNullOrEmpty(dtPsInOutDetail.Rows[i]["fchrInPosID"].ToString()))
                    {
                        sbQuery.Append(" And (fchrInPosID IS NULL OR fchrInPosID = '')");
                    }
                    else
                    {
                        sbQuery.AppendFormat(" And fchrInPosID='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrInPosID"]));
                    }
                    if (string.IsNullOrEmpty(dtPsInOutDetail.Rows[i]["fchrOutPosID"].ToString()))
                    {
                        sbQuery.Append(" And (fchrOutPosID IS NULL OR fchrOutPosID = '')");
                    }
                    else
                    {
                        sbQuery.AppendFormat(" And fchrOutPosID='{0}'", SqlText(dtPsInOutDetail.Rows[i]["fchrOutPosID"]));
                    }
                    // A blank date matches only null dates; a filled date is compared as text
                    // through ISNULL.
                    if (string.IsNullOrEmpty(dtPsInOutDetail.Rows[i]["fdtmProduceDate"].ToString()))
                    {
                        sbQuery.Append(" And fdtmProduceDate IS NULL ");
                    }
                    else
                    {
                        sbQuery.AppendFormat(" And ISNULL(fdtmProduceDate,'') ='{0}' ", SqlText(dtPsInOutDetail.Rows[i]["fdtmProduceDate"]));
                    }

                    // Select with only a filter skips rows marked deleted, so deleted rows never
                    // count as duplicates.
                    if (dtPsInOutDetail.Select(sbQuery.ToString()).Length > 1)
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0002);

                        dgDetail.UnSelectAll();
                        dgDetail.Select(i);
                        dgDetail.CurrentRowIndex = i;
                        return false;
                    }
                }
            }
            return true;
        }
        #endregion

        #region 检查单据商品的业务属性
        /// <summary>
        /// 根据指定字段检查商品的业务属性值，1表示该单据中存在需要检查的商品
        /// </summary>
        /// <param name="strItemID"></param>
        /// <param name="strFreeName"></param>
        /// <returns></returns>
        public bool CheckItemBitFree(string strItemID, string strFreeName)
        {
            // Reads one column of the Item row named by strFreeName, which is placed in the select
            // list as given and so must be a column name of Item. The result is true only when
            // that value converts to a nonzero integer. No matching item gives null and false, and
            // a SqlException, such as an unknown column, also gives false. Example: a stored value
            // of 1 gives true, 0 gives false.
            string strSelectSQL = "";
            int intResult = 0;

            SqlConnection myConn = new SqlConnection();
            // Uses the SysConn system parameter rather than SysPara.ConnectionString. The
            // connection is not opened here before being handed to ExecuteScalar.
            myConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());

            try
            {
                strSelectSQL = string.Format("Select {0} AS Free FROM Item WHERE fchrItemID='{1}'",
                    strFreeName, SqlText(strItemID));

                object obResult = SqlAccess.ExecuteScalar(myConn, CommandType.Text, strSelectSQL);
                if (obResult != null)
                {
                    intResult = Tools.GetIntColumnValue(obResult);
                }
                else
                {
                    intResult = 0;
                }

                if (intResult == 0)
                {
                    return false;
                }

                return true;
            }
            catch (SqlException)
            {
                return false;
            }
        }
        #endregion

        #region 过账前调整的仓位管理检查，检查是否存在商品仓位为空的记录
        /// <summary>
        /// 过账前调整的仓位管理检查，检查是否存在商品仓位为空的记录
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool PostChangeManage(Object sender, ExternalMethodCallArgs args)
        {
            // Runs only when both IsPosManage and PosMustInputOnVoucherRow are on; otherwise it
            // returns true at once. It walks DTDetail of the grid named NAME382 and fails at the
            // first row, not marked deleted, whose item exists in Item and whose out-position
            // field, then in-position field, is empty. Both field names come from the
            // PostCodeFieldOut and PostCodeFieldIn attributes, and a field missing from the table
            // is not checked. Any exception, including a missing attribute, is logged and the
            // method returns true.
            try
            {
                bool blIsPosManage = SysPara.GetBoolean("IsPosManage");
                if (!blIsPosManage)
                {
                    return true;
                }

                if (!SysPara.GetBoolean("PosMustInputOnVoucherRow"))
                {
                    return true;
                }

                HandleEvent he = args.HandleEvent;
                // The grid is cast with as, so another control type gives null, and the next line
                // then throws into the catch block, which passes the check.
                ExUltraGrid curGrid = (UFIDA.Retail.Components.HandleEventHelper.FindControl("NAME382",
                    he.SourceForm) as ExUltraGrid);
                DataSet ds = (DataSet)curGrid.DataSource;
                DataTable dt = ds.Tables["DTDetail"];

                // A detail table without fchrItemID passes unchecked.
                if (!dt.Columns.Contains("fchrItemID"))
                {
                    return true;
                }

                string fieldPostCode = args.ConfigNode.Attributes["PostCodeFieldOut"].Value;
                string fieldPostCode1 = args.ConfigNode.Attributes["PostCodeFieldIn"].Value;

                string fchritemid = "";
                string fchritemname = "";
                DataRow drItem;
                int rowCount = 0;
                // rowCount counts only rows not marked deleted, so rowCount - 1 is the row's
                // position among those rows, and that is the index used to select it in the grid.
                // Example: rows 0 and 2 are live and row 1 is deleted; a failure on row 2 selects
                // grid row 1.
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    if (dt.Rows[i].RowState != DataRowState.Deleted)
                    {
                        rowCount++;
                        fchritemid = Tools.GetStringColumnValue(dt.Rows[i]["fchrItemID"]);

                        // Rows whose item is not found in Item, or whose lookup fails, are
                        // skipped. The found item's name feeds the warning text.
                        drItem = GetItemName(fchritemid);

                        if (drItem != null)
                        {
                            if (dt.Columns.Contains(fieldPostCode))
                            {
                                // Empty means the column's text is an empty string. The
                                // out-position test runs first, so a row missing both positions
                                // reports the out position.
                                if (Tools.GetStringColumnValue(dt.Rows[i][fieldPostCode]).Equals(""))
                                {
                                    fchritemname = Tools.GetStringColumnValue(drItem["fchritemname"]);
                                    curGrid.UnSelectAll();
                                    curGrid.Select(rowCount - 1);
                                    curGrid.CurrentRowIndex = rowCount - 1;
                                    RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0003, fchritemname));
                                    return false;
                                }
                            }
                            if (dt.Columns.Contains(fieldPostCode1))
                            {
                                if (Tools.GetStringColumnValue(dt.Rows[i][fieldPostCode1]).Equals(""))
                                {
                                    fchritemname = Tools.GetStringColumnValue(drItem["fchritemname"]);
                                    curGrid.UnSelectAll();
                                    curGrid.Select(rowCount - 1);
                                    curGrid.CurrentRowIndex = rowCount - 1;
                                    RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0004, fchritemname));
                                    return false;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("[AdjustPosition]" + ex.Message);
            }

            return true;
        }
        #endregion

        #region 出仓位数量是否小于调整数量
        /// <summary>
        /// Fails at the first non-empty row that has no in position and whose flotQuantity exceeds
        /// flotOutquantity, showing a warning and selecting that row. Rows with an in position are
        /// not compared. flotOutquantity is the column UpdateItemPositionInfo fills, so the test
        /// uses whatever that method last wrote. Example: quantity 6 against out quantity 5 fails,
        /// while 5 against 5 passes.
        /// </summary>
        public bool CheckOutQuantity(Object sender, ExternalMethodCallArgs args)
        {
            HandleEvent he = args.HandleEvent;
            DataTable dtPsInOutDetail = he.GetDetailTable();
            ExUltraGrid dgDetail = he.InitFormClass.DGrid;
            for (int i = 0; i < dtPsInOutDetail.Rows.Count; i++)
            {
                if (HandleEvent.IsEmptyRow(dtPsInOutDetail.Rows[i]))
                {
                    continue;
                }
                if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dtPsInOutDetail.Rows[i]["fchrInPosID"])) &&
                    Tools.GetDblColumnValue(dtPsInOutDetail.Rows[i]["flotQuantity"]) >
                    Tools.GetDblColumnValue(dtPsInOutDetail.Rows[i]["flotOutquantity"]))
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0005);
                    dgDetail.UnSelectAll();
                    dgDetail.Select(i);
                    dgDetail.CurrentRowIndex = i;
                    return false;
                }
            }
            return true;
        }
        #endregion

        #region 检查单据商品数量是否小于库存数量
        /// <summary>
        /// 检查单据商品数量是否小于库存数量
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckItemStocks(Object sender, ExternalMethodCallArgs args)
        {
            // Checks the whole bill against usable stock per item, free fields, batch, production
            // date and position. Every step runs in one transaction on one connection, so the
            // session temp tables stay visible throughout. A true IsCheckItemStocks system
            // parameter passes at once. A stored version of the bill with fbitTempSave 0 enters
            // the temp tables with negated quantities and the grid rows enter with their own, so
            // the check sees only the change this edit brings. On the first offending group it
            // selects a matching grid row, shows GetErrorMessage's text and returns false. Any
            // exception is shown and also returns false.
            try
            {
                if (Tools.GetBoolSysPara("IsCheckItemStocks"))
                {
                    return true;
                }

                HandleEvent he = args.HandleEvent;
                Init myInit = he.InitFormClass;
                XmlNode node = args.ConfigNode;
                // A config node without BillIDControl, or later without BillIDControlType, makes
                // the check fail rather than pass.
                if (node == null || node.Attributes["BillIDControl"] == null)
                {
                    return false;
                }
                string strBillIDControl = Tools.GetStringColumnValue(node.Attributes["BillIDControl"].Value);
                // The control is searched on myInit.MainForm, and its value is read according to
                // BillIDControlType. An empty strBillID means nothing of this bill is stored yet.
                Control controlBillID = HandleEvent.FindControl(strBillIDControl, myInit.MainForm);
                if (node == null || node.Attributes["BillIDControlType"] == null)
                {
                    return false;
                }
                string strBillIDControlType = Tools.GetStringColumnValue(node.Attributes["BillIDControlType"].Value);
                string strBillID = HandleEventHelper.GetControlValues(controlBillID, strBillIDControlType);

                ExUltraGrid myGrid = myInit.DGrid;
                DataSet myDataSet = myGrid.DataSource as DataSet;
                // The grid's DataSource must be a DataSet holding the table named by
                // ApplicationConstraints.DetailTableName. Its rows are both uploaded below and
                // later searched for the row to select.
                DataTable dataTable = myDataSet.Tables[ApplicationConstraints.DetailTableName];

                SqlConnection myConnection = new SqlConnection(SqlAccess.GetConnectionString());
                try
                {
                    if (myConnection == null)
                    {
                        return false;
                    }
                    if (myConnection.State != ConnectionState.Open)
                    {
                        SqlAccess.Open(myConnection);
                    }
                    // All later commands go through this transaction and therefore run on
                    // myConnection. A #-prefixed table exists only in this session and would not
                    // be visible to a command on another connection.
                    IDbTransaction transaction = SqlAccess.BeginTransaction(myConnection);

                    #region 创建临时表
                    string strCommand = string.Empty;
                    // For a new bill, WHERE 1=2 creates both temp tables with the needed columns
                    // and no rows. For a stored bill, its rows are copied with flotQuantity
                    // negated, once keyed by in position and once by out position.
                    if (string.IsNullOrEmpty(strBillID))
                    {
                        strCommand = "SELECT fchrItemID,flotQuantity,fchrFree1,fchrFree2,fchrFree3,fchrFree4,fchrFree5,fchrFree6," +
                                          "fchrFree7,fchrFree8,fchrFree9,fchrFree10,fchrBatchCode,fdtmProduceDate,fchrInPosID " +
                                          "INTO #TempInPosDetail FROM AdjustPositionDetail WHERE 1=2; ";
                        strCommand += "SELECT fchrItemID,flotQuantity,fchrFree1,fchrFree2,fchrFree3,fchrFree4,fchrFree5,fchrFree6," +
                                          "fchrFree7,fchrFree8,fchrFree9,fchrFree10,fchrBatchCode,fdtmProduceDate,fchrOutPosID " +
                                          "INTO #TempOutPosDetail FROM AdjustPositionDetail WHERE 1=2; ";
                    }
                    else
                    {
                        strCommand = string.Format("SELECT fchrItemID,(-1 * flotQuantity) as flotQuantity ,fchrFree1,fchrFree2,fchrFree3,fchrFree4,fchrFree5,fchrFree6,fchrFree7," +
                                                      "fchrFree8,fchrFree9,fchrFree10,fchrBatchCode,fdtmProduceDate,fchrInPosID INTO #TempInPosDetail " +
                                                      "FROM AdjustPositionDetail WHERE fchrAdjustPositionID='{0}' AND Exists(SELECT fbitTempSave FROM AdjustPosition WHERE fchrAdjustPositionID='{0}' AND fbitTempSave=0); ", SqlText(strBillID));
                        strCommand += string.Format("SELECT fchrItemID,(-1 * flotQuantity) as flotQuantity,fchrFree1,fchrFree2,fchrFree3,fchrFree4,fchrFree5,fchrFree6,fchrFree7," +
                                                      "fchrFree8,fchrFree9,fchrFree10,fchrBatchCode,fdtmProduceDate,fchrOutPosID INTO #TempOutPosDetail " +
                                                      "FROM AdjustPositionDetail WHERE fchrAdjustPositionID='{0}' AND Exists(SELECT fbitTempSave FROM AdjustPosition WHERE fchrAdjustPositionID='{0}' AND fbitTempSave=0); ", SqlText(strBillID));
                    }
                    // One batch creates both temp tables, and they must exist before the schema
                    // reads below.
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strCommand);
                    #endregion 创建临时表

                    // WHERE 1=2 returns only the temp table's schema, so tempTableIn starts empty
                    // with the server's column set. It and the copy both carry the temp table's
                    // name for the bulk copy.
                    strCommand = "SELECT * FROM #TempInPosDetail WHERE 1=2 ";
                    var tempInpos = SqlAccess.ExecuteDataset(transaction, CommandType.Text, strCommand);
                    DataTable tempTableIn = tempInpos.Tables[0];
                    tempTableIn.TableName = "#TempInPosDetail";
                    // The copy of the grid rows is accepted inside a new DataSet, which commits
                    // pending edits and removes rows marked deleted. Merge then appends it, and
                    // MissingSchemaAction.Ignore drops every grid column the temp table lacks, so
                    // only the stock key columns and the positive quantity arrive.
                    DataTable copy= dataTable.Copy();
                    copy.TableName = "#TempInPosDetail";
                    new DataSet() { Tables = { copy } }.AcceptChanges();
                    tempTableIn.Merge(copy, true, MissingSchemaAction.Ignore);
                    // Sends the merged rows into #TempInPosDetail within the same transaction.
                    SqlAccess.ExecuteSqlBulkCopy(transaction, myConnection, tempInpos);

                    // Same upload for the out side. The full grid copy goes to #TempOutPosDetail,
                    // which keeps fchrOutPosID as its only position column.
                    strCommand = "SELECT * FROM #TempOutPosDetail WHERE 1=2 ";
                    DataSet dsTempTable1 = SqlAccess.ExecuteDataset(transaction, CommandType.Text, strCommand);
                    DataTable tempTableOut = dsTempTable1.Tables[0];
                    tempTableOut.TableName = "#TempOutPosDetail";
                    DataTable copy1= dataTable.Copy();
                    copy1.TableName = "#TempOutPosDetail";
                    new DataSet() { Tables = { copy1 } }.AcceptChanges();
                    tempTableOut.Merge(copy1, true, MissingSchemaAction.Ignore);
                    SqlAccess.ExecuteSqlBulkCopy(transaction, myConnection, dsTempTable1);

                    strCommand = "SELECT * FROM #TempInPosDetail; SELECT * FROM #TempOutPosDetail";
                    SqlAccess.ExecuteDataset(transaction, CommandType.Text, strCommand);

                    //检查数量是否大于库存数量
                    //检查条件：根据“fchrItemID，fchrFreeX，fchrProduceDate，fchrBatchCode”进行归组汇总
                    if (SysPara.GetString("BackSystem") == "U8SCM" || 
                        SysPara.GetString("BackSystem") == "NC5X")
                    {
                        // For the two BackSystem values tested here, each side is grouped by item,
                        // blanked free fields, batch and position. The in side gives minus its
                        // summed quantity under fchrInPosID, the out side its sum under
                        // fchrOutPosID, and the outer GROUP BY adds them. A group is returned when
                        // that net exceeds dbo.f_GetItemUseQuantity, called with null for the
                        // date. Example: the grid moves 5 from P1 to P2 and the stored bill moved
                        // 3. P1 nets 5 - 3 = 2 and P2 nets -(5 - 3) = -2, so only P1 needs 2
                        // usable.
                        strCommand = "SELECT #TempTable.fchrItemID,#TempTable.flotQuantity,#TempTable.fchrFree1,#TempTable.fchrFree2,#TempTable.fchrFree3,#TempTable.fchrFree4,#TempTable.fchrFree5,#TempTable.fchrFree6," +
                                                  "#TempTable.fchrFree7,#TempTable.fchrFree8,#TempTable.fchrFree9,#TempTable.fchrFree10,#TempTable.fchrBatchCode,#TempTable.fchrPosID " +
                                                  " FROM (SELECT fchrItemID,SUM(flotQuantity) as flotQuantity,ISNULL(fchrFree1,'') AS fchrFree1,ISNULL(fchrFree2,'') AS fchrFree2,ISNULL(fchrFree3,'') AS fchrFree3,ISNULL(fchrFree4,'') AS fchrFree4," +
                                                  "ISNULL(fchrFree5,'') AS fchrFree5,ISNULL(fchrFree6,'') AS fchrFree6,ISNULL(fchrFree7,'') AS fchrFree7,ISNULL(fchrFree8,'') AS fchrFree8,ISNULL(fchrFree9,'') AS fchrFree9,ISNULL(fchrFree10,'') AS fchrFree10," +
                                                  "ISNULL(fchrBatchCode,'') AS fchrBatchCode,fchrPosID FROM ( SELECT fchrItemID,(-1 * SUM(flotQuantity)) as flotQuantity,ISNULL(fchrFree1,'') AS fchrFree1,ISNULL(fchrFree2,'') AS fchrFree2,ISNULL(fchrFree3,'') AS fchrFree3,ISNULL(fchrFree4,'') AS fchrFree4," +
                                                  "ISNULL(fchrFree5,'') AS fchrFree5,ISNULL(fchrFree6,'') AS fchrFree6,ISNULL(fchrFree7,'') AS fchrFree7,ISNULL(fchrFree8,'') AS fchrFree8,ISNULL(fchrFree9,'') AS fchrFree9,ISNULL(fchrFree10,'') AS fchrFree10," +
                                                  "ISNULL(fchrBatchCode,'') AS fchrBatchCode,fchrInPosID as fchrPosID " +
                                                  " FROM #TempInPosDetail GROUP BY fchrItemID,ISNULL(fchrFree1,''),ISNULL(fchrFree2,''),ISNULL(fchrFree3,''),ISNULL(fchrFree4,''),ISNULL(fchrFree5,''),ISNULL(fchrFree6,''),ISNULL(fchrFree7,'')," +
                                                  "ISNULL(fchrFree8,''),ISNULL(fchrFree9,''),ISNULL(fchrFree10,''),ISNULL(fchrBatchCode,''),fchrInPosID " +
                                                  " UNION " +
                                                " SELECT fchrItemID,SUM(flotQuantity) as flotQuantity,ISNULL(fchrFree1,'') AS fchrFree1,ISNULL(fchrFree2,'') AS fchrFree2,ISNULL(fchrFree3,'') AS fchrFree3,ISNULL(fchrFree4,'') AS fchrFree4," +
                                                  "ISNULL(fchrFree5,'') AS fchrFree5,ISNULL(fchrFree6,'') AS fchrFree6,ISNULL(fchrFree7,'') AS fchrFree7,ISNULL(fchrFree8,'') AS fchrFree8,ISNULL(fchrFree9,'') AS fchrFree9,ISNULL(fchrFree10,'') AS fchrFree10,ISNULL(fchrBatchCode,'') AS fchrBatchCode," +
                                                  "fchrOutPosID as fchrPosID FROM #TempOutPosDetail " +
                                                  " GROUP BY fchrItemID,ISNULL(fchrFree1,''),ISNULL(fchrFree2,''),ISNULL(fchrFree3,''),ISNULL(fchrFree4,''),ISNULL(fchrFree5,''),ISNULL(fchrFree6,''),ISNULL(fchrFree7,''),ISNULL(fchrFree8,''),ISNULL(fchrFree9,'')," +
                                                  "ISNULL(fchrFree10,''),ISNULL(fchrBatchCode,''),fchrOutPosID ) t GROUP BY fchrItemID,ISNULL(fchrFree1,''),ISNULL(fchrFree2,''),ISNULL(fchrFree3,''),ISNULL(fchrFree4,''),ISNULL(fchrFree5,''),ISNULL(fchrFree6,''),ISNULL(fchrFree7,'')," +
                                                  "ISNULL(fchrFree8,''),ISNULL(fchrFree9,''),ISNULL(fchrFree10,''),ISNULL(fchrBatchCode,''),fchrPosID " +
                                              ") #TempTable " +
                                                 " WHERE ISNULL(#TempTable.flotQuantity,0) > ISNULL(dbo.f_GetItemUseQuantity(#TempTable.fchrItemID,#TempTable.fchrFree1,#TempTable.fchrFree2,#TempTable.fchrFree3,#TempTable.fchrFree4,#TempTable.fchrFree5,#TempTable.fchrFree6,#TempTable.fchrFree7,#TempTable.fchrFree8,#TempTable.fchrFree9,#TempTable.fchrFree10,#TempTable.fchrBatchCode,null,#TempTable.fchrPosID),0) ";
                    }
                    else
                    {
                        // Other back systems use the same netting, but the production date, with
                        // null read as empty, is part of every grouping. It is also returned as a
                        // column and passed to dbo.f_GetItemUseQuantity, so stock is checked per
                        // date as well.
                        strCommand = "SELECT #TempTable.fchrItemID,#TempTable.flotQuantity,#TempTable.fchrFree1,#TempTable.fchrFree2,#TempTable.fchrFree3,#TempTable.fchrFree4,#TempTable.fchrFree5,#TempTable.fchrFree6," +
                                                "#TempTable.fchrFree7,#TempTable.fchrFree8,#TempTable.fchrFree9,#TempTable.fchrFree10,#TempTable.fchrBatchCode,#TempTable.fdtmProduceDate,#TempTable.fchrPosID " +
                                                " FROM (SELECT fchrItemID,SUM(flotQuantity) as flotQuantity,ISNULL(fchrFree1,'') AS fchrFree1,ISNULL(fchrFree2,'') AS fchrFree2,ISNULL(fchrFree3,'') AS fchrFree3,ISNULL(fchrFree4,'') AS fchrFree4," +
                                                "ISNULL(fchrFree5,'') AS fchrFree5,ISNULL(fchrFree6,'') AS fchrFree6,ISNULL(fchrFree7,'') AS fchrFree7,ISNULL(fchrFree8,'') AS fchrFree8,ISNULL(fchrFree9,'') AS fchrFree9,ISNULL(fchrFree10,'') AS fchrFree10," +
                                                "ISNULL(fchrBatchCode,'') AS fchrBatchCode,ISNULL(fdtmProduceDate,'') AS fdtmProduceDate,fchrPosID FROM ( SELECT fchrItemID,(-1 * SUM(flotQuantity)) as flotQuantity,ISNULL(fchrFree1,'') AS fchrFree1,ISNULL(fchrFree2,'') AS fchrFree2,ISNULL(fchrFree3,'') AS fchrFree3,ISNULL(fchrFree4,'') AS fchrFree4," +
                                                "ISNULL(fchrFree5,'') AS fchrFree5,ISNULL(fchrFree6,'') AS fchrFree6,ISNULL(fchrFree7,'') AS fchrFree7,ISNULL(fchrFree8,'') AS fchrFree8,ISNULL(fchrFree9,'') AS fchrFree9,ISNULL(fchrFree10,'') AS fchrFree10," +
                                                "ISNULL(fchrBatchCode,'') AS fchrBatchCode,ISNULL(fdtmProduceDate,'') AS fdtmProduceDate,fchrInPosID as fchrPosID " +
                                                " FROM #TempInPosDetail GROUP BY fchrItemID,ISNULL(fchrFree1,''),ISNULL(fchrFree2,''),ISNULL(fchrFree3,''),ISNULL(fchrFree4,''),ISNULL(fchrFree5,''),ISNULL(fchrFree6,''),ISNULL(fchrFree7,'')," +
                                                "ISNULL(fchrFree8,''),ISNULL(fchrFree9,''),ISNULL(fchrFree10,''),ISNULL(fchrBatchCode,''),ISNULL(fdtmProduceDate,''),fchrInPosID " +
                                                " UNION " +
                                                " SELECT fchrItemID,SUM(flotQuantity) as flotQuantity,ISNULL(fchrFree1,'') AS fchrFree1,ISNULL(fchrFree2,'') AS fchrFree2,ISNULL(fchrFree3,'') AS fchrFree3,ISNULL(fchrFree4,'') AS fchrFree4," +
                                                "ISNULL(fchrFree5,'') AS fchrFree5,ISNULL(fchrFree6,'') AS fchrFree6,ISNULL(fchrFree7,'') AS fchrFree7,ISNULL(fchrFree8,'') AS fchrFree8,ISNULL(fchrFree9,'') AS fchrFree9,ISNULL(fchrFree10,'') AS fchrFree10,ISNULL(fchrBatchCode,'') AS fchrBatchCode," +
                                                "ISNULL(fdtmProduceDate,'') AS fdtmProduceDate,fchrOutPosID as fchrPosID FROM #TempOutPosDetail GROUP BY fchrItemID,ISNULL(fchrFree1,''),ISNULL(fchrFree2,''),ISNULL(fchrFree3,''),ISNULL(fchrFree4,''),ISNULL(fchrFree5,''),"+
                                                "ISNULL(fchrFree6,''),ISNULL(fchrFree7,''),ISNULL(fchrFree8,''),ISNULL(fchrFree9,''),ISNULL(fchrFree10,''),ISNULL(fchrBatchCode,''),ISNULL(fdtmProduceDate,''),fchrOutPosID " +
                                                ") t GROUP BY fchrItemID,ISNULL(fchrFree1,''),ISNULL(fchrFree2,''),ISNULL(fchrFree3,''),ISNULL(fchrFree4,''),ISNULL(fchrFree5,''),ISNULL(fchrFree6,''),ISNULL(fchrFree7,'')," +
                                                "ISNULL(fchrFree8,''),ISNULL(fchrFree9,''),ISNULL(fchrFree10,''),ISNULL(fchrBatchCode,''),ISNULL(fdtmProduceDate,''),fchrPosID " +
                                                ") #TempTable " +
                                                " WHERE ISNULL(#TempTable.flotQuantity,0) > ISNULL(dbo.f_GetItemUseQuantity(#TempTable.fchrItemID,#TempTable.fchrFree1,#TempTable.fchrFree2,#TempTable.fchrFree3,#TempTable.fchrFree4,#TempTable.fchrFree5,#TempTable.fchrFree6,#TempTable.fchrFree7,#TempTable.fchrFree8,#TempTable.fchrFree9,#TempTable.fchrFree10,#TempTable.fchrBatchCode,#TempTable.fdtmProduceDate,#TempTable.fchrPosID),0) ";
                    }
                    // Only the first returned row is used below, so at most one problem is
                    // reported per call.
                    var dsTempTable = SqlAccess.ExecuteDataset(transaction, CommandType.Text, strCommand);

                    // Both temp tables are dropped before the result is examined. Each was created
                    // in this session, so each DROP finds its table.
                    strCommand = "DROP TABLE #TempInPosDetail;DROP TABLE #TempOutPosDetail";
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strCommand);

                    // Any returned row means at least one group needs more than is usable.
                    if (dsTempTable != null && dsTempTable.Tables.Count > 0 && dsTempTable.Tables[0].Rows.Count > 0)
                    {
                        // Builds a DataTable.Select filter from the first offending group, so that
                        // a grid row belonging to it can be selected. A blank value in the group
                        // matches null or empty text in the grid through ISNULL.
                        strCommand = string.Format("fchrItemID ='{0}'", SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrItemID"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrFree1,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrFree1"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrFree2,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrFree2"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrFree3,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrFree3"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrFree4,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrFree4"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrFree5,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrFree5"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrFree6,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrFree6"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrFree7,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrFree7"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrFree8,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrFree8"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrFree9,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrFree9"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrFree10,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrFree10"])));
                        strCommand = string.Format("{0} AND ISNULL(fchrBatchCode,'') = '{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrBatchCode"])));
                        //生产日期
                        if (dsTempTable.Tables[0].Columns.Contains("fdtmProduceDate"))
                        {
                            // The date column exists only in the second query's result. With the
                            // first query, the row is matched without regard to its date.
                            if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fdtmProduceDate"])))
                            {
                                strCommand = string.Format("{0} AND (fdtmproducedate ='' OR fdtmproducedate Is NULL)", strCommand);
                            }
                            else
                            {
                                strCommand = string.Format("{0} AND ISNULL(fdtmproducedate,'') ='{1}'", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fdtmProduceDate"])));
                            }
                        }
                        // The group's position may come from either side, so a grid row matches
                        // when its in or out position equals it. A blank group position matches a
                        // row with either position blank.
                        if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrPosID"])))
                        {
                            strCommand = string.Format("{0} AND (fchrInPosID IS NULL OR fchrInPosID='' OR fchrOutPosID IS NULL OR fchrOutPosID='')", strCommand);
                        }
                        else
                        {
                            strCommand = string.Format("{0} AND (fchrInPosID ='{1}' OR fchrOutPosID ='{1}')", strCommand, SqlText(Tools.GetStringColumnValue(dsTempTable.Tables[0].Rows[0]["fchrPosID"])));
                        }
                        // The grid's selected rows are cleared first, so afterwards only the found
                        // row is selected. With no match, nothing is selected but the message
                        // still appears.
                        DataRow[] drs = dataTable.Select(strCommand);
                        (myGrid as Infragistics.Win.UltraWinGrid.UltraGrid).Selected.Rows.Clear();
                        if (drs != null && drs.Length > 0)
                        {
                            // GetRowIndexFromDataTable gives the row's index in the detail table,
                            // or -1 when the row is not there.
                            myGrid.CurrentRowIndex = GetRowIndexFromDataTable(dataTable, drs[0]);
                            myGrid.Select(GetRowIndexFromDataTable(dataTable, drs[0]));
                        }
                        // The message always describes the first group, whether or not a matching
                        // grid row was found.
                        RetailMessageBox.ShowExclamation(GetErrorMessage(dsTempTable.Tables[0].Rows[0]));
                        return false;
                    }
                }
                finally
                {
                    // The connection is disposed whichever way the inner block ends, including the
                    // early returns.
                    if (myConnection != null) myConnection.Dispose();
                }
            }
            catch (Exception ex)
            {
                // An error from any step is shown to the user as text and treated as a failed
                // check.
                RetailMessageBox.ShowExclamation(ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds the warning text for one offending group row. It reads the Item row, then joins
        /// the values of the free fields the item enables, the batch code and the production date
        /// formatted by SysPara.FormatDate, pairwise with the format RES_STR_INFO_0007. The result
        /// is wrapped with the item code and name and, under position management, with the
        /// position. Example: fbitfree1 and fbitfree3 set, values Red and L, batch B01 gives
        /// 0007(0007(Red, L), B01), then 0008(code, name, that).
        /// </summary>
        private string GetErrorMessage(DataRow dr)
        {
            string strErrorMsg = string.Empty;
            //Step0:正常应该不存在这种情况
            string strSQL = string.Format("SELECT * FROM Item WHERE fchrItemID='{0}'", SqlText(Tools.GetStringColumnValue(dr["fchrItemID"])));
            // Runs on the SysConn connection, outside the transaction of CheckItemStocks, and
            // reads only the Item and Position tables.
            DataTable dtItem = SqlAccess.ExecuteDataTable(SysPara.GetSysPara("SysConn").ToString(), strSQL);
            // An unknown item yields only the fixed resource message.
            if (dtItem == null || dtItem.Rows.Count == 0)
            {
                strErrorMsg = UFIDA_Retail_InputData.RES_STR_INFO_0006;
                return strErrorMsg;
            }

            //Step1:拼接业务属性
            for (int i = 1; i <= 10; i++)
            {
                // Column names are built in lower case. DataColumnCollection.Contains and the row
                // indexer match names without regard to case, so fchrfree1 finds fchrFree1.
                string strBitField = "fbitfree" + i.ToString();
                string strField = "fchrfree" + i.ToString();
                // A free field is included only when the item's matching fbitfree flag is nonzero,
                // even if its value is blank.
                if (Tools.GetIntColumnValue(dtItem.Rows[0][strBitField]) != 0)
                {
                    if (dr.Table.Columns.Contains(strField))
                    {
                        string strValue = Tools.GetStringColumnValue(dr[strField]);
                        // The first value starts the text, and each later value is joined to it by
                        // RES_STR_INFO_0007, one pair at a time.
                        if (strErrorMsg == string.Empty)
                        {
                            strErrorMsg = strValue;
                        }
                        else
                        {
                            strErrorMsg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0007, strErrorMsg, strValue);
                        }
                    }
                }
            }

            //Step2:拼接批号
            if (dr.Table.Columns.Contains("fchrBatchCode") && !string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fchrBatchCode"])))
            {
                // A blank batch code adds nothing; otherwise it becomes the whole text or is
                // appended with the same join format.
                if (strErrorMsg == string.Empty)
                {
                    strErrorMsg = Tools.GetStringColumnValue(dr["fchrBatchCode"]);
                }
                else
                {
                    strErrorMsg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0007, strErrorMsg, Tools.GetStringColumnValue(dr["fchrBatchCode"]));
                }
            }

            //Step3:拼接生产日期
            if (dr.Table.Columns.Contains("fdtmproducedate") && !string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fdtmproducedate"])))
            {
                // The date passes through Tools.GetDateTime and the system date format, so it
                // appears as formatted rather than as stored text. Only the second query's result
                // carries this column.
                if (strErrorMsg == string.Empty)
                {
                    DateTime dtm = Tools.GetDateTime(Tools.GetStringColumnValue(dr["fdtmproducedate"]));
                    strErrorMsg = dtm.ToString(SysPara.FormatDate());
                }
                else
                {
                    strErrorMsg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0007, strErrorMsg, Tools.GetDateTime(Tools.GetStringColumnValue(dr["fdtmproducedate"])).ToString(SysPara.FormatDate()));
                }
            }

            //Step4:拼接商品编码和名称
            if (!string.IsNullOrEmpty(strErrorMsg))
            {
                // RES_STR_INFO_0008 takes code, name and the joined details. With no details,
                // RES_STR_INFO_0009 takes code and name only.
                strErrorMsg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0008, Tools.GetStringColumnValue(dtItem.Rows[0]["fchrItemCode"]), Tools.GetStringColumnValue(dtItem.Rows[0]["fchrItemName"]), strErrorMsg);
            }
            else
            {
                strErrorMsg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0009, Tools.GetStringColumnValue(dtItem.Rows[0]["fchrItemCode"]), Tools.GetStringColumnValue(dtItem.Rows[0]["fchrItemName"]));
            }

            //Step5，如果启用了仓位管理，需要进行最后拼接仓位
            if (SysPara.IsPosManage() && dr.Table.Columns.Contains("fchrPosID"))
            {
                // A blank position wraps the text with RES_STR_INFO_0010. Otherwise the position's
                // name from Position is prefixed in brackets, so a position named Shelf 3 gives
                // [Shelf 3] followed by the text.
                if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fchrPosID"])))
                {
                    strErrorMsg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0010, strErrorMsg);
                }
                else
                {
                    // The first Position row is read directly, so the position ID is expected to
                    // exist there.
                    strSQL = string.Format("SELECT fchrPosID, fchrPosCode, fchrPosName FROM Position WHERE fchrPosID='{0}'", SqlText(Tools.GetStringColumnValue(dr["fchrPosID"])));
                    DataTable dtPos = SqlAccess.ExecuteDataTable(SysPara.GetSysPara("SysConn").ToString(), strSQL);
                    strErrorMsg = string.Format("[{0}]{1}", Tools.GetStringColumnValue(dtPos.Rows[0]["fchrPosName"]), strErrorMsg);
                }
            }

            return strErrorMsg;
        }

        /// <summary>
        /// Returns dr's index in dt.Rows: -1 when dt is null, the -1 that IndexOf gives for a row
        /// not in the collection, and -1 on any exception. The index counts every row in the table,
        /// including rows marked deleted.
        /// </summary>
        private int GetRowIndexFromDataTable(DataTable dt, DataRow dr)
        {
            try
            {
                if (dt == null)
                {
                    return -1;
                }
                return dt.Rows.IndexOf(dr);
            }
            catch (Exception)
            {
                return -1;
            }
        }
        #endregion

        #region 调整出入仓位菜单中的“仓位管理”是否可用
        /// <summary>
        /// Enables or disables the fchrPosName reference control for the current grid row, and
        /// returns false on every path. The control is enabled when InOutVouchDetail holds an empty
        /// position for the row's id. It is disabled when that stored position equals the row's
        /// fchrPosID. When no stored row is read, or the two positions differ, the control is left
        /// as it is. Position management being off, or an empty data set, returns before the
        /// control is touched.
        /// </summary>
        public bool PostIsEnable(Object sender, ExternalMethodCallArgs args)
        {
            bool blIsPosManage = SysPara.GetBoolean("IsPosManage");
            if (!blIsPosManage)
            {
                return false;
            }

            // The grid comes from the handle event and its DataSource is read as a DataSet. A
            // different source gives null, which the next check turns into false.
            ExUltraGrid myGrid = args.HandleEvent.GetDataGrid();
            DataSet myDataSet = myGrid.DataSource as DataSet;
            Control control = sender as Control;
            Form myForm = control.FindForm();

            // Tables[0] is tested for rows here, while DTDetail is read below, and both must hold
            // rows to go on.
            if (myDataSet == null || myDataSet.Tables.Count <= 0 || myDataSet.Tables[0].Rows.Count == 0)
            {
                return false;
            }

            int currrow = myGrid.CurrentRowIndex;
            DataTable dtDetail = myDataSet.Tables["DTDetail"];

            if (dtDetail.Rows.Count < 1)
            {
                return false;
            }

            if (!dtDetail.Columns.Contains("id") && !dtDetail.Columns.Contains("fchrPosID"))
            {
                return false;
            }

            SqlConnection myConn = new SqlConnection();
            myConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());

            // currrow is the grid's current row index, used directly as a row index of DTDetail.
            string strInOutVouchDetailID = dtDetail.Rows[currrow]["id"].ToString();
            string fchrPosID = dtDetail.Rows[currrow]["fchrPosID"].ToString();

            string strSql = string.Format("Select fchrPosID FROM InOutVouchDetail WHERE fchrInOutVouchDetailID='{0}' ",
                SqlText(strInOutVouchDetailID));
            IDataReader rd = null;
            string fchrPosID_Pri = null;
            try
            {
                // Only the first row of the reader is read. The finally block closes the reader
                // whether or not a row was found.
                rd = SqlAccess.ExecuteReader(myConn, CommandType.Text, strSql);
                if (rd.Read())
                {
                    fchrPosID_Pri = Tools.GetStringColumnValue(rd["fchrPosID"]);
                }
                RefControl posControl = (UFIDA.Retail.Components.HandleEventHelper.FindControl("fchrPosName", myForm) as RefControl);
                // fchrPosID_Pri stays null when no row is read, and null passes neither test
                // below, so a detail id absent from InOutVouchDetail changes nothing.
                if (fchrPosID_Pri == "")
                {
                    posControl.Enabled = true;
                }
                if (fchrPosID_Pri != "" && fchrPosID_Pri == fchrPosID)
                {
                    posControl.Enabled = false;
                }

            }
            catch (Exception ex)
            {
                // Failures are both logged and shown, and the return value is still false.
                Logger.WriteLine("[AdjustPosition]" + ex.Message);
                RetailMessageBox.ShowError("[AdjustPosition.PostIsEnable]" + ex.Message);
            }
            finally
            {
                if (rd != null)
                {
                    rd.Close();
                }
            }
            return false;
        }
        #endregion

        #region 修改已经被引用的仓位出入单据的仓位名称和仓位属性
        /// <summary>
        /// 检查所选行的仓位是否已被出入库单引用，已引用时不允许修改
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool IsChangePosBatch(Object sender, ExternalMethodCallArgs args)
        {
            // Blocks a change to the position of rows already referenced. For each row examined,
            // it reads the stored fchrPosID of InOutVouchDetail for the row's id. It returns
            // false, after a warning, when that stored position is non-empty and equals the row's
            // fchrPosID. With at most one grid row selected it checks the current row; with more,
            // it checks each selected row not marked deleted and stops at the first hit. Position
            // management being off, an empty data set or an empty DTDetail returns true.
            bool myResult = true;
            bool blIsPosManage = SysPara.GetBoolean("IsPosManage");
            if (!blIsPosManage)
            {
                return true;
            }
            ExUltraGrid myGrid = args.HandleEvent.GetDataGrid();
            DataSet myDataSet = myGrid.DataSource as DataSet;

            if (myDataSet == null || myDataSet.Tables.Count <= 0 || myDataSet.Tables[0].Rows.Count == 0)
            {
                return true;
            }

            DataTable dtDetail = myDataSet.Tables["DTDetail"];
            if (dtDetail.Rows.Count < 1)
            {
                return true;
            }
            if (!dtDetail.Columns.Contains("id") && !dtDetail.Columns.Contains("fchrPosID") && !dtDetail.Columns.Contains("fchritemcode")
                && !dtDetail.Columns.Contains("fchritemname"))
            {
                return true;
            }

            SqlConnection myConn = new SqlConnection();
            myConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());

            string strSql;
            IDataReader rd = null;
            string strInOutVouchDetailID = "";
            string fchrPosID_Pri = null;
            string fchrPosID = "";
            string fchritemcode = "";
            string fchritemname = "";
            string fchritemcode_name = "";

            // The number of selected grid rows picks the path below: zero or one uses the current
            // row, more uses the selection.
            int intSelectNum = myGrid.Selected.Rows.Count;
            int currow;
            // An empty stored position allows the change at once and returns true.
            if (intSelectNum <= 1)
            {
                currow = myGrid.CurrentRowIndex;
                strInOutVouchDetailID = dtDetail.Rows[currow]["id"].ToString();
                fchrPosID = dtDetail.Rows[currow]["fchrPosID"].ToString();
                strSql = string.Format("Select fchrPosID FROM InOutVouchDetail WHERE fchrInOutVouchDetailID='{0}' ",
                    SqlText(strInOutVouchDetailID));
                try
                {
                    rd = SqlAccess.ExecuteReader(myConn, CommandType.Text, strSql);
                    if (rd.Read())
                    {
                        fchrPosID_Pri = Tools.GetStringColumnValue(rd["fchrPosID"]);
                    }
                    if (fchrPosID_Pri == "")
                    {
                        return true;
                    }
                    if (fchrPosID_Pri != "" && fchrPosID_Pri == fchrPosID)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0011);
                        return false;
                    }
                }
                catch (Exception ex)
                {
                    // A failing query is logged and shown, and the method then falls through and
                    // returns true.
                    Logger.WriteLine("[HandleEvent]" + ex.Message);
                    RetailMessageBox.ShowError("[HandleEvent.IsChangePosNameBatch]" + ex.Message);
                }
                finally
                {
                    if (rd != null)
                    {
                        rd.Close();
                    }
                }
            }
            // The multi-row path walks the table in order and uses the table index i both for
            // IsSelected and for myGrid.Rows, so grid rows are expected to line up with table
            // rows.
            if (intSelectNum > 1)
            {
                for (int i = 0; i < dtDetail.Rows.Count; i++)
                {
                    if (dtDetail.Rows[i].RowState != DataRowState.Deleted && myGrid.IsSelected(i))
                    {
                        currow = i;
                        strInOutVouchDetailID = dtDetail.Rows[currow]["id"].ToString();
                        fchrPosID = dtDetail.Rows[currow]["fchrPosID"].ToString();
                        fchritemcode = dtDetail.Rows[currow]["fchritemcode"].ToString();
                        fchritemname = dtDetail.Rows[currow]["fchritemname"].ToString();

                        strSql = string.Format("Select fchrPosID FROM InOutVouchDetail WHERE fchrInOutVouchDetailID='{0}' ",
                           SqlText(strInOutVouchDetailID));
                        try
                        {
                            rd = SqlAccess.ExecuteReader(myConn, CommandType.Text, strSql);
                            if (rd.Read())
                            {
                                fchrPosID_Pri = Tools.GetStringColumnValue(rd["fchrPosID"]);
                            }
                            // A continue inside the try block still runs the finally block, so
                            // this row's reader is closed before the next one is opened.
                            if (fchrPosID_Pri == "")
                            {
                                continue;
                            }
                            if (fchrPosID_Pri != "" && fchrPosID_Pri == fchrPosID)
                            {

                                // The first referenced row sets the result to false, is reported
                                // by item code and name, is marked selected and ends the loop.
                                // Rows after it are not checked.
                                myResult = false;
                                fchritemcode_name = "（" + fchritemcode + " ）" + fchritemname;
                                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0168, fchritemcode_name));
                                (myGrid.Rows[i]).Selected = true;
                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failing row is logged and shown, and the loop goes on with the
                            // next selected row.
                            Logger.WriteLine("[HandleEvent]" + ex.Message);
                            RetailMessageBox.ShowError("[HandleEvent.IsChangePosNameBatch]" + ex.Message);
                        }
                        finally
                        {
                            if (rd != null)
                            {
                                rd.Close();
                            }
                        }
                    }
                }
            }
            // False only when the multi-row path found a referenced row; the single-row path has
            // already returned in that case.
            return myResult;
        }
        #endregion
        #region 过账前调整的仓位管理检查，检查是否存在商品仓位为空的记录
        /// <summary>
        /// 过账前调整的仓位管理检查，检查是否存在商品仓位为空的记录
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool PostManage(Object sender, ExternalMethodCallArgs args)
        {
            // Single-field form of the pre-posting position check. When IsPosManage and
            // PosMustInputOnVoucherRow are both on, it fails at the first row, not marked deleted,
            // whose item exists in Item and whose field named by the PostCodeField attribute is an
            // empty string. A null DTDetail, or one without fchrItemID, passes. Failures are
            // logged and shown, and the method still returns true.
            try
            {
                bool blIsPosManage = SysPara.GetBoolean("IsPosManage");//仓位管理是否开启

                if (!blIsPosManage)
                {
                    return true;
                }

                if (!SysPara.GetBoolean("PosMustInputOnVoucherRow"))
                {
                    return true;
                }

                HandleEvent he = args.HandleEvent;

                // Same grid lookup as PostChangeManage: the control named NAME382 on the source
                // form, whose DataSource must be a DataSet.
                ExUltraGrid curGrid = (UFIDA.Retail.Components.HandleEventHelper.FindControl("NAME382",
                    he.SourceForm) as ExUltraGrid);
                DataSet ds = (DataSet)curGrid.DataSource;
                DataTable dt = ds.Tables["DTDetail"];

                if (dt != null)
                {
                    if (!dt.Columns.Contains("fchrItemID"))
                    {
                        return true;
                    }

                    // A missing PostCodeField attribute throws here, and after the log and message
                    // the method returns true.
                    string fieldPostCode = args.ConfigNode.Attributes["PostCodeField"].Value;

                    string fchritemid = "";
                    string fchritemname = "";
                    DataRow dr;
                    // As in PostChangeManage, rowCount - 1 is the row's index among rows not
                    // marked deleted and is the grid row that gets selected.
                    int rowCount = 0;
                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        if (dt.Rows[i].RowState != DataRowState.Deleted)
                        {
                            rowCount++;
                            fchritemid = Tools.GetStringColumnValue(dt.Rows[i]["fchrItemID"]);
                            dr = GetItemName(fchritemid);
                            // All three must hold: a found item, an existing configured column and
                            // an empty value. Otherwise the row passes.
                            if (dr != null && dt.Columns.Contains(fieldPostCode) && Tools.GetStringColumnValue(dt.Rows[i][fieldPostCode]).Equals(""))
                            {
                                fchritemname = Tools.GetStringColumnValue(dr["fchritemname"]);
                                curGrid.UnSelectAll();
                                curGrid.Select(rowCount - 1);
                                curGrid.CurrentRowIndex = rowCount - 1;
                                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0013, fchritemname));
                                return false;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("[AdjustPosition]" + ex.Message);
                RetailMessageBox.ShowError("[AdjustPosition.PostManage]" + ex.Message);
            }

            return true;
        }

        /// <summary>
        /// 获取商品名称
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <returns></returns>
        private DataRow GetItemName(string fchrItemID)
        {
            // Returns the first Item row for the ID, holding only the fchritemname column. It
            // returns null when there is no such row or the query throws, and callers use null to
            // skip the row.
            DataRow dr = null;
            try
            {
                string strSql = string.Format("select fchritemname from Item Where fchrItemID='{0}'", SqlText(fchrItemID));
                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql);
                DataTable dt = ds.Tables[0];
                if (dt.Rows.Count > 0)
                {
                    dr = dt.Rows[0];
                }
            }
            catch
            {
                dr = null;
            }

            return dr;
        }

        #endregion

        /// <summary>
        /// 将值转换为可放入单引号内的文本（单引号加倍）
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static string SqlText(object value)
        {
            // Convert.ToString turns null and DBNull into an empty string, and each single quote
            // is doubled so the value stays inside the quotes the format strings put around it.
            // For example, it's becomes it''s. T-SQL literals and DataTable.Select string literals
            // both read a doubled quote as one quote.
            return Convert.ToString(value).Replace("'", "''");
        }
    }
}
