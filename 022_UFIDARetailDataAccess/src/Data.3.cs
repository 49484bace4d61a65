using System;
using System.Data;
using System.Xml;
using System.Reflection;
using System.Collections.Generic;
using System.Globalization;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Utility;

using UFIDA.Retail.Common;
using System.Data.SqlClient;


namespace UFIDA.Retail.DataAccess
{
    public partial class Data
    {
        #region 单据编号相关方法
        /// <summary>
        /// Returns the static receiptNo value, which is shared by every Data instance.
        /// </summary>
        static public string getReceiptNo()
        {
            return receiptNo;
        }

        private void UpdateReceiptNo(System.Data.IDbTransaction Tran, string strTableName, string strFieldName, string strReceiptNo, string strMainKeyFieldName, string strMainKeyValue)
        {
            // Table, field and key-column names are inserted verbatim. Only the two values have
            // their quotes doubled. Every row whose key column equals strMainKeyValue gets the new
            // number.
            string strSql = "update " + strTableName + " set " + strFieldName + "='" + ReplaceQuoteChar(strReceiptNo) + "' where " + strMainKeyFieldName + "='" + ReplaceQuoteChar(strMainKeyValue) + "'";
            SqlAccess.ExecuteNonQuery(Tran, CommandType.Text, strSql);
        }
        /// <summary>
        /// Returns true only when exactly one row holds the number. A count of 0, a count of 2 or
        /// more, or any exception while querying or converting all give false.
        /// </summary>
        private bool CheckReceiptNo(System.Data.IDbTransaction Tran, string strTableName, string strFieldName, string strReceiptNo)
        {
            bool Err = false;
            try
            {
                DataSet ds = new DataSet();
                // "with (nolock)" lets the count see uncommitted rows from other transactions.
                string sSQL = "select count(*) from " + strTableName + " with (nolock) where " + strFieldName + " ='" + ReplaceQuoteChar(strReceiptNo) + "'";
                // The result table is named "One"; it is the only table in the new DataSet, so
                // Tables[0] refers to it.
                SqlAccess.FillDataset(Tran, CommandType.Text, sSQL, ds, new string[] { "One" });
                if (Convert.ToInt16(ds.Tables[0].Rows[0][0]) == 1)
                {
                    Err = true;
                }
                ds = null;
            }
            catch
            {
                Err = false;
            }
            return Err;
        }

        #endregion

        #region 数据生成部分
        /// <summary>
        /// 执行保存之前的存储过程
        /// </summary>
        /// <param name="tran"></param>
        /// <param name="BeforeSaveNode"></param>
        /// <param name="dtMain"></param>
        /// <param name="ErrDesc"></param>
        public void BeforeSave(IDbTransaction tran, System.Xml.XmlElement BeforeSaveNode, DataTable dtMain, ref string ErrDesc, string sPrimarykeyValue, int nAddOrEdit)
        {
            // A null main table or a null config node returns without touching ErrDesc, so the
            // caller sees no error.
            if (dtMain == null)
            {
                return;
            }
            if (BeforeSaveNode == null)
            {
                return;
            }

            // Each child is cast to XmlElement by the foreach, so the config node must contain
            // only element children.
            foreach (System.Xml.XmlElement xmlnode in BeforeSaveNode.ChildNodes)
            {
                if (xmlnode.Name != "Execute")
                {
                    continue;
                }
                string sStyle = UFIDA.Retail.Common.Tools.GetStringAttribute(xmlnode, "Style");
                // "SQL" entries go through ExecuteAfterSave. It upper-cases the style, reaches
                // ExecSQL and declares @PrimaryKey from sPrimarykeyValue. Any other style is run
                // by ExecBeforeSave, which takes its variables from the first row of dtMain.
                if (sStyle == "SQL")
                {
                    if (nAddOrEdit == 1)
                    {                    //仅在保存修改时执行,保存时不能执行,因为主表的记录，不存在
                        ExecuteAfterSave(tran, xmlnode, sPrimarykeyValue, ref ErrDesc);
                    }
                }
                else
                {
                    ExecBeforeSave(tran, xmlnode, dtMain, ref ErrDesc);
                }
                // Any non-empty ErrDesc stops the loop, so later Execute entries are skipped. This
                // also happens after the first entry if ErrDesc was already non-empty on entry.
                if (ErrDesc != "")
                {
                    return;
                }
            }
        }

        private void ExecBeforeSave(IDbTransaction tran, System.Xml.XmlElement BeforeSaveNode, DataTable dtMain, ref string ErrDesc)
        {
            string sSQLContent = GetStringAttribute(BeforeSaveNode, "Content");
            string sDeclareSQL = "";
            string sRecordValue;
            foreach (System.Xml.XmlElement xmlAttributeNode in BeforeSaveNode.ChildNodes)
            {
                sRecordValue = xmlAttributeNode.GetAttribute("NodeName");
                // Children whose NodeName is not a column of dtMain declare nothing. If Content
                // uses such a variable, the server rejects the batch and the SqlException message
                // becomes ErrDesc.
                if (dtMain.Columns.Contains(sRecordValue))
                {
                    sDeclareSQL += " Declare @" + xmlAttributeNode.GetAttribute("DeclearName") + " as " + xmlAttributeNode.GetAttribute("AS") + " \n";
                    // Reads Rows[0], so dtMain must contain at least one row.
                    sDeclareSQL += " Set @" + xmlAttributeNode.GetAttribute("DeclearName") + "=" + GetFieldValue(dtMain.Rows[0][sRecordValue].ToString(), xmlAttributeNode.GetAttribute("FieldType")) + "\n";
                }
            }
            sSQLContent = "Set nocount off " + "\n" + sDeclareSQL + sSQLContent + " \n  " + "Set nocount on";
            DataSet ds = null;
            try
            {
                ds = SqlAccess.ExecuteDataset(tran, CommandType.Text, sSQLContent);
            }
            catch (SqlException e)
            {
                ErrDesc = e.Message;
                return;
            }
            // The first cell of the first result set becomes ErrDesc. A script signals failure by
            // selecting a message and success by selecting '' or NULL (DBNull.ToString() is ""). A
            // script that returns no result set also succeeds. If a result set exists, it must
            // have a row.
            if (ds.Tables.Count >= 1)
            {
                ErrDesc = ds.Tables[0].Rows[0][0].ToString();
            }
        }

