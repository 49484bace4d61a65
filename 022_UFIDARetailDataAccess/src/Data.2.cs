/*
 * Saves one document held in a DataSet by following an XML template chosen through the DataSet's
 * TemplateID property. The "Main" table's first row is the header, and "Detail" and serial-number
 * tables are optional. Template attributes name the database tables and keys. The header is
 * inserted when its key is empty and updated otherwise, then details, serial numbers and card or
 * token rows are written, all in one transaction. For "C10" vouchers, serial-number and
 * change-number status is also pushed to online operators. Failures roll back and report through
 * ErrDesc; success commits only a transaction begun here and returns key and number in OutXML.
 */
using System;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using System.Threading;
using UFIDA.Retail.Utility;
using System.IO;
using System.Text;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using System.Collections.Generic;

namespace UFIDA.Retail.DataAccess
{
	/// <summary>
	/// 数据操作类，提供数据包解析，数据存储，数据返回等多种服务。
	/// </summary>
	public partial class Data
	{
        /// <summary>
        /// UserInfo must be well-formed XML. OutXML is first read as a marker: "退款单" or "收款单" pick
        /// a fixed number, and any other value means a number is generated. It is overwritten with
        /// a "&lt;Data&gt;…&lt;/Data&gt;" fragment only on full success. ErrDesc must arrive as an
        /// empty string, because every stage detects failure by comparing it with "". A null or
        /// pre-filled value therefore makes the method roll back at the first such check.
        /// </summary>
        private void SaveReceipt(string UserInfo, DataSet InDataSet, ref string OutXML, ref string ErrDesc)
        {
            XmlDocument tmpDoc = new XmlDocument();
            tmpDoc.XmlResolver = null;
            // Lower-case receiptNo keeps the caller's marker and later the generated number.
            // Upper-case ReceiptNo is the number written to the row and echoed in OutXML. Keep the
            // two apart when editing.
            string receiptNo = OutXML;

            //随机延迟
            Random random = new Random(DateTime.Now.Millisecond);
            // Each call sleeps between 100 and 999 ms, since Next's upper bound is exclusive. The
            // generator is seeded with the current millisecond, so calls starting in the same
            // millisecond wait the same time.
            int millisecond = random.Next(100, 1000);
            System.Threading.Thread.Sleep(millisecond);

            // Parsing UserInfo throws XmlException on malformed input before any connection is
            // opened. XmlResolver is null, so no external entities or DTDs are fetched while
            // loading.
            tmpDoc.LoadXml(UserInfo);

            string operatorID = SysPara.GetSysPara("操作员ID").ToString();
            string operatorName = SysPara.GetSysPara("操作员名称").ToString();

            // "SysConn" backs this method's own connection and transaction. Several lookups below
            // use SysPara.ConnectionString instead and run on their own connection, outside this
            // transaction.
            string ConnectString = SysPara.GetSysPara("SysConn").ToString();

            SqlConnection Conn = null;
            try
            {
                // Only SqlException is caught here. ErrDesc gets its message and the method
                // returns before any transaction exists, so nothing needs rolling back.
                Conn = new SqlConnection(ConnectString);
                SqlAccess.Open(Conn);
            }
            catch (SqlException e)
            {
                ErrDesc = e.Message;
                return;
            }

            IDbTransaction Transaction = null;
            // When the instance already holds a Transaction, this call joins it and never commits
            // it (see the commit guard near the end), though rollbacks on failure still run on it.
            // Otherwise a new transaction is begun on Conn and committed here.
            if (this.Transaction == null)
            {
                Transaction = SqlAccess.BeginTransaction(Conn);
            }
            else
            {
                Transaction = this.Transaction;
            }

            // TemplateID must be set in the DataSet's ExtendedProperties, because a missing key
            // yields null and ToString throws before anything is saved. It also selects the
            // template file and several template-specific branches, which are compared
            // case-insensitively through ToUpper.
            string TemplateID = InDataSet.ExtendedProperties["TemplateID"].ToString();


            XmlDocument ResultDoc = new XmlDocument();

            // The template is read from DataPath + "\XML\DataSource\" + TemplateID + ".xml". For
            // TemplateID "SAVE_RETAILREPORT" that is
            // <DataPath>\XML\DataSource\SAVE_RETAILREPORT.xml.
            ResultDoc = UFIDA.Retail.Common.Tools.LoadXml(SysPara.GetSysPara("DataPath") + @"\XML\DataSource\" + TemplateID + ".xml", true);
            // The header is always row 0 of "Main". Code below reads Rows[0] directly, so this
            // table must exist and hold at least one row.
            DataTable MainTable = InDataSet.Tables["Main"];

            string DetailTableName = "";
            string MainTableName = "";
            string SNTableName = "";

            string MainPrimaryKey = "";
            string DetailPrimaryKey = "";
            string MainPrimaryField = "";
            string DetailPrimaryField = "";
            string DetailForeignKey = "";
            string DetailForeignField = "";

            // These five names come from ApplicationConstraints and act only as defaults. The
            // SerialNo template element may override the first four, and each override applies
            // only when its attribute is non-empty.
            string SNPrimaryKeyField = UFIDA.Retail.Common.ApplicationConstraints.SNIDNAME;
            string MainForignField = UFIDA.Retail.Common.ApplicationConstraints.SNRECEIPTIDNAME;
            string DetailForignField = UFIDA.Retail.Common.ApplicationConstraints.SNRECEIPTDETAILIDNAME;
            string FieldName = UFIDA.Retail.Common.ApplicationConstraints.SETIALNONAME;
            string ErrorDetailField = UFIDA.Retail.Common.ApplicationConstraints.SETILALNOERROR;

            string ReceiptNoField = "";
            string ReceiptNoRule = "";
            string ReceiptNo = "";
            string DateTimeField = "";

            string UpdateReceiptNoFlag = "";

            // GetAttribute returns an empty string for an absent attribute. A template lacking
            // both MainTable and DetailTable therefore reaches the RES_STR_INFO_0020 error below,
            // and one lacking MainPrimaryField reaches RES_STR_INFO_0021. MainPrimaryKey names the
            // column in the DataSet, while MainPrimaryField names the column used in the UPDATE's
            // WHERE clause.
            MainTableName = ResultDoc.DocumentElement.GetAttribute("MainTable");
            DetailTableName = ResultDoc.DocumentElement.GetAttribute("DetailTable");

            MainPrimaryKey = ResultDoc.DocumentElement.GetAttribute("MainPrimaryKey");
            DetailPrimaryKey = ResultDoc.DocumentElement.GetAttribute("DetailPrimaryKey");
            MainPrimaryField = ResultDoc.DocumentElement.GetAttribute("MainPrimaryField");
            DetailPrimaryField = ResultDoc.DocumentElement.GetAttribute("DetailPrimaryField");

            DetailForeignKey = ResultDoc.DocumentElement.GetAttribute("DetailForeignKey");
            DetailForeignField = ResultDoc.DocumentElement.GetAttribute("DetailForeignField");

            // A value of "1" skips both the receipt-number uniqueness loop and the AfterSave step
            // at the end.
            UpdateReceiptNoFlag = ResultDoc.DocumentElement.GetAttribute("UpdateReceiptNo");

            // Either element may be absent. With no ReceiptNo element no number is generated. With
            // no SerialNo element, serial checking, serial saving and card or token saving are all
            // disabled.
            XmlElement SaveReceiptNo = (XmlElement)(ResultDoc.DocumentElement.SelectSingleNode("ReceiptNo"));
            XmlElement SaveSerialNo = (XmlElement)(ResultDoc.DocumentElement.SelectSingleNode("SerialNo"));

            //此处添加储值卡判断
            bool isGiftCardAppTrue = true;
            //退出销售和储值卡售卡，是否产生零用金开关
            if (MainTable.Columns.Contains("fchrVouchType") && MainTable.Columns.Contains("fchrRSTypeID") && MainTable.Rows[0]["fchrVouchType"].ToString() == "C10")
            {
                // The flag is read from ReceiveSendType.fbitGiftTokenAsSale only for a "C10"
                // header that has both fchrVouchType and fchrRSTypeID. With no matching row it
                // stays true, and it later gates the serial-number status push. fchrRSTypeID must
                // hold a GUID or the Guid constructor throws, and the query embeds the parsed
                // Guid's canonical text.
                Guid fchrRSTypeID = new Guid(UFIDA.Retail.Common.Tools.GetStringColumnValue(MainTable.Rows[0]["fchrRSTypeID"]));
                string getFbitGiftTokenAsSale = string.Format("select fbitGiftTokenAsSale from ReceiveSendType where fchrRSTypeID='{0}'", fchrRSTypeID);
                DataTable dtGetFbitGiftTokenAsSale = SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, getFbitGiftTokenAsSale);
                if (dtGetFbitGiftTokenAsSale != null && dtGetFbitGiftTokenAsSale.Rows.Count > 0)
                {
                    isGiftCardAppTrue = UFIDA.Retail.Common.Tools.GetBoolColumnValue(dtGetFbitGiftTokenAsSale.Rows[0]["fbitGiftTokenAsSale"]);
                }
            }
            if (SaveSerialNo != null)
            {
                // SNTableName has no default; without a TableName attribute it stays empty when
                // passed to SaveSerialTable.
                SNTableName = SaveSerialNo.GetAttribute("TableName");
                if (!string.IsNullOrEmpty(SaveSerialNo.GetAttribute("SNPrimaryKeyField")))
                    SNPrimaryKeyField = SaveSerialNo.GetAttribute("SNPrimaryKeyField");
                if (!string.IsNullOrEmpty(SaveSerialNo.GetAttribute("MainForignField")))
                    MainForignField = SaveSerialNo.GetAttribute("MainForignField");
                if (!string.IsNullOrEmpty(SaveSerialNo.GetAttribute("DetailForignField")))
                    DetailForignField = SaveSerialNo.GetAttribute("DetailForignField");
                if (!string.IsNullOrEmpty(SaveSerialNo.GetAttribute("FieldName")))
                    FieldName = SaveSerialNo.GetAttribute("FieldName");
                bool isExceptReservationSale = true; //是否是预定单销售(预定单销售时,在零售报表界面保存时不用校验)
                // For SAVE_RETAILREPORT and SAVE_RETAILVOUCH_MODIFY, the serial check is skipped
                // when the header record already exists in a qualifying state. With an empty key,
                // as for a new record, no query runs and the check stays on.
                if ((TemplateID.ToUpper() == "SAVE_RETAILREPORT" || TemplateID.ToUpper() == "SAVE_RETAILVOUCH_MODIFY"))
                {
                    string id = UFIDA.Retail.Common.Tools.GetStringColumnValue(MainTable.Rows[0][MainPrimaryKey]);
                    if (!string.IsNullOrEmpty(id))
                    {
                        // Doubling single quotes keeps the key inside its SQL string literal, so
                        // O'Neil becomes O''Neil.
                        string safeId = id.Replace("'", "''");
                        string sql = string.Empty;
                        if ("RETAILREPORT".Equals(MainTableName.ToUpper()))
                        {
                            // AND binds tighter than OR, so this matches RetailVouch rows either
                            // with source 1 and state 0, or with state 1 and presell style 1
                            // whatever their source. The table queried is RetailVouch even though
                            // the template's main table is RetailReport.
                            sql = string.Format(@"SELECT 1 FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}' AND ((ISNULL(ftinSource,0) = 1 AND (ISNULL(ftinState,0) = 0) OR (ISNULL(ftinState,0)=1 AND ISNULL(fintPresellStyle,0)=1)))", safeId);
                        }
                        else
                        {
                            // Other main tables use the template's own table and key column, and
                            // only source 1 with state 0 matches. WITH(NOLOCK) reads without
                            // waiting on locks, on a connection outside this transaction.
                            sql = string.Format(@"SELECT 1 FROM {0} WITH(NOLOCK) WHERE {1}='{2}' AND ISNULL(ftinSource,0) = 1 AND ISNULL(ftinState,0) = 0", MainTableName, MainPrimaryKey, safeId);
                        }
                        object obj = UFIDA.Retail.Utility.SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, sql);
                        // Any scalar other than "1", including null when no row matches, leaves
                        // the serial check on.
                        if (obj != null && obj != DBNull.Value && obj.ToString() == "1")
                        {
                            isExceptReservationSale = false;
                        }
                    }
                }
                // The serial check runs only when three things hold: the IsSerialNO setting is on,
                // the template name does not start with "TEMP", and the record was not matched
                // above. A template such as "TEMPSAVE_OTHEROUT" therefore never runs it.
                if (Common.SysPara.GetBoolean("IsSerialNO") && !TemplateID.ToUpper().StartsWith("TEMP") && isExceptReservationSale)
                {

                    bool blnCheck = false;
                    XmlNode tmpXMLNode = SaveSerialNo.SelectSingleNode("NotCheckSNCondition");
                    if (tmpXMLNode != null)
                    {
                        // A NotCheckSNCondition child that evaluates true through
                        // XmlConditionParser turns the check off. With no such child, the check
                        // runs.
                        blnCheck = Tools.XmlConditionParser(tmpXMLNode);
                    }
                    if (!blnCheck)
                    {
                        // CheckSerialNo fills ErrDesc itself, and a false result rolls back before
                        // the header is written.
                        if (!CheckSerialNo(InDataSet, DetailPrimaryKey, ref ErrDesc))//零售报表未保存单据
                        {
                            Transaction.Rollback();
                            return;
                        }
                    }
                }
            }
            // tmpTime defaults to now and is reused by the uniqueness loop near the end, so
            // regenerated numbers use the same date as the first one.
            DateTime tmpTime = DateTime.Now;
            if (SaveReceiptNo != null)
            {
                // Numbering needs both Field and Rule attributes to be present. The column written
                // is taken from NodeName and the date column from DateTimeNodeName. Without these,
                // ReceiptNoField stays empty and no number is produced or checked.
                if (SaveReceiptNo.HasAttribute("Field") && SaveReceiptNo.HasAttribute("Rule"))
                {
                    ReceiptNoField = SaveReceiptNo.GetAttribute("NodeName");
                    ReceiptNoRule = SaveReceiptNo.GetAttribute("Rule");
                    DateTimeField = SaveReceiptNo.GetAttribute("DateTimeNodeName");
                    string tmpDateTime = GetKeyValue(DateTimeField, MainTable, 0);
                    // An empty date value falls back to the current time. A non-empty value must
                    // parse with DateTime.Parse under the current culture.
                    tmpTime = tmpDateTime == "" ? DateTime.Now : DateTime.Parse(tmpDateTime);
                    try
                    {
                        // The two markers give the fixed numbers "TK" and "SK" and leave receiptNo
                        // holding the marker, which later exempts them from the uniqueness loop.
                        // Any other value gets a number from the rule, stored in both variables.
                        if (receiptNo.Equals("退款单"))
                            ReceiptNo = "TK";
                        else if (receiptNo.Equals("收款单"))
                            ReceiptNo = "SK";
                        else
                        {
                            ReceiptNo = DataAccess.ReceiptNoRule.SetNewReceiptNo(ReceiptNoRule, tmpTime, ref ErrDesc);
                            receiptNo = ReceiptNo;
                        }
                    }
                    catch (Exception e)
                    {
                        ErrDesc = e.Message;
                        Transaction.Rollback();
                        return;
                    }

                    //如果ErrDesc不为空，表示取单据编号时出错，这时Rollback并返回
                    if (ErrDesc != "")
                    {
                        Transaction.Rollback();
                        return;
                    }
                }
            }

