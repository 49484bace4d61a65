/*
 * Validation and lookup handlers for retail document-entry forms. Most public methods take a
 * sender and ExternalMethodCallArgs, and read settings from the XML config node's attributes. They
 * take data from the HandleEvent's detail table, grid or named form controls. When a check fails
 * they select the offending grid row or focus a control, show a warning and return false. Private
 * helpers query the database through SqlAccess, using SysPara's connection strings, to resolve
 * item IDs from codes, check free-item values and ask whether an item is disabled. Barcode entry
 * for count and sales documents is handed to BarcodeInputHandle. The class keeps no fields, so the
 * handlers can run in any order.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using System.Windows.Forms;
using System.Reflection;
using System.Text;
using Infragistics.Win.UltraWinGrid;
using System.Globalization;
using UFIDA.Retail.Common;
using System.Xml.XPath;
using System.Xml.Xsl;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;
using UFIDA.Retail.BarcodeInput;
using UFIDA.Retail.Busniness.LogicLayer;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.VipDoWith;

namespace UFIDA.Retail.InputData
{
	public partial class InputBarCodeData
	{
		/// <summary>
		/// Holds no state; every method gets what it needs from its arguments, SysPara or the
		/// database.
		/// </summary>
		public InputBarCodeData()
		{
		}

		#region 条码录入方式
        /// <summary>
        /// 盘点机/PDA条码录入
        /// </summary>
        private string GetItemID(string strItemBarCode)
        {
            
            SqlConnection sConn = new SqlConnection();
            // The connection string is the "SysConn" system parameter; the connection built on the
            // line above is replaced by this one.
            sConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
            System.Data.IDataReader odr = null;
            // Stays empty when neither lookup matches or when a SqlException is raised, so callers
            // get "" in both cases.
            string strItemID = "";
           
            string sSql = "";
            try
            {
                // The lookup runs in two passes: first against the item code or the additional
                // code, and only if that finds nothing, against the barcode column. ExecuteScalar
                // yields the first column of the first row, so if several items match, the first
                // row returned wins. A null argument is sent as an empty string.
                sSql = "Select fchrItemID FROM ITEM WHERE fchrItemCode=@BarCode OR fchraddcode=@BarCode ";
                object obj = SqlAccess.ExecuteScalar(sConn, System.Data.CommandType.Text, sSql, new SqlParameter("@BarCode", strItemBarCode ?? ""));
                if (obj != null)
                {
                    strItemID = obj.ToString();
                }
                else
                {
                    //如果查找不到存货编码或助记符，那么继续查找条码
                    sSql = "Select fchrItemID FROM ITEM WHERE fchrBarCode=@BarCode";
                    // Second pass, reached only when the first query returned null.
                    obj = SqlAccess.ExecuteScalar(sConn, System.Data.CommandType.Text, sSql, new SqlParameter("@BarCode", strItemBarCode ?? ""));
                    if (obj != null)
                    {
                        strItemID = obj.ToString();
                    }
                    else
                    {
                        strItemID="";
                    } 
                } 
            }
            catch (System.Data.SqlClient.SqlException)
            {
            }
            finally
            {
                if (odr != null) odr.Close();
            }
            return strItemID;
        }

        /// <summary>
        /// 获取新建单据ID
        /// </summary>
        private string GetNewGUID()
        {
            string strGUID = "";
            try
            {
                // Guid.ToString() with no format gives the 36-character hyphenated "D" form.
                strGUID = System.Guid.NewGuid().ToString();
            }
            catch (System.Data.SqlClient.SqlException)
            {
            }
            return strGUID;
        }


        #endregion


        #region 验证库存盘点单条码
        /// <summary>
        /// Checks a row's fchrFree1..fchrFree10 values against the item's free-item setup. It
        /// returns false if the item is not found or the first query fails. When the item has no
        /// free-item flags, it blanks any fchrFree columns present in the row (a side effect on
        /// dtFree) and returns true. Otherwise, each fchrFree column in the row's table must have a
        /// matching record. After that, the number of columns checked must equal the flag count.
        /// For example, with columns fchrFree1 and fchrFree2 both matched and two flags set, iAll =
        /// 2 = 2, so the result is true.
        /// </summary>
        private bool CheckItemFree(string strItemID, DataRow dtFree)
        {
            System.Data.IDataReader odr = null;
            string sSql = "";
            string strColName = "";
            string strVlaue = "";

            string sFreeNum = "";
            int iAll = 0;
            int iTrue =0;
            bool bTemp = false;
            
            SqlConnection sConn = new SqlConnection();
            sConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());

            // Adds the ten bit flags as tinyint, so fbitFree is the count of enabled free items,
            // from 0 to 10.
            sSql = @"SELECT fchritemid,Cast((select (Cast(fbitFree1 as tinyint)+
	                                                     Cast(fbitFree2 as tinyint) + 
	                                                    Cast(fbitFree3 as tinyint)+
	                                                    Cast(fbitFree4 as tinyint)+
	                                                    Cast(fbitFree5 as tinyint)+
	                                                    Cast(fbitFree6 as tinyint)+
	                                                    Cast(fbitFree7 as tinyint)+
	                                                    Cast(fbitFree8 as tinyint)+
	                                                    Cast(fbitFree9 as tinyint)+
	                                                    Cast(fbitFree10 as tinyint))) AS int) AS fbitFree 
                                                     FROM item WHERE  fchrItemID=@fchrItemID";
            try
            {
                odr = SqlAccess.ExecuteReader(sConn, System.Data.CommandType.Text, sSql, new SqlParameter("@fchrItemID", strItemID ?? ""));
                // Only the first row is read; no row means the item ID is unknown, which makes the
                // method return false.
                if (odr.Read())
                {
                    // Kept as text: it is compared with "0" below and converted to a number only
                    // for the final count comparison.
                    sFreeNum = Tools.GetStringColumnValue(odr["fbitFree"]);
                }
                else
                {
                    bTemp = true;//商品ID在库存中查不到。
                }
            }
            catch
            {
                bTemp = true;
            }
            finally
            {
                if (odr != null)
                    odr.Close();
            }
            if (bTemp)
            {
                return false;
            }
            //判断商品是否有自由项
            if (sFreeNum == "0")
            {
                // A null row is accepted when the item has no free items; there is nothing to
                // clear.
                if (dtFree != null)
                {
                    for (int i = 1; i <= 10; i++)
                    {
                        if (dtFree.Table.Columns.Contains("fchrFree" + i.ToString()))
                        {
                            dtFree["fchrFree" + i.ToString()] = "";
                        }
                    }
                }
                return true;
            }
            else
            {                
                // When the item has free-item flags, a missing row cannot supply values and fails.
                if (dtFree == null)
                {
                    return false;
                }
                iAll = 0;
                for (int i = 1; i <= 10; i++)
                {
                    if (dtFree.Table.Columns.Contains("fchrFree" + i.ToString()))
                    {
                        strColName = "fchrFree" + i.ToString();
                        strVlaue = dtFree["fchrFree" + i.ToString()].ToString();
                        // The BackSystem parameter picks the table for each column. Under "DRP860"
                        // the check is scoped to this item in ItemAllotAnalysis. Otherwise it
                        // checks only that the field name and value pair exists in
                        // UserDefineDatas, for any item.
                        if (Tools.GetStringSysPara("BackSystem") == "DRP860")
                        {
                            sSql = @"Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID=@fchrItemID AND fchrFieldName=@fchrFieldName AND fchrValue=@fchrValue";
                        }
                        else
                        {
                            sSql = @"Select Count(*) AS FreeNumber FROM UserDefineDatas WHERE fchrFieldName=@fchrFieldName AND fchrValue=@fchrValue";
                        }
                        try
                        {
                            // Counts every fchrFree column the row's table has, whatever its
                            // value, including empty ones; this count is what must equal the flag
                            // total at the end.
                            iAll++;
                            odr = SqlAccess.ExecuteReader(sConn, System.Data.CommandType.Text, sSql,
                                new SqlParameter("@fchrItemID", strItemID ?? ""),
                                new SqlParameter("@fchrFieldName", strColName),
                                new SqlParameter("@fchrValue", strVlaue));
                            if (odr.Read())
                            {
                                // A count of 0 means the value has no record, so the row fails.
                                iTrue = Tools.GetIntColumnValue(odr["FreeNumber"]);
                                if (iTrue == 0)//对应自由项信息不在库存中。
                                {
                                    bTemp = true;
                                }
                            }
                            else//读取自由项不成功
                            {
                                bTemp = true;
                            }

                        }
                        catch (System.Data.SqlClient.SqlException)
                        {
                            bTemp = true;
                        }
                        finally
                        {
                            if (odr != null) odr.Close();
                        }
                        // The first unmatched or failed column stops the loop with false; later
                        // columns are not checked.
                        if (bTemp)//只要有一条数据查不到
                        {
                            return false;
                        }
                    }
                }
                // Passing columns alone is not enough: the number of fchrFree columns present must
                // equal the number of enabled flags. For example, a row with three columns for an
                // item with two flags returns false.
                if (iAll == Tools.GetDblColumnValue(sFreeNum))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        #endregion


        #region 验证盘点方案
        /// <summary>
        /// 验证当前盘点单是否包含录入的商品
        /// </summary>
        public bool InputInclude(string strItemID, string fchrCheckSetoutID,string sBarCode)
        {
            string strBackError;

            strBackError = "";
            bool bTemp = false;
            try
            {
                // Calls procCheckInputInclude with the item, the count scheme and the barcode,
                // each as NVarChar(100). The procedure reports a problem through the @BackError
                // output.
                System.Data.SqlClient.SqlParameter[] arParams;
                arParams = new System.Data.SqlClient.SqlParameter[4];

                arParams[0] = new System.Data.SqlClient.SqlParameter("@fchrItemID", SqlDbType.NVarChar, 100);
                arParams[0].Value = strItemID;
                arParams[1] = new System.Data.SqlClient.SqlParameter("@fchrCheckSetoutID", SqlDbType.NVarChar, 100);
                arParams[1].Value = fchrCheckSetoutID;
                arParams[2] = new System.Data.SqlClient.SqlParameter("@fchrBarCode", SqlDbType.NVarChar, 100);
                arParams[2].Value = sBarCode;
                arParams[3] = new System.Data.SqlClient.SqlParameter("@BackError", SqlDbType.NVarChar, 100);
                arParams[3].Direction = ParameterDirection.Output;
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, System.Data.CommandType.StoredProcedure, "procCheckInputInclude", arParams);
                strBackError = Tools.GetStringColumnValue(arParams[3].Value);
                // An empty @BackError means the item belongs to the count document. Any text, or
                // any exception raised above, makes the method return false.
                if (strBackError == "")
                {
                    bTemp = false;
                }
                else
                {
                    bTemp = true;
                }
            }
            catch (System.Exception)
            {
                bTemp = true;
            }
            if (bTemp)
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        #endregion


		#region DRP专用

		public bool CheckRealBillIsNull(string strCheckSetoutID)
		{
			string strBackError;
			// Calls procRealCheckID and returns true only when the @BackMustInput output is
			// exactly "-1". Any other value, or any exception, returns false.
			try
			{
				System.Data.SqlClient.SqlParameter[] arParams;
				arParams = new System.Data.SqlClient.SqlParameter[4];

				arParams[0] = new System.Data.SqlClient.SqlParameter("@fchrCheckSetOutId", SqlDbType.NVarChar,100);
				// The ID is wrapped in braces before it is sent, e.g. "abc" becomes "{abc}".
				arParams[0].Value = "{"+strCheckSetoutID+"}";
				arParams[1] = new System.Data.SqlClient.SqlParameter("@BackRealStocksName", SqlDbType.NVarChar,100);
				arParams[1].Direction = ParameterDirection.Output;
				arParams[2] = new System.Data.SqlClient.SqlParameter("@BackRealStocksID", SqlDbType.NVarChar,100);
				arParams[2].Direction = ParameterDirection.Output;
				arParams[3] = new System.Data.SqlClient.SqlParameter("@BackMustInput", SqlDbType.NVarChar,100);
				arParams[3].Direction = ParameterDirection.Output;
				SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, System.Data.CommandType.StoredProcedure, "procRealCheckID", arParams);
				
				Tools.GetStringColumnValue(arParams[1].Value);
				
				Tools.GetStringColumnValue(arParams[2].Value);

				strBackError = Tools.GetStringColumnValue(arParams[3].Value);
				
				if (strBackError == "-1")
				{
					return true;
				}
				else
				{
					return false;
				}
			}
			catch
			{
				return false;
			}
		}
		#endregion

        #region NPOS盘点销售录入
        /// <summary>
        ///盘点录入数据查询函数
        /// </summary>
        public void CheckInputData(object sender, ExternalMethodCallArgs args)
        {
            // A new handler is created on each call and nothing carries over between calls; all
            // count-entry logic is in BarcodeInputHandle.CheckInputData.
            BarcodeInputHandle objBarcodeInput = new BarcodeInputHandle();
            objBarcodeInput.CheckInputData(sender, args);
        }
        #endregion  

        #region  NPOS盘点销售,调出--修改
        /// <summary>
        ///盘点录入数据查询函数（查询数据时不做 禁止盘点，半成品商品判断）
        /// </summary>
		public void CheckInputDataForModify(object sender, ExternalMethodCallArgs args)
        {
            // Same delegation as CheckInputData, but to the variant that skips the no-count and
            // semi-finished item checks.
            BarcodeInputHandle objBarcodeInput = new BarcodeInputHandle();
            objBarcodeInput.CheckInputDataForModify(sender, args);
        }
        #endregion

        #region NPOS调出单填制
        #region 判断当前商品是否禁用或者为半成品
        /// <summary>
        /// Returns true when no Item row exists with this ID and fbitNoUsed of 0 or null. Both a
        /// disabled item and an unknown ID give true. An empty ID returns false without querying.
        /// </summary>
        private bool IsNoUsedItem(string fchrItemID)
        {
            bool IsNoUsed = false;
            if (fchrItemID != "")
            {
                // The ID is quote-escaped with EscapeSqlValue before it goes into the
                // single-quoted literal.
                string sql  = string.Format("select 1 from Item where fchrItemID='{0}' and IsNull(fbitNoUsed,0)=0",EscapeSqlValue(fchrItemID));
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,sql);
                // A null result and an empty result both count as not usable.
                if (dt == null || dt.Rows.Count == 0)
                {
                    IsNoUsed = true;
                }
            }
            return IsNoUsed;
        }

        /// <summary>
        /// Doubles each single quote so the text stays inside a single-quoted SQL literal, e.g.
        /// O'Neil becomes O''Neil; null is returned as null.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
        #endregion
        #region 获取数据集中的数据
        /// <summary>
        /// Returns the 存货ID of the first DTDetail row only. It returns "" for a null DataSet, a
        /// DataSet with no tables, a DTDetail with no rows, or a DTDetail with no 存货ID column.
        /// </summary>
        private string GetItemIDByDataSet(DataSet objDs)
        {
            if (objDs == null)
            {
                return "";
            }
            if (objDs.Tables.Count < 1)
            {
                return "";
            }
            if (objDs.Tables["DTDetail"].Rows.Count < 1)
            {
                return "";
            }
            if (!objDs.Tables["DTDetail"].Columns.Contains("存货ID"))
            {
                return "";
            }
            string fchrItemID = objDs.Tables["DTDetail"].Rows[0]["存货ID"].ToString();
            return fchrItemID;
        }
        #endregion

        #region 验证单据录入是否完整
        /// <summary>
        /// Blocks the action with warning 0054 when the detail table is null or has no rows.
        /// Rows.Count includes rows marked Deleted, so a table whose rows are all deleted still
        /// passes here.
        /// </summary>
        public bool TableIsEmptyBefore(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent hEvent = args.HandleEvent;
            XmlNode objCfgNode = args.ConfigNode;
            //征收点单据数据集
            DataTable objDataTable = hEvent.GetDetailTable();

            if (objDataTable == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0054);
                return false;
            }
            if (objDataTable.Rows.Count < 1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0054);
                return false;
            }
            return true;
        }

        public bool TableIsEmptyAfter(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent hEvent = args.HandleEvent;
            XmlNode objCfgNode = args.ConfigNode;
            //征收点单据数据集
            DataTable objDataTable = hEvent.GetDetailTable();
            // Unlike TableIsEmptyBefore, this also rejects a table whose rows are all marked
            // Deleted. An empty table also makes IsEmptyRow true, so zero rows are caught here,
            // and the later checks only matter for a null table.
            if (objDataTable != null && IsEmptyRow(objDataTable))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0054);
                return false;
            }
            

            if (objDataTable == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0054);
                return false;
            }
            if (objDataTable.Rows.Count < 1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0054);
                return false;
            }
            
            return true;
        }

        /// <summary>
        /// Returns true when the table has no rows or every row is in the Deleted state. For
        /// example, three rows with two Deleted and one Modified give false.
        /// </summary>
        public static bool IsEmptyRow(DataTable dat)
        {
            bool res = true;
            DataRow r = null;
            foreach (DataRow rr in dat.Rows)
            {
                r = rr;
                if (r == null) return false;
                if (r.RowState != System.Data.DataRowState.Deleted) res = false;
            }
            return res;
        }
        #endregion

        #region 付款申请单/入库退货单验证处理
        /// <summary>
        /// 验证数量列，数量必须大于0
        /// </summary>
        public bool CheckQuantityColumn(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent hEvent = args.HandleEvent;
            XmlNode objCfgNode = args.ConfigNode;

            //获得HandleEvent被使用(进行数据加合计算、数据更新、表体记录删除等操作)的数据集信息。
            DataTable objDetailTable = hEvent.GetDetailTable();

            // Without a config node or a QuantityColumnName attribute, nothing is checked and the
            // action proceeds.
            if (objCfgNode == null || objCfgNode.Attributes["QuantityColumnName"] == null)
            {
                //未配置验证列
                return true;
            }

            string strColName = objCfgNode.Attributes["QuantityColumnName"].Value;

            double dNumber = 0;

            ExUltraGrid objGrid = args.HandleEvent.InitFormClass.DGrid;

            bool bHasReqDate = false;

            if (objDetailTable != null)
            {
                if (objDetailTable.Columns.Contains("fdtmRequireDate"))
                {
                    bHasReqDate = true;
                }
            }

            // j counts only rows that are neither Deleted nor Detached, and it is the index passed
            // to the grid when a failing row is highlighted.
            int j = 0;
            for (int i = 0; i < objDetailTable.Rows.Count; i++)
            {
                // Deleted rows are skipped; reading a field from a Deleted DataRow throws
                // DeletedRowInaccessibleException.
                if (objDetailTable.Rows[i].RowState != DataRowState.Deleted
                    && objDetailTable.Rows[i].RowState != DataRowState.Detached)
                {
                    // The checks run in this order for each row: required date (only if
                    // fdtmRequireDate exists), then quantity, then fchrGUID. The first failure
                    // stops the scan.
                    if (bHasReqDate)
                    {
                        string strRequireDate = objDetailTable.Rows[i]["fdtmRequireDate"].ToString();
                        if (strRequireDate == "")
                        {
                            // Clears the grid selection, selects the failing row and makes it
                            // current, so the warning refers to the highlighted line.
                            objGrid.UnSelectAll();
                            objGrid.Select(j);
                            objGrid.CurrentRowIndex = j;
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0055);
                            return false;
                        }
                    }
                    // Zero or negative quantities are rejected with warning 0056.
                    dNumber = Tools.GetDblColumnValue(objDetailTable.Rows[i][strColName]);
                    if (dNumber <= 0)
                    {
                        objGrid.UnSelectAll();
                        objGrid.Select(j);
                        objGrid.CurrentRowIndex = j;
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0056);
                        return false;
                    }

                    // A row whose fchrGUID is not empty is rejected with warning 0057.
                    if (objDetailTable.Columns.Contains("fchrGUID"))
                    {
                        string _GUID = Tools.GetStringColumnValue(objDetailTable.Rows[i]["fchrGUID"]);
                        if (!_GUID.Equals(""))
                        {
                            objGrid.UnSelectAll();
                            objGrid.Select(j);
                            objGrid.CurrentRowIndex = j;
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0057);
                            return false;
                        }
                    }
                    j++;
                }
            }
            return true;
        }

        /// <summary>
        /// 验证是否禁止要货
        /// </summary>
        public bool CheckStopNeedItem(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent hEvent = args.HandleEvent;
            XmlNode objCfgNode = args.ConfigNode;

            //获得HandleEvent被使用(进行数据加合计算、数据更新、表体记录删除等操作)的数据集信息。
            DataTable objDetailTable = hEvent.GetDetailTable();

            ExUltraGrid objGrid = args.HandleEvent.InitFormClass.DGrid;

            int j = 0;
            string fchrItemIDs = "";
            // Builds a comma-separated list of quoted, escaped item IDs for the live rows, e.g.
            // items A and B give 'A','B'.
            for (int i = 0; i < objDetailTable.Rows.Count; i++)
            {
                if (objDetailTable.Rows[i].RowState != DataRowState.Deleted
                    && objDetailTable.Rows[i].RowState != DataRowState.Detached)
                {
                    //拼商品ID
                    if (fchrItemIDs != "")
                    {
                        fchrItemIDs = fchrItemIDs + ",";
                    }
                    fchrItemIDs = fchrItemIDs + "'" + EscapeSqlValue(objDetailTable.Rows[i]["fchrItemID"].ToString()) + "'";
                }
            }
            string sql = string.Format("select * from Item where fchrItemID in ({0}) ", fchrItemIDs);
            // One query loads all listed items; each detail row is then matched in memory.
            DataTable dTbl = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);

            for (int i = 0; i < objDetailTable.Rows.Count; i++)
            {
                if (objDetailTable.Rows[i].RowState != DataRowState.Deleted
                    && objDetailTable.Rows[i].RowState != DataRowState.Detached)
                {
                    DataRow[] drs = dTbl.Select(string.Format("fchrItemID='{0}'",objDetailTable.Rows[i]["fchrItemID"].ToString()));
                    // A detail row whose item is not in the result is passed over, but j still
                    // advances for it.
                    if (drs.Length > 0)
                    {
                        // The stop flag counts as set when its text is "1" or "TRUE" in any letter
                        // case.
                        if (Tools.GetStringColumnValue(drs[0]["fbitStopNeedItem"]) == "1" || Tools.GetStringColumnValue(drs[0]["fbitStopNeedItem"]).ToUpper() == "TRUE")
                        {
                            objGrid.UnSelectAll();
                            objGrid.Select(j);
                            objGrid.CurrentRowIndex = j;
                            RetailMessageBox.ShowExclamation("当前行商品已经停止要货");
                            return false;
                        }
                    }
                    j++;
                }
            }
            return true;
        }

		/// <summary>
		/// 在入库退货单数量为0退出时验证首行回写单据的数据
		/// </summary>
		public bool CheckQuantityColumnForReturn(object sender, ExternalMethodCallArgs args)
		{
			HandleEvent hEvent = args.HandleEvent;
			XmlNode objCfgNode = args.ConfigNode;

			//获得HandleEvent被使用(进行数据加合计算、数据更新、表体记录删除等操作)的数据集信息。
			DataTable objDetailTable = hEvent.GetDetailTable();

			// Same checks as CheckQuantityColumn except the required-date check; an unconfigured
			// quantity column lets the action proceed.
			if (objCfgNode == null || objCfgNode.Attributes["QuantityColumnName"] == null)
			{
				//未配置验证列
				return true;
			}

			string strColName = objCfgNode.Attributes["QuantityColumnName"].Value;

			double dNumber = 0;

			ExUltraGrid objGrid = args.HandleEvent.InitFormClass.DGrid;

			int j = 0;
			// j again indexes only live rows, so it matches the grid position used for
			// highlighting.
			for (int i = 0; i < objDetailTable.Rows.Count; i++)
			{
				if (objDetailTable.Rows[i].RowState != DataRowState.Deleted
					&& objDetailTable.Rows[i].RowState != DataRowState.Detached)
				{
					dNumber = Tools.GetDblColumnValue(objDetailTable.Rows[i][strColName]);
                    if (dNumber <= 0)
					{
						objGrid.UnSelectAll();
						objGrid.Select(j);
						objGrid.CurrentRowIndex = j;
						RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0056);
						return false;
					}

					if (objDetailTable.Columns.Contains("fchrGUID"))
					{
						string _GUID = Tools.GetStringColumnValue(objDetailTable.Rows[i]["fchrGUID"]);
						if (!_GUID.Equals(""))
						{
							objGrid.UnSelectAll();
							objGrid.Select(j);
							objGrid.CurrentRowIndex = j;
							RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0057);
							return false;
						}
					}
					j++;
				}
			}
			return true;
		}

		/// <summary>
		/// 设置数量栏位是否可编辑
		/// </summary>
		public void SetColumnProperty(object sender, ExternalMethodCallArgs args)
		{
			string strColumnName = "";
			string strSysParaCode = "";
			string strConstValue = "";

			XmlNode objCfgNode = args.ConfigNode;

			//获取控件列表
			ExUltraGrid objGrid = args.HandleEvent.InitFormClass.DGrid;

			// ColumnName, SysParaCode and ConstValue must all be present; if any is missing, the
			// column is left unchanged.
			if (objCfgNode == null || objCfgNode.Attributes["ColumnName"] == null)
			{
				//未配置列名
				return;
			}
			strColumnName = objCfgNode.Attributes["ColumnName"].Value;
			if (objCfgNode == null || objCfgNode.Attributes["SysParaCode"] == null)
			{
				//未配置参数代码
				return;
			}
			strSysParaCode = objCfgNode.Attributes["SysParaCode"].Value;
			if (objCfgNode == null || objCfgNode.Attributes["ConstValue"] == null)
			{
				//未配置固定值
				return;
			}
			strConstValue = objCfgNode.Attributes["ConstValue"].Value;
			//如果固定值有值，有固定值优先。
			if (strConstValue != "")
			{
				// A non-empty ConstValue decides alone and the system parameter is not read: a
				// true value makes the column read-only, a false value makes it editable.
				if (Tools.GetBoolColumnValue(strConstValue))
				{
					args.HandleEvent.SetNumericColumnReadonlyProperty(objGrid, strColumnName, true);
					return;
				}
				else
				{
					args.HandleEvent.SetNumericColumnReadonlyProperty(objGrid, strColumnName, false);
					return;
				}
			}

			//根据参数代码判断是否可输入
			if (Tools.GetBoolSysPara(strSysParaCode))
			{
				// The system parameter works the opposite way to ConstValue: true means the column
				// is editable. For example, with ConstValue "" and the parameter true, the column
				// can be edited.
				args.HandleEvent.SetNumericColumnReadonlyProperty(objGrid, strColumnName, false);
				return;
			}
			else
			{
				args.HandleEvent.SetNumericColumnReadonlyProperty(objGrid, strColumnName, true);
				return;
			}
		}

		/// <summary>
		/// 供应商销售验证提示
		/// </summary>
		public bool QuerySelect(object sender, ExternalMethodCallArgs args)
		{
			string strSelect = "";
			string strQuery = "";


			//获取配置节点
			XmlNode objCfgNode = args.ConfigNode;

			// Returns false without asking when the Query attribute is missing.
			if (objCfgNode == null || objCfgNode.Attributes["Query"] == null)
			{
				//未配置提示信息
				return false;
			}
			strQuery = objCfgNode.Attributes["Query"].Value;

			// Query holds a resource key; it is turned into the question text for this template in
			// the UI culture named by the UICultureName parameter.
			strQuery = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID, strQuery, new CultureInfo(SysPara.GetString("UICultureName")));

			// A missing Select attribute also returns false, and no question is shown.
			if (objCfgNode == null || objCfgNode.Attributes["Select"] == null)
			{
				//未配置提示信息
				return false;
			}
			strSelect = objCfgNode.Attributes["Select"].Value;
			// With Select "YES" (any case), answering Yes returns true; with any other value the
			// meaning flips, and only a No answer returns true.
			if (strSelect.ToUpper() == "YES")
			{
				if (RetailMessageBox.ShowQuestion(strQuery) == DialogResult.Yes)
				{
					return true;
				}
				else
				{
					return false;
				}
			}
			else
			{
				if (RetailMessageBox.ShowQuestion(strQuery) == DialogResult.No)
				{
					return true;
				}
				else
				{
					return false;
				}
			}
		}

		/// <summary>
		/// 清空退货单折扣
		/// </summary>
		public void NoBillBackDiscountRate(object sender, ExternalMethodCallArgs args)
		{
			//sender是被改变的控件
			Control objChangeControl = sender as Control;

			//获得调整控件所在父窗体
			Form objForm = objChangeControl.FindForm();

			Control objControl1;
			Control objControl2;
			Control objControl3;
			Control objControl4;
			Control objControl5;

			//获取折前金额所在控件
			objControl1 = HandleEventHelper.FindControl("flotBackPrice", objForm);
			//获取折后金额所在控件
			objControl2 = HandleEventHelper.FindControl("flotQuotePrice", objForm);
			//获取折扣率所在控件
			objControl3 = HandleEventHelper.FindControl("flotDiscountRate", objForm);
			//获取让利所在控件
			objControl4 = HandleEventHelper.FindControl("flotDiscount", objForm);
			//获取数量所在控价
			objControl5 = HandleEventHelper.FindControl("flotQuantity", objForm);

			//将折前金额控件转换为可获取数据的控件
			IValueControl objValueControl1 = objControl1 as IValueControl;
			//将折后金额控件转换为可获取数据的控件
			IValueControl objValueControl2 = objControl2 as IValueControl;
			//将折扣率控件转换为可获取数据的控件
			IValueControl objValueControl3 = objControl3 as IValueControl;
			//将让利控件转换为可获取数据的控件
			IValueControl objValueControl4 = objControl4 as IValueControl;
			//将折数量控件转换为可获取数据的控件
			IValueControl objValueControl5 = objControl5 as IValueControl;

			//折前金额
			double dBackPrice;
			//折后金额
			double dQuotePrice;
			//折扣金额
			double dDis;
			//数量
			double dbNumberV;
			// The values come from controls found by name on the sender's form and read through
			// IValueControl.
			dBackPrice = Tools.GetDblColumnValue(objValueControl1.ControlValue);
			dQuotePrice = Tools.GetDblColumnValue(objValueControl2.ControlValue);
			dbNumberV = Tools.GetDblColumnValue(objValueControl5.ControlValue);
			//取出正值
			if (dBackPrice < 0)
			{
				// Both prices are made positive, so the rate and discount below are computed on
				// positive numbers and written back positive. The quantity keeps its sign.
				dBackPrice = dBackPrice * (-1);
			}
			if (dQuotePrice < 0)
			{
				dQuotePrice = dQuotePrice * (-1);
			}
			// Zero would be the divisor of the rate, so the method stops here: it focuses the
			// quote price box and warns, and no control is changed.
			if (dQuotePrice == 0)
			{
				objControl2.Select();
				objControl2.Focus();
				RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0058);
				return;
			}
			// The normalized prices are written back in the system money format before the derived
			// values are set.
			objValueControl2.ControlValue = dQuotePrice.ToString(SysPara.FormatMoney());
			objValueControl1.ControlValue = dBackPrice.ToString(SysPara.FormatMoney());

			//折扣率
			double dDiscountRateV;

			// Rate is back price over quote price as a percentage, e.g. 80 / 100 × 100 = 80.00.
			dDiscountRateV = dBackPrice / dQuotePrice * 100;
			objValueControl3.ControlValue = dDiscountRateV.ToString("0.00");

			//折扣
			dDis = (dQuotePrice - dBackPrice) * dbNumberV;
			objValueControl4.ControlValue = dDis.ToString(SysPara.FormatMoney());
		}

		/// <summary>
		/// 供应商换货单设置发生代码
		/// </summary>
		public void SetOldSellDate(object sender, ExternalMethodCallArgs args)
		{
			// The sender's form is searched for the fdtmOldSellDate control, which is used as an
			// ExTextBox.
			Control objChangeControl = sender as Control;
			Form objForm = objChangeControl.FindForm();
			Control objOldSellDateControl;
			objOldSellDateControl = HandleEventHelper.FindControl("fdtmOldSellDate", objForm);

			ExTextBox objtxtSellDate;
			string strOldSellDate;
			objtxtSellDate = objOldSellDateControl as ExTextBox;
			strOldSellDate = objtxtSellDate.ControlValue;
			// An empty date is left alone with no message.
			if (!strOldSellDate.Equals(""))
			{
				DateTime dt;
				try
				{
                    dt = Tools.GetDateTime(strOldSellDate);
					// CompareTo returns 1 when the date is after now. A future date gets focus and
					// warning 0059 and keeps its typed text; any other date is rewritten in the
					// system date format.
					if (dt.CompareTo(DateTime.Now).Equals(1))
					{
						objtxtSellDate.Focus();
						objtxtSellDate.Select();
						RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0059);
					}
					else
					{
						objtxtSellDate.ControlValue = dt.ToString(SysPara.FormatDate());
					}
				}
				catch
				{
					// If conversion throws, the box only gets focus; no message is shown.
					objtxtSellDate.Focus();
					objtxtSellDate.Select();
				}
			}
		}

		/// <summary>
		/// 判断所要修改的单据对应的调拨单是否有添加的商品
		/// </summary>
        public bool CheckStockForPostChange(object sender, ExternalMethodCallArgs args)
        {
            // When the IsCheckItemStocks parameter is on, this check is skipped and the change is
            // allowed.
            if (Tools.GetBoolSysPara("IsCheckItemStocks"))
                return true;

            string strFree = null;
            string strMsg = null;
            string strPosName = null;
            string strItemName = null;
            string strItemCode = null;

            HandleEvent objHandleEvent = args.HandleEvent;
            Init objInit = objHandleEvent.InitFormClass;
            ExUltraGrid objGrid = objHandleEvent.GetDataGrid();
            DataSet objDataSet = objGrid.DataSource as DataSet;
            System.Reflection.PropertyInfo objPInfo = objHandleEvent.GetPropertyInfo(objInit.ListGrid, "DataSource");


            // A grid with no data set returns false without a message; an empty first table shows
            // warning 0060.
            if (objDataSet == null || objDataSet.Tables.Count <= 0)
            {
                return false;
            }
            DataTable objDataTable = objDataSet.Tables[0];
            if (objDataTable.Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0060);
                return false;
            }

            objPInfo = objHandleEvent.GetPropertyInfo(objInit.MainForm, "PrimaryKey");
            // The key column name comes from the main form's PrimaryKey property, and the current
            // grid row's value in that column must parse as a Guid; the Guid constructor throws
            // otherwise.
            string sKeyField = GetPropertyValue(objInit.MainForm, objPInfo);
            int iCurrRow = objGrid.CurrentRowIndex;
            Guid fchrAdjustPositionID = new Guid(objDataTable.Rows[iCurrRow][sKeyField].ToString());

            string conn = SysPara.GetSysPara("SysConn").ToString();
            SqlConnection sqlConn = new SqlConnection(conn);
            string sqltemp;

            // The value is a parsed Guid, so it goes into the SQL text in its standard hyphenated
            // form.
            sqltemp = string.Format(@"select fbitTempSave,fbitExport from AdjustPosition Where fchrAdjustPositionID='{0}'", fchrAdjustPositionID);
            IDataReader objReader = SqlAccess.ExecuteReader(sqlConn, CommandType.Text, sqltemp);

            // A temporarily saved document passes at once. An exported one is refused with warning
            // 0061. fbitTempSave is tested before fbitExport.
            while (objReader.Read())
            {
                int fbitTempSave = Tools.GetIntColumnValue(objReader["fbitTempSave"]);
                if (fbitTempSave == 1)
                {
                    return true;
                }
                int fbitExport = Tools.GetIntColumnValue(objReader["fbitExport"]);
                if (fbitExport == 1)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0061);
                    return false;
                }
            }
            objReader.Close(); ;
            objReader.Dispose();

            SqlParameter[] arParams = new SqlParameter[] { 
                                new SqlParameter("@AdjustPositionID",SqlDbType.UniqueIdentifier)};

            arParams[0].Value = fchrAdjustPositionID;

            // dbo.proGetUseQuantyForPostChange returns the items that block the change. The first
            // row produces a warning and a false result; no rows lets the method return true.
            IDataReader odr = SqlAccess.ExecuteReader(sqlConn, "dbo.proGetUseQuantyForPostChange", arParams);
            try
            {
                while (odr.Read())
                {
                    strPosName = Tools.GetStringColumnValue(odr["fchrPosName"]);
                    strItemName = Tools.GetStringColumnValue(odr["fchrItemName"]);
                    strItemCode = Tools.GetStringColumnValue(odr["fchrItemCode"]);

                    string strFreeAll = null;
                    // Joins the non-empty fchrFree1..fchrFree10 values: the first is used as it
                    // is, and each later one is combined with the text so far through format
                    // resource 0007.
                    for (int i = 1; i < 11; i++)
                    {
                        strFree = string.Format("{0}{1}", "fchrFree", i);
                        if (odr[strFree].ToString() != "")
                        {

                            if (strFreeAll == null)
                            {
                                strFreeAll = string.Format("{0}", odr[strFree].ToString());
                            }
                            else
                            {
                                strFreeAll = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0007, strFreeAll, odr[strFree].ToString());
                            }
                        }
                    }

                    // One of four message formats is chosen by whether a position name and
                    // free-item text exist.
                    if (strPosName != "")
                    {
                        if (strFreeAll != null)
                        {
                            strMsg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0062, strPosName ,strItemCode,strItemName,strFreeAll);
                        }
                        else
                        {
                            strMsg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0063, strPosName , strItemCode , strItemName);
                        }
                    }
                    else
                    {
                        if (strFreeAll != null)
                        {
                            strMsg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0064, strItemCode, strItemName, strFreeAll);
                        }
                        else
                        {
                            strMsg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0065, strItemCode, strItemName);
                        }
                    }
                    RetailMessageBox.ShowWarning(strMsg);
                    return false;
                } 
            }
            catch (System.Exception exp)
            {
                // A read failure is only logged, so the method goes on to return true.
                Logger.WriteLine("数据读取失败：" + exp.Message);
            }
            finally
            {
                // The reader and, if still open, the connection are closed on every path that
                // reaches the stored-procedure step.
                if (odr != null) 
                    odr.Close();
                if (sqlConn.State.Equals(ConnectionState.Open))
                {
                    sqlConn.Close();
                }
                
            }

            return true;
        }

		/// <summary>
		/// 修改回写数据绑定调整单
		/// </summary>
		public void DataBindBackItem(object sender, ExternalMethodCallArgs args)
		{
			// Takes the current grid row's 主表id and makes the owner form reload its main grid
			// filtered to that document. This form is then closed.
			ExUltraGrid objGrid = args.HandleEvent.GetDataGrid();
			DataSet objDataSet = objGrid.DataSource as DataSet;
			Control objChangeControl = sender as Control;
			Form objForm = objChangeControl.FindForm();
			Form objParentForm = objForm.Owner;
			// Any exception in this block returns quietly and leaves this form open.
			try
			{

				DataTable objDataTable = objDataSet.Tables[0];
				string fchrretailvouchID = objDataTable.Rows[objGrid.CurrentRowIndex]["主表id"].ToString();

				objParentForm.Opacity = 100;
				//获取主窗体数据源控件
				ExPageGrid objPageGrid = HandleEvent.FindControlFromMainForm("MainDataGrid", objParentForm) as ExPageGrid;


				StringBuilder objStr = new StringBuilder();
				// Builds the owner form's filter XML, e.g. id "abc" gives <Where><Node
				// Name='fchrretailvouchID' Value='abc'/></Where>.
				objStr.AppendFormat(@"<Where><Node Name='fchrretailvouchID' Value='{0}'/></Where>"
					, fchrretailvouchID);
				// Paging is reset to the first page so the filtered result starts at its
				// beginning.
				objPageGrid.CurrentPage = 1;
				objPageGrid.PageNum = 1;
				Type objType = objParentForm.GetType();
				try
				{
					// Any error from setting PageIndex is ignored. WhereAs must be set next,
					// before ExecuteQuery, so that the query runs with the new filter.
					objType.InvokeMember("PageIndex", BindingFlags.SetProperty, null, objParentForm, new object[] { 1 });
				}
				catch
				{
				}

				//设置主窗体数据源查询条件
				objType.InvokeMember("WhereAs",
					BindingFlags.SetProperty,
					null,
					objParentForm,
					new object[] { objStr.ToString() });

				//查询调整单
				objType.InvokeMember("ExecuteQuery",
					BindingFlags.InvokeMethod,
					null,
					objParentForm,
					null);

				// Reached only when the filter and query calls all succeeded.
				objForm.Close();
			}
			catch
			{
				return;
			}
		}
        #endregion
        #endregion
    }
}