        /// <summary>
        /// 执行保存之后的存储过程
        /// </summary>
        /// <param name="tran"></param>
        /// <param name="AfterSaveNode"></param>
        /// <param name="ErrDesc"></param>
        private void AfterSave(IDbTransaction tran, System.Xml.XmlElement AfterSaveNode, string sMainPrimaryValue, ref string ErrDesc)
        {
            if (sMainPrimaryValue == "")
            {
                return;
            }
            if (AfterSaveNode == null)
            {
                return;
            }

            foreach (System.Xml.XmlElement xmlnode in AfterSaveNode.ChildNodes)
            {
                if (xmlnode.Name != "Execute")
                {
                    continue;
                }
                // The broad catch also captures exceptions from assembly loading and type creation
                // in ExecProgram, which happen outside that method's own try.
                try
                {
                    ExecuteAfterSave(tran, xmlnode, sMainPrimaryValue, ref ErrDesc);
                }
                catch (System.Exception ex)
                {
                    ErrDesc = ex.Message;
                }
                if (ErrDesc != "")
                {
                    return;
                }
            }
        }
        /// <summary>
        /// Reads Style, Assembly, Type and Content. An empty Content makes the entry a no-op.
        /// </summary>
        private void ExecuteAfterSave(IDbTransaction tran, System.Xml.XmlElement ExecNode, string sMainPrimaryValue, ref string ErrDesc)
        {
            string sStyle = GetStringAttribute(ExecNode, "Style");
            string sAssembly = GetStringAttribute(ExecNode, "Assembly");
            string sType = GetStringAttribute(ExecNode, "Type");
            string sExecContent = GetStringAttribute(ExecNode, "Content");

            if (sExecContent == "")
            {
                return;
            }

            // ToUpper only lets "sql" match "SQL"; the two Chinese labels are compared as written.
            // Unknown or empty styles fall to the default case and are run as a stored procedure.
            switch (sStyle.ToUpper())
            {
                case "存储过程":
                    ExecStoreProcedure(tran, sExecContent, sMainPrimaryValue, ref ErrDesc);
                    break;
                case "程序":
                    ExecProgram(tran, sAssembly, sType, sExecContent, sMainPrimaryValue, ref ErrDesc);
                    break;
                case "SQL":
                    ExecSQL(tran, sExecContent, sMainPrimaryValue, ref ErrDesc);
                    break;
                default:
                    ExecStoreProcedure(tran, sExecContent, sMainPrimaryValue, ref ErrDesc);
                    break;
            }
        }
        /// <summary>
        /// Loads the assembly from the path in sAssembly and creates sType with its parameterless
        /// constructor. It then calls the public method named by sProcName with (transaction, main
        /// key, ErrDesc).
        /// </summary>
        private void ExecProgram(IDbTransaction tran, string sAssembly, string sType, string sProcName, string sMainPrimaryValue, ref string ErrDesc)
        {
            Assembly assembly = Assembly.LoadFrom(sAssembly);
            Type type = assembly.GetType(sType);
            object obj = Activator.CreateInstance(type);
            // MethodInfo.Invoke copies ref/out results back into this array, so a method with a
            // ref string third parameter can return an error text through arguParam[2].
            object[] arguParam = {
                tran, sMainPrimaryValue, ErrDesc
            };
            // If a method name has several public overloads, GetMethod throws
            // AmbiguousMatchException.
            MethodInfo method = type.GetMethod(sProcName);
            if (method == null)
            {
                // A missing method is reported with a resource message formatted with the method
                // name, not by throwing.
                ErrDesc = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0001, sProcName);
                return;
            }
            try
            {
                method.Invoke(obj, arguParam);
                ErrDesc = arguParam[2].ToString();
            }
            catch (Exception e)
            {
                ErrDesc = e.Message;
            }
        }
        /// <summary>
        /// Calls the procedure by name with the main key as its only parameter value. The first
        /// cell of its first result set becomes ErrDesc, as in ExecBeforeSave. Only SqlException is
        /// turned into ErrDesc; other exceptions propagate.
        /// </summary>
        private void ExecStoreProcedure(IDbTransaction tran, string sProcedureName, string sMainPrimaryValue, ref string ErrDesc)
        {
            DataSet ds = null;
            try
            {
                ds = SqlAccess.ExecuteDataset(tran, sProcedureName, new object[] { sMainPrimaryValue });
            }
            catch (SqlException e)
            {
                ErrDesc = e.Message;
                return;
            }
            if (ds.Tables.Count >= 1)
            {
                ErrDesc = ds.Tables[0].Rows[0][0].ToString();
            }
        }
        private void ExecSQL(IDbTransaction tran, string sSQLContent, string sMainPrimaryValue, ref string ErrDesc)
        {
            // Prepends a uniqueidentifier variable @PrimaryKey set to the main key so that
            // configured SQL can refer to the saved record. A key that is not valid GUID text
            // makes the server reject the batch, and the SqlException message becomes ErrDesc.
            sSQLContent = "Set nocount off " + "\n" + " Declare @PrimaryKey as uniqueidentifier set @PrimaryKey='" + ReplaceQuoteChar(sMainPrimaryValue) + "' " + "\n" + sSQLContent + " \n  " + "Set nocount on";
            DataSet ds = null;
            try
            {
                ds = SqlAccess.ExecuteDataset(tran, CommandType.Text, sSQLContent);
            }
            catch (SqlException e)
            {
                ErrDesc = e.Message;
                return;
            }
            if (ds.Tables.Count >= 1)
            {
                ErrDesc = ds.Tables[0].Rows[0][0].ToString();
            }
        }