            // Only one of the two table names is needed, so a detail-only template still passes
            // here.
            if (MainTableName == "" && DetailTableName == "")
            {
                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0020;
                Transaction.Rollback();
                return;
            }
            // Without MainPrimaryField no UPDATE could target the row, so it is required even when
            // the header will be inserted.
            if (MainPrimaryField == "")
            {
                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0021;
                Transaction.Rollback();
                return;
            }

            //Main UUID
            //UUID 为空时表示插入
            string UUID = GetKeyValue(MainPrimaryKey, MainTable, 0);
            // Action 0 means insert and 1 means update. An empty or null key in the header marks a
            // new record; GetNewGUID is called with the transaction and its result becomes the
            // key.
            int Action = 0;
            if ((UUID == "") || (UUID == null))
            {
                UUID = GetNewGUID(Transaction);
                Action = 0;
            }
            else
            {
                // On update, the number already on the header row replaces the one generated
                // above, so an existing record keeps and reports its own number.
                Action = 1;
                if (ReceiptNoField != "")
                {
                    //如果后面插入单据号时替换不修改单据号时，要修改此代码
                    ReceiptNo = GetKeyValue(ReceiptNoField, MainTable, 0);
                }
            }
            // The variable is reused for the BeforeSave element. It is null when the template has
            // none, and BeforeSave receives it as is.
            SaveReceiptNo = (XmlElement)(ResultDoc.DocumentElement.SelectSingleNode("BeforeSave"));
            try
            {
                // BeforeSave sees the final key and Action, so it can act differently for insert
                // and update. Both exceptions and a non-empty ErrDesc roll back.
                BeforeSave(Transaction, SaveReceiptNo, MainTable, ref ErrDesc, UUID, Action);
            }
            catch (Exception e)
            {
                ErrDesc = e.Message;
                Transaction.Rollback();
                return;
            }
            if (ErrDesc != "")
            {
                Transaction.Rollback();
                return;
            }

