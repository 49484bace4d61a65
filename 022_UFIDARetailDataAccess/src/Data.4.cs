/*
 * Builds and runs SQL text for a partial data-access class. It stores serial numbers taken from an
 * XML string, clears or deletes a document by a key value, turns the row states of a serial-number
 * DataTable into commands, and bulk-copies stored-card and gift-token numbers. Table and field
 * names for the clear and delete paths come from a per-template XML data-source file. The
 * serial-number helpers come in pairs: one runs its SQL at once inside an IDbTransaction, the
 * other appends the text to a caller-owned command list. Errors travel in a ref string that
 * callers compare with "" after each step, rolling back when it is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using System.Data;
using System.IO;
using System.Xml;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.DataAccess
{
    /// <summary>
    /// 数据接口类
    /// </summary>
    public partial class Data
    {
        #region SQL值转义
        /// <summary>
        /// 转义SQL字符串值中的单引号
        /// </summary>
        /// <param name="value">值</param>
        /// <returns>转义后的字符串</returns>
        private static string EscapeSqlValue(object value)
        {
            // Doubling each quote keeps a value inside its quoted SQL literal, so O'Brien becomes
            // O''Brien. Convert.ToString turns a null object into an empty string, so a null value
            // becomes ''.
            return Convert.ToString(value).Replace("'", "''");
        }

        /// <summary>
        /// 取数据源模板文件路径，路径不在数据源目录内时返回null
        /// </summary>
        private static string GetDataSourcePath(string templateID)
        {
            // The base directory ends in a separator and is normalised first, so the prefix test
            // below compares two absolute paths. Without the trailing separator, a sibling folder
            // such as DataSourceX would also pass.
            string baseDir = Path.GetFullPath(SysPara.GetSysPara("DataPath") + @"\XML\DataSource\");
            // GetFullPath resolves any ".." segments in templateID. For example, "..\..\x"
            // resolves to a path above DataSource, fails the prefix test, and yields null.
            string fullPath = Path.GetFullPath(baseDir + templateID + ".xml");
            // The comparison ignores case, so a path that differs from baseDir only in letter case
            // is still accepted.
            return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) ? fullPath : null;
        }
        #endregion

        #region 保存序列号

        /// <summary>
        /// 保存序列号
        /// </summary>
        /// <param name="tran">事务</param>
        /// <param name="U8SerialNo">序列号</param>
        /// <param name="DetailPrimaryValue">关联主键数据值</param>
        /// <param name="SerialTableName">保存序列号表名</param>
        /// <param name="ForeignKeyField">序列号保存表中关联主键字段</param>
        /// <param name="SerialNoField">序列号保存字段</param>
        /// <param name="ErrDesc">错误信息</param>
        private void InsertSerialNo(IDbTransaction tran, string U8SerialNo, string DetailPrimaryValue, string SerialTableName,
                                    string ForeignKeyField, string SerialNoField, ref string ErrDesc)
        {
            // An empty serial string means there is nothing to store. The method returns before
            // parsing, so no SQL runs.
            if (U8SerialNo == "")
                return;
           
            XmlDocument xmlSerialNo = new XmlDocument();
            // A malformed serial string makes LoadXml throw. The exception is not caught here and
            // reaches the caller.
            xmlSerialNo.LoadXml(U8SerialNo);

            string strInsertCmd = "";
            // The foreach casts every child of the root to XmlElement, so the root's children must
            // all be elements.
            foreach(XmlElement node in xmlSerialNo.DocumentElement.ChildNodes)
            {
                // Emits one INSERT per child, reading its Value attribute; a missing attribute
                // reads as "". For example, <R><S Value="A1"/><S Value="B2"/></R> gives two
                // newline-separated INSERTs that share the same key value.
                strInsertCmd += "Insert Into " + SerialTableName + "(" + ForeignKeyField + "," + SerialNoField 
                                    + ") Values ('" + EscapeSqlValue(DetailPrimaryValue) + "','" 
                                    + EscapeSqlValue(node.GetAttribute("Value")) + "')\n";
            }

            // A root with no children leaves the text empty, and no database call is made.
            if (strInsertCmd != "")
            {
                // The whole batch goes to the database in one call, inside the caller's
                // transaction.
                this.ExecCommandUpdate(0, strInsertCmd, tran, ref ErrDesc);
            }
        }

        /// <summary>
        /// 保存序列号
        /// </summary>
        /// <param name="listCmds">事务CMD集合</param>
        /// <param name="U8SerialNo">序列号</param>
        /// <param name="DetailPrimaryValue">关联主键数据值</param>
        /// <param name="SerialTableName">保存序列号表名</param>
        /// <param name="ForeignKeyField">序列号保存表中关联主键字段</param>
        /// <param name="SerialNoField">序列号保存字段</param>
        /// <param name="ErrDesc">错误信息</param>
        private void InsertSerialNo(List<string> listCmds, string U8SerialNo, string DetailPrimaryValue, string SerialTableName,
                                    string ForeignKeyField, string SerialNoField, ref string ErrDesc)
        {
            if (U8SerialNo == "")
                return;

            XmlDocument xmlSerialNo = new XmlDocument();
            xmlSerialNo.LoadXml(U8SerialNo);

            string strInsertCmd = "";
            foreach (XmlElement node in xmlSerialNo.DocumentElement.ChildNodes)
            {
                // Builds the same statements as the transaction overload, but as a single text.
                strInsertCmd += "Insert Into " + SerialTableName + "(" + ForeignKeyField + "," + SerialNoField
                                    + ") Values ('" + EscapeSqlValue(DetailPrimaryValue) + "','"
                                    + EscapeSqlValue(node.GetAttribute("Value")) + "')\n";
            }

            if (strInsertCmd != "")
            {
                // The batch is queued as one list entry rather than one entry per serial number.
                listCmds.Add(strInsertCmd);
            }

            xmlSerialNo = null;
        }

        /// <summary>
        /// 更新序列号
        /// </summary>
        /// <param name="tran">事务</param>
        /// <param name="U8SerialNo">序列号</param>
        /// <param name="DetailPrimaryValue">关联主键数据值</param>
        /// <param name="SerialTableName">保存序列号表名</param>
        /// <param name="ForeignKeyField">序列号保存表中关联主键字段</param>
        /// <param name="SerialNoField">序列号保存字段</param>
        /// <param name="ErrDesc">错误信息</param>
        private void UpdateSerialNo(IDbTransaction tran, string U8SerialNo, string DetailPrimaryValue, string SerialTableName,
                                    string ForeignKeyField, string SerialNoField, ref string ErrDesc)
        {
            
            // With an empty serial string, existing rows are left untouched: nothing is deleted or
            // inserted.
            if (U8SerialNo == "")
                return;
            
            // Replace semantics: every stored row for DetailPrimaryValue is removed first, then
            // the rows listed in the XML are inserted.
            this.DeleteSerialNo(tran, U8SerialNo, DetailPrimaryValue, SerialTableName, ForeignKeyField, ref ErrDesc);

            // This check needs ErrDesc to be "" on entry. Any other incoming value, null included,
            // skips the insert.
            if (ErrDesc != "")
                return;

            InsertSerialNo(tran, U8SerialNo, DetailPrimaryValue, SerialTableName,
                                    ForeignKeyField,SerialNoField, ref ErrDesc);
            
        }

        /// <summary>
        /// 更新序列号
        /// </summary>
        /// <param name="listCmds">事务CMD集合</param>
        /// <param name="U8SerialNo">序列号</param>
        /// <param name="DetailPrimaryValue">关联主键数据值</param>
        /// <param name="SerialTableName">保存序列号表名</param>
        /// <param name="ForeignKeyField">序列号保存表中关联主键字段</param>
        /// <param name="SerialNoField">序列号保存字段</param>
        /// <param name="ErrDesc">错误信息</param>
        private void UpdateSerialNo(List<string> listCmds, string U8SerialNo, string DetailPrimaryValue, string SerialTableName,
                                    string ForeignKeyField, string SerialNoField, ref string ErrDesc)
        {

            if (U8SerialNo == "")
                return;

            // The delete text is queued ahead of the insert text, so the old rows come before the
            // new ones in the list.
            this.DeleteSerialNo(listCmds, U8SerialNo, DetailPrimaryValue, SerialTableName, ForeignKeyField, ref ErrDesc);

            // Same precondition as the transaction overload: ErrDesc must be "" on entry, or the
            // insert is not queued.
            if (ErrDesc != "")
                return;

            InsertSerialNo(listCmds, U8SerialNo, DetailPrimaryValue, SerialTableName,
                                    ForeignKeyField, SerialNoField, ref ErrDesc);

        }

        /// <summary>
        /// 删除序列号
        /// </summary>
        /// <param name="tran">事务</param>
        /// <param name="U8SerialNo">序列号</param>
        /// <param name="DetailPrimaryValue">关联主键数据值</param>
        /// <param name="SerialTableName">保存序列号表名</param>
        /// <param name="ForeignKeyField">序列号保存表中关联主键字段</param>
        /// <param name="ErrDesc">错误信息</param>
        private void DeleteSerialNo(IDbTransaction tran, string U8SerialNo, string DetailPrimaryValue, string SerialTableName,
                                    string ForeignKeyField, ref string ErrDesc)
        {
            // The serial XML is only tested for emptiness here. The delete keys on
            // DetailPrimaryValue alone and removes every row with that value, whatever the XML
            // lists.
            if (U8SerialNo == "")
                return;

            string strDeleteCmd = "Delete from " + SerialTableName + " Where " + ForeignKeyField
                                    + "='" + EscapeSqlValue(DetailPrimaryValue) + "'";
            ExecCommandUpdate(0, strDeleteCmd, tran, ref ErrDesc);
        }


        /// <summary>
        /// 删除序列号
        /// </summary>
        /// <param name="listCmds">事务CMD集合</param>
        /// <param name="U8SerialNo">序列号</param>
        /// <param name="DetailPrimaryValue">关联主键数据值</param>
        /// <param name="SerialTableName">保存序列号表名</param>
        /// <param name="ForeignKeyField">序列号保存表中关联主键字段</param>
        /// <param name="ErrDesc">错误信息</param>
        private void DeleteSerialNo(List<string> listCmds, string U8SerialNo, string DetailPrimaryValue, string SerialTableName,
                                    string ForeignKeyField, ref string ErrDesc)
        {
            // As in the transaction overload, only emptiness of the serial string decides whether
            // anything is queued.
            if (U8SerialNo == "")
                return;

            string strDeleteCmd = "Delete from " + SerialTableName + " Where " + ForeignKeyField
                                    + "='" + EscapeSqlValue(DetailPrimaryValue) + "'";
            listCmds.Add(strDeleteCmd);
        }
        #endregion

        #region 保存前清空单号
        /// <summary>
        /// Opens its own connection and transaction, then loads the data-source template and
        /// validates its keys. It runs the template's BeforeSave and AfterSave steps, commits, and
        /// returns the main key as XML. Any rows are changed only by the steps those two nodes
        /// configure.
        /// </summary>
        public void BlankOut(string UserInfo, DataSet InDataSet, ref string OutXML, ref string ErrDesc)
        {
            XmlDocument doc = new XmlDocument();
            // UserInfo must be well-formed XML, otherwise LoadXml throws before any connection is
            // opened.
            doc.LoadXml(UserInfo);
            string operID = SysPara.GetSysPara("操作员ID").ToString();
            string operName = SysPara.GetSysPara("操作员名称").ToString();
            string connstr = SysPara.GetSysPara("SysConn").ToString();

            // Only a SqlException during open is turned into ErrDesc. Because no transaction
            // exists yet, there is nothing to roll back.
            SqlConnection conn = null;
            try
            {
                conn = new SqlConnection(connstr);
                SqlAccess.Open(conn);
            }
            catch (SqlException e)
            {
                ErrDesc = e.Message;
                return;
            }
            // From here on, every early exit rolls the transaction back before returning.
            IDbTransaction tran = SqlAccess.BeginTransaction(conn);
            /**********************取接口XML数据源*************************/
            string strTemplateID = InDataSet.ExtendedProperties["TemplateID"].ToString();
            XmlDocument xmlDataSource = new XmlDocument();
            // A null path means the TemplateID resolved outside the data-source directory.
            string strPath = GetDataSourcePath(strTemplateID);
            if (strPath == null)
            {
                ErrDesc = "Invalid TemplateID: " + strTemplateID;
                tran.Rollback();
                return;
            }
            // The template file is read only after its path has passed the directory check.
            xmlDataSource = Tools.LoadXml(strPath, true);
            /**************************************************************/
            /******************变量定义*************************/
            DataTable dtInDataTable;
            string strDetailTableName;
            string mainTable;
            string mainPrimaryKey;
            string mainPrimaryField;
            string detailPrimaryKey;
            string detailPrimaryField;
            string detailForeignKey;
            string detailForeignField;
            /************************************************************/
            dtInDataTable = InDataSet.Tables["Main"];
            strDetailTableName = "";
            mainTable = "";
            mainPrimaryKey = "";
            mainPrimaryField = "";
            // All key settings are attributes of the template's root element. An absent attribute
            // reads as "".
            mainTable = xmlDataSource.DocumentElement.GetAttribute("MainTable");
            strDetailTableName = xmlDataSource.DocumentElement.GetAttribute("DetailTable");
            mainPrimaryKey = xmlDataSource.DocumentElement.GetAttribute("MainPrimaryKey");
            detailPrimaryKey = xmlDataSource.DocumentElement.GetAttribute("DetailPrimaryKey");
            mainPrimaryField = xmlDataSource.DocumentElement.GetAttribute("MainPrimaryField");
            detailPrimaryField = xmlDataSource.DocumentElement.GetAttribute("DetailPrimaryField");
            detailForeignKey = xmlDataSource.DocumentElement.GetAttribute("DetailForeignKey");
            detailForeignField = xmlDataSource.DocumentElement.GetAttribute("DetailForeignField");
            // At least one of MainTable or DetailTable must be named.
            if ((mainTable == "") && (strDetailTableName == ""))
            {
                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0020;
                tran.Rollback();
                return;
            }
            // MainPrimaryField is required even when only DetailTable is set.
            if (mainPrimaryField == "")
            {
                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0021;
                tran.Rollback();
                return;
            }
            // The key value is looked up for the mainPrimaryKey attribute in the "Main" table,
            // with row index 0 passed.
            string mainPrimaryKeyValue = GetKeyValue(mainPrimaryKey, dtInDataTable, 0);
            // Both a null and an empty key value are rejected with the same message.
            if (mainPrimaryKeyValue == "" || mainPrimaryKeyValue == null)
            {
                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0026;
                tran.Rollback();
                return;
            }

            /**********************保存前操作*******************************/
            XmlElement xmlFrom = (XmlElement)xmlDataSource.DocumentElement.SelectSingleNode("BeforeSave");
            // An exception from BeforeSave becomes ErrDesc and a rollback. The check after the
            // catch also covers errors that BeforeSave reports through ErrDesc without throwing.
            // When the template has no BeforeSave node, the null element is passed on as it is.
            try
            {
                BeforeSave(tran, xmlFrom, dtInDataTable, ref ErrDesc, mainPrimaryKeyValue, 1);
            }
            catch (Exception e)
            {
                ErrDesc = e.Message;
                tran.Rollback();
                return;
            }
            // A non-empty ErrDesc after BeforeSave stops the method before AfterSave runs.
            if (ErrDesc != "")
            {
                tran.Rollback();
                return;
            }
            /*******************************************************************/
            /**********************保存后操作*******************************/
            xmlFrom = (XmlElement)xmlDataSource.DocumentElement.SelectSingleNode("AfterSave");
            // AfterSave gets the same exception-to-ErrDesc handling as BeforeSave.
            try
            {
                AfterSave(tran, xmlFrom, mainPrimaryKeyValue, ref ErrDesc);
            }
            catch (Exception e)
            {
                ErrDesc = e.Message;
                tran.Rollback();
                return;
            }
            // Only when both steps leave ErrDesc empty does the transaction commit.
            if (ErrDesc != "")
            {
                tran.Rollback();
                return;
            }
            /*******************************************************************/
            tran.Commit();
            // The connection is closed only after a successful commit.
            SqlAccess.Close(conn);
            string mainKey;
            // mainPrimaryKey becomes the element name. For example, key "ID" with value "R001"
            // yields <Data><ID Value='R001'/></Data>; with no key name the result is
            // <Data></Data>.
            if (mainPrimaryKey != "")
                mainKey = "<" + mainPrimaryKey + " Value='" + mainPrimaryKeyValue + "'/>";
            else
                mainKey = "";

            OutXML = "<Data>" + mainKey + "</Data>";
            return;
        }
        #endregion

        #region 删除函数
        /// <summary>
        /// Same connection, template and key validation as BlankOut, followed by BeforeSave. It
        /// then deletes serial-number rows, detail rows and the main row that match the main key
        /// value, and commits only if none of those deletes reported an error.
        /// </summary>
        public void Delete(string UserInfo, DataSet InDataSet, ref string OutXML, ref string ErrDesc)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(UserInfo);
            string operID = SysPara.GetSysPara("操作员ID").ToString();
            string operName = SysPara.GetSysPara("操作员名称").ToString();
            string connstr = SysPara.GetSysPara("SysConn").ToString();
            string serialNoTable = "";
            // Default column linking serial-number rows to the main key. The SerialNo node's
            // MainForignField attribute overrides it.
            string serialNoForeignKeyField = "fchrReceiptID";

            SqlConnection conn = null;
            try
            {
                conn = new SqlConnection(connstr);
                // As in BlankOut, only an open failure raising SqlException is reported through
                // ErrDesc.
                SqlAccess.Open(conn);
            }
            catch (SqlException e)
            {
                ErrDesc = e.Message;
                return;
            }
            IDbTransaction tran = SqlAccess.BeginTransaction(conn);
            /**********************取接口XML数据源*************************/
            string strTemplateID = InDataSet.ExtendedProperties["TemplateID"].ToString();
            XmlDocument xmlDataSource = new XmlDocument();
            string strPath = GetDataSourcePath(strTemplateID);
            if (strPath == null)
            {
                ErrDesc = "Invalid TemplateID: " + strTemplateID;
                tran.Rollback();
                return;
            }
            xmlDataSource = Tools.LoadXml(strPath, true);
            /**************************************************************/
            /******************变量定义*************************/
            DataTable dtInDataTable;
            string strDetailTableName;
            string mainTable;
            string mainPrimaryKey;
            string mainPrimaryField;
            string detailPrimaryKey;
            string detailPrimaryField;
            string detailForeignKey;
            string detailForeignField;
            /************************************************************/
            /******************数据源定义参数初始*************************/
            dtInDataTable = InDataSet.Tables["Main"];
            strDetailTableName = "";
            mainTable = "";
            mainPrimaryKey = "";
            mainPrimaryField = "";
            // Resetting detailForeignField is redundant, because the attribute read below always
            // assigns it.
            detailForeignField = "";
            mainTable = xmlDataSource.DocumentElement.GetAttribute("MainTable");
            strDetailTableName = xmlDataSource.DocumentElement.GetAttribute("DetailTable");
            mainPrimaryKey = xmlDataSource.DocumentElement.GetAttribute("MainPrimaryKey");
            detailPrimaryKey = xmlDataSource.DocumentElement.GetAttribute("DetailPrimaryKey");
            mainPrimaryField = xmlDataSource.DocumentElement.GetAttribute("MainPrimaryField");
            detailPrimaryField = xmlDataSource.DocumentElement.GetAttribute("DetailPrimaryField");
            detailForeignKey = xmlDataSource.DocumentElement.GetAttribute("DetailForeignKey");
            detailForeignField = xmlDataSource.DocumentElement.GetAttribute("DetailForeignField");
            if ((mainTable == "") && (strDetailTableName == ""))
            {
                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0020;
                tran.Rollback();
                return;
            }
            if (mainPrimaryField == "")
            {
                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0021;
                tran.Rollback();
                return;
            }
            // The deletes below all key on this value, so it must be non-empty.
            string mainPrimaryKeyValue = GetKeyValue(mainPrimaryKey, dtInDataTable, 0);
            if (mainPrimaryKeyValue == "" || mainPrimaryKeyValue == null)
            {
                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0026;
                tran.Rollback();
                return;
            }
            /*******************保存前操作******************************/
            XmlElement xmlFrom = (XmlElement)xmlDataSource.DocumentElement.SelectSingleNode("BeforeSave");
            try
            {
                // BeforeSave runs before any delete is built, and an error from it aborts the
                // whole delete.
                BeforeSave(tran, xmlFrom, dtInDataTable, ref ErrDesc, mainPrimaryKeyValue, 1);
            }
            catch (Exception e)
            {
                ErrDesc = e.Message;
                tran.Rollback();
                return;
            }
            if (ErrDesc != "")
            {
                tran.Rollback();
                return;
            }
            /*********删除其它表的数据********/
            string strDelDetailCmd = "";
            string strDelMainCmd = "";
            // Detail rows are deleted only when the template names a DetailTable, matching on
            // DetailForeignField rather than DetailPrimaryField.
            if (strDetailTableName != "")
            {            
                strDelDetailCmd = "Delete from " + strDetailTableName + " Where "
                                + detailForeignField + "='" + EscapeSqlValue(mainPrimaryKeyValue) + "'";
            }
            // The main-row delete is always built and matches MainPrimaryField against the main
            // key value.
            strDelMainCmd = "Delete from " + mainTable + " Where "
                                + mainPrimaryField + "='" + EscapeSqlValue(mainPrimaryKeyValue) + "'";
            // The SerialNo node is optional. Without it, no serial-number rows are deleted.
            xmlFrom = (XmlElement)xmlDataSource.DocumentElement.SelectSingleNode("SerialNo");
            string delSerialNoCmd = "";
            if (xmlFrom != null)
            {
                // Only TableName is needed; the foreign-key column falls back to the default set
                // above.
                serialNoTable = xmlFrom.GetAttribute("TableName");
                if (!string.IsNullOrEmpty(xmlFrom.GetAttribute("MainForignField")))
                {
                    serialNoForeignKeyField = xmlFrom.GetAttribute("MainForignField");
                }
                delSerialNoCmd = "Delete from " + serialNoTable + " Where "
                                + serialNoForeignKeyField + "='" + EscapeSqlValue(mainPrimaryKeyValue) + "'";
            }

            // Order is serial numbers, then detail, then main, so rows pointing at the main key go
            // before the main row.
            if (delSerialNoCmd != "")
            {
                // All three deletes run even if an earlier one set ErrDesc. The error is checked
                // once, after the last delete.
                ExecCommandUpdate(0, delSerialNoCmd, tran, ref ErrDesc);
            }            
            if (strDelDetailCmd != "")
            {
                ExecCommandUpdate(0, strDelDetailCmd, tran, ref ErrDesc);
            }
            if (strDelMainCmd != "")
            {
                ExecCommandUpdate(0, strDelMainCmd, tran, ref ErrDesc);
            }
            // A single failing delete rolls back all three, together with the BeforeSave work.
            if (ErrDesc != "")
            {
                tran.Rollback();
                return;
            }
            tran.Commit();
            SqlAccess.Close(conn);
            string mainKey;
            // Builds the same <Data> reply as BlankOut.
            if (mainPrimaryKey != "")
                mainKey = "<" + mainPrimaryKey + " Value='" + mainPrimaryKeyValue + "'/>";
            else
                mainKey = "";

            OutXML = "<Data>" + mainKey + "</Data>";          
            return;
        }
        #endregion

        #region "GetStringAttribute"
        private static string GetStringAttribute(XmlElement Node, string AttributeName)
        {
            // GetAttribute on its own also returns "" for a missing attribute, so both paths give
            // "" when it is absent. Node must not be null.
            if (Node.HasAttribute(AttributeName))
                return Node.GetAttribute(AttributeName);

            return "";
        }
        #endregion
        #region 保存序列号列明细
        //保存序列号列明细
        private void SaveSerialTable(IDbTransaction tran, DataTable dtDetail, DataTable dtSN, string strSNTableName, string strSNPrimaryKeyField,
            string strSNMainForeignField, string strSNDetailForeignField, string strSNField, string strSNErrorField, string strMainForeignKeyValue, ref string ErrDesc)
        {
            /******************定义变量*************************/
            List<string> listCmds = new List<string>();
            // SaveSerialTable turns the row states of dtSN into SQL: deleted rows become DELETEs,
            // added rows INSERTs, and modified rows UPDATEs. All commands are collected in
            // listCmds and executed in one call on tran. It reports failure through ErrDesc and
            // leaves any rollback to the caller.
            string strCondition = string.Empty;
            string strMainField = string.Empty;
            string strDetailField = string.Empty;
            string strValue = string.Empty;
            /*********************************/

            #region 序列号信息验证
            /*******验证传入参数是否为空******/
            if (string.IsNullOrEmpty(strSNTableName)
                || string.IsNullOrEmpty(strSNMainForeignField)
                || string.IsNullOrEmpty(strSNDetailForeignField)
                || string.IsNullOrEmpty(strSNField)
                )
            {
                // A missing table or column name stops the method before any SQL is built. The
                // primary-key field is not part of this check.
                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0027;
                return;
            }
            #endregion

            #region 保存序列号

            /*****如果有删除的行先删除掉******/
            if (dtSN.DataSet.HasChanges(DataRowState.Deleted))
            {
                // HasChanges looks at the whole DataSet, so it can be true because of another
                // table. GetChanges on dtSN then returns null when this table has no deleted rows,
                // which is why the null check follows. dtSN must belong to a DataSet.
                DataTable dtChange = null;
                dtChange = dtSN.GetChanges(DataRowState.Deleted);
                //DataRowState.Deleted后这行的数据状态为原始数据
                if (null != dtChange)
                {
                    foreach (DataRow drTemp in dtChange.Rows)
                    {
                        // A deleted row only exposes its Original version; reading the current
                        // value would throw.
                        strCondition = Tools.GetStringColumnValue(drTemp[strSNPrimaryKeyField, DataRowVersion.Original]);
                        if (strCondition == "")
                        {
                            // The break ends the loop, so deleted rows after the first one with an
                            // empty key produce no DELETE either.
                            break;
                        }
                        strValue = string.Format("DELETE FROM {0} WHERE {1}='{2}' \n", strSNTableName,
                                                 strSNPrimaryKeyField, EscapeSqlValue(strCondition));
                        listCmds.Add(strValue);
                    }
                }
            }
            // Rows marked Deleted are still in dtSN.Rows. They are skipped in the switch because
            // the DELETE block above has already handled them.
            for (int i = 0; i < dtSN.Rows.Count; i++)
            {
                DataRow drTemp = dtSN.Rows[i];
                switch (drTemp.RowState)
                {
                    case DataRowState.Detached:
                    case DataRowState.Unchanged:
                        break;
                    // Inserts the key, main foreign key, detail foreign key and serial value, in
                    // that order.
                    case DataRowState.Added:
                        strValue = "INSERT INTO {0} ({1},{2},{3},{4}) Values ('{5}','{6}','{7}','{8}') \n";
                        // The row's own key is kept when present; otherwise a new GUID in "D" form
                        // is used, which has 36 characters with hyphens. The main foreign key
                        // comes from the parameter, not from the row.
                        strValue = string.Format(strValue, strSNTableName, strSNPrimaryKeyField,
                            strSNMainForeignField, strSNDetailForeignField, strSNField,
                            EscapeSqlValue(!string.IsNullOrEmpty(Tools.GetStringColumnValue(drTemp[strSNPrimaryKeyField])) ? drTemp[strSNPrimaryKeyField] : Guid.NewGuid().ToString("D")),
                            EscapeSqlValue(strMainForeignKeyValue), EscapeSqlValue(drTemp[strSNDetailForeignField]), EscapeSqlValue(drTemp[strSNField]));
                        listCmds.Add(strValue);
                        break;
                    case DataRowState.Deleted:
                        break;
                    case DataRowState.Modified:
                        // Only the serial-number column is rewritten, found by the row's current
                        // primary-key value.
                        strValue = "UPDATE {0} SET {1}='{2}' WHERE {3}='{4}' \n";
                        strValue = string.Format(strValue, strSNTableName, strSNField, EscapeSqlValue(drTemp[strSNField]), strSNPrimaryKeyField,
                            EscapeSqlValue(drTemp[strSNPrimaryKeyField]));
                        listCmds.Add(strValue);
                        break;
                    default:
                        break;
                }
            }
            // All commands go to the database in one call on the caller's transaction.
            try
            {
                //执行序列号列表生成的数据库操作命令
                SqlAccess.ExecuteCommands(tran, SysPara.ConnectionString, listCmds.ToArray());
            }
            catch (SqlException e)
            {
                // SQL Server error 547 is a constraint conflict and is mapped to a resource
                // message. Every other SqlException keeps its own text. Exceptions of any other
                // type are not caught and reach the caller.
                if (547 == e.Number)
                {
                    ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0025;
                }
                else
                {
                    ErrDesc = e.Message;
                }
                return;
            }
            #endregion
        }
        #endregion

        #region 保存存储卡信息

        /// <summary>
        /// 保存存储卡信息
        /// </summary>
        /// <param name="tran"></param>
        /// <param name="ds"></param>
        /// <param name="strInOutVouchID"></param>
        /// <param name="errorString"></param>
        /// <returns></returns>
        private bool SaveStoredCardInfo(IDbTransaction tran, DataSet ds, string strInOutVouchID, ref string errorString)
        {
            // Returns true when there is nothing to save, whether the input table is missing or
            // empty. It returns false only when an exception was caught, with its message in
            // errorString.
            errorString = "";
            bool resulted = false;

            try
            {
                DataSet dstable = new DataSet();
                DataTable dtCard = null;
                // Without a DTSavingCardNO table the method writes nothing and reports success.
                if (ds.Tables.Contains("DTSavingCardNO"))
                {
                    dtCard = ds.Tables["DTSavingCardNO"];

                    DataTable dtBase = null;
                    if (dtCard != null && dtCard.Rows.Count > 0)
                    {
                        // WHERE 1=2 returns no rows but does return the column schema of
                        // ReceiptSavingCardNO. That gives an empty table shaped like the
                        // destination. The query uses the connection string, not tran.
                        dtBase = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM ReceiptSavingCardNO WITH(NOLOCK) WHERE 1=2");
                        dtBase.TableName = "ReceiptSavingCardNO";

                        for (int i = 0; i < dtCard.Rows.Count; i++)
                        {
                            // The receipt ID is also written back into each input row, so row 0
                            // carries it when the delete below is built.
                            dtCard.Rows[i]["fchrReceiptID"] = Tools.GetStringColumnValue(strInOutVouchID);
                            DataRow dr = dtBase.NewRow();
                            // Each stored row gets a fresh GUID. Any ID in the input rows is not
                            // copied.
                            dr["fchrID"] = Guid.NewGuid();
                            dr["fchrReceiptID"] = Tools.GetStringColumnValue(strInOutVouchID);
                            dr["fchrReceiptDetailID"] = Tools.GetStringColumnValue(dtCard.Rows[i]["fchrReceiptDetailID"]);
                            dr["fchrSCNO"] = dtCard.Rows[i]["fchrSCNO"].ToString();
                            dtBase.Rows.Add(dr);
                        }

                        // After AcceptChanges the input rows count as unchanged, so later change
                        // tracking no longer sees them.
                        dtCard.AcceptChanges();

                        if (dstable.Tables.Contains("ReceiptSavingCardNO"))
                            dstable.Tables.Remove("ReceiptSavingCardNO");

                        dstable.Tables.Add(dtBase);
                    }
                    // dstable holds a table only when dtCard had rows, which guarantees that
                    // Rows[0] exists below.
                    if (dstable.Tables.Count > 0)
                    {
                        //如果单据重新保存,触发删除之前的信息
                        string delCmd = "";
                        // Earlier rows for this receipt are removed first, so saving the same
                        // document again replaces its card numbers instead of adding to them.
                        string sql = "Delete from ReceiptSavingCardNO Where fchrReceiptID ='" + EscapeSqlValue(Tools.GetStringColumnValue(dtCard.Rows[0]["fchrReceiptID"])) + "'";
                        // Errors from this delete land in the local delCmd, not in errorString.
                        // Only exceptions reach the caller.
                        this.ExecCommandUpdate(0, sql, tran, ref delCmd);
                        // All new rows are written in one bulk copy on the caller's transaction.
                        SqlAccess.ExecuteSqlBulkCopy(tran, SysPara.ConnectionString, dstable);
                    }
                    resulted = true;
                }
                else
                {
                    resulted = true;
                }
            }
            catch (Exception ex)
            {
                // Any exception turns into false plus its message. No rollback happens here.
                errorString = ex.Message.ToString();
                resulted = false;
            }

            return resulted;
        }

        #endregion

        #region 保存礼品券信息
         
        /// <summary>
        /// 保存礼品券信息
        /// </summary>
        /// <param name="tran"></param>
        /// <param name="ds"></param>
        /// <param name="strInOutVouchID"></param>
        /// <param name="errorString"></param>
        /// <returns></returns>
        private bool SaveGiftToKenInfo(IDbTransaction tran, DataSet ds, string strInOutVouchID, ref string errorString)
        {
            // Same contract as SaveStoredCardInfo: success when there is nothing to save, false
            // only when an exception was caught.
            errorString = "";
            bool resulted = false;

            try
            {
                DataSet dstable = new DataSet();
                DataTable dtToken = null;
                // Gift-token numbers follow the stored-card flow, using DTGiftToKenNO,
                // ReceiptGiftTokenNO and the fchrGTNO column.
                if (ds.Tables.Contains("DTGiftToKenNO"))
                {
                    dtToken = ds.Tables["DTGiftToKenNO"];

                    if (dtToken != null && dtToken.Rows.Count > 0)
                    {
                        DataTable dtBase;
                        // The empty result again serves as a schema-only table for the bulk copy.
                        dtBase = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM ReceiptGiftTokenNO WITH(NOLOCK) WHERE 1=2");
                        dtBase.TableName = "ReceiptGiftTokenNO";

                        for (int i = 0; i < dtToken.Rows.Count; i++)
                        {
                            // Writing the receipt ID back into the input rows keeps row 0 valid
                            // for the delete below.
                            dtToken.Rows[i]["fchrReceiptID"] = Tools.GetStringColumnValue(strInOutVouchID);
                            DataRow dr = dtBase.NewRow();
                            dr["fchrID"] = Guid.NewGuid();
                            dr["fchrReceiptID"] = Tools.GetStringColumnValue(strInOutVouchID);
                            dr["fchrReceiptDetailID"] = Tools.GetStringColumnValue(dtToken.Rows[i]["fchrReceiptDetailID"]);
                            dr["fchrGTNO"] = dtToken.Rows[i]["fchrGTNO"].ToString();
                            dtBase.Rows.Add(dr);
                        }

                        // The input rows are marked unchanged once they have been copied.
                        dtToken.AcceptChanges();

                        if (dstable.Tables.Contains("ReceiptGiftTokenNO"))
                            dstable.Tables.Remove("ReceiptGiftTokenNO");

                        dstable.Tables.Add(dtBase);
                    }

                    // A table is present only when dtToken had rows, so dtToken.Rows[0] exists
                    // below.
                    if (dstable.Tables.Count > 0)
                    {
                        //如果单据重新保存,触发删除之前的信息
                        string delCmd = "";
                        // Earlier token rows for the receipt are removed before the new ones are
                        // copied in.
                        string sql = "Delete from ReceiptGiftTokenNO Where fchrReceiptID ='" + EscapeSqlValue(Tools.GetStringColumnValue(dtToken.Rows[0]["fchrReceiptID"])) + "'";
                        this.ExecCommandUpdate(0, sql, tran, ref delCmd);
                        // One bulk copy writes all token rows within tran.
                        SqlAccess.ExecuteSqlBulkCopy(tran, SysPara.ConnectionString, dstable);
                    }
                    resulted = true;
                }
                else
                {
                    resulted = true;
                }
            }
            catch (Exception ex)
            {
                // The exception message is returned through errorString, and the caller decides
                // whether to roll back.
                errorString = ex.Message.ToString();
                resulted = false;
            }

            return resulted;
        }

        #endregion
    }
}