        /// <summary>
        /// Copies the TableName, ForignField and FieldName attributes of the SerialNo node into the
        /// three ref outputs.
        /// </summary>
        private void MakeSerialInfo(System.Xml.XmlElement node, ref string SerialTableName, ref string ForeignKeyField, ref string SerialField)
        {
            SerialTableName = Tools.GetStringAttribute(node, "TableName");
            ForeignKeyField = Tools.GetStringAttribute(node, "ForignField");
            SerialField = Tools.GetStringAttribute(node, "FieldName");
        }
        private void SaveDetailTable(DataTable dtTable, System.Xml.XmlElement Root, string sDetailTableName, IDbTransaction tran
                            , string sDetailForeignKey, string sDetailForeignField, string sForeignKeyValue, string sDetailPrimaryKey, string sDetailPrimaryField, ref string ErrDesc)
        {

            /*	
           * dtDetail：详细表数据内容
           * root:     详细表配置信息节点。
           * 调用该方法前，明细表存储的位置必须指定，记录的内容信息已经确定。
           */
            List<string> commands = new List<string>();
            // Root must have a "Detail" child whose element children describe each detail column;
            // GetSaveFieldInfo turns them into the field table.
            System.Xml.XmlElement node = (XmlElement)Root.SelectSingleNode("Detail");
            DataTable dtInfo = GetSaveFieldInfo(node);
            string sTmp;
            string sTmpSql = "";
            string sApnServerSql = "";

            string sU8SerialNoNodeName = "";

            string SQL2 = "";
            // The five-argument overload leaves U8SERIALNO fields out of the column list and
            // reports that field through sU8SerialNoNodeName. It also returns the U8ROWNO field in
            // SQL2, which is later passed as the row-number field to the value builders.
            MakeDataSql(dtInfo, ref sApnServerSql, sDetailTableName, ref sU8SerialNoNodeName, ref SQL2);
            if (sApnServerSql == "")
            {
                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0023;
                return;
            }
            string sSerialTableName = "";
            string sSerialForeignKeyField = "";
            string sSerialField = "";
            // The SerialNo node is read only when some detail field has type U8SERIALNO.
            if (sU8SerialNoNodeName != "")
            {
                node = (XmlElement)Root.SelectSingleNode("SerialNo");
                MakeSerialInfo(node, ref sSerialTableName, ref sSerialForeignKeyField, ref sSerialField);
            }
            string SQL1 = "Update " + sDetailTableName + " Set ";
            sTmpSql = "";
            string sU8SerialNo = "";
            //删除的行处理
            DataTable dtTmp = null;
            // HasChanges checks the whole DataSet, so dtTable must belong to one. GetChanges for
            // this table can return null when the deletions are in other tables, hence the null
            // check.
            if (dtTable.DataSet.HasChanges(DataRowState.Deleted))
            {
                dtTmp = dtTable.GetChanges(DataRowState.Deleted);
                if (dtTmp != null)
                {
                    bool bContiue = false;
                    if (Root.Attributes["ContinueWhenNoDetailData"] != null)
                    {
                        bContiue = Convert.ToBoolean(Root.Attributes["ContinueWhenNoDetailData"].Value);
                    }
                    // Deleted rows stay in Rows until AcceptChanges. If all 3 of 3 rows are
                    // deleted, Rows.Count equals the deleted count and the save is refused unless
                    // ContinueWhenNoDetailData parses as true. An empty Rows collection is refused
                    // the same way.
                    if ((dtTable.Rows.Count > 0 && dtTable.Rows.Count == dtTmp.Rows.Count)
                        || dtTable.Rows.Count == 0)
                    {
                        if (!bContiue)
                        {
                            ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0024;
                            return;
                        }
                    }
                    foreach (DataRow dtRecord in dtTmp.Rows)
                    {
                        // Deleted rows have no current version, so the key is read from the
                        // Original version.
                        sTmp = dtRecord[sDetailPrimaryKey, DataRowVersion.Original].ToString();
                        // The loop stops at the first deleted row with an empty key, so deleted
                        // rows after it get no Delete command.
                        if (sTmp == "")
                        {
                            break;                    //增加删除优化
                        }
                        sTmpSql = "Delete from " + sDetailTableName + " Where " + sDetailPrimaryField + "='" + ReplaceQuoteChar(sTmp) + "'";
                        if (sTmpSql != "")
                        {
                            commands.Add(sTmpSql);
                        }
                    }
                }
            }
            string swhere = "";
            // The index i is passed as the row number for the U8ROWNO field. It counts deleted
            // rows too: with rows [deleted, added, added], the two inserts get 1 and 2.
            for (int i = 0; i < dtTable.Rows.Count; i++)
            {
                DataRow dtRecord = dtTable.Rows[i];
                switch (dtRecord.RowState)
                {
                    // Added rows are always inserted. Their key comes from the row, or from
                    // newid() when it is empty.
                    case DataRowState.Added:
                        sTmp = "";
                        swhere = MakeSaveInsertSql(dtInfo, dtRecord, sDetailPrimaryKey, sTmp, sDetailForeignField, sForeignKeyValue, ref sU8SerialNo
                            , SQL2, i);
                        if (swhere != "")
                        {
                            sTmpSql = sApnServerSql + "(" + swhere + ")";
                        }
                        else
                        {
                            sTmpSql = "";
                        }
                        if (sTmpSql != "")
                        {
                            commands.Add(sTmpSql);
                        }
                        continue;
                    // Non-deleted rows with a key are rewritten with an Update even when
                    // Unchanged, so every such row is sent back. Rows without a key are inserted
                    // instead. Deleted rows reach the default case and are skipped.
                    case DataRowState.Detached:
                    case DataRowState.Unchanged:
                    case DataRowState.Modified:
                        sTmp = dtRecord[sDetailPrimaryKey].ToString();
                        if (sTmp != "")
                        {
                            swhere = MakeSaveUpdateSql(dtInfo, dtRecord, sDetailPrimaryKey, sTmp, sDetailForeignField, sForeignKeyValue, ref sU8SerialNo
                                , SQL2, i);
                            if (swhere != "")
                            {
                                sTmpSql = SQL1 + swhere + " Where " + sDetailPrimaryField + "='" + ReplaceQuoteChar(sTmp) + "'";
                            }
                            else
                            {
                                sTmpSql = "";
                            }
                        }
                        else
                        {
                            sTmp = "";
                            swhere = MakeSaveInsertSql(dtInfo, dtRecord, sDetailPrimaryKey, sTmp, sDetailForeignField, sForeignKeyValue, ref sU8SerialNo
                                , SQL2, i);
                            if (swhere != "")
                            {
                                sTmpSql = sApnServerSql + "(" + swhere + ")";
                            }
                            else
                            {
                                sTmpSql = "";
                            }
                        }
                        if (sTmpSql != "")
                        {
                            commands.Add(sTmpSql);
                        }
                        break;
                    default:
                        continue;
                }
            }
            // All deletes, inserts and updates go to ExecuteCommands in one call, in the order
            // collected, with the transaction and the configured connection string.
            try
            {
                SqlAccess.ExecuteCommands(tran, SysPara.ConnectionString, commands.ToArray());
            }
            catch (SqlException e)
            {
                // Error number 547 is replaced by a fixed resource message; other SQL errors pass
                // the server message through. Non-SQL exceptions are not caught here.
                if (547 == e.Number)
                {
                    ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0025;
                }
                else
                {
                    ErrDesc = e.Message;
                }
            }
        }
        /// <summary>
        /// Asks the server for a new GUID inside the transaction and returns its text form.
        /// </summary>
        private string GetNewGUID(IDbTransaction tran)
        {
            DataSet ds = new DataSet("NewID");
            ds = SqlAccess.ExecuteDataset(tran, CommandType.Text, "Select NewID()");
            return ds.Tables[0].Rows[0][0].ToString();
        }