            XmlElement SaveHead = (XmlElement)(ResultDoc.DocumentElement.SelectSingleNode("Head"));
            // The Head element lists the header columns to save. MakeDataSql writes the statement
            // head for MainTableName into strSql.
            DataTable SaveFieldInfo = GetSaveFieldInfo(SaveHead);

            string strSql = "";

            MakeDataSql(SaveFieldInfo, ref strSql, MainTableName);

            string strUpdateSql = "Update " + MainTableName + " Set ";
            string strSqlSub = "";
            if (Action == 0)
            {
                // For an insert, the head from MakeDataSql is followed by a parenthesised value
                // list. It is built from the header row, the key, and the generated number when
                // ReceiptNoField is set.
                strSqlSub = strSql + "(" + MakeInsertValueList(SaveFieldInfo, MainTable, MainPrimaryKey, UUID, ReceiptNoField, ReceiptNo) + ")";
            }
            else if (Action == 1)
            {
                string safeUUID = UUID.Replace("'", "''");
                // For an update, the SET list comes from the header row, restricted to the row
                // whose MainPrimaryField equals the quoted key.
                strSqlSub = strUpdateSql + MakeUpdateValueList(SaveFieldInfo, MainTable, MainPrimaryKey, UUID) + " Where " + MainPrimaryField + "='" + safeUUID + "'";
                // This batch runs only when MainTableName has a ftinCDXSStatus column, and then
                // switches that column from 0 to 1 for this row. EXEC takes the statement as a
                // string literal, so the key is quote-doubled twice. A key a'b becomes a''b, then
                // a''''b in EXEC's text, which SQL Server reads back as 'a''b' inside the inner
                // statement, meaning the value a'b.
                string Str = @" IF EXISTS(SELECT name FROM syscolumns WHERE id=OBJECT_ID('" + MainTableName + "') AND name='ftinCDXSStatus')" +
                   @"  EXEC ('UPDATE " + MainTableName + " SET ftinCDXSStatus=1 WHERE ftinCDXSStatus=0 AND " +
                    MainPrimaryField + @"=''" + safeUUID.Replace("'", "''") + @"''')  ";
                strSqlSub += Str;
            }
            // ExecCommandUpdate also receives Action, and reports failures through ErrDesc.
            if (strSqlSub != "") ExecCommandUpdate(Action, strSqlSub, Transaction, ref ErrDesc);
            if (ErrDesc != "")
            {
                Transaction.Rollback();
                return;
            }

