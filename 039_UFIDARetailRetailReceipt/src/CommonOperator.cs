/*
 * Loads item price-edit flags and writes the detail rows of a retail voucher, either as SQL
 * batches run inside a caller's transaction or as new rows added to a DataSet table. Both
 * ExecRetailVouchDetail overloads first call GetFormatRetailVouchDetailTable to copy the item
 * table and drop its final row. They then walk every copied row against the child nodes of an XML
 * field map, whose Field, NodeName and FieldType attributes pick and convert each column. The SQL
 * path quotes string literals through EscapeSqlLiteral.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Xml;

using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.RetailReceipt
{
	/// <summary>
	/// 公共类
	/// </summary>
	public class CommonOperator
	{
		/// <summary>
		/// 指定商品的标价是否可以修改
		/// </summary>
		/// <param name="itemID">商品ID</param>
		/// <returns>是否可修改</returns>
		public static bool ItemPriceCanBeModify(string itemID)
		{
			// Defaults to modifiable, so an empty id, a missing Item row or a NULL flag all give
			// true.
			bool boolResult = true;

			// The id is compared in braced form, so "abc" becomes "{abc}"; an id that already
			// starts with "{" is left as is.
			if(!itemID.StartsWith("{"))
			{
				itemID = "{"+itemID+"}";
			}
            // An empty id becomes "{}" after wrapping and returns true without querying.
            if (itemID.Equals("{}"))
            {
                return boolResult;
            }
			// ISNULL maps a NULL flag to 1, so an unset column counts as modifiable.
			string sqlExec = String.Format("SELECT ISNULL(fbitPriceCanBeModify,1) AS fbitPriceCanBeModify FROM Item WHERE fchrItemID='{0}'",EscapeSqlLiteral(itemID));
			IDataReader dataReader = SqlAccess.ExecuteReader(Tools.GetStringSysPara("SysConn"),CommandType.Text,sqlExec);
			if(dataReader.Read())
			{
				boolResult = Tools.GetBoolColumnValue(dataReader["fbitPriceCanBeModify"]);
			}
			// The reader is closed only after a successful read or no-row result; the connection
			// comes from the SysConn system parameter.
			dataReader.Close();

			return boolResult;
		}
        /// <summary>
        /// 语句是否执行
        /// </summary>
        /// <param name="node"></param>
        /// <param name="isReturn"></param>
        /// <returns></returns>
		public static bool Condition(XmlNode node,bool isReturn)
		{
			// If the Conditions attribute is empty, the caller's isReturn comes back unchanged;
			// otherwise the attribute text is evaluated by SysPara.GetBoolean and replaces it.
			string fstrSQL = Tools.GetStringAttribute((XmlElement)node,"Conditions");
			if(!fstrSQL.Equals(""))
				isReturn = SysPara.GetBoolean(fstrSQL);

			return isReturn;
		}

        /// <summary>
        /// 保存单据体
        /// </summary>
        /// <param name="objITransaction">事务对象</param>
        /// <param name="objItemData">ItemData</param>
        /// <param name="xmlFieldNode">xmlFieldNode</param>
        /// <param name="fchrRetailVouchID">单据主表主键</param>
        /// <param name="saveType">saveType</param>
        /// <returns></returns>
		public static bool ExecRetailVouchDetail(IDbTransaction objITransaction,ItemData objItemData,
			XmlNode xmlFieldNode,string fchrRetailVouchID,int saveType, bool isShipmentSave)
		{
			StringBuilder fields = new StringBuilder();
			StringBuilder values = new StringBuilder();
			StringBuilder fstrSQL = new StringBuilder();

			Data dataExec = new Data();
			XmlNodeList xmlFields = xmlFieldNode.ChildNodes;
			string field	 = "";
			string nodeName	 = "";
			string dataType  = "";

			string value = "";
			bool blnResult = true;

			// The DELETE sits at the head of the buffer, so it is sent in the same batch as the
			// first INSERT and clears the voucher's old detail rows before new ones go in.
			fstrSQL.Append("DELETE FROM [RetailVouchDetail] WHERE (fchrRetailVouchID = '" + EscapeSqlLiteral(fchrRetailVouchID) + "');");
            // Row number for U8ROWNO-typed fields, starting at 0 and rising only when such a field
            // is actually written.
            int rownum = 0;
            DataTable dtVouchDetail = CommonOperator.GetFormatRetailVouchDetailTable(objItemData,saveType);            
			
            for(int i=0; i <= dtVouchDetail.Rows.Count - 1; i++)
            {
                fields.Remove(0,fields.Length);//字段
				values.Remove(0,values.Length);//数值
				for(int j=0;j <= xmlFields.Count-1;j++)
				{
					field		= xmlFields[j].Attributes["Field"].Value;	
					nodeName	= xmlFields[j].Attributes["NodeName"].Value;
					dataType	= xmlFields[j].Attributes["FieldType"].Value;
                    // The three id columns are skipped here because they are appended explicitly
                    // after the loop; empty values and columns absent from the table are skipped
                    // too, so those columns get their database defaults.
                    if (!field.ToLower().Equals("fchrRetailVouchID".ToLower()) && !field.ToLower().Equals("fchrserialno")
                        && !field.ToLower().Equals("fchrRetailVouchDetailId".ToLower())
                        && dtVouchDetail.Columns.Contains(field) && !dtVouchDetail.Rows[i][field].ToString().Equals(""))
                    {
                        
						fields.Append("[" + field + "],");
                        if (dataType.ToUpper().Equals("U8ROWNO"))
                        {
                            // U8ROWNO values ignore the row's own data and take the running
                            // counter, e.g. the first written row gets '0', the next '1'.
                            values.Append("'" + rownum.ToString() + "',");
                            rownum++;
                        }
                        else
                        {
							value = dtVouchDetail.Rows[i][field].ToString();
							// FormatData returns the trimmed value unchanged; GetFieldValue then
							// turns it into a SQL literal for the configured FieldType.
							value = dataExec.GetFieldValue(FormatData(field.ToLower(),value.Trim()),dataType);
                            values.Append((value) + ",");
                        }
                    }
                }
				// A row that yields no fields produces no INSERT and does not advance the
				// statement buffer.
				if(!fields.ToString().Equals(""))
				{
					fstrSQL.Append("INSERT INTO  [RetailVouchDetail](" + fields.ToString() +
						"[fchrRetailVouchID],[fchrRetailVouchDetailID],[ftinOrder])" );
					fstrSQL.Append("VALUES(" + values.ToString() +
						"CAST('" + EscapeSqlLiteral(fchrRetailVouchID) + "' as uniqueidentifier),");
                        // For PresellState 3 or 4 the existing detail id from the row is kept; all
                        // other states get a fresh Guid.
                        if (objItemData.PresellState == 3 || objItemData.PresellState == 4)
                        {//配送出库
                            fstrSQL.Append(" CAST('" + EscapeSqlLiteral(dtVouchDetail.Rows[i]["fchrRetailVouchDetailID"].ToString()) + "' as uniqueidentifier),");
                        }
                        else
                            fstrSQL.Append(" CAST('" + Guid.NewGuid().ToString() + "' as uniqueidentifier),");
                    // ftinOrder is the row's index in the copied table, so a skipped row leaves a
                    // gap in the order values.
                    fstrSQL.Append(i.ToString());
					fstrSQL.Append(");");
                    try
                    {
                        SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, fstrSQL.ToString());
                        // After a successful run the buffer is reset, so later rows send only
                        // their own INSERT.
                        fstrSQL = new StringBuilder();
                    }
                    catch (Exception e)
                    {
                        // A failure is logged and marks the result false, but the loop goes on
                        // with the remaining rows; rollback is left to the owner of the
                        // transaction.
                        blnResult = false;
                        string errorMsg = e.Message;
                        if (e is SqlException)
                        {
                            int errCode=(e as SqlException).ErrorCode;
                            errorMsg=String.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0001,errorMsg,errCode.ToString());     
                        }
                        Logger.WriteLine(e.ToString());
                    }
				}
			}
			return blnResult;
		}

        /// <summary>
        /// 保存单据体
        /// </summary>
        /// <param name="ds">ds</param>
        /// <param name="objItemData">ItemData</param>
        /// <param name="xmlFieldNode">xmlFieldNode</param>
        /// <param name="fchrRetailVouchID">单据主表主键</param>
        /// <param name="saveType">saveType</param>
        /// <returns></returns>
        public static bool ExecRetailVouchDetail(DataSet ds, ItemData objItemData,
         XmlNode xmlFieldNode, string fchrRetailVouchID, int saveType, bool isShipmentSave)
        {
            Data dataExec = new Data();
            XmlNodeList xmlFields = xmlFieldNode.ChildNodes;
            string field = "";
            string nodeName = "";
            string dataType = "";

            string value = "";
            bool blnResult = true;
            int rownum = 0;
            DataTable dtVouchDetail = CommonOperator.GetFormatRetailVouchDetailTable(objItemData, saveType);

            // When the DataSet has no RetailVouchDetail table, an empty one with the database
            // schema is loaded through the WHERE 1=2 query, so new rows carry the real column
            // types.
            if (!ds.Tables.Contains("RetailVouchDetail"))
            {
                DataTable detailDt = SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, "SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE 1=2");
                detailDt.TableName = "RetailVouchDetail";
                ds.Tables.Add(detailDt);
            }

            for (int i = 0; i <= dtVouchDetail.Rows.Count - 1; i++)
            {
                DataRow detailRow = null;
                // A null VIP level is set to 0 in the copied source table before its columns are
                // read.
                if (dtVouchDetail.Rows[i]["fintVipLevel"] == DBNull.Value)
                {
                    dtVouchDetail.Rows[i]["fintVipLevel"] = 0;
                }
                for (int j = 0; j <= xmlFields.Count - 1; j++)
                {
                    // The target row is created lazily at the first field, so an empty field map
                    // adds no row.
                    if (detailRow == null)
                    {
                        detailRow = ds.Tables["RetailVouchDetail"].NewRow();
                    }
                    field = xmlFields[j].Attributes["Field"].Value;
                    nodeName = xmlFields[j].Attributes["NodeName"].Value;
                    dataType = xmlFields[j].Attributes["FieldType"].Value;
                    if (dtVouchDetail.Columns.Contains(field) && !dtVouchDetail.Rows[i][field].ToString().Equals(""))
                    {
                        if (dataType.ToUpper().Equals("U8ROWNO"))
                        {
                            // The counter is used only when the target table has a column named
                            // U8ROWNO.
                            if (ds.Tables["RetailVouchDetail"].Columns.Contains("U8ROWNO"))
                            {
                                detailRow[field] = rownum;
                                rownum++;
                            }

                        }
                        else
                        {
                            value = dtVouchDetail.Rows[i][field].ToString();
                            // Values go through GetFieldValueForBulkCopy without FormatData; id
                            // columns mapped here are overwritten just below.
                            detailRow[field] = dataExec.GetFieldValueForBulkCopy(value, dataType);
                        }
                    }
                }
                if (detailRow != null)
                {
                    detailRow["fchrRetailVouchID"] = fchrRetailVouchID;
                    // Same id rule as the SQL path: PresellState 3 or 4 keeps the row's detail id,
                    // other states get a new Guid.
                    if (objItemData.PresellState == 3 || objItemData.PresellState == 4)
                    {//配送出库
                        detailRow["fchrRetailVouchDetailID"] = dtVouchDetail.Rows[i]["fchrRetailVouchDetailID"];
                    }
                    else
                    {
                        detailRow["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();
                    }
                    detailRow["ftinOrder"] = i;
                    ds.Tables["RetailVouchDetail"].Rows.Add(detailRow);
                }
            }
            // This overload never changes blnResult, so it returns true unless an exception
            // escapes.
            return blnResult;
        }

        /// <summary>
        /// 获取格式化后的单据体数据表
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="saveType"></param>
        /// <returns></returns>
        private static DataTable GetFormatRetailVouchDetailTable(ItemData objItemData, int saveType)
        {
            // These totals gather the rounding difference of each money and quantity field across
            // rows; nothing reads them before the method returns.
            double fdecFact_Sell_Money = 0;
            double fdecQuantity = 0;
            double fdecAccountReceivable = 0;
            double fdecDiscount_Money = 0;
            double fdecsceneDiscountMoney = 0;
            double fdecCardTypeDisMoney = 0;
            double fdecSalesPromotionMoney = 0;
            double fdecEffaceMoney = 0;
            double tmpMoney = 0;

            DataTable dt = new DataTable();
            dt = objItemData.Copy();

            // Any saveType other than 1 skips rounding and returns the copy without its final row,
            // e.g. 5 item rows give 4 detail rows.
            if (saveType != 1) //非结算
            {
                //订单去掉最后一行
                if (dt.Rows.Count > 0)
                {
                    dt.Rows.RemoveAt(dt.Rows.Count - 1);
                }

                return dt;
            }
            ModelItem curRow = new ModelItem();
            // Rows are indexed by objItemData.Count into the copy, which has the same rows at this
            // point because the last row is removed only after the loop.
            for (int i = 0; i < objItemData.Count; i++)
            {
                curRow.ItemRow = dt.Rows[i];
                
                tmpMoney = curRow.FactSellMoney;
                // Rounding is done by formatting with the system money format and parsing back,
                // e.g. 12.345 with a two-decimal format becomes 12.35 or 12.34, depending on the
                // format's rounding, and the difference goes into the total.
                curRow.FactSellMoney = Tools.GetDblColumnValue(tmpMoney.ToString(SysPara.FormatMoney()));
                fdecFact_Sell_Money += tmpMoney - curRow.FactSellMoney;                            
                tmpMoney = curRow.Quantity;
                // Quantity uses the separate quantity format instead of the money format.
                curRow.Quantity = Tools.GetDblColumnValue(tmpMoney.ToString(SysPara.FormatQuantity()));
                fdecQuantity += tmpMoney - curRow.Quantity;                            
                tmpMoney = curRow.AccountReceivable;
                curRow.AccountReceivable = Tools.GetDblColumnValue(tmpMoney.ToString(SysPara.FormatMoney()));
                fdecAccountReceivable +=tmpMoney - curRow.AccountReceivable;                            
                tmpMoney = curRow.DiscountMoney;
                curRow.DiscountMoney = Tools.GetDblColumnValue(tmpMoney.ToString(SysPara.FormatMoney()));
                fdecDiscount_Money += tmpMoney - curRow.DiscountMoney;                            
                tmpMoney = curRow.SceneDiscountMoney;
                curRow.SceneDiscountMoney = Tools.GetDblColumnValue(tmpMoney.ToString(SysPara.FormatMoney()));
                fdecsceneDiscountMoney += tmpMoney - curRow.SceneDiscountMoney;                            
                tmpMoney = curRow.CardTypeDisMoney;
                curRow.CardTypeDisMoney = Tools.GetDblColumnValue(tmpMoney.ToString(SysPara.FormatMoney()));
                fdecCardTypeDisMoney += tmpMoney - curRow.CardTypeDisMoney;                            
                tmpMoney = curRow.SalesPromotionMoney;
                curRow.SalesPromotionMoney = Tools.GetDblColumnValue(tmpMoney.ToString(SysPara.FormatMoney()));
                fdecSalesPromotionMoney += tmpMoney - curRow.SalesPromotionMoney;
                tmpMoney = curRow.EffaceMoney;
                curRow.EffaceMoney = Tools.GetDblColumnValue(tmpMoney.ToString(SysPara.FormatMoney()));
                fdecEffaceMoney += tmpMoney - curRow.EffaceMoney;
            }
            //去掉最后一行
            if (dt.Rows.Count > 0)
            {
                // The final row is dropped in the settlement path as well, after rounding.
                dt.Rows.RemoveAt(dt.Rows.Count - 1);
            }
            return dt;
        }

        //单据格式化
		public static string FormatData(string field,string fieldValue)
		{		
			// Returns the value unchanged for every field; the field name is not used.
			return fieldValue;	
		}

        //转义SQL字符串常量中的单引号
        private static string EscapeSqlLiteral(string value)
        {
            // Doubles each single quote so the value stays one literal inside '...', e.g. a'b
            // becomes a''b; null is returned as null.
            return value == null ? value : value.Replace("'", "''");
        }
    }
}