        /// <summary>
        /// Counterpart of GetFieldValue that returns typed objects for bulk copy instead of SQL
        /// literals. Empty input usually becomes DBNull; numbers become double, and bool and level
        /// types become int. The date and time types are returned as formatted strings, not as
        /// DateTime values.
        /// </summary>
        public object GetFieldValueForBulkCopy(string vValue, string sDataType)
        {
            object retV = DBNull.Value;
            switch (sDataType.ToLower())
            {
                case "varchar":
                    if (vValue == null || vValue.Length == 0)
                        return DBNull.Value;
                    else
                        return vValue;
                    break;
                case "number":
                    // An empty string gives 0.0. Other text is parsed with the current culture by
                    // double.Parse, which throws on text that is not a number.
                    if (vValue == "") return 0d;
                    else
                    {
                        double v = double.Parse(vValue);
                        return v;
                    }
                    break;
                case "datetime":
                    if (vValue == null || vValue.Length <= 0) return DBNull.Value;
                    //Microsoft SQL SERVER和Microsoft Excel中日期型数据的最小值为1900-1-1,故此判断这个是否为空
                    if (!DateTime.Parse(vValue).Equals(DateTime.MinValue))
                    {
                        return DateTime.Parse(vValue).ToString("yyyy-MM-dd HH:mm:ss");
                    }
                    else
                    {
                        return DBNull.Value;
                    }
                    break;
                case "time":
                    if (vValue == null || vValue.Length <= 0) return DBNull.Value;
                    //Microsoft SQL SERVER和Microsoft Excel中日期型数据的最小值为1900-1-1,故此判断这个是否为空
                    if (!DateTime.Parse(vValue).Equals(DateTime.MinValue))
                    {
                        return DateTime.Parse(vValue).ToString("HH:mm:ss");
                    }
                    else
                    {
                        return DBNull.Value;
                    }
                    break;
                case "date":
                    if (vValue == null || vValue.Length <= 0) return DBNull.Value;
                    //Microsoft SQL SERVER和Microsoft Excel中日期型数据的最小值为1900-1-1,故此判断这个是否为空
                    if (!DateTime.Parse(vValue).Equals(DateTime.MinValue))
                    {
                        return DateTime.Parse(vValue).ToString("yyyy-MM-dd");
                    }
                    else
                    {
                        return DBNull.Value;
                    }
                    break;
                case "date2":
                    return vValue;
                    break;
                case "now":
                    // Returns the local date at midnight as text in the current culture's format.
                    // The input is ignored.
                    return System.DateTime.Now.Date.ToString();
                    break;
                case "char":
                    return vValue;
                    break;
                case "bool":
                    if (vValue == null || vValue.Length <= 0) return 0;
                    // "true"/"false" in any case become 1/0. A single "0"/"1" becomes that
                    // integer, and a single "t"/"f" becomes 1/0. Text that passes none of these
                    // checks gives 0.
                    if ("false,true".IndexOf(vValue.ToLower()) >= 0)
                    {
                        return Convert.ToBoolean(vValue) ? 1 : 0;
                    }
                    if (vValue.Length == 1)
                    {
                        if ("0,1".IndexOf(vValue) >= 0)
                        {
                            return Convert.ToInt32(vValue);
                        }
                        if ("t,f".IndexOf(vValue.ToLower()) >= 0)
                        {
                            return vValue.ToLower().Equals("t") ? 1 : 0;
                        }

                    }
                    return 0;
                    break;
                case "guid": //GUID
                    if (vValue == null || vValue.Length <= 0) return System.DBNull.Value;
                    // For comma-separated input only the first part is used: "x,y" is parsed from
                    // "x". Guid's constructor throws FormatException on text that is not a GUID.
                    if (vValue.IndexOf(',') != -1)
                        return new System.Guid(vValue.Split(',')[0]);
                    return new System.Guid(vValue);
                    break;
                case "u8speciallevelssti":
                    // Only the first character counts. "否" or "0" give 0, the Chinese numerals 一
                    // to 六 and the digits 1 to 6 give 1 to 6, and anything else gives 0.
                    switch (UFIDA.Retail.Common.Tools.GetStringColumnValue(vValue).Substring(0, 1))
                    {
                        case "否":
                            retV = 0;
                            break;
                        case "0":
                            retV = 0;
                            break;
                        case "一":
                            retV = 1;
                            break;
                        case "1":
                            retV = 1;
                            break;
                        case "二":
                            retV = 2;
                            break;
                        case "2":
                            retV = 2;
                            break;
                        case "三":
                            retV = 3;
                            break;
                        case "3":
                            retV = 3;
                            break;
                        case "四":
                            retV = 4;
                            break;
                        case "4":
                            retV = 4;
                            break;
                        case "五":
                            retV = 5;
                            break;
                        case "5":
                            retV = 5;
                            break;
                        case "六":
                            retV = 6;
                            break;
                        case "6":
                            retV = 6;
                            break;
                        default:
                            retV = 0;
                            break;
                    }
                    return retV;
                    break;
                default:
                    // Other types keep the text as it is, but null or whitespace-only text becomes
                    // DBNull.
                    if (vValue == null) return DBNull.Value;
                    if (vValue.Trim().Length <= 0) return System.DBNull.Value;

                    return vValue;
                    break;
            }
            return retV;
        }