            // Details are optional. SaveDetailTable links each detail row to the header by setting
            // DetailForeignKey/DetailForeignField to the header key.
            if (InDataSet.Tables["Detail"] != null)
            {

                try
                {
                    SaveDetailTable(InDataSet.Tables["Detail"], ResultDoc.DocumentElement, DetailTableName, Transaction, DetailForeignKey, DetailForeignField, UUID, DetailPrimaryKey, DetailPrimaryField, ref ErrDesc);
                }
                catch (Exception e)
                {
                    ErrDesc = e.Message;
                    Transaction.Rollback();
                    return;
                }
                if (ErrDesc != "")
                {
                    Transaction.Rollback();
                    return;
                }
            }
            string strGetNewIDUI = string.Empty;
            // Serial rows are written only when the DataSet carries the serial table, IsSerialNO
            // is on and the template has a SerialNo element. This does not depend on whether the
            // check above ran. The Detail table is passed along and may be null.
            if (InDataSet.Tables.Contains(ApplicationConstraints.SerialNoTableName) && Common.SysPara.GetBoolean("IsSerialNO") && SaveSerialNo != null)
            {
                try
                {
                    SaveSerialTable(Transaction, InDataSet.Tables["Detail"], InDataSet.Tables[ApplicationConstraints.SerialNoTableName], SNTableName, SNPrimaryKeyField, MainForignField, DetailForignField, FieldName, ErrorDetailField, UUID, ref ErrDesc);
                }
                catch (Exception e)
                {
                    ErrDesc = e.Message;
                    Transaction.Rollback();
                    return;
                }
                if (ErrDesc != "")
                {
                    Transaction.Rollback();
                    return;
                }
            }

            //新增储值卡表、新增赠品券表
            if (TemplateID.ToUpper() == "TEMPSAVE_OTHEROUT")
            {
                // Only the TEMPSAVE_OTHEROUT template saves stored-card and gift-token rows. Each
                // kind is gated by its own table and setting, and like the serial save, by the
                // SerialNo element. Both calls share strGetNewIDUI by reference, so the token save
                // starts from whatever the card save left there.
                if (InDataSet.Tables.Contains(ApplicationConstraints.SavingCardNOTableName) && Common.SysPara.GetBoolean("IsStoredCard") && SaveSerialNo != null)
                {
                    try
                    {
                        SaveStoredCardInfo(Transaction, InDataSet, UUID, ref strGetNewIDUI);
                    }
                    catch (Exception e)
                    {
                        ErrDesc = e.Message;
                        Transaction.Rollback();
                        return;
                    }
                    if (ErrDesc != "")
                    {
                        Transaction.Rollback();
                        return;
                    }
                }

                if (InDataSet.Tables.Contains(ApplicationConstraints.UnSerialGiftToKenNoTableName) && Common.SysPara.GetBoolean("IsGiftToken") && SaveSerialNo != null)
                {
                    try
                    {
                        SaveGiftToKenInfo(Transaction, InDataSet, UUID, ref strGetNewIDUI);
                    }
                    catch (Exception e)
                    {
                        ErrDesc = e.Message;
                        Transaction.Rollback();
                        return;
                    }
                    if (ErrDesc != "")
                    {
                        Transaction.Rollback();
                        return;
                    }
                }
            }

