/*
 * Saves retail archive rows and voucher documents to SQL Server and deletes old or unneeded data
 * from it. All SQL is built as text and run through SqlAccess. Archive saving decides for each row
 * whether to call ProcInsert<table> or ProcUpdate<table>, by first checking whether a row with the
 * same key exists. Voucher saving writes one head row first and copies the XML values returned for
 * it into every body row. It then writes the body rows and their serial numbers. The voucher
 * layout (head table, body table, keys and serial-number table) comes from a vouchertemplate XML
 * element, a six-item string array, or the VoucherSet table. The connection-owning overloads
 * commit only when the transaction overload leaves strError empty, and roll back otherwise.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using System.Xml;

namespace UFIDA.Retail.DataAccess
{
    public class SQLDest
    {
        /// <summary>
        /// Connection string given at construction. Both ClearDatas overloads use it, and so do the
        /// existence checks inside SaveOneVoucher, which run on their own connection rather than on
        /// the passed transaction. The other public methods take their own connection string or use
        /// SysPara.ConnectionString.
        /// </summary>
        private string strCnn;

        public SQLDest(string strCnnString)
        {
            strCnn = strCnnString;
        }

        /// <summary>
        /// Converts any value to text and doubles each single quote, so the result can sit inside a
        /// quoted SQL literal. For example, O'Neil becomes O''Neil. A null or DBNull value gives an
        /// empty string.
        /// </summary>
        private static string EscapeSqlValue(object value)
        {
            return Convert.ToString(value).Replace("'", "''");
        }

        /// <summary>
        /// Writes each row of tblArchives to the table with the same name, calling one stored
        /// procedure per row. Per-row failures are collected in strError instead of stopping the
        /// loop. No transaction wraps the loop, so rows that succeed stay written even when later
        /// rows fail.
        /// </summary>
        public void SaveArchives(string strConn, DataTable tblArchives, out string strError)
        {
            strError = string.Empty;
            // Fetches a comma-separated list of key columns for this table, such as "A,B". Entries
            // whose fchrPrimaryKey is null or empty are filtered out, so a missing result means no
            // key is configured.
            string strPrimaryKey = string.Format("SELECT fchrPrimaryKey FROM ReferSet WHERE fchrReferName='{0}' AND ISNULL(fchrPrimaryKey,'')<>''", tblArchives.TableName);
            string strKey = string.Empty;
            string strSql = string.Empty;
            string[] arrKeys = null;
            // This connection comes from the strConn parameter, not from the strCnn field. It
            // stays open for the whole loop and is closed at the end.
            SqlConnection conn = new SqlConnection(strConn);
            try
			{
				SqlAccess.Open(conn);
			}
			catch(Exception e)
			{
                // If the connection cannot be opened, the method returns with this one message and
                // no row is attempted.
                strError = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0008, e.Message);
				return;
			}
            // ExecuteScalar gives null when ReferSet has no match, which leaves strKey empty and
            // arrKeys null. The strKey check inside the loop keeps arrKeys from being used in that
            // case.
            object value = SqlAccess.ExecuteScalar(conn, CommandType.Text, strPrimaryKey);
            if (value != null)
            {
                strKey = value.ToString();
                arrKeys = strKey.Split(',');
            }
            for (int i = 0; i < tblArchives.Rows.Count; i++)
            {
                try
                {
                    // With no configured key, every row goes straight to ProcInsert<table> without
                    // an existence check.
                    if (strKey != string.Empty)
                    {
                        strSql = string.Empty;
                        // Each key name is also read as a column of the current row. If a key is
                        // not a column of tblArchives, the lookup throws, and that row is reported
                        // through the general Exception handler.
                        foreach (string k in arrKeys)
                        {
                            // The first key gets no AND because strSql is still empty. For keys
                            // A,B with values 1 and x, the result is " A='1'  AND  B='x'"; the
                            // extra spaces do not affect the query.
                            strSql += string.Format("{0} {1}='{2}'", strSql == string.Empty ? string.Empty : " AND ", k, EscapeSqlValue(tblArchives.Rows[i][k]));
                        }
                        strPrimaryKey = string.Format("SELECT 1 FROM {0} WHERE {1}", tblArchives.TableName, strSql);
                        object result = SqlAccess.ExecuteScalar(conn, CommandType.Text, strPrimaryKey);
                        // A non-null scalar means a matching row exists, so the update procedure
                        // is chosen. For table Goods, this gives ProcUpdateGoods if the row exists
                        // and ProcInsertGoods if it does not.
                        strSql = string.Format("Proc{0}{1}", result != null ? "Update" : "Insert", tblArchives.TableName);
                    }
                    else
                    {
                        strSql = string.Format("ProcInsert{0}", tblArchives.TableName);
                    }
                    // The whole row is handed to SqlAccess for the procedure call. A result of
                    // zero or less is reported as a failure for zero-based row index i.
                    int ret = SqlAccess.ExecuteNonQueryTypedParams(conn, strSql, tblArchives.Rows[i]);
                    if (ret <= 0)
                    {
                        // Every message except the first is prefixed with a comma, so strError
                        // builds up a comma-joined list of failed rows.
                        strError += string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0009, (strError == "" ? "" : ","), i);
                    }
                }
                catch (SqlException ce)
                {
                    // SQL Server error number 547 gets its own message resource. Any other
                    // SqlException appends its text along with the row index.
                    if (ce.Number == 547)
                    {
                        strError += string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0010, (strError == "" ? "" : ","), i);
                    }
                    else
                    {
                        strError += string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0011, (strError == "" ? "" : ","), i, ce.Message);
                    }
                }
                catch (Exception ce)
                {
                    strError += string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0011, (strError == "" ? "" : ","), i, ce.Message);
                }
            }
            // The connection is closed only if it is still open, after all rows have been tried.
            if (conn.State != ConnectionState.Closed)
            {
                SqlAccess.Close(conn);
            }
        }

        /// <summary>
        /// 清理数据，同步数据库
        /// </summary>
        /// <param name="strVoucherName"></param>
        /// <param name="dtmEndDate"></param>
        /// <param name="strError"></param>
        public void ClearDatas(string strVoucherName, DateTime dtmEndDate, ref string strError)
        {
            strError = ""; 
            // The voucher name is quoted through EscapeSqlValue. Only the first matching
            // VoucherSet row is read.
            string strSql = string.Format("Select * from voucherset where fchrvouchername='{0}'",EscapeSqlValue(strVoucherName));
            IDataReader rst = SqlAccess.ExecuteReader(this.strCnn, CommandType.Text, strSql);
            // An unknown voucher name returns the 0012 message before any connection or
            // transaction is opened.
            if (!rst.Read())
            {
                strError = UFIDA_Retail_DataAccess.RES_STR_INFO_0012;
                return;
            }
            string strMainTable = rst["fchrMainTableName"].ToString();
            string strDetailTable = rst["fchrDetailTableName"].ToString();
            string strMainKey = rst["fchrMainPrimaryKey"].ToString();
            string strForeignKey = rst["fchrDetailForeignKey"].ToString();
            string strDetailKey = rst["fchrDetailPrimaryKey"].ToString();
            // A configured filter is wrapped as " AND (...)" so it can be appended after the date
            // condition. For example, x=1 becomes " AND (x=1)". Empty filters add nothing.
            string strDefaultWhere = rst["fchrDefaultWhere"].ToString().Trim();
            if (strDefaultWhere != string.Empty)
            {
                strDefaultWhere = " AND (" +strDefaultWhere+")";
            }
            string strClearWhere = rst["fchrClearWhere"].ToString().Trim();
            if (strClearWhere != string.Empty)
            {
                strClearWhere = " AND (" + strClearWhere + ")";
            }
            string strSerialTable = rst["fchrSerialNoTableName"] != DBNull.Value ? rst["fchrSerialNoTableName"].ToString() : null;

            SqlConnection cnn = new SqlConnection(strCnn);
            SqlAccess.Open(cnn);
            // All deletes below run in this one transaction. Any exception rolls back every delete
            // and returns its message; otherwise everything is committed together.
            IDbTransaction tran = SqlAccess.BeginTransaction(cnn);
            try
            {
                #region 删除单据
                //先删除明细表，再删除主表
                string strMainKeys = string.Empty;
                if (strVoucherName == "V_SaleExported")
                {
                    // For V_SaleExported, rows with ftinPreSellType zero or null qualify when
                    // their date is before the end date. Other pre-sell rows need fdtmDate plus
                    // one day to be earlier, so a pre-sell row dated exactly one day before the
                    // end date is kept. strMainKeys is subquery text that is reused inside every
                    // IN (...) below.
                    strMainKeys = string.Format("SELECT {0} FROM {1} WHERE ((fdtmDate < '{2}' AND (ftinPreSellType = 0 OR ftinPreSellType IS NULL)) OR (fdtmDate + 1 < '{2}' AND ftinPreSellType <> 0)) {3} {4} ",
                        strMainKey, strMainTable, dtmEndDate.ToString(SysPara.FormatDateTime()), strDefaultWhere, strClearWhere);
                }
                else
                {
                    // Other vouchers select head keys dated strictly before the end date, which is
                    // formatted with SysPara.FormatDateTime().
                    strMainKeys = string.Format("SELECT {0} FROM {1} WHERE (fdtmDate<'{2}') {3} {4} ",
                     strMainKey, strMainTable, dtmEndDate.ToString(SysPara.FormatDateTime()), strDefaultWhere, strClearWhere);
                }

                #region 特殊处理零售支出表
                //零售支出表需要特殊处理
                if (string.Compare(strMainTable, "RetailVouch", true) == 0)
                {
                    //删除知道多付支出报表，因为日报可以多次清理，也可以一直不清理。
                    strSql = string.Format("SELECT fchrRetailReportID INTO #TempTable FROM RetailReport WHERE fbitExport=1 AND fdtmRetailVouchDate<'{0}';DELETE FROM GatheringReport WHERE fchrRetailReportID IN (SELECT fchrRetailReportID FROM #TempTable); ",
                        dtmEndDate.ToString(SysPara.FormatDateTime()));

                    //删除多付支出日报
                    strSql += String.Format("DELETE RetailReportDetail WHERE fchrRetailReportID IN (SELECT fchrRetailReportID FROM #TempTable);DELETE RetailReport WHERE fchrRetailReportID IN (SELECT fchrRetailReportID FROM #TempTable);DROP TABLE #TempTable");

                    // This one batch collects exported report IDs into a temp table. It then
                    // deletes the GatheringReport, RetailReportDetail and RetailReport rows for
                    // those IDs, and finally drops the temp table.
                    SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql, 3600, (SqlParameter[])null);

                    //删除收款关系表
                    strSql = string.Format("DELETE FROM PaymentWrite WHERE {0} IN ( {1} )", strForeignKey, strMainKeys);
                    // PaymentWrite rows are matched through the same foreign-key column against
                    // the head keys being cleared. They are removed before the heads are.
                    SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql, 3600, (SqlParameter[])null);

                    //收款单的特殊处理
                    //删除零售销售时已使用扣提的收款单及明细表
                    if (strVoucherName == "V_SaleExported")
                    {
                        //成交款为正
                        string gatheringVouchKeys = string.Format("SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fbitExport=1 AND fbitSettle=1 AND fbitNegative=0 AND fchrGatheringReportID IS NOT NULL AND fdtmDate<'{0}' AND fchrGatheringVouchID NOT IN (SELECT fchrGatheringVouchID FROM PaymentWrite)",
                        dtmEndDate.ToString(SysPara.FormatDateTime()));

                        // Gathering vouchers qualify when they are exported, settled,
                        // non-negative, linked to a gathering report, dated before the end date,
                        // and absent from PaymentWrite. PaymentWrite was pruned just above, so
                        // vouchers freed by that delete are now included.
                        strSql = string.Format("DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID IN ({0})", gatheringVouchKeys);
                        SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql, 3600, (SqlParameter[])null);
                        // Details go before heads, because the subquery finds the details through
                        // GatheringVouch rows that must still exist.
                        strSql = string.Format("DELETE FROM GatheringVouch WHERE fchrGatheringVouchID IN ({0})", gatheringVouchKeys);
                        SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql, 3600, (SqlParameter[])null);
                    }
                    //删除零售退货时已使用扣提的收款单及明细表
                    else if (strVoucherName == "V_ReturnExported")
                    {
                        //成交款为负
                        string gatheringVouchKeys = string.Format("SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fbitExport=1 AND fbitSettle=1 AND fbitNegative=1 AND fchrGatheringReportID IS NOT NULL AND fdtmDate<'{0}' AND fchrGatheringVouchID NOT IN (SELECT fchrGatheringVouchID FROM PaymentWrite)",
                        dtmEndDate.ToString(SysPara.FormatDateTime()));

                        // Same rule as the sale branch, but for vouchers with fbitNegative=1.
                        strSql = string.Format("DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID IN ({0})", gatheringVouchKeys);
                        SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql, 3600, (SqlParameter[])null);
                        strSql = string.Format("DELETE FROM GatheringVouch WHERE fchrGatheringVouchID IN ({0})", gatheringVouchKeys);
                        SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql, 3600, (SqlParameter[])null);
                    }
                    else
                    {
                        //删除零售日报的收款单明细表
                        strSql = string.Format("DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM GatheringVouch WHERE {0} IN ( {1} ))", strForeignKey, strMainKeys);
                        // For other RetailVouch vouchers, gathering vouchers are found through the
                        // same foreign-key column and head-key subquery. Their details are deleted
                        // first, then their heads.
                        SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql, 3600, (SqlParameter[])null);

                        //删除零售日报的收款单主表
                        strSql = string.Format("DELETE FROM GatheringVouch WHERE {0} IN ( {1} )", strForeignKey, strMainKeys);
                        SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql, 3600, (SqlParameter[])null);
                    }
                }
                #endregion

                //删除明细表
                strSql = string.Format("DELETE FROM {0} WHERE {1} IN ( {2} )", strDetailTable, strForeignKey, strMainKeys);
                // Body rows must be deleted while their heads still exist, because the head-key
                // subquery is what locates them. Once the heads are gone, nothing would match.
                SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql, 3600, (SqlParameter[])null);

                if (strVoucherName == "V_SaleExported")
                {
                    // The head delete repeats the V_SaleExported date rule and both filters, so it
                    // targets the heads whose bodies were just removed.
                    strSql = string.Format("DELETE FROM {0} WHERE ((fdtmDate < '{1}' AND (ftinPreSellType = 0 OR ftinPreSellType IS NULL)) OR (fdtmDate + 1 < '{1}' AND ftinPreSellType <> 0)) {2} {3} ",
                        strMainTable, dtmEndDate.ToString(SysPara.FormatDateTime()), strDefaultWhere, strClearWhere);
                }
                else
                {
                    strSql = string.Format("DELETE FROM {0} WHERE (fdtmDate<='{1}') {2} {3} ",
                    strMainTable, dtmEndDate.ToString(SysPara.FormatDateTime()), strDefaultWhere, strClearWhere);
                }
                //删除主表
                SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql, 3600, (SqlParameter[])null);
                #endregion
            }
            catch (Exception ce)
            {
                // Rollback undoes every delete in this call, including the RetailVouch extras.
                // strError then holds only the exception text.
                strError = ce.Message;
                tran.Rollback();
                SqlAccess.Close(cnn);
                return;
            }
            // Commit happens only when every statement succeeded.
            tran.Commit();
            SqlAccess.Close(cnn);
        }

		/// <summary>
		/// 2013-12-6
		/// 删除除基础资料表以外的表数据
		/// 不弹出清理列表
		/// </summary>
        public void ClearData()
		{
			// Works against SysPara.ConnectionString, not the strCnn field.
			List<string> clearTables = GetClearTables();
			foreach (string clearTable in clearTables)
			{
                // Each table is truncated as its own command, with no transaction. If one fails,
                // the exception escapes: earlier tables stay emptied and later ones are untouched.
                string strSql = string.Format("TRUNCATE TABLE {0}", clearTable);

                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
			}
		}

		private List<string> GetClearTables()
		{
			// Returns the user tables of SysPara.ConnectionString that are not named in the
			// base-table XML.
			SQLServerAgent sqlAgent=new SQLServerAgent();
			List<string> tables=sqlAgent.GetUserTables(SysPara.ConnectionString);
			List<string> baseTables=this.GetBaseTables();
			List<string> clearTables=new List<string>();
			foreach (string table in tables)
			{
				// List.Contains compares exactly and case-sensitively, so Goods and goods count as
				// different names.
				if (!baseTables.Contains(table))
				{
					clearTables.Add(table);
				}
			}
			return clearTables;
		}

		/// <summary>
		/// 获取基础资料库表
		/// </summary>
		/// <returns></returns>
		private List<string> GetBaseTables()
		{
			string xmlPath = AppConfig.Instance.BaseTableConfigFilePath;
			XmlDocument doc = new XmlDocument();
			doc.Load(xmlPath);
			// Every Table element anywhere in the file contributes its Name attribute. An element
			// without Name makes the Value access throw, which stops ClearData before any
			// truncation.
			XmlNodeList nodes = doc.SelectNodes(@"//Table");
			List<string> baseTables = new List<string>();
			foreach (XmlNode node in nodes)
			{
				string name = node.Attributes[@"Name"].Value;
				baseTables.Add(name);
			}
            return baseTables;
		}

		/// <summary>
		/// Deletes all rows from each table flagged fbitAutoClear in DatasClearSet, in fintOrder
		/// order, inside one transaction.
		/// </summary>
		public void ClearDatas(out string strError)
		{
			strError = string.Empty;
			string strSql = "SELECT fchrTableName From DatasClearSet WHERE fbitAutoClear=1 ORDER BY fintOrder";
			string strTableName;
            IDataReader rst = null;
			SqlConnection cnn = new SqlConnection(strCnn);
			SqlAccess.Open(cnn);
			try
			{
				// The table list is read through a reader opened from strCnn by SqlAccess,
				// separately from cnn. The deletes run on cnn's transaction.
				rst = SqlAccess.ExecuteReader(strCnn, CommandType.Text, strSql);
				IDbTransaction tran = SqlAccess.BeginTransaction(cnn);
					
				while(rst.Read())
				{
					strTableName = rst["fchrTableName"].ToString();
					strSql = string.Format("DELETE FROM {0}", strTableName);
					try
					{
						SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSql);
					}
					catch(SqlException se)
					{
                        // The first failing table rolls back all earlier deletes, and its name
                        // goes into the message. The finally block still runs after this return.
                        strError = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0013, strTableName, se.Message);
						tran.Rollback();
						SqlAccess.Close(cnn);
						return;
					}
				}

				tran.Commit();
				SqlAccess.Close(cnn);
			}
			catch(Exception e)
			{
                // Failures other than a per-table SqlException land here with the 0014 message. In
                // that case no explicit rollback is done, and the finally block closes the reader
                // and the connection if it is still open.
                strError = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0014, e.Message);

			}
            finally
            {
                if (rst != null) rst.Close();
                if (cnn.State != ConnectionState.Closed)
                {
                    SqlAccess.Close(cnn);
                }
            }
		}

		/// <summary>
		/// Owns the connection and transaction for one voucher delete. It commits only when the
		/// transaction overload leaves strError empty and closes the connection in every case. An
		/// exception other than SqlException, such as an XML parse failure, still propagates after
		/// the connection is closed.
		/// </summary>
		public void DeleteOneVoucher(string strConnectionString,string strTemplateXml,string strKeyValue,out string strError)
		{
			SqlConnection cnn = new SqlConnection(strConnectionString);
			SqlAccess.Open(cnn);
			IDbTransaction tran = SqlAccess.BeginTransaction(cnn);
			strError="";
			try
			{
				DeleteOneVoucher(tran,strTemplateXml,strKeyValue,out strError);
				if(strError=="")
				{
					tran.Commit();
				}
				else
				{
					tran.Rollback();
				}
			}
			catch(SqlException sea) 
			{
				strError=sea.Message;
				tran.Rollback();
			}
			finally
			{
				SqlAccess.Close(cnn);
			}
		}

		/// <summary>
		/// Reads table and key names from the vouchertemplate element and deletes one voucher by
		/// its key: serial numbers first, then body rows, then the head. Exceptions inside the try
		/// become strError instead of being thrown, so the caller has to check it. Parsing
		/// strTemplateXml happens before the try, so a malformed template throws.
		/// </summary>
		public void DeleteOneVoucher(IDbTransaction transaction,string strTemplateXml,string strKeyValue,out string strError)
		{
			strError="";
            XmlDocument doc = new XmlDocument();
			//返回的列表
            XmlDocument getDoc=new XmlDocument();

            doc.LoadXml(strTemplateXml);

            XmlNode topNode = doc.DocumentElement;

			try
			{
                string strMainTable = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrMainTableName").InnerXml;
                string strDetailTable = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrDetailTableName").InnerXml;
                string strDetailKey = "";
                // fchrDetailPrimaryKey and fchrSerialNoTableName are optional. A missing head
                // table, body table, head key or foreign key makes SelectSingleNode return null,
                // and the resulting exception ends up in strError.
                if (topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrDetailPrimaryKey") != null)
                {
                    strDetailKey = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrDetailPrimaryKey").InnerXml;
                }
                string strMainKey = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrMainPrimaryKey").InnerXml;
                string strForeignKey = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrDetailForeignKey").InnerXml;

                string strSerialNoTable = "";
                if (topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrSerialNoTableName") != null)
                {
                    strSerialNoTable = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrSerialNoTableName").InnerXml.Trim();
                }

				string strSql="";
				//先对特殊表进行操作
				//1.要先对序列号表进行操作
                if (strSerialNoTable != "")
				{
                    // Serial rows are found through the body rows' detail keys, so this must run
                    // before the body delete. The key value is wrapped in braces, so 1234 becomes
                    // '{1234}'.
                    strSql = "delete from " + strSerialNoTable + " where " + strDetailKey + " in (select " + strDetailKey + " from " + strDetailTable + " where " + strForeignKey + "='{" + EscapeSqlValue(strKeyValue) + "}')";
					SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
				}

				//2.要先对明细表进行操作
                strSql = "delete from " + strDetailTable + " where " + strForeignKey + "='{" + EscapeSqlValue(strKeyValue) + "}'";
				// Body rows are matched on the foreign key, with the same braced value.
				SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
				//3.最后对主表进行操作
                strSql = "delete from " + strMainTable + " where " + strMainKey + "='{" + EscapeSqlValue(strKeyValue) + "}'";
				// The head row is removed last, after everything that points at it.
				SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
			}
			catch(Exception e) 
			{
				strError=e.Message;
			}
		}

		/// <summary>
		/// Connection-owning counterpart of the template-based SaveOneVoucher. It commits only when
		/// strError comes back empty, rolls back on a SqlException, and always closes the
		/// connection.
		/// </summary>
		public void SaveOneVoucher(string strConnectionString,string strTemplateXml,DataSet rst,out string strOutPut, out string strError)
		{
			SqlConnection cnn = new SqlConnection(strConnectionString);
			SqlAccess.Open(cnn);
			IDbTransaction tran = SqlAccess.BeginTransaction(cnn);
			strOutPut="";
			strError="";
			try
			{
				SaveOneVoucher(tran,strTemplateXml,rst,out strOutPut,out strError);
				if(strError=="")
				{
					tran.Commit();
				}
				else
				{
					tran.Rollback();
				}
			}
			catch(SqlException sea) 
			{
				strError=sea.Message;
				tran.Rollback();
			}
			finally
			{
				SqlAccess.Close(cnn);
			}
		}

		/// <summary>
		/// Saves one voucher inside the caller's transaction. It writes the first head row, pushes
		/// the values the head procedure returns into every body row, then writes the body rows and
		/// their serial numbers. Any step that returns 0 stops with a message in strError and
		/// leaves the rollback to the caller.
		/// </summary>
		public void SaveOneVoucher(IDbTransaction transaction,string strTemplateXml,DataSet rst,out string strOutPut, out string strError)
		{
			strError="";
			strOutPut="";
			//接受主表信息
            XmlDocument docReceiveID = new XmlDocument();
			//操作XML模板
            XmlDocument doc = new XmlDocument();

            doc.LoadXml(strTemplateXml);

            XmlNode topNode = doc.DocumentElement;

            string strMainTable = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrMainTableName").InnerXml;
            string strDetailTable = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrDetailTableName").InnerXml;

            string strMainKey = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrMainPrimaryKey").InnerXml;
            string strForeignKey = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrDetailForeignKey").InnerXml;
            string strDetailKey = "";
            if (topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrDetailPrimaryKey") != null)
            {
                strDetailKey =  topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrDetailPrimaryKey").InnerXml;
            }

            string strSerialNoTable = "";
            if (topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrSerialNoTableName") != null)
            {
                strSerialNoTable = topNode.SelectSingleNode("//vouchertemplate").SelectSingleNode("fchrSerialNoTableName").InnerXml.Trim();

            }


            // If the DataSet names its tables Head and Body instead of the real table names, they
            // are renamed. This lets the later lookups and the procedure names use the real names.
            if (rst.Tables[strMainTable] == null)
			{
				rst.Tables["Head"].TableName=strMainTable;
			}

			if(rst.Tables[strDetailTable]==null)
			{
				rst.Tables["Body"].TableName=strDetailTable;
			}

			string strSql="";
			string strSqlQuery="";
			int int_Result=0;
			
			//先对主表进行增删改

			if(rst.Tables[strMainTable].Rows[0].RowState==DataRowState.Added)
			{
				// Only the first head row is saved. A new head normally goes to procInsert<head>.
				// If it already carries a key that exists in the table, its stored body rows are
				// deleted and procUpdate<head> is used, so the incoming body replaces the stored
				// one.
				strSqlQuery = "procInsert" + strMainTable;
				//2012-03-01增加，当主表主键不是自动生成主键时先检查，如果已经存在则不保存，不然如果有其他的表有外键，则会覆盖明细的数据，再就是序列号会把以前的序列号表示重复并存。
				if (rst.Tables[strMainTable].Rows[0][strMainKey].ToString().Trim() != "")
				{
					strSql = "select " + strMainKey + " from " + strMainTable + " where " + strMainKey + "='" + EscapeSqlValue(rst.Tables[strMainTable].Rows[0][strMainKey]) + "'";
					DataSet rstCollect = new DataSet();
					// This check runs through strCnn on its own connection, not inside the
					// transaction.
					SqlAccess.FillDataset(strCnn, CommandType.Text, strSql, rstCollect, "search");
                    if (rstCollect.Tables["search"].Rows.Count > 0)
                    {
                        //还要先删除明细表中的数据
                        strSql = "Delete from " + strDetailTable + " where " + strForeignKey + "='" + EscapeSqlValue(rst.Tables[strMainTable].Rows[0][strMainKey]) + "'";
                        SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);

                        //删除序列号
                        if (strSerialNoTable != "")
                        {
                            // This runs after the body delete above, and it selects its serial
                            // rows through that same body table.
                            strSql = "Delete from " + strSerialNoTable + " where " + strDetailKey + " in (select " + strDetailKey + " from " + strDetailTable + " where " + strForeignKey + "='" + EscapeSqlValue(rst.Tables[strMainTable].Rows[0][strMainKey]) + "')";
                            SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
                        }

                        //可以更新了
                        strSqlQuery = "procUpdate" + strMainTable;
                    }
				}
			}
			else
			{
				strSqlQuery = "procUpdate" + strMainTable;
			}
			// strSql is reused as the ref output. After the call it holds XML returned by
			// SqlAccess for the head row, and that XML is parsed below. A result of 0 aborts the
			// save.
			int_Result = SqlAccess.ExecuteReturnValueTypedParams(transaction, strSqlQuery, rst.Tables[strMainTable].Rows[0], ref strSql, ref strError);
			
			if(int_Result==0)
			{
				strError="操作主表失败？" + strError;
				return;
			}
			
			docReceiveID.LoadXml(strSql);

			//写model表头
			foreach (XmlNode xn in docReceiveID.DocumentElement.ChildNodes)
			{
				if(rst.Tables[strDetailTable].Columns.IndexOf(xn.Name)!=-1)
				{
					for(int i=0;i<rst.Tables[strDetailTable].Rows.Count;i++)
					{
						rst.Tables[strDetailTable].Rows[i][xn.Name]=xn.InnerXml;
					}
				}
			}

			//对表体进行增删改
			for(int j=0;j<rst.Tables[strDetailTable].Rows.Count;j++)
			{
				string strReceivedID="";
				#region 对序列号唯一的表进行删除
				//保存时序列号表里可能有同样的序列号，这里主要是利用明细表的主键与序列号表进行关联
                if (strSerialNoTable != "")
                {
                    // The serial numbers for this detail key are cleared before the detail is
                    // written. This way, re-saving a detail does not leave its old serial rows
                    // alongside the new ones.
                    strSql = "Delete from " + strSerialNoTable + " where " + strDetailKey + "='" + EscapeSqlValue(rst.Tables[strDetailTable].Rows[j][strDetailKey]) + "'";
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
                }
				#endregion

                switch (rst.Tables[strDetailTable].Rows[0].RowState)
				{
					case DataRowState.Added:	
						strSqlQuery = "procInsert" + strDetailTable;
						int_Result = SqlAccess.ExecuteReturnValueTypedParams(transaction, strSqlQuery, rst.Tables[strDetailTable].Rows[j], ref strReceivedID, ref strError);
						if(int_Result>0)
						{
							XmlDocument xd=new XmlDocument();
							// The returned XML is lowercased before parsing. The detail-key lookup
							// therefore matches only when strDetailKey is itself all lower case.
							// On a match, the generated key is written back so the serial inserts
							// below use it.
							xd.LoadXml(strReceivedID.ToLower());
                            if (xd.DocumentElement.SelectSingleNode(strDetailKey) != null)
                            {
                                rst.Tables[strDetailTable].Rows[j][strDetailKey] = xd.DocumentElement.SelectSingleNode(strDetailKey).InnerXml;
                            }
						}
						break;

					case DataRowState.Modified:
						strSqlQuery = "procUpdate" + strDetailTable;
						int_Result = SqlAccess.ExecuteReturnValueTypedParams(transaction, strSqlQuery, rst.Tables[strDetailTable].Rows[j], ref strReceivedID, ref strError);
						break;

					case DataRowState.Deleted:
                        strSql = "Delete from " + strDetailTable + " where " + strDetailKey + "='" + EscapeSqlValue(rst.Tables[strDetailTable].Rows[j][strDetailKey]) + "'";
						SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
						// The delete count is not checked; int_Result is set to 1 so the failure
						// check below passes.
						int_Result=1;
						break;
				}

				// Rows before j are already written, so returning here relies on the caller
				// rolling back the transaction.
				if(int_Result==0)
				{
					strError="操作明细表失败？"+strError;
					return;
				}

				//处理序列号
				if (strSerialNoTable != "" && (rst.Tables[strDetailTable].Rows[0].RowState == DataRowState.Added || rst.Tables[strDetailTable].Rows[0].RowState == DataRowState.Deleted))
                { 
					string strFormBillID=rst.Tables[strDetailTable].Rows[j][strDetailKey].ToString();
					if (!(rst.Tables[strDetailTable].Rows[j]["fchrserialno"] == null) && rst.Tables[strDetailTable].Rows[j]["fchrserialno"].ToString() != "")
					{
						string strSplit=",";
						char[] charSplit=strSplit.ToCharArray();
						String[] strArray=null;
						// fchrserialno holds comma-separated serial numbers. "A1,A2" inserts two
						// rows that share the braced detail key, and "A1," also inserts an empty
						// second serial.
						strArray=rst.Tables[strDetailTable].Rows[j]["fchrserialno"].ToString().Split(charSplit);
						for(int i=0;i<strArray.Length;i++)
						{
                            strSql = "insert into " + strSerialNoTable + " (" + strDetailKey + ",fchrserialno) values('{" + EscapeSqlValue(strFormBillID) + "}','" + EscapeSqlValue(strArray[i]) + "')";
							SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
						}
					}
				}
			}

		}

		/// <summary>
		/// list[0]为主表 list[1]为表体 list[2]表体关键字 list[3]表体关联关键字 list[4]表头关键字 list[5]序列号表
		/// </summary>
		/// <param name="strConnectionString"></param>
		/// <param name="voucherList"></param>
		/// <param name="rst"></param>
		/// <param name="strOutPut"></param>
		/// <param name="strError"></param>
		public void SaveOneVoucher(string strConnectionString,string [] voucherList,DataSet rst,out string strOutPut, out string strError)
		{
			// Same connection and transaction handling as the template-based wrapper, but the
			// layout is given as an array.
			SqlConnection cnn = new SqlConnection(strConnectionString);
			SqlAccess.Open(cnn);
			IDbTransaction tran = SqlAccess.BeginTransaction(cnn);
			strOutPut="";
			strError="";
			try
			{
				SaveOneVoucher(tran,voucherList,rst,out strOutPut,out strError);
				if(strError=="")
				{
					tran.Commit();
				}
				else
				{
					tran.Rollback();
				}
			}
			catch(SqlException sea) 
			{
				strError=sea.Message;
				tran.Rollback();
			}
			finally
			{
				SqlAccess.Close(cnn);
			}
		}

		/// <summary>
		/// list[0]为主表 list[1]为表体 list[2]表体关键字 list[3]表体关联关键字 list[4]表头关键字 list[5]序列号表
		/// </summary>
		/// <param name="transaction"></param>
		/// <param name="voucherList"></param>
		/// <param name="rst"></param>
		/// <param name="strOutPut"></param>
		/// <param name="strError"></param>
        public void SaveOneVoucher(IDbTransaction transaction, string[] voucherList, DataSet rst, out string strOutPut, out string strError)
		{
			strError="";
			strOutPut="";
            //接受主表信息
            XmlDocument docReceiveID = new XmlDocument();
            // Same flow as the template overload, with the layout taken by position from
            // voucherList. All six entries are read, so the array needs at least six items. An
            // empty sixth entry means there is no serial table.
            string strMainTable = voucherList[0];
            string strDetailTable = voucherList[1];
            string strDetailKey = voucherList[2];
            string strForeignKey = voucherList[3];
            string strMainKey = voucherList[4];
            string strSerialNoTable = voucherList[5];

			if(rst.Tables[strMainTable]==null)
			{
				rst.Tables["Head"].TableName=strMainTable;
			}

			if(rst.Tables[strDetailTable]==null)
			{
				rst.Tables["Body"].TableName=strDetailTable;
			}

			string strSql="";
			string strSqlQuery="";
			int int_Result=0;
			
			//先对主表进行增删改

            System.Data.DataTable dtMain = rst.Tables[strMainTable];
            System.Data.DataTable dtBody = rst.Tables[strDetailTable];
            // The head key is trimmed, and an empty value skips the existence check. The value is
            // also reused, escaped, in the body delete.
            string strMainKeyValue = dtMain.Rows[0][strMainKey].ToString().Trim();//单据主键

			if(dtMain.Rows[0].RowState==DataRowState.Added)
			{
                strSqlQuery = string.Format("procInsert{0}", strMainTable);

				//2012-03-01增加，当主表主键不是自动生成主键时先检查，如果已经存在则不保存，不然如果有其他的表有外键，则会覆盖明细的数据，再就是序列号会把以前的序列号表示重复并存。
				if (strMainKeyValue != string.Empty)
                {
                    strSql = string.Format("SELECT 1 FROM {0} WITH(NOLOCK) WHERE {1}='{2}'", strMainTable, strMainKey, EscapeSqlValue(strMainKeyValue));
                    object result = SqlAccess.ExecuteScalar(strCnn, CommandType.Text, strSql);
                    // The check selects the constant 1, which comes back as a boxed int; null
                    // means no such head. For example, an existing key gives n = 1 and switches
                    // the call to procUpdate<head>.
                    int n = result == null ? 0 : (int)result;
                    // Unlike the template overload, only body rows are deleted here. Serial
                    // numbers are still cleared for each detail in the loop below.
                    if (n > 0)
                    {
                        //还要先删除明细表中的数据
                        strSql = string.Format("DELETE FROM {0} WHERE {1}='{2}'", strDetailTable, strForeignKey, EscapeSqlValue(strMainKeyValue));

                        SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);

                        //可以更新了
                        strSqlQuery = string.Format("procUpdate{0}", strMainTable);;

                    }
                }
			}
			else
			{
                strSqlQuery = string.Format("procUpdate{0}", strMainTable);
			}

            // As in the template overload, strSql receives the returned head XML, and a result of
            // 0 stops with the 0015 message.
            int_Result = SqlAccess.ExecuteReturnValueTypedParams(transaction, strSqlQuery, rst.Tables[strMainTable].Rows[0], ref strSql, ref strError);
			if(int_Result==0)
			{
                strError = UFIDA_Retail_DataAccess.RES_STR_INFO_0015 + strError;
				return;
			}
			
			docReceiveID.LoadXml(strSql);

			//写model表头
			foreach (XmlNode xn in docReceiveID.DocumentElement.ChildNodes)
			{
				if(rst.Tables[strDetailTable].Columns.IndexOf(xn.Name)!=-1)
				{
					for(int i=0;i<rst.Tables[strDetailTable].Rows.Count;i++)
					{
						rst.Tables[strDetailTable].Rows[i][xn.Name]=xn.InnerXml;
					}
				}
			}

			//对表体进行增删改
			for(int j=0;j<rst.Tables[strDetailTable].Rows.Count;j++)
			{
				string strReceivedID="";
				#region 对序列号唯一的表进行删除
				//保存时序列号表里可能有同样的序列号，这里主要是利用明细表的主键与序列号表进行关联
                if (strSerialNoTable != "")
                {
                    // Serial rows for this detail are cleared before the detail is written.
                    strSql = string.Format("DELETE FROM {0} WHERE {1}='{2}'", strSerialNoTable, strDetailKey, EscapeSqlValue(dtBody.Rows[j][strDetailKey]));
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
                }
				#endregion
				switch(rst.Tables[strDetailTable].Rows[0].RowState)
				{
					case DataRowState.Added:	
                        strSqlQuery = string.Format("procInsert{0}", strDetailTable);
						int_Result = SqlAccess.ExecuteReturnValueTypedParams(transaction, strSqlQuery, rst.Tables[strDetailTable].Rows[j], ref strReceivedID, ref strError);
						if(int_Result>0)
						{
							XmlDocument xd=new XmlDocument();
							// The lowercased XML means strDetailKey must be lower case for the
							// generated key to be written back.
							xd.LoadXml(strReceivedID.ToLower());
                            if (xd.DocumentElement.SelectSingleNode(strDetailKey) != null)
                            {
                                rst.Tables[strDetailTable].Rows[j][strDetailKey] = xd.DocumentElement.SelectSingleNode(strDetailKey).InnerXml;
                            }
						}
						break;

					case DataRowState.Modified:
                        strSqlQuery = string.Format("procUpdate{0}", strDetailTable);
						int_Result = SqlAccess.ExecuteReturnValueTypedParams(transaction, strSqlQuery, rst.Tables[strDetailTable].Rows[j], ref strReceivedID, ref strError);
						break;

					case DataRowState.Deleted:
                        strSql = string.Format("DELETE FROM {0} WHERE {1}='{2}'", strDetailTable, strDetailKey, EscapeSqlValue(rst.Tables[strDetailTable].Rows[j][strDetailKey]));
						SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
						int_Result=1;
						break;
				}
				// A zero result stops with the 0016 message; earlier rows remain in the
				// transaction until the caller rolls back.
				if(int_Result==0)
				{
                    strError = UFIDA_Retail_DataAccess.RES_STR_INFO_0016 + strError;
					return;
				}

				//处理序列号
				if(strSerialNoTable!="" && (rst.Tables[strDetailTable].Rows[0].RowState==DataRowState.Added | rst.Tables[strDetailTable].Rows[0].RowState==DataRowState.Deleted))
				{
					string strFormBillID=rst.Tables[strDetailTable].Rows[j][strDetailKey].ToString();
					if (!(rst.Tables[strDetailTable].Rows[j]["fchrserialno"] == null) && rst.Tables[strDetailTable].Rows[j]["fchrserialno"].ToString() != "")
					{
						string strSplit=",";
						char[] charSplit=strSplit.ToCharArray();
						String[] strArray=null;
						// Each comma-separated piece becomes one serial row keyed by the braced
						// detail key. An empty piece is also inserted.
						strArray=rst.Tables[strDetailTable].Rows[j]["fchrserialno"].ToString().Split(charSplit);
						for(int i=0;i<strArray.Length;i++)
						{
							strSql="insert into "+strSerialNoTable+" ("+strDetailKey+",fchrserialno) values('{"+EscapeSqlValue(strFormBillID)+"}','"+EscapeSqlValue(strArray[i])+"')";
							SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
						}
					}
				}
			}

		}
	}
}
