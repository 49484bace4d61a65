/*
 * Validates the free-item entry panel of a retail receipt line against the database and copies the
 * line's serial numbers into the receipt's data set. Each check walks the enabled reference
 * controls in pnContainer and treats a control's name as a database column or field name when the
 * name contains "fchrFree". Each check builds its own SqlConnection from the "SysConn" system
 * parameter and runs parameterised counts through ExecuteQueryReader. Because the reader closes
 * the connection, one connection object can serve several queries in a row. The date and batch
 * checks return an empty string when the entries pass, and message text otherwise.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using System.Collections.Generic;


namespace UFIDA.Retail.RetailReceipt
{
    public partial class frmFreeItems : UFormBase
	{
        /// <summary>
        /// 以参数方式执行查询，参数依次命名为@p0、@p1……
        /// </summary>
        private static IDataReader ExecuteQueryReader(SqlConnection sqlConn, string strSQL, params string[] values)
        {
            SqlCommand cmd = new SqlCommand(strSQL, sqlConn);
            for (int n = 0; n < values.Length; n++)
            {
                // A null value is bound as an empty string, so it matches only empty column
                // values, never NULL ones.
                cmd.Parameters.AddWithValue("@p" + n, values[n] ?? string.Empty);
            }
            if (sqlConn.State != ConnectionState.Open)
            {
                sqlConn.Open();
            }
            // With CloseConnection, closing the reader also closes sqlConn, so the next call on
            // the same connection finds it closed and reopens it at the Open step above.
            return cmd.ExecuteReader(CommandBehavior.CloseConnection);
        }

        /// <summary>
        /// 检查是启用了由于启用了分配调度管理功能而产生的项目
        /// </summary>
        /// <param name="strItemID"></param>
        /// <param name="strFreeCode"></param>
        /// <param name="strFreeValue"></param>
        /// <returns></returns>
        public bool CheckItemFree(string strItemID, string strFreeCode, string strFreeValue)
        {
            int Cnt = 0;
            IDataReader objDataReader = null;
            string strSQL = "";
            bool blF = false;
            // The one connection is reused by up to three queries below, each reopened by
            // ExecuteQueryReader after the previous reader closed it.
            SqlConnection sqlConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
            bool blError = false;
            try
            {
                //检查Userdefinies是否还存在
                strSQL = "Select Count(*) AS FreeNumber FROM UserDefineDatas WHERE fchrFieldName=@p0 AND fchrValue=@p1";
                // The value must exist as a user-defined value under this field name, whatever the
                // item. A zero count or no row rejects it.
                objDataReader = ExecuteQueryReader(sqlConn, strSQL, strFreeCode, strFreeValue);
                if (objDataReader.Read())
                {
                    Cnt = Tools.GetIntColumnValue(objDataReader["FreeNumber"]);
                    if (Cnt == 0)
                    {
                        blError = true;
                    }
                }
                else
                {
                    blError = true;
                }
            }
            catch (SqlException e)
            {
            }
            finally
            {
                if (objDataReader != null)
                    objDataReader.Close();
            }

            // A SqlException in the block above is caught without setting blError, so a failed
            // query does not reject the value and the method goes on.
            if (blError)
            {
                return false;
            }

            //检查订单中的数值。
            if (Tools.GetStringSysPara("BackSystem") == "DRP860")
            {
                // When the back system is "DRP860", the item must have an allotment row with
                // exactly this field and value. Otherwise the value is rejected.
                try
                { //检查
                    strSQL = "Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID=@p0 AND fchrFieldName=@p1 AND fchrValue=@p2";
                    objDataReader = ExecuteQueryReader(sqlConn, strSQL, strItemID, strFreeCode, strFreeValue);
                    if (objDataReader.Read())
                    {
                        Cnt = Tools.GetIntColumnValue(objDataReader["FreeNumber"]);
                        if (Cnt == 0)
                        {
                            blError = true;
                        }
                    }
                    else
                    {
                        blError = true;
                    }
                }
                catch (SqlException e)
                {
                }
                finally
                {
                    if (objDataReader != null)
                        objDataReader.Close();
                }

                if (blError)
                {
                    return false;
                }

            }
            else
            {
                // For other back systems, the value is restricted only if the item has allotment
                // rows for this field at all. For example, an item with no rows for the field
                // leaves blF false, so any value that passed the first check is accepted.
                strSQL = "Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID=@p0 AND fchrFieldName=@p1 ";
                try
                { //检查                    
                    objDataReader = ExecuteQueryReader(sqlConn, strSQL, strItemID, strFreeCode);
                    if (objDataReader.Read())
                    {
                        Cnt = Tools.GetIntColumnValue(objDataReader["FreeNumber"]);
                        if (Cnt != 0)
                        {
                            blF = true;
                        }
                        else
                        {
                            blF = false;
                        }
                    }
                    else
                    {
                        blF = false;
                    }
                }
                catch (SqlException e)
                {
                }
                finally
                {
                    if (objDataReader != null)
                        objDataReader.Close();
                }

                if (blF)
                {
                    // The item does restrict this field, so the chosen value must appear among its
                    // allotment rows.
                    try
                    { //检查
                        strSQL = "Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID=@p0 AND fchrFieldName=@p1 AND fchrValue=@p2";
                        objDataReader = ExecuteQueryReader(sqlConn, strSQL, strItemID, strFreeCode, strFreeValue);
                        if (objDataReader.Read())
                        {
                            Cnt = Tools.GetIntColumnValue(objDataReader["FreeNumber"]);
                            if (Cnt == 0)
                            {
                                blError = true;
                            }
                        }
                        else
                        {
                            blError = true;
                        }
                    }
                    catch (SqlException e)
                    {
                    }
                    finally
                    {
                        if (objDataReader != null)
                            objDataReader.Close();
                    }

                    if (blError)
                    {
                        return false;
                    }

                }

            }

            // Reached when every applicable count was non-zero, or when a query threw before it
            // could reject.
            return true;


        }

       
		/// <summary>
		/// 检查自定义项目格式
		/// </summary>
		/// <returns>true--数据有效，false--数据无效</returns>
		private bool CheckFree(ref Control control)
		{
			
			
			string cName = "";
			string strFreeDesID="";


			// Only enabled URefControls whose names contain "fchrFree" are checked, and each is
			// checked against _productID using the control name as the field name.
			foreach (Control ctl in pnContainer.Controls)
			{
				if (ctl.Enabled && ctl is URefControl) 
				{
					cName=ctl.Name;	
					if (cName.IndexOf("fchrFree")>=0)
					{
						strFreeDesID= Tools.GetStringColumnValue(GetControlValue(ctl,"RefName"));
						if (! CheckItemFree(_productID,cName,strFreeDesID)  )
						{
							// The first failing control is handed back through the ref parameter,
							// and the scan stops there.
							control=ctl;
							return false;
						}
					}
				}
			}
			

			return true;
		}

        /// <summary>
        /// Returns true when there is no "fdtmproducedate" control or its text is empty. Returns
        /// false when the text does not parse as a date or falls outside 1753-01-01 to 9999-12-31,
        /// the range of the SQL Server datetime type.
        /// </summary>
        private bool CheckDateFormat()
        {
            string strDate = "";
            Control ctlBB = GetValueControls("fdtmproducedate");
            if (ctlBB == null)
            {
                return true;
            }
            strDate = ((UTextInfo)(((Control)ctlBB))).ControlValue;
            if (strDate == string.Empty)
            {
                return true;
            }
            try
            {
                System.DateTime dtTest = System.Convert.ToDateTime(strDate);
                if (dtTest < Convert.ToDateTime("1753-1-1"))
                {
                    return false;
                }
                // The upper bound is midnight at the start of 9999-12-31, so "9999-12-31 10:00" is
                // later and is rejected.
                if (dtTest > Convert.ToDateTime("9999-12-31"))
                {
                    return false;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

		/// <summary>
		/// Checks that the combination of free-item values and production date exists in
		/// viewItemStocks for this product. Returns "" on success, or the message to show after
		/// focusing the offending control.
		/// </summary>
		private string CheckProduceDate()
		{
			IDataReader objDataReader=null;
			string strFilter="";
			List<string> filterValues = new List<string>();
			// The product ID is always @p0, and every later filter value is bound as @p1, @p2, and
			// so on, in the order added.
			filterValues.Add(ProductID);
			SqlConnection sqlConn = new SqlConnection (SysPara.GetSysPara("SysConn").ToString());
			bool checkFalge=false;
			string strDesName="",cName = "";
			int Cnt=0;
			bool blR=false;
			double ldblNum = Tools.GetDblColumnValue(ParentRow["flotQuantity"]);
            bool bRequire = Tools.GetBoolColumnValue(this.ParentRow["fbitvalidday"]);
			// A negative quantity marks blR, which later skips the stock-existence check.
			if (ldblNum<0.0)
			{
				blR=true;
			}


			foreach (Control ctl in pnContainer.Controls)
			{
				if (ctl.Enabled && ctl is URefControl) 
				{
					strDesName=Tools.GetStringColumnValue(GetControlValue(ctl,"RefName"));
					cName=ctl.Name;	
					if (cName.IndexOf("fchrFree")>=0)
					{
						// The parameter index is the list count before the value is added. For
						// example, with only the product ID present, the first free control
						// becomes "AND fchrFree1=@p1" with its value at index 1. The column name
						// comes from the control name.
						strFilter=string.Format(" {0} AND {1}=@p{2} ",strFilter,cName,filterValues.Count);
						filterValues.Add(strDesName);
					}
                    else if (cName.ToLower() == "fdtmproducedate")
                    {
                        // An enabled production-date reference control must hold a valid date. An
                        // empty or unparsable entry returns at once, whatever the quantity.
                        if (strDesName != "")
                        {
                            if (Tools.IsDate(strDesName))
                            {
                                strFilter = string.Format(" {0} AND fdtmProduceDate=@p{1} ", strFilter, filterValues.Count);
                                filterValues.Add(strDesName);
                            }
                            else
                            {
                                ((URefControl)ctl).TextBox.Focus();
                                ((URefControl)ctl).TextBox.TextBox.SelectAll();
                                return "所输入的生产日期/有效期至不正确！";
                            }
                        }
                        else
                        {
                            ((URefControl)ctl).TextBox.Focus();
                            ((URefControl)ctl).TextBox.TextBox.SelectAll();
                            return "所输入的生产日期/有效期至不能为空值！";
                        }
                    }
				} 
                // 检查后台参数是否进行检查和项目参数下的出货检查货品有效期
				if (Tools.GetBoolSysPara("ShowBatchProductDate")&& ctl.Name.ToLower() == "fdtmproducedate" && Tools.GetBoolSysPara("ProductManageType")  )
				{
					// This block checks controls named fdtmproducedate whether or not they passed
					// the earlier test. An enabled URefControl with an empty value has already
					// returned above, so the empty case here arises for a disabled control or one
					// of another type. It applies only to negative quantities when the row's
					// fbitvalidday flag is set.
					if (blR)
					{
						if (bRequire )
						{
							string str = Tools.GetStringColumnValue(GetControlValue(ctl,"ControlValue"));
							if (str.Equals(""))
							{
								((UTextInfo)ctl).TextBox.TextBox.SelectAll();
								((UTextInfo)ctl).TextBox.Focus();
								return "所输入的生产日期/有效期至不能为空值！";
							}
						}

					}

				} 
			}
	
            try	
			{	//检查生产日期
				// The count is over viewItemStocks rows for the product that match every collected
				// filter.
				string strSQL = string.Format("Select Count(*) AS NoteNumber FROM viewItemStocks WHERE fchrItemID=@p0  {0}", strFilter);
				objDataReader = ExecuteQueryReader(sqlConn, strSQL, filterValues.ToArray());
				// Read() runs first, so a row is consumed even for negative quantities. The count
				// is used only when the quantity is not negative, and a zero count flags the date
				// as not found in stock.
				if (objDataReader.Read() && blR==false)
				{
					Cnt = Tools.GetIntColumnValue(objDataReader["NoteNumber"]);
					if (Cnt==0)
					{
						checkFalge=true;
					}
				}
				// For a negative quantity without IsReferData, the result is forced to pass. With
				// a negative quantity checkFalge was never set above, so it stays false either
				// way.
				if (blR && !IsReferData)//负数且没有数据
				{
					checkFalge=false;
				}
			} catch(SqlException e){}
            finally 
			{
				if (objDataReader!=null)
					objDataReader.Close();
			}
			if (checkFalge)
			{
				return "所输入的生产日期/有效期至不正确！";
			}

			return "";
		}

		/// <summary>
		/// Works like CheckProduceDate but for the batch code. It uses the row's fbitBatch flag and
		/// returns resource text RES_STR_INFO_0240 for an empty batch code or RES_STR_INFO_0239
		/// when no stock row matches.
		/// </summary>
		private string CheckBatchCode()
		{
			IDataReader objDataReader=null;
			string strFilter="";
			List<string> filterValues = new List<string>();
			filterValues.Add(ProductID);
			SqlConnection sqlConn = new SqlConnection (SysPara.GetSysPara("SysConn").ToString());
			bool checkFalge=false;
			string strDesName="",cName = "";
			int Cnt=0;
			bool blR=false;
			double ldblNum = Tools.GetDblColumnValue(	ParentRow["flotQuantity"]);
            bool bRequire = Tools.GetBoolColumnValue(this.ParentRow["fbitBatch"]);

			if (ldblNum<0.0)
			{
				blR=true;
			}


			foreach (Control ctl in pnContainer.Controls)
			{
				if (ctl.Enabled && ctl is URefControl) 
				{
					strDesName=Tools.GetStringColumnValue(GetControlValue(ctl,"RefName"));
					cName=ctl.Name;	
					if (cName.IndexOf("fchrFree")>=0)
					{
						strFilter=string.Format(" {0} AND {1}=@p{2} ",strFilter,cName,filterValues.Count);
						filterValues.Add(strDesName);
					}
					else if(cName.ToLower()=="fchrbatchcode")
					{
						// Any non-empty batch code is added to the filter, with no format check.
						// An empty one returns at once.
						if ( strDesName != "")
						{
							strFilter=string.Format(" {0} AND fchrBatchCode=@p{1} ",strFilter,filterValues.Count);
							filterValues.Add(strDesName);
						}
						else
						{
							((URefControl)ctl).TextBox.TextBox.SelectAll();
							((URefControl)ctl).TextBox.Focus();
							return UFIDA_Retail_RetailReceipt.RES_STR_INFO_0240;
						}
					}
				}
                if (Tools.GetBoolSysPara("ShowBatchProductDate") && ctl.Name.ToLower() == "fchrbatchcode" && Tools.GetBoolSysPara("ProductManageType"))
				{
					// As in the date check, for negative quantities an empty batch code on a
					// control that skipped the earlier test is still rejected when fbitBatch is
					// set.
					if (blR)
					{
						if (bRequire == true )
						{
							string str = Tools.GetStringColumnValue(GetControlValue(ctl,"ControlValue"));
							if (str.Equals(""))
							{
								((UTextInfo)ctl).TextBox.TextBox.SelectAll();
								((UTextInfo)ctl).TextBox.Focus();
								return UFIDA_Retail_RetailReceipt.RES_STR_INFO_0240;
							}
						}
					}
				} 
			}
	
			try
			{	//检查批号与库存现有量是否一致
				string strSQL = string.Format("Select Count(*) AS NoteNumber FROM viewItemStocks WHERE fchrItemID=@p0  {0}", strFilter);
				objDataReader = ExecuteQueryReader(sqlConn, strSQL, filterValues.ToArray());
				// A zero count for a non-negative quantity means the batch code and free values do
				// not match existing stock.
				if (objDataReader.Read() && blR==false)
				{
					Cnt=Tools.GetIntColumnValue(objDataReader["NoteNumber"]);
					if (Cnt==0)
					{
						checkFalge=true;
					}
				}
				if (blR && !IsReferData)//负数且没有数据
				{
					checkFalge=false;
				}
			}
			catch(SqlException e)
			{
			}
			finally 
			{
				if (objDataReader!=null)
					objDataReader.Close();
			}
			if (checkFalge)
			{
				return UFIDA_Retail_RetailReceipt.RES_STR_INFO_0239;
			}

			return "";
		}


        /// <summary>
        /// 同步序列号数据源
        /// </summary>
        /// <param name="dtSN"></param>
        private void SyncSerialNoData(System.Data.DataTable dtSN)
        {
            //1.1.先检查序列号表中是否已经存在改明细的序列号数据,如果果有则全部删除
            System.Data.DataSet ds = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
            // The serial-number table lives in the same DataSet as the parent form's grid table,
            // and is created with its five columns the first time it is needed.
            DataTable dtSerialNo = ds.Tables[ApplicationConstraints.SerialNoTableName];
            if (dtSerialNo == null)
            {
                dtSerialNo = new DataTable(ApplicationConstraints.SerialNoTableName);
                dtSerialNo.Columns.Add(new DataColumn("fchrID", typeof(Guid)));
                dtSerialNo.Columns.Add(new DataColumn("fchrReceiptID", typeof(Guid)));
                dtSerialNo.Columns.Add(new DataColumn("fchrReceiptDetailID", typeof(Guid)));
                dtSerialNo.Columns.Add(new DataColumn("fchrSN", typeof(string)));
                dtSerialNo.Columns.Add(new DataColumn("fchrErrorInfo", typeof(string)));
                ds.Tables.Add(dtSerialNo);
            }

            DataRow[] rows;
            if (dtSerialNo.Rows.Count > 0)
            {
                // Every existing serial row for this receipt line is removed so the line's serials
                // are replaced, not appended.
                rows = dtSerialNo.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                foreach (DataRow row in rows)
                {
                    row.Delete();
                }
                // AcceptChanges removes the deleted rows outright instead of keeping them as
                // Deleted. It also commits any other pending changes in the whole table.
                dtSerialNo.AcceptChanges();
            }

            //1.2添加序列号表,如果有多个行"fchrReceiptID=VoucherID,fchrReceiptDetailID=订单明细行ID"
            if (dtSN != null && dtSN.Rows.Count > 0)
            {
                // Only rows in dtSN belonging to this receipt line are copied. dtSN must have
                // fchrReceiptDetailID and fchrSCNO columns.
                rows = dtSN.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                foreach (DataRow row in rows)
                {
                    DataRow dataRow = dtSerialNo.NewRow();
                    // Each copied serial gets a new ID and has no receipt ID yet. Its number comes
                    // from the source's fchrSCNO column.
                    dataRow["fchrID"] = Guid.NewGuid().ToString("D");
                    dataRow["fchrReceiptID"] = DBNull.Value;
                    dataRow["fchrReceiptDetailID"] =
                        this.ParentRow["fchrRetailVouchDetailID"].ToString();
                    dataRow["fchrSN"] = row["fchrSCNO"].ToString();
                    dataRow["fchrErrorInfo"] = DBNull.Value;
                    dtSerialNo.Rows.Add(dataRow);
                    dataRow = null;
                }
            }
            dtSerialNo = null;
            ds = null;
        }
	}
}