            // The header is re-read from the DataSet for the C10 serial-status work. An empty
            // header returns at once with OutXML unchanged.
            if (InDataSet.Tables.Contains("Main"))
            {
                MainTable = InDataSet.Tables["Main"];
                if (MainTable.Rows.Count == 0)
                {
                    return;
                }
                string msg = string.Empty;

                if (MainTable.Columns.Contains("fchrVouchType") && MainTable.Rows[0]["fchrVouchType"].ToString() == "C10")
                {
                    if (MainTable.Columns.Contains("fchrRSTypeID"))
                    {
                        // Status is pushed only when the gift-token flag read at the start is true
                        // and the DataSet has a serial table.
                        if (isGiftCardAppTrue && InDataSet.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                        {
                            // dtSN gathers serials of current lines and is later sent with
                            // SNOperationType.Del. dtSNDel gathers serials that were removed or
                            // edited away and is sent with SNOperationType.Add. Clone gives both
                            // the same schema.
                            DataTable dtSN = new DataTable();
                            dtSN.Columns.Add("fchrItemID", typeof(string));
                            dtSN.Columns.Add("fchrSN", typeof(string));
                            dtSN.Columns.Add("flotRate", typeof(string));
                            dtSN.Columns.Add("flotDiscount", typeof(string));
                            dtSN.Columns.Add("flotRealAmount", typeof(string));
                            dtSN.Columns.Add("fbitSN", typeof(string));
                            dtSN.Columns.Add("fchrReceiptDetailID", typeof(string));
                            dtSN.Columns.Add("fchrReceiptNO", typeof(string));
                            DataTable dtSNDel = dtSN.Clone();

                            List<DataRow> dMainNow = new List<DataRow>();

                            // Picks current detail lines that have an item id and a positive
                            // quantity, and whose item is flagged both serial-numbered and gift
                            // token in the item table. Each item id must be a GUID, and each line
                            // costs one query. Deleted rows are skipped because reading their
                            // current values throws.
                            foreach (DataRow r in InDataSet.Tables["Detail"].Rows)
                            {
                                if (r.RowState == DataRowState.Deleted)
                                    continue;
                                if (Tools.GetStringColumnValue(r["fchrItemID"]) == string.Empty || Tools.GetIntColumnValue(r["flotQuantity"]) <= 0)
                                    continue;
                                Guid fchrItemID = new Guid(Tools.GetStringColumnValue(r["fchrItemID"]));
                                string getItemSql = string.Format(@"select fbitSerialNo,fbitIsGiftToken from item where fbitSerialNo = 1 AND fbitIsGiftToken = 1 and fchrItemID='{0}'", fchrItemID);
                                DataTable dtItem = SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, getItemSql);
                                if (dtItem != null && dtItem.Rows.Count > 0)
                                {
                                    //找到包含序列号的单据行
                                    dMainNow.Add(r);
                                }
                            }

                            DataRow[] drmainNow = dMainNow.ToArray();
                            //dataSet其中一个table的deleted状态的的行代表修改前的值,modified和add状态的的行是代表修改后的值
                            DataTable tblModified = null;
                            DataTable tblDeleted = null;
                            // Copy keeps row states, and the copy is put in its own DataSet
                            // because HasChanges is a DataSet method. GetChanges returns new
                            // tables, so the RejectChanges calls below touch only those copies,
                            // never InDataSet.
                            DataTable tbl = InDataSet.Tables[ApplicationConstraints.SerialNoTableName].Copy();
                            DataSet ds = new DataSet();
                            ds.Tables.Add(tbl);
                            if (tbl.DataSet.HasChanges(DataRowState.Deleted))
                            {
                                // RejectChanges turns the deleted copies back into readable rows
                                // holding their original values.
                                tblDeleted = tbl.GetChanges(DataRowState.Deleted);
                                //将变更的表拒绝接受，这样删除行后，该行才会真正删除，否则执行表的其他操作时候会出现错误
                                tblDeleted.RejectChanges();
                            }
                            if (tbl.DataSet.HasChanges(DataRowState.Modified))
                            {
                                // After RejectChanges the modified copies hold their original
                                // values. A serial edited from A to B appears here as A, which is
                                // why these rows feed the removed list.
                                tblModified = tbl.GetChanges(DataRowState.Modified);
                                //将变更的表拒绝接受，修改某行后，该行实际时候，原先行的值还是修改前的值，拒绝接受这个表中所有修改后的行才是修改后的值，否则不是所期望的
                                tblModified.RejectChanges();
                            }
                            if (drmainNow != null)
                            {
                                for (int i = 0; i < drmainNow.Length; i++)
                                {
                                    // For a temporarily saved header (fbitTempSave true), every
                                    // current serial of the line goes to dtSN whatever its row
                                    // state. Otherwise only added and edited serials go to dtSN,
                                    // and deleted or pre-edit serials go to dtSNDel. A serial
                                    // belongs to a line when its fchrReceiptDetailID equals the
                                    // line's fchrinoutvouchdetailid.
                                    if (MainTable.Columns.Contains("fbitTempSave") && Tools.GetBoolColumnValue(MainTable.Rows[0]["fbitTempSave"]))
                                    {
                                        //防止一次修改多个商品的序列号情况，故要找到特定的序列号列表,所以用fchrReceiptDetailID='''+drmain[i]["fchrinoutvouchdetailid"]+'''
                                        DataRow[] drsn = InDataSet.Tables[ApplicationConstraints.SerialNoTableName].Select("fchrReceiptDetailID='" + drmainNow[i]["fchrinoutvouchdetailid"] + "'", string.Empty, DataViewRowState.CurrentRows);
                                        if (drsn != null)
                                        {
                                            if (drsn.Length > 0)
                                            {
                                                for (int j = 0; j < drsn.Length; j++)
                                                {
                                                    // Only the serial, item and detail id vary. Rate is
                                                    // fixed at 100, discount comes from flotQuotePrice,
                                                    // real amount is 0, fbitSN is "True" and the receipt
                                                    // number is empty. AcceptChanges marks each added
                                                    // row unchanged right away.
                                                    DataRow drSaleSN = dtSN.NewRow();

                                                    drSaleSN["fchrSN"] = drsn[j]["fchrSN"];
                                                    drSaleSN["fchrItemID"] = drmainNow[i]["fchrItemID"];
                                                    drSaleSN["flotRate"] = 100;
                                                    drSaleSN["flotDiscount"] = drmainNow[i]["flotQuotePrice"];
                                                    drSaleSN["flotRealAmount"] = 0;
                                                    drSaleSN["fbitSN"] = "True";
                                                    drSaleSN["fchrReceiptDetailID"] = drsn[j]["fchrReceiptDetailID"];
                                                    drSaleSN["fchrReceiptNO"] = "";
                                                    //line:临时销售单，暂存单，不用区分已修改或者已添加或者已删除，统一改成入库
                                                    dtSN.Rows.Add(drSaleSN);
                                                    dtSN.AcceptChanges();
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Added | ModifiedCurrent selects new serials and the
                                        // current values of edited ones, leaving out deleted
                                        // serial rows.
                                        DataRow[] drsnAdd = InDataSet.Tables[ApplicationConstraints.SerialNoTableName].Select("fchrReceiptDetailID='" + drmainNow[i]["fchrinoutvouchdetailid"] + "'", string.Empty, DataViewRowState.Added | DataViewRowState.ModifiedCurrent);
                                        if (drsnAdd != null)
                                        {
                                            if (drsnAdd.Length > 0)
                                            {
                                                for (int j = 0; j < drsnAdd.Length; j++)
                                                {
                                                    DataRow drSaleSN = dtSN.NewRow();

                                                    drSaleSN["fchrSN"] = drsnAdd[j]["fchrSN"];
                                                    drSaleSN["fchrItemID"] = drmainNow[i]["fchrItemID"];
                                                    drSaleSN["flotRate"] = 100;
                                                    drSaleSN["flotDiscount"] = drmainNow[i]["flotQuotePrice"];
                                                    drSaleSN["flotRealAmount"] = 0;
                                                    drSaleSN["fbitSN"] = "True";
                                                    drSaleSN["fchrReceiptDetailID"] = drsnAdd[j]["fchrReceiptDetailID"];
                                                    drSaleSN["fchrReceiptNO"] = "";
                                                    //日志中该行是一个Addded行，表示在货位2中增加序列号，则要改变其状态为出库
                                                    dtSN.Rows.Add(drSaleSN);
                                                    dtSN.AcceptChanges();
                                                }
                                            }
                                        }
                                        //必须要搞清楚Del(第一种方法)和Deleted(第二种方法)的差异，用个例比响亮，比如在某大卖场开单，商品被多件，但只有2件有序列号，此时选择的仓库货位默认为林和一号
                                        //然后修改仓库货位为其他货位VL0105，修改成功保存后，用第二种方法找不到有修改进来添加进来的序列号，所以状态没法真正从入库修改为未入库
                                        //当在修改仓库货位的时候，加载单据详细序列号情况，在序列号树上的所有序列号（也就是序列号表当中的序列号）中就会包含正在被修改序列号，所以此种情况必须用第一种方法来得到修改后的序列号
                                        //不仅如此，其他一些状态也相应会产生问题，比如由入库到出库状态，由出库到入库状态，由入库到调拨在途等等，主要原因在于临时单据和新单的处理方式



                                        //原先旧方式的写法:方法2:利用Deleted(log:采用DataViewRowState.Deleted来找)
                                        if (tblDeleted != null)
                                        {
                                            // Serials deleted from a line that still exists are
                                            // read from the restored copy and go to dtSNDel.
                                            drsnAdd = tblDeleted.Select("fchrReceiptDetailID='" + drmainNow[i]["fchrinoutvouchdetailid"] + "'");
                                            if (drsnAdd != null)
                                            {
                                                if (drsnAdd.Length > 0)
                                                {
                                                    for (int j = 0; j < drsnAdd.Length; j++)
                                                    {
                                                        DataRow drSaleSN = dtSNDel.NewRow();

                                                        drSaleSN["fchrSN"] = drsnAdd[j]["fchrSN"];
                                                        drSaleSN["fchrItemID"] = drmainNow[i]["fchrItemID"];
                                                        drSaleSN["flotRate"] = 100;
                                                        drSaleSN["flotDiscount"] = drmainNow[i]["flotQuotePrice"];
                                                        drSaleSN["flotRealAmount"] = 0;
                                                        drSaleSN["fbitSN"] = "True";
                                                        drSaleSN["fchrReceiptDetailID"] = drsnAdd[j]["fchrReceiptDetailID"];
                                                        drSaleSN["fchrReceiptNO"] = "";
                                                        //正常零售销售单日志中该行是一个Deleted行，表示在货位1中删除序列号，则要改变其状态为未入库
                                                        dtSNDel.Rows.Add(drSaleSN);
                                                        dtSNDel.AcceptChanges();
                                                    }
                                                }
                                            }
                                        }
                                        //方法2：利用ModifiedCurrent(log:采用DataViewRowState.Deleted来找)
                                        if (tblModified != null)
                                        {
                                            // Pre-edit values of edited serials go to dtSNDel. A
                                            // serial changed from A to B thus sends A with Add
                                            // and, from the earlier pass, B with Del.
                                            drsnAdd = tblModified.Select("fchrReceiptDetailID='" + drmainNow[i]["fchrinoutvouchdetailid"] + "'");
                                            if (drsnAdd != null)
                                            {
                                                if (drsnAdd.Length > 0)
                                                {
                                                    for (int j = 0; j < drsnAdd.Length; j++)
                                                    {
                                                        DataRow drSaleSN = dtSNDel.NewRow();

                                                        drSaleSN["fchrSN"] = drsnAdd[j]["fchrSN"];
                                                        drSaleSN["fchrItemID"] = drmainNow[i]["fchrItemID"];
                                                        drSaleSN["flotRate"] = 100;
                                                        drSaleSN["flotDiscount"] = drmainNow[i]["flotQuotePrice"];
                                                        drSaleSN["flotRealAmount"] = 0;
                                                        drSaleSN["fbitSN"] = "True";
                                                        drSaleSN["fchrReceiptDetailID"] = drsnAdd[j]["fchrReceiptDetailID"];
                                                        drSaleSN["fchrReceiptNO"] = "";
                                                        //正常零售销售单日志中该行是一个Deleted行，表示在货位1中删除序列，则要改变其状态为未入库
                                                        dtSNDel.Rows.Add(drSaleSN);
                                                        dtSNDel.AcceptChanges();
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            DataTable tblDel = null;
                            // The same copy-and-reject technique on the Detail table finds detail
                            // lines deleted in this edit.
                            DataTable tblData = InDataSet.Tables["Detail"].Copy();
                            DataSet ds1 = new DataSet();
                            ds1.Tables.Add(tblData);
                            if (tblData.DataSet.HasChanges(DataRowState.Deleted))
                            {
                                tblDel = tblData.GetChanges(DataRowState.Deleted);
                                //将变更的表拒绝接受，这样删除行后，该行才会真正删除，否则执行表的其他操作时候会出现错误
                                tblDel.RejectChanges();
                            }

                            // dMainNow is reused for deleted lines, which need the same item query
                            // so that their serials are released as well.
                            dMainNow.Clear();
                            if (tblDel != null)
                            {
                                foreach (DataRow r in tblDel.Rows)
                                {
                                    //在log当中的delete里面，找到被删除的商品，必须要目的模拟当中查询序列号
                                    if (Tools.GetStringColumnValue(r["fchrItemID"]) == string.Empty || Tools.GetIntColumnValue(r["flotQuantity"]) <= 0)
                                        continue;
                                    Guid fchrItemID = new Guid(Tools.GetStringColumnValue(r["fchrItemID"]));
                                    string getItemSql = string.Format(@"select fbitSerialNo,fbitIsGiftToken from item where fbitSerialNo = 1 AND fbitIsGiftToken = 1 and fchrItemID='{0}'", fchrItemID);
                                    DataTable dtItem = SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, getItemSql);
                                    if (dtItem != null && dtItem.Rows.Count > 0)
                                    {
                                        //找到包含序列号的单据行
                                        dMainNow.Add(r);
                                    }
                                }
                            }
                            drmainNow = dMainNow.ToArray();


                            if (drmainNow != null)
                            {
                                for (int i = 0; i < drmainNow.Length; i++)
                                {
                                    // Serials of a deleted line are looked up only among the
                                    // deleted serial rows and also go to dtSNDel. If the serial
                                    // table has no deleted rows, nothing is collected for deleted
                                    // lines.
                                    if (tblDeleted != null)
                                    {
                                        //删除行时，dataset变更表的此行序列号变成Deleted状态，用fchrReceiptDetailID='''+drmain[i]["fchrinoutvouchdetailid"]+'''找到删除序列号
                                        DataRow[] drsnDel = tblDeleted.Select("fchrReceiptDetailID='" + drmainNow[i]["fchrinoutvouchdetailid"] + "'");
                                        if (drsnDel != null)
                                        {
                                            if (drsnDel.Length > 0)
                                            {
                                                for (int j = 0; j < drsnDel.Length; j++)
                                                {
                                                    DataRow drSaleSN = dtSNDel.NewRow();

                                                    drSaleSN["fchrSN"] = drsnDel[j]["fchrSN"];
                                                    drSaleSN["fchrItemID"] = drmainNow[i]["fchrItemID"];
                                                    drSaleSN["flotRate"] = 100;
                                                    drSaleSN["flotDiscount"] = drmainNow[i]["flotQuotePrice"];
                                                    drSaleSN["flotRealAmount"] = 0;
                                                    drSaleSN["fbitSN"] = "True";
                                                    drSaleSN["fchrReceiptDetailID"] = drsnDel[j]["fchrReceiptDetailID"];
                                                    drSaleSN["fchrReceiptNO"] = "";
                                                    //删除行要改变序列号状态为未入库
                                                    dtSNDel.Rows.Add(drSaleSN);
                                                    dtSNDel.AcceptChanges();
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            // The status push is skipped for TEMPSAVE_OTHEROUT. Online, dtSN is
                            // sent with Del and dtSNDel with Add, stamped with AccountId, StoreId
                            // and the current time. An empty table is not sent, and a non-empty
                            // msg rolls back.
                            if (TemplateID.ToUpper() != "TEMPSAVE_OTHEROUT")
                            {
                                if (UFIDA.Retail.Business.Common.BusinessHelper.IsConnecttion())
                                {
                                    msg = string.Empty;

                                    if (dtSN != null && dtSN.Rows.Count > 0)
                                    {
                                        //更新序列号销售售出信息表和售出缓存表并添加相应单据（按商品对应的序列号集合）			
                                        SNOnlineOperator.SetSNStatus(SNOperationType.Del, UFIDA.Retail.Common.Tools.GetStringSysPara("AccountId"), UFIDA.Retail.Common.Tools.GetStringSysPara("StoreId"), DateTime.Now, dtSN, ref msg, null);
                                        if (msg != string.Empty)
                                        {
                                            ErrDesc = msg;
                                            Transaction.Rollback();
                                            return;
                                        }
                                    }
                                    if (dtSNDel != null && dtSNDel.Rows.Count > 0)
                                    {
                                        //更新序列号销售售出信息表和售出缓存表并添加相应单据（按商品对应的序列号集合）			
                                        SNOnlineOperator.SetSNStatus(SNOperationType.Add, UFIDA.Retail.Common.Tools.GetStringSysPara("AccountId"), UFIDA.Retail.Common.Tools.GetStringSysPara("StoreId"), DateTime.Now, dtSNDel, ref msg, null);
                                        if (msg != string.Empty)
                                        {
                                            ErrDesc = msg;
                                            Transaction.Rollback();
                                            return;
                                        }
                                    }
                                }
                                else if (InDataSet.Tables.Contains("Detail"))
                                {
                                    //离线销售的时候，联网后更改来单的相关单据的fintOffLine的状态:提单是1，待审是2，已审核是3，已记账是4
                                    DataTable tblDetail = InDataSet.Tables["Detail"];
                                    // Offline, no status is pushed. Instead, the voucher owning
                                    // the first detail row gets ftinOffLine=2 inside this
                                    // transaction, and that row's fchrinoutvouchdetailid must be a
                                    // GUID. An empty Detail table returns at once.
                                    if (tblDetail.Rows.Count == 0)
                                    {
                                        return;
                                    }
                                    Guid detailID = new Guid(Tools.GetStringColumnValue(tblDetail.Rows[0]["fchrinoutvouchdetailid"]));
                                    string sql = string.Format(@"update InoutVouch set ftinOffLine=2  where fchrInOutVouchID=(select top 1 fchrInOutVouchID from InOutVouchDetail where fchrInOutVouchDetailID='{0}') ", detailID);
                                    UFIDA.Retail.Utility.SqlAccess.ExecuteCommands(Transaction, UFIDA.Retail.Common.SysPara.ConnectionString, sql);
                                }
                            }
                        }
                    }
                }
            }
            // Change numbers are synced unless the DataSet sets notUpdateChangeNo to true. For C10
            // headers this runs regardless of the gift-token flag or the serial table.
            if (InDataSet.ExtendedProperties["notUpdateChangeNo"] == null || !Tools.GetBoolColumnValue(InDataSet.ExtendedProperties["notUpdateChangeNo"]))
            {
                if (InDataSet.Tables.Contains("Main"))
                {
                    MainTable = InDataSet.Tables["Main"];
                    if (MainTable.Rows.Count == 0)
                    {
                        return;
                    }
                    string msg = string.Empty;

                    if (MainTable.Columns.Contains("fchrVouchType") && MainTable.Rows[0]["fchrVouchType"].ToString() == "C10")
                    {
                        if (MainTable.Columns.Contains("fchrRSTypeID"))
                        {
                            DataTable dtAddChangeNo = new DataTable();
                            dtAddChangeNo.Columns.Add("fchrGroupID", typeof(string));
                            dtAddChangeNo.Columns.Add("fchrChangeNo", typeof(string));
                            DataTable dtDelChangeNo = dtAddChangeNo.Clone();
                            // Current detail rows with a non-empty fchrChangeNo go to
                            // dtAddChangeNo with their group. Rows deleted in this edit go to
                            // dtDelChangeNo through the same copy-and-reject technique. Detail
                            // must exist and carry fchrChangeNo and fchrGroupID.
                            foreach (DataRow r in InDataSet.Tables["Detail"].Rows)
                            {
                                if (r.RowState == DataRowState.Deleted)
                                    continue;
                                if (Tools.GetStringColumnValue(r["fchrChangeNo"]) != string.Empty)
                                {
                                    DataRow dr = dtAddChangeNo.NewRow();
                                    dr["fchrGroupID"] = Tools.GetStringColumnValue(r["fchrGroupID"]);
                                    dr["fchrChangeNo"] = Tools.GetStringColumnValue(r["fchrChangeNo"]);
                                    dtAddChangeNo.Rows.Add(dr);
                                }

                            }
                            DataTable tblDel = null;
                            DataTable tblData = InDataSet.Tables["Detail"].Copy();
                            DataSet ds1 = new DataSet();
                            ds1.Tables.Add(tblData);
                            if (tblData.DataSet.HasChanges(DataRowState.Deleted))
                            {
                                tblDel = tblData.GetChanges(DataRowState.Deleted);
                                //将变更的表拒绝接受，这样删除行后，该行才会真正删除，否则执行表的其他操作时候会出现错误
                                tblDel.RejectChanges();
                            }
                            if (tblDel != null)
                            {
                                foreach (DataRow r in tblDel.Rows)
                                {
                                    if (Tools.GetStringColumnValue(r["fchrChangeNo"]) != string.Empty)
                                    {
                                        DataRow dr = dtDelChangeNo.NewRow();
                                        dr["fchrGroupID"] = Tools.GetStringColumnValue(r["fchrGroupID"]);
                                        dr["fchrChangeNo"] = Tools.GetStringColumnValue(r["fchrChangeNo"]);
                                        dtDelChangeNo.Rows.Add(dr);
                                    }

                                }
                            }
                            string fchrInoutVouchID = Tools.GetStringColumnValue(MainTable.Rows[0]["fchrInoutVouchID"]);
                            // fdtmDate must convert to a date because it becomes the business
                            // date. At this point ReceiptNo is still the plain number, not yet
                            // formatted for output.
                            DateTime businessDate = Convert.ToDateTime(Tools.GetStringColumnValue(MainTable.Rows[0]["fdtmDate"]));
                            string inoutVouchCode = Tools.GetStringColumnValue(MainTable.Rows[0]["fchrCode"]);
                            if ((dtAddChangeNo != null && dtAddChangeNo.Rows.Count > 0) || (dtDelChangeNo != null && dtDelChangeNo.Rows.Count > 0))
                            {
                                // Online, current change numbers go with Del and removed ones with
                                // Add, each call carrying the store id, header key and receipt
                                // number; any msg rolls back. Offline, unlike the serial branch,
                                // the save fails with RES_STR_INFO_0041 whenever change numbers
                                // need syncing.
                                if (UFIDA.Retail.Business.Common.BusinessHelper.IsConnecttion())
                                {
                                    msg = string.Empty;
                                    if (dtAddChangeNo != null && dtAddChangeNo.Rows.Count > 0)
                                    {
                                        //更新商品变更信息表并添加相应单据			
                                        UFIDA.Retail.Business.Common.ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.Del, businessDate, SysPara.GetString("StoreId"), UUID, ReceiptNo, dtAddChangeNo, ref msg);
                                        if (msg != string.Empty)
                                        {
                                            ErrDesc = msg;
                                            Transaction.Rollback();
                                            return;
                                        }
                                    }
                                    if (dtDelChangeNo != null && dtDelChangeNo.Rows.Count > 0)
                                    {
                                        //更新商品变更信息表并添加相应单据			
                                        UFIDA.Retail.Business.Common.ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.Add, businessDate,SysPara.GetString("StoreId"), UUID, ReceiptNo, dtDelChangeNo, ref msg);
                                        if (msg != string.Empty)
                                        {
                                            ErrDesc = msg;
                                            Transaction.Rollback();
                                            return;
                                        }
                                    }
                                }
                                else
                                {
                                    ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0041;
                                    Transaction.Rollback();
                                    return;
                                }
                            }
                        }

                    }
                }
            }
            // The variable now holds the AfterSave element.
            SaveReceiptNo = (XmlElement)(ResultDoc.DocumentElement.SelectSingleNode("AfterSave"));
            //如果“更新单据编号”属性的值是1，就表示存储过程全部很这方法完成了。这时就跳过不执行后续的方法了。
            try
            {
                if (UpdateReceiptNoFlag != "1")
                {
                    if (ReceiptNoField != null && ReceiptNoField.Length > 0)
                    {
                        // Uniqueness loop with i running from 0 to 10. Each pass checks the
                        // number, and on failure draws a new one inside the transaction and writes
                        // it to the row. A number accepted at once breaks at i=0. After ten
                        // redraws, the eleventh failed check at i=10 sets RES_STR_INFO_0022 and
                        // rolls back. Marker numbers "TK" and "SK" always break out.
                        for (int i = 0; i <= 10; i++)
                        {
                            if (CheckReceiptNo(Transaction, MainTableName, ReceiptNoField, ReceiptNo) || receiptNo.Equals("退款单") || receiptNo.Equals("收款单"))
                            {
                                break;
                            }
                            if (i == 10)
                            {
                                ErrDesc = UFIDA_Retail_DataAccess.RES_STR_INFO_0022;
                                Transaction.Rollback();
                                return;
                            }
                            try
                            {
                                ReceiptNo = DataAccess.ReceiptNoRule.SetNewReceiptNoWithTran(Transaction, ReceiptNoRule, tmpTime, ref ErrDesc);
                                UpdateReceiptNo(Transaction, MainTableName, ReceiptNoField, ReceiptNo, MainPrimaryKey, UUID);
                            }
                            catch (Exception e)
                            {
                                ErrDesc = e.Message;
                                Transaction.Rollback();
                                return;
                            }
                        }
                    }
                    // AfterSave runs only when UpdateReceiptNo is not "1", and only once the
                    // number is final.
                    AfterSave(Transaction, SaveReceiptNo, UUID, ref ErrDesc);
                }
            }
            catch (Exception e)
            {
                ErrDesc = e.Message;
                Transaction.Rollback();
                return;
            }
            if (ErrDesc != "")
            {
                Transaction.Rollback();
                return;
            }
            // Commits only a transaction begun here; a caller-supplied one is left open for the
            // caller.
            if (this.Transaction == null)
            {
                Transaction.Commit();
            }

            // After commit, for C08 and C20 headers with fchrOutVouchID, a barcode XML file named
            // after a voucher code is deleted. The code belongs to the voucher that fchrOutVouchID
            // points to when found, and otherwise is the header's own fchrCode. An empty
            // fchrOutVouchID skips this, and a non-empty one must be a GUID.
            if (InDataSet.Tables.Contains("Main"))
            {
                MainTable = InDataSet.Tables["Main"];
                if (MainTable.Rows.Count == 0)
                {
                    return;
                }
                if (MainTable.Columns.Contains("fchrVouchType"))
                {
                    if (MainTable.Rows[0]["fchrVouchType"].ToString() == "C08" || MainTable.Rows[0]["fchrVouchType"].ToString() == "C20")
                    {
                        if (MainTable.Columns.Contains("fchrOutVouchID"))
                        {
                            #region 条形码图片生成相关

                            string fchrCode = Tools.GetStringColumnValue(MainTable.Rows[0]["fchrCode"]);
                            string barCodeFchrOutVouchID = Tools.GetStringColumnValue(MainTable.Rows[0]["fchrOutVouchID"]);

                            if (barCodeFchrOutVouchID != null && barCodeFchrOutVouchID != string.Empty)
                            {
                                Guid barCodeFchrOutVouchIDGUID = new Guid(barCodeFchrOutVouchID);

                                string barCodeFchrCodeSql = string.Format(@"select fchrCode from inoutvouch where fchrInOutVouchID='{0}'", barCodeFchrOutVouchIDGUID);
                                DataTable barCodeFchrCodeDt = SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, barCodeFchrCodeSql);
                                if (barCodeFchrCodeDt != null && barCodeFchrCodeDt.Rows.Count > 0)
                                {
                                    fchrCode = Tools.GetStringColumnValue(barCodeFchrCodeDt.Rows[0]["fchrCode"]);
                                }

                                // Paths are built from the process's current directory, so which
                                // file is deleted depends on where the process runs.
                                string barCodePathInfo = Directory.GetCurrentDirectory() + @"\barCode";

                                string barCodeFileInfo = Directory.GetCurrentDirectory()
                                    + @"\barCode\" + fchrCode + ".XML";
                                //barcode文件存在则先删除
                                if (File.Exists(barCodeFileInfo))
                                {
                                    File.Delete(barCodeFileInfo);
                                }
                            }

                            #endregion


                        }
                    }

                }

            }

            // Reached only after commit and the barcode step.
            SqlAccess.Close(Conn);


            // Each output part is formatted with a resource format string: the key part from
            // MainPrimaryKey and the key value, and the number part from ReceiptNoField and the
            // number. The key part is omitted when MainPrimaryKey is empty, and the number part
            // when no number was produced. With neither, OutXML is "<Data></Data>".
            if (MainPrimaryKey == "")
                UUID = "";
            else
                UUID = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0028, MainPrimaryKey, UUID);
            if (ReceiptNo != "")
            {
                ReceiptNo = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0029, ReceiptNoField, ReceiptNo);
            }
            OutXML = "<Data>" + UUID + ReceiptNo + "</Data>";
        }
    }
}