        public string GetFieldValue(string vValue, string sDataType)
        {
            string retV = "0";
            switch (sDataType.ToLower())
            {
                case "varchar":
                    if (vValue == null) return "NULL";
                    if (vValue.Trim().Length <= 0) return "NULL";
                    return "'"+ReplaceQuoteChar(vValue)+"'";
                    break;
                case "number":
                    // Only the exact empty string short-circuits to "0". Other text goes through
                    // FormatNumberLiteral, so the server always receives a '.'-separated number.
                    if(vValue=="") return "0";
                    return FormatNumberLiteral(vValue);
                    break;
                case "datetime":
                    if (vValue == null || vValue.Length <= 0) return "NULL";
                    //Microsoft SQL SERVER和Microsoft Excel中日期型数据的最小值为1900-1-1,故此判断这个是否为空
                    if (!DateTime.Parse(vValue).Equals(DateTime.MinValue))
                    {
                        // The date is re-formatted as 'yyyy-MM-dd HH:mm:ss', so the server reads
                        // the same text whatever the client culture was. Only a value equal to
                        // DateTime.MinValue becomes NULL.
                        return "'"+DateTime.Parse(vValue).ToString("yyyy-MM-dd HH:mm:ss")+"'";
                    }
                    else
                    {
                        return "NULL";
                    }
                    break;
                case "time":
                    if (vValue == null || vValue.Length <= 0) return "NULL";
                    //Microsoft SQL SERVER和Microsoft Excel中日期型数据的最小值为1900-1-1,故此判断这个是否为空
                    if (!DateTime.Parse(vValue).Equals(DateTime.MinValue))
                    {
                        return "'"+DateTime.Parse(vValue).ToString("HH:mm:ss")+"'";
                    }
                    else
                    {
                        return "NULL";
                    }
                    break;
                case "date":
                    if (vValue == null || vValue.Length <= 0) return "NULL";
                    //Microsoft SQL SERVER和Microsoft Excel中日期型数据的最小值为1900-1-1,故此判断这个是否为空
                    if (!DateTime.Parse(vValue).Equals(DateTime.MinValue))
                    {
                        return "'"+DateTime.Parse(vValue).ToString("yyyy-MM-dd")+"'";
                    }
                    else
                    {
                        return "NULL";
                    }
                    break;
                case "date2":		
                    // date2 text is quoted without parsing, so its format must already be
                    // acceptable to the server.
                    return"'"+ ReplaceQuoteChar(vValue) +"'";
                    break;
                case "now":		//服务器时间：WarrantBeginDate
                    // Emits getdate(), so the value is the server clock at execution time; vValue
                    // is ignored.
                    return "getdate()";
                    break;
                case "char":
                    // char does not map empty input to NULL. "" or null both give '' because
                    // ReplaceQuoteChar returns null unchanged and string concatenation treats null
                    // as empty.
                    return "'"+ReplaceQuoteChar(vValue)+"'";
                    break;
                case "bool":
                    if (vValue == null || vValue.Length <= 0) return "0";
                    if ("false,true".IndexOf(vValue.ToLower()) >= 0)
                    {
                        if (Convert.ToBoolean(vValue))
                            return "1";
                        else
                            return "0";
                    }
                    if (vValue.Length == 1)       //传来的是0或1
                    {
                        if ("0,1".IndexOf(vValue) >= 0)
                        {
                            return vValue;
                        }
                        if ("t,f".IndexOf(vValue.ToLower()) >= 0)
                        {
                            if (vValue.ToLower().Equals("t"))
                                return "1";
                            else
                                return "0";

                        }
                    }
                    return "0";
                    break;
                case "guid":	//GUID
                    if (vValue == null || vValue.Length <= 0) return "NULL";
                    // The GUID is validated by the server's CAST, not by this method.
                    return "CAST('" + ReplaceQuoteChar(vValue) + "' as uniqueidentifier) ";
                    break;

                case "u8speciallevelssti":
                    // Same first-character level mapping as the bulk-copy variant, returned as
                    // digit text.
                    switch (UFIDA.Retail.Common.Tools.GetStringColumnValue(vValue).Substring(0,1))
                    {
                        case "否":
                            retV = "0";
                            break;
                        case "0":
                            retV = "0";
                            break;
                        case "一":
                            retV = "1";
                            break;
                        case "1":
                            retV = "1";
                            break;
                        case "二":
                            retV = "2";
                            break;
                        case "2":
                            retV = "2";
                            break;
                        case "三":
                            retV = "3";
                            break;
                        case "3":
                            retV = "3";
                            break;
                        case "四":
                            retV = "4";
                            break;
                        case "4":
                            retV = "4";
                            break;
                        case "五":
                            retV = "5";
                            break;
                        case "5":
                            retV = "5";
                            break;
                        case "六":
                            retV = "6";
                            break;
                        case "6":
                            retV = "6";
                            break;
                        default:
                            retV = "0";
                            break;
                    }
                    return retV;
                    break;
                default:
                    // Unknown types behave like varchar: null or whitespace gives NULL, otherwise
                    // a quoted literal.
                    if (vValue == null) return "NULL";
                    if (vValue.Trim().Length <= 0) return "NULL";
                    return "'"+ReplaceQuoteChar(vValue)+"'";
                    break;
            }
            return retV;
        }


