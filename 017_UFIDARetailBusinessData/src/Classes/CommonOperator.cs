/*
 * Provides the shared steps for saving a retail voucher: running configured SQL, stored procedures
 * or reflected methods, building the voucher header and detail records, choosing a bill-code
 * prefix and reading item flags. SQL text is assembled by string concatenation, with single quotes
 * doubled by SqlEscape. It runs through SqlAccess either on a connection string or inside a
 * transaction the caller owns, and most errors come back through a ref string rather than as
 * exceptions. ExecRetailVouch and the DataSet overload of ExecRetailVouchDetail only stage rows in
 * a shared DataSet, while the transaction overload writes detail rows immediately. The voucher ID
 * that ExecRetailVouch returns through its ref parameter is the one the detail methods take and
 * stamp onto their rows.
 */
using System;
using System.Data;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Reflection;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Utility;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace UFIDA.Retail.Business.Data.Classes
{
    /// <summary>
    ///  [描述: 公共运行类] 
    /// </summary>
    public class CommonOperator
    {
        /// <summary>
        /// 错误加解类名字
        /// </summary>
        public static string ErrorClassName = UFIDA_Retail_Business_Data.RES_STR_INFO_0001;

        /// <summary>
        /// 是否是字符或者数字
        /// </summary>
        public static bool IsNumbOrChart(string inputstring)
        {
            // The pattern is anchored at both ends and needs at least one character, so "" returns
            // false. Only ASCII letters and digits pass, so "ab12" matches while "ab-12" and
            // accented letters do not.
            Regex reg1 = new Regex(@"^[a-zA-Z0-9]+$");
            return reg1.IsMatch(inputstring);
        }

        /// <summary>
        ///  获取默认值(属性为NULL时,返回"")
        /// </summary>
        /// <param name="Node">XMLNode节点</param>
        /// <param name="AttributeName">属性名称</param>
        /// <returns>string类型</returns>
        public static string GetStringAttribute(XmlElement Node, string AttributeName)
        {
            // An absent attribute and one that is present but empty both give "", so callers
            // cannot tell the two apart.
            if (Node.HasAttribute(AttributeName))
                return Node.GetAttribute(AttributeName);
            return "";
        }

        /// <summary>
        /// 执行存储过程(主要执行后台触发的存储过程)
        /// </summary>
        /// <param name="sProcedureName">存储过程名称</param>
        /// <param name="sMainPrimaryValue">PrimaryKeyGuid值</param>
        /// <param name="strErrDesc">异常表</param>
        /// <returns>无</returns>
        /// 
        public static void ExecStoreProcedure(string sProcedureName, string sMainPrimaryValue, ref string strErrDesc)
        {
            // dsDataOut stays null if execution fails; the early return in the catch keeps the
            // Tables check below from running on it.
            DataSet dsDataOut = null;
            try
            {
                // The procedure receives a single parameter value, the main record's key.
                dsDataOut = SqlAccess.ExecuteDataset(SysPara.ConnectionString, sProcedureName, sMainPrimaryValue);
            }
            catch (SqlException e)
            {
                // Only SqlException is caught and turned into text; any other exception reaches
                // the caller.
                strErrDesc = e.Message;
                return;
            }
            // When the procedure returns a result set, its first cell is taken as the error text.
            // With no result set, strErrDesc keeps whatever the caller passed in, so callers
            // should pass "" to detect success.
            if (dsDataOut.Tables.Count >= 1)
                strErrDesc = dsDataOut.Tables[0].Rows[0][0].ToString();
        }

        /// <summary>
        /// 执行Sql语句
        /// </summary>
        /// <param name="ITransaction">事务</param>
        /// <param name="sSQLContent">执行的SQL语句</param>
        /// <param name="sMainPrimaryValue">k键值</param>
        /// <param name="strErrDesc">异常表</param>
        public static void ExecSQL(IDbTransaction ITransaction, string sSQLContent, string sMainPrimaryValue, ref string strErrDesc)
        {
            // The caller's SQL is wrapped so it can refer to @PrimaryKey. The key is embedded as a
            // quoted literal, so text that is not a GUID makes the conversion fail as a
            // SqlException, which is reported through strErrDesc.
            sSQLContent = "Set nocount off \n" +
                          " Declare @PrimaryKey as uniqueidentifier set @PrimaryKey='" + SqlEscape(sMainPrimaryValue) + "' \n" +
                          sSQLContent + " \n " +
                          " Set nocount on";
            DataSet dsDataOut = null;
            try
            {
                // Runs inside the caller's transaction; committing or rolling back is left to the
                // caller.
                dsDataOut = SqlAccess.ExecuteDataset(ITransaction, CommandType.Text, sSQLContent);
            }
            catch (SqlException e)
            {
                strErrDesc = e.Message;
                return;
            }
            // Same convention as ExecStoreProcedure: the first cell of the first result set
            // becomes the message.
            if (dsDataOut.Tables.Count >= 1)
                strErrDesc = dsDataOut.Tables[0].Rows[0][0].ToString();
        }

        /// <summary>
        /// 执行存盘前的SQL语句
        /// </summary>
        /// <param name="ITransaction">事务</param>
        /// <param name="BeforeSaveNode">节点</param>
        /// <param name="dtMain">datatable节点</param>
        /// <param name="strErrDesc">异常描述</param>
        public static void ExecBeforeSave(IDbTransaction ITransaction, XmlElement BeforeSaveNode, DataTable dtMain, ref string strErrDesc)
        {
            // The Content attribute holds the SQL body; a missing attribute yields an empty body.
            string sSQLContent = GetStringAttribute(BeforeSaveNode, "Content");
            string Declares = "";
            UFIDA.Retail.DataAccess.Data objData = new UFIDA.Retail.DataAccess.Data();
            // The foreach casts each child to XmlElement, so a comment or text node under
            // BeforeSaveNode throws InvalidCastException. Values always come from dtMain.Rows[0],
            // so dtMain needs at least one row.
            foreach (XmlElement objNode in BeforeSaveNode.ChildNodes)
            {
                // Each child declares one variable. For example, DeclearName="Code",
                // AS="nvarchar(30)" and NodeName="fchrCode" produce "Declare @Code as
                // nvarchar(30)" followed by "Set @Code=" and the first-row fchrCode value,
                // formatted as a literal by GetFieldValue for FieldType.
                Declares = Declares + " Declare @" + objNode.GetAttribute("DeclearName") + " as " + objNode.GetAttribute("AS") + " \n";
                Declares = Declares + " Set @" + objNode.GetAttribute("DeclearName") + "=" + objData.GetFieldValue(dtMain.Rows[0][objNode.GetAttribute("NodeName")].ToString(), objNode.GetAttribute("FieldType")) + "\n";
            }
            // The declarations must come before the Content SQL so that the body can use the
            // variables.
            sSQLContent = "Set nocount off \n" +
                          Declares +
                          sSQLContent + " \n " +
                          " Set nocount on";
            DataSet dsDataOut = null;
            try
            {
                // Runs in the caller's transaction and reports errors the same way ExecSQL does.
                dsDataOut = SqlAccess.ExecuteDataset(ITransaction, CommandType.Text, sSQLContent);
            }
            catch (SqlException e)
            {
                strErrDesc = e.Message;
                return;
            }
            if (dsDataOut.Tables.Count >= 1)
                strErrDesc = dsDataOut.Tables[0].Rows[0][0].ToString();

        }

        /// <summary>
        /// 执行编译程序
        /// </summary>
        /// <param name="ITransaction">事务</param>
        /// <param name="Assembly">组装件</param>
        /// <param name="Type">组装件类型</param>
        /// <param name="ProgramName">方法名</param>
        /// <param name="sMainPrimaryValue">特殊参数</param>
        /// <param name="strErrDesc">异常描述</param>
        public static void ExecProgram(IDbTransaction ITransaction,
            string sAssembly, string sType, string sProcName, string sMainPrimaryValue, ref string strErrDesc)
        {
            // Loading, type lookup and instance creation are outside the try block. A bad path, a
            // missing type (GetType returns null) or a type without a public parameterless
            // constructor throws to the caller.
            Assembly asmCodeRule = Assembly.LoadFrom(sAssembly);
            Type typeHelper = asmCodeRule.GetType(sType) as Type;
            object objHelper = (object)Activator.CreateInstance(typeHelper);

            // The target method must accept exactly three arguments in this order: transaction,
            // key, message string.
            object[] objArgs = new object[3];
            objArgs[0] = (object)ITransaction;
            objArgs[1] = (object)sMainPrimaryValue;
            objArgs[2] = (object)strErrDesc;

            // GetMethod looks up a public method by name only; several public overloads with this
            // name raise AmbiguousMatchException, which is not caught.
            MethodInfo objMethodInfo = typeHelper.GetMethod(sProcName);
            if (objMethodInfo == null)
            {
                strErrDesc = String.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0002, sProcName);
            }
            else
            {
                try
                {
                    objMethodInfo.Invoke((object)objHelper, objArgs);
                    // When the target's third parameter is ref or out, reflection copies the value
                    // it assigned back into objArgs[2], which is how the method returns its
                    // message.
                    strErrDesc = objArgs[2].ToString();
                }
                catch (Exception e)
                {
                    // Exceptions thrown inside the invoked method arrive wrapped in
                    // TargetInvocationException, so this message is the wrapper's, not the inner
                    // one's.
                    strErrDesc = e.Message;
                }
            }
        }

        /// <summary>
        /// 赋值RetailVouch存储过程参数
        /// </summary>
        /// <param name="ds">静态存储过程的数据集</param>
        /// <param name="objRow">主表数据行</param>
        /// <param name="xmlFieldNode">RetailVouch节点</param>
        /// <param name="fchrRetailVouchID">表主键</param>
        /// <param name="saveType">存盘类型</param>
        /// <param name="msgOut">提示信息字符串</param>
        /// <returns>是否执行成功</returns>
        public static bool ExecRetailVouch(DataSet ds, DataRow objRow, System.Xml.XmlNode xmlFieldNode, string fchrCode, ref string fchrRetailVouchID, int saveType, ref string msgOut)
        {

            bool bReturn = true;
            try
            {
                if (ds == null)
                {
                    ds = new DataSet();
                }
                // The "WHERE 1=2" query returns no rows, only RetailVouch's column schema. The
                // table is added once per DataSet, and later calls reuse it.
                if (!ds.Tables.Contains("RetailVouch"))
                {
                    DataTable dtRetailVouch = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM RetailVouch WITH(NOLOCK) WHERE 1=2");
                    dtRetailVouch.TableName = "RetailVouch";
                    ds.Tables.Add(dtRetailVouch);
                }
                UFIDA.Retail.DataAccess.Data objData = new UFIDA.Retail.DataAccess.Data();
                XmlNodeList xmlFieldNodeList = xmlFieldNode.ChildNodes;
                string strField = "";
                string strNodeName = "";
                string sFieldType = "";
                string strNode = "";

                // 若无预订则定金类型字段不保存
                if (objRow["fintPresellState"].ToString() == "0")
                {
                    // The check compares text, so a DBNull fintPresellState reads as "" and leaves
                    // ftinPreSellType unchanged.
                    objRow["ftinPreSellType"] = DBNull.Value;
                }
                // The caller's row is modified in place; the code and ID written here remain on
                // objRow after the call.
                objRow["fchrCode"] = fchrCode;
                // An existing ID is kept, so saving the same row again keeps its key; a new GUID
                // is made only when the current value reads as empty.
                if (Tools.GetStringColumnValue(objRow["fchrRetailVouchID"]).Length == 0)
                {
                    objRow["fchrRetailVouchID"] = Guid.NewGuid().ToString();
                }
                // The ID goes back through the ref parameter for use by the detail and child-table
                // steps.
                fchrRetailVouchID = objRow["fchrRetailVouchID"].ToString();

                DataRow dr = ds.Tables["RetailVouch"].NewRow();
                // Every config child must carry Field, NodeName and FieldType attributes; a
                // missing one throws NullReferenceException, which the catch below turns into a
                // false return.
                for (int i = 0; i < xmlFieldNodeList.Count; i++)
                {
                    strField = xmlFieldNodeList[i].Attributes["Field"].Value;
                    strNodeName = xmlFieldNodeList[i].Attributes["NodeName"].Value;
                    sFieldType = xmlFieldNodeList[i].Attributes["FieldType"].Value;

                    // Fields missing from either the source row or the RetailVouch schema are
                    // skipped without notice.
                    if (objRow.Table.Columns.Contains(strField) && dr.Table.Columns.Contains(strField))
                    {
                        // DBNull is copied as DBNull, while an empty string leaves the new row's
                        // column at its default value.
                        if (objRow[strField] == DBNull.Value)
                        {
                            dr[strField] = DBNull.Value;
                        }
                        else if (objRow[strField].ToString().Length > 0)
                        {
                            strNode = objRow[strField].ToString();
                            // The text value is converted to the form that
                            // GetFieldValueForBulkCopy produces for FieldType.
                            dr[strField] = objData.GetFieldValueForBulkCopy(strNode, sFieldType);
                        }
                    }
                }

                // The row is only staged in the DataSet; nothing is written to the database here.
                ds.Tables["RetailVouch"].Rows.Add(dr);
                bReturn = true;
            }
            catch (System.Exception e)
            {
                // The short message goes to the caller and the full exception to the log. objRow
                // may already carry the code and ID set above.
                msgOut = "[RetailReceipt.SaveRetailBill][ExecRetailVouch]" + e.Message;
                Logger.WriteLine("[RetailReceipt.SaveRetailBill][ExecRetailVouch]" + e.ToString());
                bReturn = false;
            }

            return bReturn;
        }

        /// <summary>
        /// 【时间:2009-07-29】生成单据号
        /// </summary>
        public static bool CreateBillCode(ItemData itemData, ref string fchrCode)
        {
            // A null item set returns false and leaves fchrCode unchanged.
            if (itemData == null)
            {
                return false;
            }

            // bl is never set to true. The method returns false after assigning a prefix, and true
            // only when fchrCode was already filled in on entry.
            bool bl = false;

            // Only an empty code gets a prefix; a null fchrCode throws NullReferenceException at
            // Equals.
            if (fchrCode.Equals(""))
            {
                if (!itemData.IsAllBackItem)
                {
                    // Example: PresellState 1, ShipementStoreDefineID "S02" and StoreId "S01" give
                    // "LSD". The same case with a matching store, an empty shipment store, or
                    // PresellState 0 gives "LS".
                    if (itemData.PresellState != 0 && !string.IsNullOrEmpty(itemData.ShipementStoreDefineID) && itemData.ShipementStoreDefineID != Tools.GetStringSysPara("StoreId"))
                    {

                        fchrCode = "LSD";
                    }
                    else
                    {
                        fchrCode = "LS";
                    }

                }
                else
                {
                    // "TH" is chosen when IsAllBackItem is true, regardless of presell state.
                    fchrCode = "TH";
                }
            }
            else
            {
                return true;
            }
            return bl;
        }

        /// <summary>
        /// 判断该商品的价格是否能修改
        /// </summary>
        /// <param name="itemID">编码</param>
        /// <returns>是否能修改</returns>
        public static bool ItemPriceCanBeModify(string itemID)
        {
            // The default is true, so an item with no row in Item is treated as modifiable.
            bool bl = true;

            // Braces are added so that "ABC" becomes "{ABC}" and matches fchrItemID in its braced
            // form.
            if (!itemID.StartsWith("{"))
            {
                itemID = "{" + itemID + "}";
            }

            // ISNULL makes a NULL flag count as modifiable (1).
            string sql = string.Format("SELECT ISNULL(fbitPriceCanBeModify,1) AS fbitPriceCanBeModify FROM Item WHERE fchrItemID='{0}'", SqlEscape(itemID));
            // Uses the "SysConn" system parameter rather than SysPara.ConnectionString.
            IDataReader Idr = SqlAccess.ExecuteReader(Tools.GetStringSysPara("SysConn"), CommandType.Text, sql);

            if (Idr.Read())
            {
                bl = Tools.GetBoolColumnValue(Idr["fbitPriceCanBeModify"]);
            }
            // The reader is closed before returning, after at most one row has been read.
            Idr.Close();

            return bl;
        }

        /// <summary>
        /// 检查是否返回
        /// </summary>
        /// <param name="node">XML节点</param>
        /// <param name="isReturn">bool型，判断是否退货</param>
        /// <returns>布尔型，表示是否支持“检查条件”的xml配置方式</returns>
        public static bool Condition(XmlNode node, bool isReturn)
        {
            // The node is cast to XmlElement, so a non-element node throws InvalidCastException.
            string strCondition = UFIDA.Retail.Common.Tools.GetStringAttribute((XmlElement)node, "Conditions");
            if (!strCondition.Equals(""))
            {
                // A non-empty Conditions attribute replaces the input with the SysPara.GetBoolean
                // result; otherwise the input is returned as passed. isReturn is passed by value,
                // so the result comes back only as the return value.
                isReturn = SysPara.GetBoolean(strCondition);
            }
            return isReturn;
        }

        /// <summary>
        /// 执行RetailVouchDetail表SQL保存语句
        /// </summary>
        /// <param name="objITransaction">事务</param>
        /// <param name="objItemData">商品数据</param>
        /// <param name="xmlFieldNode">配置xml节点</param>
        /// <param name="fchrRetailVouchID">主表键值</param>
        /// <param name="saveType">存盘类型</param>
        /// <param name="isShipmentSave"></param>
        /// <param name="msgOut">错误描述</param>
        /// <returns>是否成功</returns>
        public static bool ExecRetailVouchDetail(IDbTransaction objITransaction,
                                                    ItemData objItemData,
                                                    XmlNode xmlFieldNode,
                                                    string fchrRetailVouchID,
                                                    int saveType,
                                                    bool isShipmentSave,
                                                    ref string msgOut)
        {
            // sbSql1 collects the column list and sbSql2 the matching values for one detail row,
            // while sbSql holds the batch to execute. The first batch also starts with the DELETE.
            StringBuilder sbSql1 = new StringBuilder();
            StringBuilder sbSql2 = new StringBuilder();
            StringBuilder sbSql = new StringBuilder();

            UFIDA.Retail.DataAccess.Data objData = new UFIDA.Retail.DataAccess.Data();

            XmlNodeList xmlFieldNodeList = xmlFieldNode.ChildNodes;
            string strField = "";
            string strNodeName = "";
            string sFieldType = "";
            string strNode = "";
            bool bReturn = true;

            //先删除RetailVouchDetail中对应当前单据的记录
            sbSql.Append("DELETE FROM [RetailVouchDetail] WHERE (fchrRetailVouchID = '" + SqlEscape(fchrRetailVouchID) + "');");

            // The row counter runs across all detail rows and advances once per U8ROWNO field
            // written. With one such field and three non-empty rows, the values are 0, 1 and 2.
            int u8RowNo = 0;
            // Works on a copy of the detail table without its trailing row, with figures rounded
            // when saveType is 1.
            DataTable dtRetailVouchDetail = GetFormatRetailVouchDetailTable(objItemData, saveType);

            for (int j = 0; j < dtRetailVouchDetail.Rows.Count; j++)
            {
                // Both builders are cleared so each INSERT lists only the current row's columns.
                sbSql1.Remove(0, sbSql1.Length);
                sbSql2.Remove(0, sbSql2.Length);

                for (int i = 0; i < xmlFieldNodeList.Count; i++)
                {
                    strField = xmlFieldNodeList[i].Attributes["Field"].Value;
                    strNodeName = xmlFieldNodeList[i].Attributes["NodeName"].Value;
                    sFieldType = xmlFieldNodeList[i].Attributes["FieldType"].Value;

                    // The two key columns are skipped here because they are appended explicitly
                    // after the loop; listing them twice would make the INSERT fail. The
                    // comparison ignores case.
                    if (strField.ToLower().Equals("fchrRetailVouchID".ToLower())
                        || strField.ToLower().Equals("fchrRetailVouchDetailId".ToLower()))
                    {
                        continue;
                    }

                    if (dtRetailVouchDetail.Columns.Contains(strField))
                    {
                        // Empty values are left out of the INSERT, so those columns take the
                        // database default or NULL.
                        if (!dtRetailVouchDetail.Rows[j][strField].ToString().Equals(""))
                        {
                            sbSql1.Append("[" + strField + "],");
                            //处理特殊字段的取值
                            if (sFieldType.ToUpper().Equals("U8ROWNO"))
                            {
                                // The row counter is written as a quoted literal rather than as
                                // the stored cell value.
                                sbSql2.Append("'" + u8RowNo.ToString() + "',");
                                u8RowNo++;
                            }
                            else
                            {
                                strNode = dtRetailVouchDetail.Rows[j][strField].ToString();
                                // FormatData returns the trimmed value unchanged, and
                                // GetFieldValue turns it into a SQL literal for FieldType.
                                strNode = objData.GetFieldValue(FormatData(strField.ToLower(), strNode.Trim()), sFieldType);
                                sbSql2.Append(strNode + ",");
                            }
                        }
                    }
                }

                // A row in which every mapped field is empty produces no INSERT.
                if (!sbSql1.ToString().Equals(""))
                {
                    // The key columns and ftinOrder are appended after the configured columns, and
                    // the VALUES list below follows the same order.
                    sbSql.Append("INSERT INTO  [RetailVouchDetail](" + sbSql1.ToString() + "[fchrRetailVouchID],[fchrRetailVouchDetailID],[ftinOrder])");
                    sbSql.Append("VALUES(" + sbSql2.ToString() + "CAST('" + SqlEscape(fchrRetailVouchID) + "' as uniqueidentifier),");

                    // For presell states 3 and 4 the existing detail ID is reused; every other
                    // state gets a new GUID, so the detail IDs change on each save.
                    if (objItemData.PresellState == 3 || objItemData.PresellState == 4)
                    {
                        sbSql.Append(" CAST('" + SqlEscape(dtRetailVouchDetail.Rows[j]["fchrRetailVouchDetailID"].ToString()) + "' as uniqueidentifier),");
                    }
                    else
                    {
                        sbSql.Append(" CAST('" + System.Guid.NewGuid().ToString() + "' as uniqueidentifier),");
                    }

                    // ftinOrder is the row index j, so a row skipped for having no values still
                    // takes its index.
                    sbSql.Append(j.ToString());
                    sbSql.Append(");");

                    try
                    {
                        // The first successful execution also carries the DELETE that was queued
                        // before the loop, and the buffer is replaced only after a success.
                        SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, sbSql.ToString());
                        sbSql = new StringBuilder();
                    }
                    catch (Exception e)
                    {
                        // A failure does not stop the loop; the remaining rows are still
                        // attempted. msgOut keeps the last error and the method returns false.
                        bReturn = false;
                        msgOut = e.Message;

                        if (e is SqlException)
                        {
                            // For SqlException, the resource format string receives the message
                            // and the exception's ErrorCode.
                            msgOut = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0003, msgOut, (e as SqlException).ErrorCode);
                        }

                        Logger.WriteLine("错误发生于UFIDA.Retail.Business.Data.Classes.CommonOperator.ExecRetailVouchDetail," + e.ToString());
                    }
                }
            }
            return bReturn;
        }

        /// <summary>
        /// 执行RetailVouchDetail表SQL保存语句,修正非全部退货单顺序过乱的bug
        /// xml配置方式实现
        /// </summary>
        /// <param name="ds">静态存储过程数据集</param>
        /// <param name="objItemData">商品数据</param>
        /// <param name="xmlFieldNode">配置xml节点</param>
        /// <param name="fchrRetailVouchID">主表键值</param>
        /// <param name="saveType">存盘类型</param>
        /// <param name="isShipmentSave">如是预订发货,如果是则不修改流水号</param>
        /// <param name="msgOut">错误描述</param>
        /// <returns>是否成功</returns>
        public static bool ExecRetailVouchDetail(DataSet ds,
                                                    ItemData objItemData,
                                                    XmlNode xmlFieldNode,
                                                    string fchrRetailVouchID,
                                                    int saveType,
                                                    bool isShipmentSave,
                                                    ref string msgOut)
        {
            UFIDA.Retail.DataAccess.Data objData = new UFIDA.Retail.DataAccess.Data();

            XmlNodeList xmlFieldNodeList = xmlFieldNode.ChildNodes;
            string strField = "";
            string strNodeName = "";
            string sFieldType = "";
            string strNode = "";
            bool bReturn = true;

            int u8RowNo = 0;
            // The same formatted copy as the transaction overload. Rows are staged in the DataSet
            // instead of being written.
            DataTable dtRetailVouchDetail = GetFormatRetailVouchDetailTable(objItemData, saveType);

            // A schema-only table is added once, so repeated calls append to the same
            // RetailVouchDetail table.
            if (!ds.Tables.Contains("RetailVouchDetail"))
            {
                DataTable dtDetailSchema = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE 1=2");
                dtDetailSchema.TableName = "RetailVouchDetail";
                ds.Tables.Add(dtDetailSchema);
            }
            for (int j = 0; j < dtRetailVouchDetail.Rows.Count; j++)
            {

                DataRow drDetail = null;
                if (dtRetailVouchDetail.Rows[j]["fintVipLevel"] == DBNull.Value)
                {
                    // A missing VIP level is stored as 0. The change affects only the copy, not
                    // objItemData, and the detail table must have a fintVipLevel column.
                    dtRetailVouchDetail.Rows[j]["fintVipLevel"] = 0;
                }
                for (int i = 0; i < xmlFieldNodeList.Count; i++)
                {
                    // The row is created only inside the field loop, so with no config fields
                    // drDetail stays null and nothing is added for that detail line.
                    if (drDetail == null)
                        drDetail = ds.Tables["RetailVouchDetail"].NewRow();
                    strField = xmlFieldNodeList[i].Attributes["Field"].Value;
                    strNodeName = xmlFieldNodeList[i].Attributes["NodeName"].Value;
                    sFieldType = xmlFieldNodeList[i].Attributes["FieldType"].Value;

                    // Unlike the SQL overload, the key fields are not skipped here. A configured
                    // fchrRetailVouchDetailID that has a value is copied, which lets existing IDs
                    // survive below.
                    if (dtRetailVouchDetail.Columns.Contains(strField))
                    {
                        if (!dtRetailVouchDetail.Rows[j][strField].ToString().Equals(""))
                        {
                            //处理特殊字段的取值
                            if (sFieldType.ToUpper().Equals("U8ROWNO"))
                            {
                                // The counter is stored only when the target schema has a column
                                // named exactly U8ROWNO, whatever the configured field name is.
                                if (ds.Tables["RetailVouchDetail"].Columns.Contains("U8ROWNO"))
                                {
                                    drDetail[strField] = u8RowNo;
                                    u8RowNo++;
                                }
                            }
                            else
                            {
                                strNode = dtRetailVouchDetail.Rows[j][strField].ToString();
                                drDetail[strField] = objData.GetFieldValueForBulkCopy(strNode, sFieldType);
                            }
                        }
                    }
                }
                if (drDetail != null)
                {
                    // The voucher ID is always overwritten, whatever the config mapped into that
                    // column.
                    drDetail["fchrRetailVouchID"] = fchrRetailVouchID;
                    //预定取消与已发货的时候 fchrRetailVouchDetailID该值保持不变
                    if (string.IsNullOrEmpty(drDetail["fchrRetailVouchDetailID"].ToString()))
                    {
                        // A new GUID is created only when no detail ID was carried over from the
                        // item row.
                        drDetail["fchrRetailVouchDetailID"] = System.Guid.NewGuid().ToString();
                    }
                    // ftinOrder follows the row's index in the formatted copy.
                    drDetail["ftinOrder"] = j;
                    ds.Tables["RetailVouchDetail"].Rows.Add(drDetail);
                }
            }
            // Each of these child tables is optional. Every row already in it is stamped with this
            // voucher's ID, whichever detail row it belongs to. The method returns true whenever
            // it finishes, and errors surface as exceptions.
            if (ds.Tables.Contains("RetailSerialNO"))
            {
                for (int i = 0; i < ds.Tables["RetailSerialNO"].Rows.Count; i++)
                {
                    ds.Tables["RetailSerialNO"].Rows[i]["fchrReceiptID"] = fchrRetailVouchID;
                }
            }
            if (ds.Tables.Contains("ReceiptSavingCardNO"))
            {
                for (int i = 0; i < ds.Tables["ReceiptSavingCardNO"].Rows.Count; i++)
                {
                    ds.Tables["ReceiptSavingCardNO"].Rows[i]["fchrReceiptID"] = fchrRetailVouchID;
                }
            }
            if (ds.Tables.Contains("ReceiptGiftTokenNO"))
            {
                for (int i = 0; i < ds.Tables["ReceiptGiftTokenNO"].Rows.Count; i++)
                {
                    ds.Tables["ReceiptGiftTokenNO"].Rows[i]["fchrReceiptID"] = fchrRetailVouchID;
                }
            }
            if (ds.Tables.Contains("RetailVouchIngredient"))
            {
                for (int i = 0; i < ds.Tables["RetailVouchIngredient"].Rows.Count; i++)
                {
                    ds.Tables["RetailVouchIngredient"].Rows[i]["fchrRetailVouchID"] = fchrRetailVouchID;
                }
            }
            return bReturn;
        }

        /// <summary>
        /// 获取格式化过的明细表
        /// </summary>
        /// <param name="objItemData">商品数据</param>
        /// <param name="saveType">存盘类型</param>
        /// <returns>DataTable类型</returns>
        private static DataTable GetFormatRetailVouchDetailTable(ItemData objItemData, int saveType)
        {
            double dT1, dT2, dT3, dT4, dT5, dT6, dT7, dT8, val;

            dT1 = dT2 = dT3 = dT4 = dT5 = dT6 = dT7 = dT8 = 0;

            // The ItemData is converted to a DataTable and copied, so the changes below do not
            // touch the caller's item rows.
            DataTable dt = new DataTable();

            //将明细表复制出来
            dt = ((DataTable)objItemData).Copy();

            // Any saveType other than 1 skips rounding and only drops the trailing row.
            if (saveType != 1)
            {
                //将明细表最后一行空白行删除
                if (dt.Rows.Count > 0)
                {
                    // The last row is taken to be the blank entry row and is removed.
                    dt.Rows.RemoveAt(dt.Rows.Count - 1);
                }
                return dt;
            }

            ModelItem modelItems = new ModelItem();
            // ModelItem reads and writes through dt.Rows[i], so the rounding lands in the copy.
            // The loop uses objItemData.Count, and dt has at least that many rows since it is a
            // copy.
            for (int i = 0; i < objItemData.Count; i++)
            {
                modelItems.ItemRow = dt.Rows[i];

                //实卖金额
                val = modelItems.FactSellMoney;
                // Rounding is done by formatting and parsing back. With a two-decimal money
                // format, 10.126 becomes "10.13" and then 10.13, a difference of -0.004.
                modelItems.FactSellMoney = Tools.GetDblColumnValue(val.ToString(SysPara.FormatMoney()));
                dT1 += val - modelItems.FactSellMoney;

                //数量
                val = modelItems.Quantity;
                // Quantity uses the separate quantity format, so its precision can differ from the
                // money fields.
                modelItems.Quantity = Tools.GetDblColumnValue(val.ToString(SysPara.FormatQuantity()));
                dT2 += val - modelItems.Quantity;

                //应收金额
                val = modelItems.AccountReceivable;
                modelItems.AccountReceivable = Tools.GetDblColumnValue(val.ToString(SysPara.FormatMoney()));
                dT3 += val - modelItems.AccountReceivable;

                //折扣金额
                val = modelItems.DiscountMoney;
                modelItems.DiscountMoney = Tools.GetDblColumnValue(val.ToString(SysPara.FormatMoney()));
                dT4 += val - modelItems.DiscountMoney;

                //场景折扣金额
                val = modelItems.SceneDiscountMoney;
                modelItems.SceneDiscountMoney = Tools.GetDblColumnValue(val.ToString(SysPara.FormatMoney()));
                dT5 += val - modelItems.SceneDiscountMoney;

                //卡类折扣金额
                val = modelItems.CardTypeDisMoney;
                modelItems.CardTypeDisMoney = Tools.GetDblColumnValue(val.ToString(SysPara.FormatMoney()));
                dT6 += val - modelItems.CardTypeDisMoney;

                //促销折扣金额
                val = modelItems.SalesPromotionMoney;
                modelItems.SalesPromotionMoney = Tools.GetDblColumnValue(val.ToString(SysPara.FormatMoney()));
                dT7 += val - modelItems.SalesPromotionMoney;

                //抹零金额
                val = modelItems.EffaceMoney;
                modelItems.EffaceMoney = Tools.GetDblColumnValue(val.ToString(SysPara.FormatMoney()));
                dT8 += val - modelItems.EffaceMoney;
            }

            //将明细表最后一行空白行删除
            if (dt.Rows.Count > 0)
            {
                // The trailing row is removed only after the rounding loop, so the loop's row
                // indexes still line up with the unshortened copy.
                dt.Rows.RemoveAt(dt.Rows.Count - 1);
            }

            return dt;
        }

        /// <summary>
        /// 根据节点格式化特殊字段的取值
        /// </summary>
        /// <param name="field">有特殊处理的节点</param>
        /// <param name="fieldValue">字段值</param>
        /// <returns>字符串</returns>
        public static string FormatData(string field, string fieldValue)
        {
            // The field name is ignored and the value comes back unchanged.
            return fieldValue;
        }

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        private static string SqlEscape(string value)
        {
            // Doubles each single quote, so O'Neil becomes O''Neil for use inside a quoted T-SQL
            // literal; null stays null.
            return value == null ? null : value.Replace("'", "''");
        }

    }
}
