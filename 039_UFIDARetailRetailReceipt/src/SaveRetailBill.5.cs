/*
 * Saves a retail receipt and runs the steps around that save. A header row for RetailVouch is
 * either staged in a DataSet or written by an INSERT or UPDATE inside a transaction. Detail rows
 * follow, and then presell orders are marked. The columns copied are chosen by the Head and Detail
 * nodes of Save_RetailVouch.xml, whose children carry Field, NodeName and FieldType attributes.
 * XML-configured Execute steps can run SQL, a procedure through the connection string, or a method
 * loaded by reflection, and each reports an error as text. Card payments go through TongLianPay:
 * DoAllinPay fills the request and response by ref for WriteAllinPayRecord or UndoAllinPay, and
 * strings placed in SQL literals go through EscapeSqlValue.
 */
using System;
using UFIDA.Retail.Utility;
using System.Reflection;
using System.Windows.Forms;
using System.Text;
using UFIDA.Retail.Discount;
using UFIDA.Retail.BankPosInterface;
using System.Data;
using System.Xml;
using UFIDA.Retail.Common;
using System.Data.SqlClient;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// ：正对单据保存，生成生成单据编码，保存单据数据
    /// </summary>
    public partial class SaveRetailBill
    {
        /// <summary>
        /// Stages one header row in the DataSet's RetailVouch table for later bulk copy and writes
        /// nothing to the database. It returns true on success; any exception is logged and gives
        /// false. The generated id is returned through fchrRetailVouchID and is also written back
        /// into objRow, so the caller's source row changes too.
        /// </summary>
        private bool ExecRetailVouch(DataSet ds, DataRow objRow, XmlNode xmlFieldNode, string fchrCode, ref string fchrRetailVouchID, int saveType)
        {
            bool BoolRetVal = true;
            try
            {

                if (ds == null)
                {
                    ds = new DataSet();
                }
                if (!ds.Tables.Contains("RetailVouch"))
                {
                    // The condition 1=2 matches no rows, so this query returns only RetailVouch's
                    // column schema; NewRow below then gets exactly the database columns.
                    DataTable objTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM RetailVouch WITH(NOLOCK) WHERE 1=2");
                    objTable.TableName = "RetailVouch";
                    ds.Tables.Add(objTable);
                }
                Retail.DataAccess.Data objData = new UFIDA.Retail.DataAccess.Data();
                XmlNodeList xmlNodeList = xmlFieldNode.ChildNodes;
                string strField = "";
                string strNodeName = "";
                string strType = "";
                string strFieldValue = "";
                // A row whose fintPresellState is "0" is not a presell, so any presell type it
                // carries is cleared before copying.
                if (objRow["fintPresellState"].ToString() == "0")
                {
                    objRow["ftinPreSellType"] = System.DBNull.Value;
                }
                objRow["fchrCode"] = fchrCode;
                // A fresh GUID is assigned on every call, so any id already in objRow is replaced.
                objRow["fchrRetailVouchID"] = System.Guid.NewGuid().ToString();
                fchrRetailVouchID = objRow["fchrRetailVouchID"].ToString();
                DataRow objNewRow = ds.Tables["RetailVouch"].NewRow();
                for (int j = 0; j < xmlNodeList.Count; j++)
                {
                    // Each child node must carry Field, NodeName and FieldType attributes; if one
                    // is missing, .Value throws, the catch below logs it, and the method returns
                    // false.
                    strField = xmlNodeList[j].Attributes["Field"].Value;
                    strNodeName = xmlNodeList[j].Attributes["NodeName"].Value;
                    strType = xmlNodeList[j].Attributes["FieldType"].Value;
                    // Only fields that exist in both the source row and the RetailVouch schema are
                    // copied; any other entry in the XML map is ignored.
                    if (objRow.Table.Columns.Contains(strField) && objNewRow.Table.Columns.Contains(strField))
                    {
                        // DBNull is copied as DBNull, while an empty string is skipped and leaves
                        // the new row's column at its default.
                        if (objRow[strField] == System.DBNull.Value)
                        {
                            objNewRow[strField] = System.DBNull.Value;
                        }
                        else if (objRow[strField].ToString().Length > 0)
                        {
                            strFieldValue = objRow[strField].ToString();
                            // The text value is converted according to the XML FieldType so that
                            // it suits the column type during bulk copy.
                            objNewRow[strField] = objData.GetFieldValueForBulkCopy(strFieldValue, strType);
                        }
                    }
                }
                ds.Tables["RetailVouch"].Rows.Add(objNewRow);
                BoolRetVal = true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("[RetailReceipt.SaveRetailBill][ExecRetailVouch]" + ex.ToString());
                BoolRetVal = false;
            }
            return BoolRetVal;
        }
        /// <summary>
        /// Picks the bill code prefix. A code that is already non-empty is kept, and the method
        /// returns true; fchrCode must not be null, or Equals throws. Otherwise an all-return bill
        /// gets "TH"; a presell shipped from a store other than the current StoreId gets "LSD";
        /// every other case gets "LS". When a code is assigned, retVal stays false, and the caller
        /// overwrites that result without checking it. Example: PresellState 1,
        /// ShipementStoreDefineID "S2", StoreId "S1" gives "LSD".
        /// </summary>
        private bool CreateBillCode(ItemData itemData, ref string fchrCode)
        {
            if (itemData == null)
            {
                return false;
            }
            bool retVal = false;
            if (!fchrCode.Equals(""))
            {
                return true;
            }
            if (!itemData.IsAllBackItem)
            {
                // All three conditions must hold for "LSD": a presell state other than 0, a
                // shipment store that is set, and that store differing from this store.
                if (itemData.PresellState != 0 && !String.IsNullOrEmpty(itemData.ShipementStoreDefineID)
                    && itemData.ShipementStoreDefineID != Tools.GetStringSysPara("StoreId"))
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
                fchrCode = "TH";
            }
            return retVal;
        }
        /// <summary>
        /// Drives the header-then-detail save and then updates the presell order. The header must
        /// come first because the detail call needs the header id. It returns false at the first
        /// failing step. IsSubsequent is set to true only by an exception in the presell update.
        /// </summary>
        private bool SaveRetailReceiptData(DataSet ds, DataTable objMainData, ItemData objDetailData, MDLSellBill objMDLSellBill, int saveType, ref bool IsSubsequent)
        {
            bool retVal = false;
            string fchrRetailVouchID = "";
            string fchrCode = "";
            XmlDocument xmlDoc = new XmlDocument();
            //整个产品只能存在一个数据库连接字符串
            string sSysConn = SysPara.GetSysPara("SysConn").ToString();
            // The field map comes from a fixed path under the DataPath system parameter. Its Head
            // and Detail nodes are read separately below.
            string DataXMLPath = SysPara.GetSysPara("DataPath") + "\\XML\\DataSource\\Save_RetailVouch.xml";
            xmlDoc = Tools.LoadXml(DataXMLPath, true);
            // This value is only a starting value, because ExecRetailVouch replaces it with a
            // newly generated GUID through the ref argument.
            fchrRetailVouchID = objMainData.Rows[0]["fchrRetailVouchID"].ToString();
            XmlElement Ele_ListNumber = (XmlElement)xmlDoc.DocumentElement.SelectSingleNode("ReceiptNo");
            //生成单据编码
            retVal = CreateBillCode(objDetailData, ref fchrCode);

            XmlNode xmlFieldNode = xmlDoc.DocumentElement.SelectSingleNode("Head");

            //零售单头保存
            retVal = ExecRetailVouch(ds, objMainData.Rows[0], xmlFieldNode, fchrCode, ref fchrRetailVouchID, saveType);
            if (!retVal)
            {
                return retVal;
            }
            xmlFieldNode = xmlDoc.DocumentElement.SelectSingleNode("Detail");
            //零售单体保存
            retVal = CommonOperator.ExecRetailVouchDetail(ds, objDetailData, xmlFieldNode, fchrRetailVouchID, saveType, false);
            if (!retVal)
            {
                return retVal;
            }
            //零售单插入成功后，预定单要更新
            //如果为全退商品,则保存到回退字段中
            try
            {
                // Return bills store their id and code in the break fields of the sell bill model.
                // Normal sales store them in the regular fields.
                if (objMDLSellBill.IsAllBackItem)
                {
                    objMDLSellBill.fchrBreakRetailVouchID = fchrRetailVouchID;
                    objMDLSellBill.fchrBreakCode = fchrCode;
                }
                else
                {
                    objMDLSellBill.fchrRetailVouchID = fchrRetailVouchID;
                    objMDLSellBill.fchrCode = fchrCode;
                }
                retVal = UpdateRetailVouchForPresell(ds, objMDLSellBill, ref IsSubsequent);
                if (!retVal)
                {
                    return retVal;
                }
            }
            catch (System.Exception ex)
            {
                retVal = false;
                IsSubsequent = true;
                string error = ex.Message;
                // For SQL errors, the numeric ErrorCode is appended to the logged message. Other
                // exceptions log only their message.
                if (ex is System.Data.SqlClient.SqlException)
                {
                    int ErrCode = (int)((System.Data.SqlClient.SqlException)ex).ErrorCode;
                    error += "\n错误号码：" + ErrCode.ToString();
                }
                Logger.WriteLine(error);
                return retVal;
            }

            return true;

        }
        //更新预定单
        private bool UpdateRetailVouchForPresell(IDbTransaction ITransaction, MDLSellBill objMDLSellBill, ref bool IsSubsequent)
        {
            // The method returns true when there is nothing to do or the update succeeds. It
            // returns false only when the UPDATE throws.
            bool retVal = true;

            int ReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");

            // Only sell bills whose PresellBillState is exactly 1 go on to the update.
            if (objMDLSellBill.PresellBillState != 1)
            {
                //非预定单不需要更新单据
                return retVal;
            }
            if (ReceiveMethod == 2)
            {
                //【预售【预定单】管理变更ID：1002288】
                return retVal;
            }
            StringBuilder sqFixed = new StringBuilder();
            try
            {
                // IsNull treats a null fintPresellState as 0, so only rows with a positive presell
                // state are marked ftinSource=1; any other row is left unchanged.
                sqFixed.AppendFormat("Update RetailVouch SET ftinSource=1 Where fchrRetailVouchID='{0}' And IsNull(fintPresellState,0)>0 ", EscapeSqlValue(objMDLSellBill.fchrRetailVouchID));
                SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text, sqFixed.ToString());
            }
            catch (System.Exception ex)
            {
                // The error is logged and reported through the return value and IsSubsequent, and
                // it is not rethrown.
                retVal = false;
                IsSubsequent = true;
                string error = ex.Message;
                if (ex is System.Data.SqlClient.SqlException)
                {
                    int ErrCode = (int)((System.Data.SqlClient.SqlException)ex).ErrorCode;
                    error += "\n错误号码：" + ErrCode.ToString();
                }
                Logger.WriteLine(error);
            }
            return retVal;
        }
        /// <summary>
        /// Writes the header inside the given transaction. If the row's fchrRetailVouchID is blank,
        /// it builds an INSERT with a new GUID. Otherwise it builds an UPDATE keyed on the trimmed
        /// existing id, and that id is returned unchanged. Map entries for fchrRetailVouchID and
        /// fchrCode are skipped, matched without regard to case, because the code appends those two
        /// columns itself. Empty values are left out of the statement.
        /// </summary>
        private bool ExecRetailVouch(IDbTransaction objITransaction, DataRow objRow, XmlNode xmlFieldNode, ref string fchrRetailVouchID, string fchrCode, int saveType)
        {
            StringBuilder sbInsertField = new StringBuilder();
            StringBuilder sbInsertValue = new StringBuilder();
            StringBuilder sbSQL = new StringBuilder();
            bool BoolRetVal = true;
            try
            {
                Retail.DataAccess.Data objData = new UFIDA.Retail.DataAccess.Data();
                XmlNodeList xmlNodeList = xmlFieldNode.ChildNodes;
                string strField = "";
                string strNodeName = "";
                string strType = "";
                string strFieldValue = "";
                if (objRow["fchrRetailVouchID"].ToString().Trim().Equals(""))
                {
                    if (objRow["fintPresellState"].ToString() == "0")
                    {
                        objRow["ftinPreSellType"] = System.DBNull.Value;
                    }
                    for (int j = 0; j < xmlNodeList.Count; j++)
                    {
                        strField = xmlNodeList[j].Attributes["Field"].Value;
                        strNodeName = xmlNodeList[j].Attributes["NodeName"].Value;
                        strType = xmlNodeList[j].Attributes["FieldType"].Value;
                        if (objRow.Table.Columns.Contains(strField) && !objRow[strField].ToString().Equals("")
                            && !"fchrRetailVouchID".ToUpper().ToString().Equals(strField.ToUpper())
                            && !"fchrCode".ToUpper().Equals(strField.ToUpper()))
                        {
                            // Single quotes are doubled before formatting, because the value ends
                            // up inside a SQL literal.
                            strFieldValue = objRow[strField].ToString().Replace("'", "''");
                            // Values are passed through FormatData only for a new bill; edits use
                            // the raw text.
                            if (saveType.Equals((int)BeforeSaveStatus.AddState))
                            {
                                strFieldValue = CommonOperator.FormatData(strField.ToLower(), strFieldValue.Trim());
                            }
                            strFieldValue = objData.GetFieldValue(strFieldValue, strType);
                            // Every value is followed by a comma. The trailing comma is closed off
                            // by the fixed id and code columns appended after the loop.
                            sbInsertValue.Append(strFieldValue + ",");
                            sbInsertField.Append(string.Format("[{0}],", strField));
                        }
                    }
                    // A GUID is generated only when at least one mapped field had a value;
                    // otherwise no INSERT text is built.
                    if (!sbInsertField.ToString().Equals(""))
                    {
                        fchrRetailVouchID = System.Guid.NewGuid().ToString();
                        sbSQL.Append("INSERT INTO  [RetailVouch](" + sbInsertField.ToString() + "[fchrRetailVouchID],[fchrCode])");
                        // Example: with mapped fields [a] and [b] holding 1 and 'x', the statement
                        // becomes INSERT INTO
                        // [RetailVouch]([a],[b],[fchrRetailVouchID],[fchrCode])VALUES(1,'x',
                        // CAST('<guid>' as uniqueidentifier),'LS');
                        sbSQL.Append("VALUES(" + sbInsertValue.ToString() + " CAST('" + fchrRetailVouchID + "' as uniqueidentifier),'" + EscapeSqlValue(fchrCode) + "');");
                    }
                }
                else
                {
                    fchrRetailVouchID = objRow["fchrRetailVouchID"].ToString().Trim();
                    for (int j = 0; j < xmlNodeList.Count; j++)
                    {
                        strField = xmlNodeList[j].Attributes["Field"].Value;
                        strNodeName = xmlNodeList[j].Attributes["NodeName"].Value;
                        strType = xmlNodeList[j].Attributes["FieldType"].Value;
                        if (objRow.Table.Columns.Contains(strField) && !objRow[strField].ToString().Equals("")
                            && !"fchrRetailVouchID".ToUpper().ToString().Equals(strField.ToUpper())
                            && !"fchrCode".ToUpper().Equals(strField.ToUpper()))
                        {
                            strFieldValue = objRow[strField].ToString().Replace("'", "''");
                            if (saveType.Equals((int)BeforeSaveStatus.AddState))
                            {
                                strFieldValue = CommonOperator.FormatData(strField.ToLower(), strFieldValue.Trim());
                            }
                            strFieldValue = objData.GetFieldValue(strFieldValue, strType);
                            // Each entry is written as name=value followed by a comma. Field names
                            // are not bracketed here, unlike in the INSERT branch.
                            sbInsertValue.Append(strField + "=" + strFieldValue + ",");
                        }
                    }
                    if (!sbInsertValue.ToString().Equals(""))
                    {
                        // The trailing comma from the loop is followed by the fchrCode assignment,
                        // so the SET list stays well formed.
                        sbSQL.Append("UPDATE [RetailVouch] SET " + sbInsertValue.ToString() + " fchrCode='" + EscapeSqlValue(fchrCode) + "'");
                        sbSQL.Append("  WHERE ([fchrRetailVouchID]= '" + EscapeSqlValue(fchrRetailVouchID) + "');");
                    }
                }
                SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, sbSQL.ToString());
                BoolRetVal = true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("[RetailReceipt.SaveRetailBill][ExecRetailVouch]" + ex.ToString());
                BoolRetVal = false;
            }
            return BoolRetVal;
        }
        /// <summary>
        /// Runs the Execute children of BeforeSaveNode in order and stops at the first one that
        /// leaves ErrDesc non-empty. Elements with any other name are skipped. SQL-style steps run
        /// only when nAddOrEdit is 1, and they go through ExecuteAfterSave with the primary key.
        /// Every other style goes to ExecBeforeSave, which takes its variables from dtMain's first
        /// row.
        /// </summary>
        public void BeforeSave(IDbTransaction ITransaction, XmlElement BeforeSaveNode, DataTable dtMain, ref string ErrDesc, string sPrimarykeyValue, int nAddOrEdit)
        {
            if (dtMain == null)
            { return; }
            if (BeforeSaveNode == null)
            { return; }
            foreach (XmlElement ele in BeforeSaveNode.ChildNodes)
            {
                if (ele.Name != "Execute")
                    continue;
                if (UFIDA.Retail.Common.Tools.GetStringAttribute(ele, "Style") == "SQL")
                {
                    if (nAddOrEdit == 1)
                    {
                        //SQL语句
                        //设置业务键参数
                        ExecuteAfterSave(ITransaction, ele, sPrimarykeyValue, ref ErrDesc);
                    }
                }
                else
                {
                    ExecBeforeSave(ITransaction, ele, dtMain, ref ErrDesc);
                }
                if (ErrDesc != "")
                {
                    return;
                }
            }

        }
        /// <summary>
        /// Dispatches one Execute node by its Style attribute. It returns true with nothing run
        /// when Content is empty. Otherwise success means strErrDesc is still empty after the call.
        /// Exceptions thrown by the helpers, including non-SQL ones, are caught here and turned
        /// into strErrDesc.
        /// </summary>
        private bool ExecuteAfterSave(IDbTransaction ITransaction, XmlElement ExecNode, string sMainPrimaryValue, ref string strErrDesc)
        {
            bool BoolRetVal = false;
            try
            {
                //保存数据后的处理
                string sStyle = GetStringAttribute(ExecNode, "Style");
                string sAssembly = GetStringAttribute(ExecNode, "Assembly");
                string sType = GetStringAttribute(ExecNode, "Type");
                string sProcedure = GetStringAttribute(ExecNode, "Content");

                if (sProcedure == "")
                {
                    return true;
                }
                // ToUpper matters only for the "SQL" case. An unrecognised style falls back to the
                // same procedure call as the first case.
                switch (sStyle.ToUpper())
                {
                    case "存储过程":
                        ExecStoreProcedure(sProcedure, sMainPrimaryValue, ref strErrDesc);
                        break;
                    case "程序":
                        ExecProgram(ITransaction, sAssembly, sType, sProcedure, sMainPrimaryValue, ref strErrDesc);
                        break;
                    case "SQL":
                        ExecSQL(ITransaction, sProcedure, sMainPrimaryValue, ref strErrDesc);
                        break;
                    default:
                        ExecStoreProcedure(sProcedure, sMainPrimaryValue, ref strErrDesc);
                        break;
                }
                if (strErrDesc.Equals(""))
                {
                    BoolRetVal = true;
                }
            }
            catch (Exception ex)
            {
                strErrDesc = ex.Message;
                Logger.WriteLine(strErrDesc);
                BoolRetVal = false;
            }
            return BoolRetVal;
        }
        /// <summary>
        /// 获取Node属性,如果不存在，返回空
        /// </summary>
        /// <param name="Node"></param>
        /// <param name="AttributeName"></param>
        /// <returns></returns>
        private static string GetStringAttribute(XmlElement Node, string AttributeName)
        {
            if (Node.HasAttribute(AttributeName))
            {
                return Node.GetAttribute(AttributeName);
            }
            return "";
        }
        private void ExecProgram(IDbTransaction ITransaction, string sAssembly, string sType, string sProcName, string sMainPrimaryValue, ref string strErrDesc)
        {
            // Loads the assembly from the given path, creates the type with its parameterless
            // constructor, and then looks up a public method by name. The assembly load and
            // constructor run before the method is checked.
            Assembly assembly = Assembly.LoadFrom(sAssembly);

            Type type = assembly.GetType(sType);
            object obj = System.Activator.CreateInstance(type);

            MethodInfo m_RunProc = type.GetMethod(sProcName);
            // The argument array has four slots: slot 0 stays null, then the transaction, the
            // primary key and the current error text. Reflection copies ref or out arguments back
            // into this array, so the invoked method can report an error through slot 3.
            object[] parameters = new object[4];
            parameters[1] = ITransaction;
            parameters[2] = sMainPrimaryValue;
            parameters[3] = strErrDesc;
            if (m_RunProc == null)
            {
                strErrDesc = String.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0209, sProcName);
                return;
            }
            try
            {
                m_RunProc.Invoke(obj, parameters);
                strErrDesc = parameters[3].ToString();
                return;

            }
            catch (System.Exception objError)
            {
                // An exception inside the invoked method arrives wrapped in
                // TargetInvocationException, so this message is the wrapper's message.
                strErrDesc = objError.Message;
                return;
            }

        }
        private void ExecStoreProcedure(string sProcedureName, string sMainPrimaryValue, ref string strErrDesc)
        {
            DataSet objDataSet = null;
            try
            {
                // This call uses the connection string rather than the caller's transaction. Only
                // SqlException is caught here; other exceptions reach ExecuteAfterSave's catch.
                objDataSet = SqlAccess.ExecuteDataset(Retail.Common.SysPara.ConnectionString, sProcedureName, sMainPrimaryValue);
            }
            catch (SqlException e)
            {
                strErrDesc = e.Message;
                return;
            }

            // The procedure reports its result as the first cell of its first result table. An
            // empty string means success to the callers.
            if (objDataSet.Tables.Count >= 1)
            {
                strErrDesc = objDataSet.Tables[0].Rows[0][0].ToString();
            }
        }

        private void ExecSQL(IDbTransaction ITransaction, string sSQLContent, string sMainPrimaryValue, ref string strErrDesc)
        {
            //只返回一个表，最后一个SELECT
            sSQLContent = "Set nocount off \n"
                + " Declare @PrimaryKey as uniqueidentifier set @PrimaryKey='" + EscapeSqlValue(sMainPrimaryValue) + "' \n"
                + sSQLContent + " \n "
                + " Set nocount on";

            DataSet objDataSet = null;
            try
            {
                objDataSet = SqlAccess.ExecuteDataset(ITransaction, CommandType.Text, sSQLContent);
            }
            catch (SqlException e)
            {
                strErrDesc = e.Message;
                return;
            }

            // As with the other helpers, the first cell of the first returned table becomes the
            // error text, and empty means success.
            if (objDataSet.Tables.Count >= 1)
            {
                strErrDesc = objDataSet.Tables[0].Rows[0][0].ToString();
            }

        }

        /// <summary>
        /// Builds SQL variable declarations from the child elements of the node, using values from
        /// the first row of dtMain, and runs them ahead of the node's Content script in the
        /// caller's transaction.
        /// </summary>
        private void ExecBeforeSave(IDbTransaction ITransaction, XmlElement BeforeSaveNode, DataTable dtMain, ref string strErrDesc)
        {
            //取指定属性
            string sSQLContent = GetStringAttribute(BeforeSaveNode, "Content");
            string sVariableDefinition = "";
            UFIDA.Retail.DataAccess.Data objData = new UFIDA.Retail.DataAccess.Data();
            //[查询指定参数的值],例如：select @dblIOSN2 = sum(dblIOSN1) from inventoryIOSN where nthInventoryTranDetailSN = @PrimaryKey
            foreach (XmlElement ele in BeforeSaveNode.ChildNodes)
            {
                // Example: a child with DeclearName="Qty", AS="int" and NodeName="fQty" produces "
                // Declare @Qty as int \n Set @Qty=<fQty formatted by FieldType>\n".
                sVariableDefinition = sVariableDefinition + " Declare @" + ele.GetAttribute("DeclearName") + " as " + ele.GetAttribute("AS") + " \n";
                sVariableDefinition = sVariableDefinition + " Set @" + ele.GetAttribute("DeclearName") + "=" + objData.GetFieldValue(EscapeSqlValue(dtMain.Rows[0][ele.GetAttribute("NodeName")]), ele.GetAttribute("FieldType")) + "\n";
            }

            //只返回一个表，最后一个SELECT
            sSQLContent = "Set nocount off \n" + sVariableDefinition + sSQLContent + " \n  Set nocount on";

            DataSet objDataSet = null;
            try
            {
                objDataSet = SqlAccess.ExecuteDataset(ITransaction, CommandType.Text, sSQLContent);
            }
            catch (SqlException e)
            {
                strErrDesc = e.Message;
                return;
            }

            // The script's first result cell is copied into strErrDesc, which makes BeforeSave
            // stop when it is not empty.
            if (objDataSet.Tables.Count >= 1)
            {
                strErrDesc = objDataSet.Tables[0].Rows[0][0].ToString();
            }
        }
        /// <summary>
        /// Charges or refunds through TongLianPay for the first Detail row that has a card pay type
        /// and a non-zero amount; the break at the end of that branch ends the loop after one row.
        /// requestData and responseData are passed by ref so that the filled-in transaction can
        /// later be recorded or voided. The method returns false if the user gives up, if a refund
        /// has no source bill, or if an exception occurs.
        /// </summary>
        private bool DoAllinPay(DataTable objMainData, DataSet objBillData, ref TongLianPayRequestData requestData, ref TongLianPayResponseData responseData, ref string strOutMsg, ref bool isSubsequent)
        {
            bool blnRetValue = true;
            UFIDA.Retail.BankPosInterface.TongLianPay binterface = new UFIDA.Retail.BankPosInterface.TongLianPay();
            try
            {
                DataRow drHeader = objBillData.Tables["Main"].Rows[0];
                DataRow drMasterPart = objMainData.Rows[0];
                foreach (DataRow drBody in objBillData.Tables["Detail"].Rows)
                {
                    int intPayType = Tools.GetIntColumnValue(drBody["fintPayType"]);
                    if (intPayType == (int)ReceiptPayType.POSCardCredit
                        || intPayType == (int)ReceiptPayType.POSCardDebit
                        || intPayType == (int)ReceiptPayType.OtherCredit
                        || intPayType == (int)ReceiptPayType.OtherDebit)
                    {
                        decimal money = Convert.ToDecimal(drBody["flotMoney"]);
                        if (money != 0M)
                        {
                            if (intPayType == (int)ReceiptPayType.POSCardCredit)
                            {
                                requestData.cardType = "01"; //信用卡 / 02-借记卡 / 100-其他
                            }
                            if (intPayType == (int)ReceiptPayType.POSCardDebit)
                            {
                                requestData.cardType = "02"; //信用卡 / 02-借记卡 / 100-其他
                            }
                            if (intPayType == (int)ReceiptPayType.OtherCredit)
                            {
                                requestData.cardType = "100"; //信用卡 / 02-借记卡 / 100-其他
                            }
                            if (intPayType == (int)ReceiptPayType.OtherDebit)
                            {
                                requestData.cardType = "100"; //信用卡 / 02-借记卡 / 100-其他
                            }
                            requestData.storeNumber = Tools.GetStringSysPara("StoreCode");//门店号
                            requestData.posOperator = Tools.GetStringSysPara("EmployeeCode");//操作员
                            requestData.Negative = 0;
                            // A timestamp with milliseconds serves as the voucher number for this
                            // request.
                            requestData.VouchNo = DateTime.Now.ToString("yyyyMMddhhmmssfff");
                            // The amount is always sent as a positive number; the direction is
                            // carried by Negative. Example: flotMoney -50 sends Amount "50" with
                            // Negative 1.
                            requestData.Amount = Math.Abs(money).ToString();
                            // Negative was set to 0 just above, so in practice only a negative
                            // amount enters this refund branch.
                            if ((requestData.Negative == 0 && money < 0) || (requestData.Negative == 1 && money > 0))
                            {
                                // 退货的话需要传入源单据信息
                                requestData.Negative = 1;//撤销标识。0：普通交易；1：撤销
                                string corrRetailVouchID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);
                                // A refund needs the source retail bill id in fchrCoRetailVouchID
                                // so that the original card transaction can be found.
                                if (string.IsNullOrEmpty(corrRetailVouchID))
                                {
                                    blnRetValue = false;
                                    strOutMsg = "非原单退货，不能退款到万通支付！";
                                    break;
                                }
                                // Finds the original card record of type 1 through the source
                                // bill's gathering voucher. The voucher and reference codes stored
                                // by WriteAllinPayRecord are read back here as the original trace
                                // and host serial numbers.
                                string strSql = string.Format(@"SELECT fchrTradeDate,fchrVoucherCode,fchrReferenceCode,fchrSettleID FROM GatheringVouchBankPosDetail WITH(NOLOCK) 
                                                                 WHERE  ftinType=1 AND  fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM RetailVouch 
                                                                 WITH(NOLOCK) WHERE fchrRetailVouchID='{0}')", EscapeSqlValue(corrRetailVouchID));
                                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                                if (dt == null || dt.Rows.Count == 0)
                                {
                                    // Throwing sends control to the outer catch, which returns
                                    // false with a formatted message.
                                    throw new Exception("查询不到对应的通联刷卡记录，请不要使用通联结算方式！");
                                }
                                requestData.TransDate = Tools.GetStringColumnValue(dt.Rows[0]["fchrTradeDate"]);//原交易日期
                                requestData.OldTraceNumber = Tools.GetStringColumnValue(dt.Rows[0]["fchrVoucherCode"]);//原流水号
                                requestData.HostSerialNumber = Tools.GetStringColumnValue(dt.Rows[0]["fchrReferenceCode"]);//原参考号

                                // A refund dated today is sent as Void. Otherwise transType keeps
                                // whatever value the caller set.
                                if (requestData.TransDate == DateTime.Now.ToString("yyyyMMdd"))//如果交易日期为当天，撤销交易
                                {
                                    requestData.transType = TransType.Void;
                                }
                            }

                            if (blnRetValue == false)
                            {
                                break;
                            }

                            // A non-zero result from DoPay is a failure. A Reversal request is
                            // switched to Void and retried without asking; any other failure asks
                            // the user, and Yes retries.
                            while (binterface.DoPay(ref requestData, ref responseData, ref strOutMsg) != 0)
                            {
                                if (requestData.transType == TransType.Reversal)
                                {
                                    requestData.transType = TransType.Void;//撤销
                                }
                                else if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0202, strOutMsg)))
                                {
                                    // The user declined to retry, so the payment is abandoned and
                                    // isSubsequent is cleared.
                                    isSubsequent = false;
                                    blnRetValue = false;
                                    break;
                                }
                            }
                            break;//消费类型的款只能有一个
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                blnRetValue = false;
                strOutMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0203, ex.Message);
            }

            return blnRetValue;
        }

        /// <summary>
        /// Records the completed card transaction from responseData as a
        /// GatheringVouchBankPosDetail row inside the transaction. It picks the detail row the same
        /// way DoAllinPay does: the first card-type row with a non-zero amount. A missing detail id
        /// ends the loop and still returns true. A missing gathering voucher id or settle id skips
        /// the insert, and the method also returns true.
        /// </summary>
        private bool WriteAllinPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, TongLianPayRequestData requestData, TongLianPayResponseData responseData, ref string strOutMsg)
        {
            bool blnRetValue = true;
            UFIDA.Retail.BankPosInterface.TongLianPay binterface = new UFIDA.Retail.BankPosInterface.TongLianPay();
            try
            {
                DataRow drHeader = objBillData.Tables["Main"].Rows[0];
                DataRow drMasterPart = objMainData.Rows[0];
                foreach (DataRow drBody in objBillData.Tables["Detail"].Rows)
                {
                    int intPayType = Tools.GetIntColumnValue(drBody["fintPayType"]);
                    if (intPayType == (int)ReceiptPayType.POSCardCredit
                        || intPayType == (int)ReceiptPayType.POSCardDebit
                        || intPayType == (int)ReceiptPayType.OtherCredit
                        || intPayType == (int)ReceiptPayType.OtherDebit)
                    {
                        decimal money = Convert.ToDecimal(drBody["flotMoney"]);
                        if (money != 0M)
                        {
                            string fchrGatheringVouchDetailID = Tools.GetStringColumnValue(drBody["fchrGatheringVouchDetailID"]);
                            // The row must have a gathering voucher detail id, which becomes the
                            // key of the inserted record.
                            if (!blnRetValue || string.IsNullOrEmpty(fchrGatheringVouchDetailID))
                            {
                                break;
                            }
                            try
                            {
                                string fchrGatheringVouchID = Tools.GetStringColumnValue(drHeader["fchrGatheringVouchID"]);
                                string fchrSettleID = Tools.GetStringColumnValue(drBody["fchrSettleID"]);
                                if (!string.IsNullOrEmpty(fchrGatheringVouchID) && !string.IsNullOrEmpty(fchrSettleID))
                                {
                                    string sql = string.Format(@"INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, 
                                                                                                         fchrGatheringVouchID, 
                                                                                                         fchrSettleID, 
                                                                                                         fchrTradeDate, 
                                                                                                         fchrBankName, 
                                                                                                         fchrCreditCode, 
                                                                                                         fchrVoucherCode, 
                                                                                                         fchrReferenceCode, 
                                                                                                         fchrTradeMoney,
                                                                                                         ftinType)
                                                                               VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})",
                   EscapeSqlValue(fchrGatheringVouchDetailID),
                   EscapeSqlValue(Tools.GetStringColumnValue(drHeader["fchrGatheringVouchID"])),
                   EscapeSqlValue(Tools.GetStringColumnValue(drBody["fchrSettleID"])),
                   EscapeSqlValue(responseData.TransDate),//交易流水中包含交易日期 
                   EscapeSqlValue(responseData.bankName),
                   EscapeSqlValue(responseData.CardNumber),
                   EscapeSqlValue(responseData.OldTraceNumber),
                   EscapeSqlValue(responseData.HostSerialNumber),
                   EscapeSqlValue(responseData.amount),
                   (int)GatherVoucherBankPosDetailType.normal);
                                    // The trace and host serial numbers are stored as voucher and
                                    // reference codes, where a later refund in DoAllinPay looks
                                    // them up.
                                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);

                                }
                            }
                            catch (Exception e)
                            {
                                // An insert failure returns false and is logged, but strOutMsg is
                                // left unchanged; only the outer catch sets a message.
                                blnRetValue = false;
                                Logger.WriteLine("通联记录:" + e.ToString());
                            }
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                blnRetValue = false;
                strOutMsg = string.Format("记录通联刷卡记录出现异常:{0}", ex.Message);
            }

            return blnRetValue;
        }
        private bool UndoAllinPay(TongLianPayRequestData requestData, TongLianPayResponseData responseData, ref string message)
        {
            // Voids the card transaction described by requestData. It returns true once DoPay
            // succeeds, and false only if the user declines a retry.
            bool retValue = true;
            UFIDA.Retail.BankPosInterface.TongLianPay binterface = new UFIDA.Retail.BankPosInterface.TongLianPay();
            // Void is forced before the first attempt, whatever type the request had before.
            requestData.transType = TransType.Void; //撤销
            while (binterface.DoPay(ref requestData, ref responseData, ref message) != 0)
            {
                // When the request's transType is Reversal after a failed attempt, it is switched
                // back to Void and retried without asking the user.
                if (requestData.transType == TransType.Reversal)
                {
                    requestData.transType = TransType.Void; //撤销
                }
                else if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0198, message)))
                {
                    retValue = false;
                    break;
                }
            }
            return retValue;
        }

        /// <summary>
        /// 转义SQL文本中的单引号
        /// </summary>
        private static string EscapeSqlValue(object value)
        {
            // A null value becomes an empty string. Anything else is converted with ToString, and
            // each single quote is doubled, so a'b becomes a''b. The enclosing quotes are not
            // added here.
            if (value == null)
            {
                return "";
            }
            return value.ToString().Replace("'", "''");
        }

    }
}