        private string GetFieldValue(DataColumn col, string sDataType)
        {
            // Formats the DataColumn object's own ToString text, not the value of any row.
            return GetFieldValue(col.ToString(), sDataType);
        }

        //把数值文本转换为SQL数值常量
        private static string FormatNumberLiteral(string vValue)
        {
            decimal dValue;
            // Text is parsed with the current culture and written with the invariant culture, so
            // in a culture with a comma decimal separator "1,5" becomes "1.5".
            if (decimal.TryParse(vValue, NumberStyles.Float, CultureInfo.CurrentCulture, out dValue))
            {
                return dValue.ToString(CultureInfo.InvariantCulture);
            }
            // Values outside decimal's range fall back to double with round-trip formatting, so
            // "1e30" becomes "1E+30". Text that neither parse accepts throws FormatException.
            return double.Parse(vValue, NumberStyles.Float, CultureInfo.CurrentCulture).ToString("R", CultureInfo.InvariantCulture);
        }
        private string GetKeyValue(string sKey, DataTable dt, int nRow)
        {
            // Returns column sKey of row nRow as text; an index or column that does not exist
            // throws.
            return dt.Rows[nRow][sKey].ToString(); 
        }

        //作用把特殊字符 ' 换成 ''
        private string ReplaceQuoteChar(string sValue)
        {
            // Null and empty strings are returned unchanged, so null stays null.
            if (sValue == null || sValue.Length <= 0)
            {
                return sValue;
            }
            // Doubling each single quote lets the value sit inside a T-SQL string literal: "it's"
            // becomes "it''s".
            return sValue.Replace("'", "''");
        }

        private void MakeDataSql(DataTable dtFieldInfo, ref string FirstInsertSql, string sMainTableName)
        {
            // Columns follow the order of the field table, which the value lists must follow too.
            // Fields a, b and c give "Insert Into T(a,b,c) Values"; an empty field table gives
            // "Insert Into T() Values".
            FirstInsertSql = "Insert Into " + sMainTableName + "(";
            string TmpSql = "";
            foreach (DataRow rowValue in dtFieldInfo.Rows)
            {
                TmpSql = TmpSql + "," + rowValue["fchrField"].ToString();
            }
            if (TmpSql != "")
            {
                // Substring(1) drops the comma that precedes the first field.
                FirstInsertSql = FirstInsertSql + TmpSql.Substring(1) + ") Values";
            }
            else
            {
                FirstInsertSql = FirstInsertSql + ") Values";
            }
        }

        /// <summary>
        /// Like the three-argument overload, but a U8SERIALNO field is left out of the column list
        /// and its Field name is returned. A U8ROWNO field stays in the list and its name is
        /// returned as well. If several rows share a type, the last one wins. If none exists, the
        /// caller's ref value is left as it was.
        /// </summary>
        private void MakeDataSql(DataTable dtFieldInfo, ref string FirstInsertSql, string sMainTableName
                        , ref string sU8SerialNoNodeName, ref string sU8RowNoNodeName)
        {
            FirstInsertSql = "Insert Into " + sMainTableName + "(";
            string TmpSql = "";
            string sFieldType;
            foreach (DataRow rowValue in dtFieldInfo.Rows)
            {
                sFieldType = rowValue["fchrFieldType"].ToString();
                if (sFieldType == "U8SERIALNO")
                {
                    sU8SerialNoNodeName = rowValue["fchrField"].ToString();
                }
                else
                {
                    if (sFieldType == "U8ROWNO")
                    {
                        sU8RowNoNodeName = rowValue["fchrField"].ToString();
                    }
                    TmpSql = TmpSql + "," + rowValue["fchrField"].ToString();
                }
            }
            if (TmpSql != "")
            {
                FirstInsertSql = FirstInsertSql + TmpSql.Substring(1) + ") Values";
            }
            else
            {
                FirstInsertSql = FirstInsertSql + ") Values";
            }
        }
        /// <summary>
        /// Produces the values for one main-table insert, matching MakeDataSql's column order. The
        /// primary-key node gets sPrimaryValue and the receipt-number node gets sReceiptNo. Nodes
        /// missing from dtMain get null, and the rest are formatted from row 0 of dtMain, which
        /// must exist.
        /// </summary>
        private string MakeInsertValueList(DataTable dtFieldInfo, DataTable dtMain
                    , string sPrimaryKey, string sPrimaryValue, string sReceiptNoKey, string sReceiptNo)
        {

            string TmpSql = "";
            string ValueFieldName;
            foreach (DataRow rowValue in dtFieldInfo.Rows)
            {
                if (rowValue["fchrNodeName"].ToString() == sPrimaryKey)
                {
                    TmpSql = TmpSql + ",'" + ReplaceQuoteChar(sPrimaryValue) + "'";
                }
                else if (rowValue["fchrNodeName"].ToString() == sReceiptNoKey)
                {
                    TmpSql = TmpSql + ",'" + ReplaceQuoteChar(sReceiptNo) + "'";
                }
                else
                {
                    ValueFieldName = rowValue["fchrNodeName"].ToString();
                    if (!dtMain.Columns.Contains(ValueFieldName))
                    {
                        TmpSql += ", null ";
                    }
                    else
                    {
                        TmpSql = TmpSql + "," + GetFieldValue(dtMain.Rows[0][ValueFieldName].ToString(), rowValue["fchrFieldType"].ToString());
                    }
                }
            }
            if (TmpSql != "")
            {
                return TmpSql.Substring(1);
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Produces "Field=value" pairs for the main-table update, with the primary key set to
        /// sPrimaryValue. Unlike the insert list there is no column check, so every non-key node
        /// must be a column of dtMain, and row 0 must exist.
        /// </summary>
        private string MakeUpdateValueList(DataTable dtFieldInfo, DataTable dtMain, string sPrimaryKey, string sPrimaryValue)
        {
            string TmpSql = "";
            foreach (DataRow rowValue in dtFieldInfo.Rows)
            {
                if (rowValue["fchrNodeName"].ToString() != sPrimaryKey)
                {
                    TmpSql = TmpSql + "," + rowValue["fchrField"].ToString() + "=" + GetFieldValue(dtMain.Rows[0][rowValue["fchrNodeName"].ToString()].ToString(), rowValue["fchrFieldType"].ToString());
                }
                else
                {
                    TmpSql = TmpSql + "," + rowValue["fchrField"].ToString() + "='" + ReplaceQuoteChar(sPrimaryValue) + "'";
                }
            }
            if (TmpSql != "")
            {
                return TmpSql.Substring(1);
            }
            else
            {
                return "";
            }
        }
        /// <summary>
        /// Returns the affected-row count, or -1 with ErrDesc set when the server raises an error.
        /// Error 547 is given the same fixed message as in SaveDetailTable.
        /// </summary>
        private int ExecCommandUpdate(int nAddOrEdit, string SQL, IDbTransaction tran, ref string ErrDesc)
        {
            int Result;
            try
            {
                Result = SqlAccess.ExecuteNonQuery(tran, CommandType.Text, SQL);
            }
            catch (SqlException e)
            {
                if (547 == e.Number)
                {
                    ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0025;
                }
                else
                {
                    ErrDesc = e.Message;
                }
                return -1;
            }

            return Result;
        }





        /// <summary>
        /// Builds one detail-row value list in field-table order. A U8SERIALNO field is captured
        /// into sU8SerialNo and not emitted, which matches MakeDataSql leaving it out of the
        /// columns. For example, key Id empty, foreign field ParentId with parent "abc", and number
        /// Qty "2" give " newid() ,'abc',2".
        /// </summary>
        private string MakeSaveInsertSql(DataTable dtFieldInfo, DataRow SourceRow, string sPrimaryKey, string sPrimaryValue
                        , string sForeignKeyField, string sForeignKeyValue, ref string sU8SerialNo
                        , string sU8RowNoNodeName, int nRow)
        {
            /*
        * 将dsFieldInfo 作为源表的字段信息，插入到数据库表中。
        * 字段的信息格式：FiledName[0] FiledField[1] FiledType[2]
        */
            string ValueList = "";
            string sFieldName, sFieldField;
            string sValue = "";
            string sFieldType = "";

            foreach (DataRow rowValue in dtFieldInfo.Rows)
            {
                sFieldName = rowValue["fchrNodeName"].ToString();
                sFieldField = rowValue["fchrField"].ToString();
                sFieldType = rowValue["fchrFieldType"].ToString();
                if (sFieldType == "U8SERIALNO")
                {
                    sU8SerialNo = SourceRow[sFieldName].ToString();
                }
                else if (sFieldName != sPrimaryKey)
                {
                    // The foreign-key field is matched on its database field name and always
                    // receives the parent key, whatever the row holds.
                    if (sFieldField == sForeignKeyField)
                    {
                        sValue = "'" + ReplaceQuoteChar(sForeignKeyValue) + "'";
                    }
                    else if (sFieldName == sU8RowNoNodeName)
                    {
                        // The row-number field is matched on node name and receives the row's
                        // index in dtTable.
                        sValue = nRow.ToString();
                    }
                    else
                    {
                        try
                        {
                            sValue = GetFieldValue(SourceRow[sFieldName].ToString(), sFieldType);
                        }
                        catch
                        {
                            // If reading or formatting the cell throws (a missing column or
                            // unparseable text), the type's empty value is used instead: NULL, 0
                            // or ''.
                            sValue = GetFieldValue("", sFieldType);
                        }
                    }
                    ValueList = ValueList + "," + sValue;
                }
                else
                {
                    // A missing key column, DBNull or blank text makes the server generate the key
                    // with newid().
                    if (!(SourceRow.Table.Columns.Contains(sFieldName)) || SourceRow[sFieldName] == DBNull.Value || string.IsNullOrEmpty(UFIDA.Retail.Common.Tools.GetStringColumnValue(SourceRow[sFieldName])))
                    {
                        ValueList += ", newid() ";
                    }
                    else
                    {
                        ValueList = ValueList + "," + GetFieldValue(SourceRow[sFieldName].ToString(), sFieldType);
                    }
                }
            }
            if (ValueList != "")
            {
                ValueList = ValueList.Substring(1);
            }

            return ValueList;
        }
        /// <summary>
        /// Creates one row per child element with its NodeName, Field and FieldType attributes.
        /// XmlElement.GetAttribute returns "" for a missing attribute, so absent settings become
        /// empty strings.
        /// </summary>
        private DataTable GetSaveFieldInfo(System.Xml.XmlElement root)
        {
            DataTable dtInfo = new DataTable("DTSettings");

            /*
             * 数据表格式：可以保存节点的基本字段描述
             *  fchrNodeName    节点名称，对应于 dtMain 和 dtDetail 中的列
             *  FiledField      字段名称
             *  FiledType       字段类型,用于标识字段的类型，
             */
            dtInfo.Columns.Add(new DataColumn("fchrNodeName", typeof(string)));
            dtInfo.Columns.Add(new DataColumn("fchrField", typeof(string)));
            dtInfo.Columns.Add(new DataColumn("fchrFieldType", typeof(string)));

            //取出根下面的子结点，用于构造单据的保存字段资料。
            //把数据加入到数据表
            DataRow RowValue;
            foreach (System.Xml.XmlElement FieldNode in root.ChildNodes)
            {
                RowValue = dtInfo.NewRow();
                RowValue["fchrNodeName"] = FieldNode.GetAttribute("NodeName");
                RowValue["fchrField"] = FieldNode.GetAttribute("Field");
                RowValue["fchrFieldType"] = FieldNode.GetAttribute("FieldType");
                dtInfo.Rows.Add(RowValue);
            }
            return dtInfo;
        }
        /// <summary>
        /// Builds the "Field=value" list for one detail-row update in field-table order. The key
        /// field is set to sPrimaryValue, the row's existing key. Fields whose node is not a column
        /// of the row are skipped, so their stored values stay unchanged.
        /// </summary>
        private string MakeSaveUpdateSql(DataTable dsFieldInfo, DataRow SourceRow, string sPrimaryKey, string sPrimaryValue
                        , string sForeignKeyField, string sForeignKeyValue, ref string sU8SerialNo
                        , string sU8RowNoNodeName, int nRow)
        {
            /*
     * 将dsFieldInfo 作为源表的字段信息，插入到数据库表中。
     * 字段的信息格式：FiledName[0] FiledField[1] FiledType[2]
     */
            string ValueList = "";
            string sFieldName, sFileField, sValue;
            string sFieldType;

            foreach (DataRow rowValue in dsFieldInfo.Rows)
            {
                sFieldName = rowValue["fchrNodeName"].ToString();
                sFileField = rowValue["fchrField"].ToString();
                sFieldType = rowValue["fchrFieldType"].ToString();
                // The serial-number field is captured into sU8SerialNo and never written by the
                // update.
                if (sFieldType == "U8SERIALNO")
                {
                    sU8SerialNo = SourceRow[sFieldName].ToString();
                }
                else if (sFieldName != sPrimaryKey)
                {
                    if (sFileField == sForeignKeyField)
                    {
                        sValue = "'" + ReplaceQuoteChar(sForeignKeyValue) + "'";
                    }
                    else if (sFieldName == sU8RowNoNodeName)
                    {
                        sValue = nRow.ToString();
                    }
                    else
                    {
                        if (!(SourceRow.Table.Columns.Contains(sFieldName)))
                        {
                            continue;
                        }
                        // Unlike the insert builder there is no fallback here, so a parse failure
                        // in GetFieldValue propagates out of SaveDetailTable.
                        sValue = GetFieldValue(SourceRow[sFieldName].ToString(), sFieldType);
                    }
                    ValueList = ValueList + "," + sFileField + "=" + sValue;
                }
                else
                {
                    ValueList = ValueList + "," + sFileField + "='" + ReplaceQuoteChar(sPrimaryValue) + "'";
                }
            }
            if (ValueList != "")
            {
                ValueList = ValueList.Substring(1);
            }

            return ValueList;
        }
        #endregion                
    }
}
