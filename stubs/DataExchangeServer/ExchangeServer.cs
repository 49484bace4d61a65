// Stand-in for the head office's data-exchange server (not in the tree): the work behind WsCore.asmx's
// exchange members, on the back-office database named by the server's settings (cdxs/bin/App.config, read
// by ServerConfig). The web service (WsCore.cs) reads the licence first and refuses with its error.
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.IO.Compression;
using System.Security;
using System.Text;
using System.Xml;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.DataExchange.Server
{
    /// <summary>
    /// The stores' registrations (DataConsumer), their data items (DataItemSchema, one dataitem row for each
    /// store and item), the download items' rows of a store's base data, the upload items written into the
    /// back-office tables, the store stocks and the back office's documents of a store.
    /// </summary>
    public class ExchangeServer
    {
        private readonly string connectionString;

        public ExchangeServer()
            : this(ServerConfig.GetConfigObject().GetBackConnectionString())
        {
        }

        public ExchangeServer(string connectionString)
        {
            this.connectionString = connectionString;
        }

        #region 注册

        /// <summary>&lt;Result pass="1|0" desc="..."/&gt;: the store's registration is known and enabled.</summary>
        public string ValidateUser(string userId, string regKey)
        {
            DataRow store = FindStore(userId, regKey);
            if (store == null)
                return Result(false, "门店注册信息不正确，请在配置向导中重新注册门店。");
            SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text,
                "UPDATE DataConsumer SET fdtmValidated = GETDATE() WHERE id = @id", new SqlParameter("@id", userId));
            return Result(true, string.Format("门店“{0}”注册成功。", store["fchrStoreName"]));
        }

        public bool GetRegisteInfo(string onlyCode, ref string userId, ref string regKey)
        {
            DataTable table = Query("SELECT id, regkey FROM DataConsumer WHERE onlycode = @code AND fbitEnabled = 1",
                new SqlParameter("@code", onlyCode ?? string.Empty));
            if (table.Rows.Count == 0)
                return false;
            userId = table.Rows[0]["id"].ToString();
            regKey = table.Rows[0]["regkey"].ToString();
            return true;
        }

        /// <summary>
        /// The stores of the account's organization with their registrations; userName is the encrypted
        /// &lt;Data UserName='...'/&gt;, password the encrypted password.
        /// </summary>
        public bool GetRegisteInfos(string userName, string password, ref string message, ref DataSet ds)
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(DESCryptoServiceHelper.Decrypt(userName));
            DataTable account = Query("SELECT fchrPassword, fchrAccountID FROM DataExchangeAccount WHERE fchrUserName = @user",
                new SqlParameter("@user", doc.DocumentElement.GetAttribute("UserName")));
            if (account.Rows.Count == 0 || account.Rows[0]["fchrPassword"].ToString() != DESCryptoServiceHelper.Decrypt(password))
            {
                message = "用户名或密码不正确。";
                return false;
            }
            ds = SqlAccess.ExecuteDataset(connectionString, CommandType.Text,
                @"SELECT c.id AS userId, c.regkey AS regKey, c.onlycode AS onlyCode, s.fchrStoreName
                  FROM DataConsumer c INNER JOIN StoreDefine s ON s.fchrStoreDefineID = c.fchrStoreDefineID
                  WHERE c.fbitEnabled = 1 AND s.fbitUsed = 1 AND s.fchrAccountID = @account ORDER BY s.fchrStoreCode",
                new SqlParameter("@account", account.Rows[0]["fchrAccountID"]));
            return true;
        }

        public void SetStoreInternetInfo(string userId, bool isInternet, bool isFixedIP, string requestMsg)
        {
            SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text,
                "UPDATE DataConsumer SET fbitInternet = @internet, fbitFixedIP = @fixed, fchrRequestMsg = @msg WHERE id = @id",
                new SqlParameter("@internet", isInternet), new SqlParameter("@fixed", isFixedIP),
                new SqlParameter("@msg", requestMsg ?? string.Empty), new SqlParameter("@id", userId ?? string.Empty));
        }

        #endregion

        #region 总部数据

        /// <summary>The store's stocks as the back office holds them, as the store's ItemStocks rows.</summary>
        public DataSet GetBackItemStocks(string storeId, ref string msg)
        {
            DataSet ds = new DataSet("NewDataSet");
            SqlAccess.FillDataset(connectionString, CommandType.Text,
                @"SELECT fchrStoreStocksID AS fchrItemStocksID, fchrItemID, fchrFree1, fchrFree2, fchrPosition AS fchrPosID, flotQuantity
                  FROM StoreStocks WHERE fchrStoreDefineID = @store", ds, "ItemStocks", new SqlParameter("@store", storeId ?? string.Empty));
            return ds;
        }

        /// <summary>The store's pre-sales (PreRetailVouch) or credit sales (OweRetailVouch) with their lines.</summary>
        public DataSet GetBackRetailVouch(string accountId, string storeId, string vouchType, ref string msg)
        {
            string filter;
            switch ((vouchType ?? string.Empty).ToUpper())
            {
                case "PRERETAILVOUCH": filter = "ftinPreSellType > 0"; break;
                case "OWERETAILVOUCH": filter = "fbitIsOwe = 1"; break;
                default:
                    msg = "不支持的单据类型：" + vouchType;
                    return null;
            }
            DataSet ds = new DataSet("NewDataSet");
            SqlAccess.FillDataset(connectionString, CommandType.Text,
                "SELECT * FROM RetailVouch WHERE fchrStoreDefineID = @store AND " + filter + ";" +
                "SELECT d.* FROM RetailVouchDetail d INNER JOIN RetailVouch v ON v.fchrRetailVouchID = d.fchrRetailVouchID WHERE v.fchrStoreDefineID = @store AND v." + filter,
                ds, new string[] { "RETAILVOUCH", "RETAILVOUCHDETAIL" }, new SqlParameter("@store", storeId ?? string.Empty));
            return ds;
        }

        #endregion

        #region 数据交换

        /// <summary>&lt;DataItems&gt; with one &lt;DataItem&gt; for each enabled item the licence leaves in.</summary>
        public string GetDataItemList(string userId, string regKey)
        {
            DataRow store = CheckStore(userId, regKey);
            SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text,
                @"INSERT INTO dataitem (id, name, dataconsumerid, dataitemschemaid)
                  SELECT NEWID(), s.name, @consumer, s.id FROM DataItemSchema s
                  WHERE NOT EXISTS (SELECT 1 FROM dataitem d WHERE d.dataconsumerid = @consumer AND d.dataitemschemaid = s.id)",
                new SqlParameter("@consumer", store["id"]));
            DataTable items = Query(
                @"SELECT d.id, s.id AS schemaid, s.name, s.title, s.accessmode, s.contenttype, s.format
                  FROM dataitem d INNER JOIN DataItemSchema s ON s.id = d.dataitemschemaid
                  WHERE d.dataconsumerid = @consumer AND d.enabled = 1 AND s.enabled = 1 AND ISNULL(s.license, 'true') <> 'false'
                  ORDER BY s.fintOrder", new SqlParameter("@consumer", store["id"]));
            StringBuilder xml = new StringBuilder("<DataItems>");
            foreach (DataRow row in items.Rows)
            {
                bool upload = row["accessmode"].ToString() == "Upload";
                xml.AppendFormat("<DataItem Id=\"{0}\" SchemaId=\"{1}\" Name=\"{2}\" Title=\"{3}\" AccessMode=\"{4}\" Enabled=\"true\" ContentType=\"{5}\" Format=\"{6}\"/>",
                    Attr(row["id"]), Attr(row["schemaid"]), Attr(row["name"]), Attr(row["title"]), upload ? "Upload" : "Download",
                    Attr(row["contenttype"]), upload ? Attr(row["format"]) : string.Empty);
            }
            return xml.Append("</DataItems>").ToString();
        }

        /// <summary>
        /// A download item's rows for the store (its query with @StoreID and @AccountID), as DataSet XML
        /// with its schema, in one table named as the store's table; empty when there are none.
        /// </summary>
        public byte[] RequestData(string userId, string regKey, string itemName, bool requestAll, DateTime lastTime, bool compressed)
        {
            DataRow store = CheckStore(userId, regKey);
            DataRow schema = FindItem(store, itemName, "Download");
            DataSet ds = new DataSet("NewDataSet");
            SqlAccess.FillDataset(connectionString, CommandType.Text, schema["format"].ToString(), ds, schema["tablename"].ToString(),
                new SqlParameter("@StoreID", store["fchrStoreDefineID"]), new SqlParameter("@AccountID", store["fchrAccountID"]));
            int rows = ds.Tables[0].Rows.Count;
            SetItemState(store, schema, "lastdownloaded", (int)DataItemStatusType.Downloaded, rows, null);
            if (rows == 0)
                return new byte[0];
            MemoryStream ms = new MemoryStream();
            ds.WriteXml(ms, XmlWriteMode.WriteSchema);
            return compressed ? Compress(ms.ToArray()) : ms.ToArray();
        }

        /// <summary>
        /// Takes an upload item's rows (DataSet XML) into its back-office table, as the store's: by the
        /// item's key column, or in place of all the store's rows; answers what was taken.
        /// </summary>
        public string UploadData(string userId, string regKey, string itemName, byte[] data, bool compressed)
        {
            DataRow store = CheckStore(userId, regKey);
            DataRow schema = FindItem(store, itemName, "Upload");
            DataSet ds = new DataSet();
            ds.ReadXml(new MemoryStream(compressed ? UnCompress(data) : data), XmlReadMode.ReadSchema);
            SetItemState(store, schema, "lastuploaded", (int)DataItemStatusType.Uploaded, -1, null);
            string table = schema["tablename"].ToString();
            string key = schema["keycolumn"] == DBNull.Value ? null : schema["keycolumn"].ToString();
            int rows = 0;
            using (SqlConnection conn = new SqlConnection(connectionString))
            {
                conn.Open();
                SqlTransaction tran = conn.BeginTransaction();
                try
                {
                    DataTable target = SqlAccess.ExecuteDataset(tran, CommandType.Text, "SELECT * FROM [" + table + "] WHERE 1 = 2").Tables[0];
                    if (key == null)
                        SqlAccess.ExecuteNonQuery(tran, CommandType.Text, "DELETE FROM [" + table + "] WHERE fchrStoreDefineID = @store",
                            new SqlParameter("@store", store["fchrStoreDefineID"]));
                    foreach (DataTable source in ds.Tables)
                    {
                        foreach (DataRow row in source.Rows)
                        {
                            if (key != null)
                                SqlAccess.ExecuteNonQuery(tran, CommandType.Text, "DELETE FROM [" + table + "] WHERE [" + key + "] = @key",
                                    new SqlParameter("@key", row[key]));
                            InsertRow(tran, table, target, source, row, store["fchrStoreDefineID"]);
                            rows++;
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    SetItemState(store, schema, "lastuploaded", (int)DataItemStatusType.ProcessFailed, -1, ex.Message);
                    throw;
                }
            }
            SetItemState(store, schema, "lastprocessed", (int)DataItemStatusType.Processed, rows, null);
            return string.Format("总部已接收 {0} 行数据。", rows);
        }

        /// <summary>"OK" once the head office has taken the store's last upload of the item, else its state.</summary>
        public string GetUploadStatus(string userId, string regKey, string itemName)
        {
            DataRow store = CheckStore(userId, regKey);
            DataRow schema = FindItem(store, itemName, "Upload");
            DataTable table = Query("SELECT status, message FROM dataitem WHERE dataconsumerid = @consumer AND dataitemschemaid = @schema",
                new SqlParameter("@consumer", store["id"]), new SqlParameter("@schema", schema["id"]));
            int status = Convert.ToInt32(table.Rows[0]["status"]);
            if (status == (int)DataItemStatusType.Processed)
                return "OK";
            return status == (int)DataItemStatusType.ProcessFailed ? table.Rows[0]["message"].ToString() : "总部尚未接收该数据项。";
        }

        #endregion

        private void InsertRow(SqlTransaction tran, string table, DataTable target, DataTable source, DataRow row, object storeId)
        {
            StringBuilder columns = new StringBuilder();
            StringBuilder values = new StringBuilder();
            SqlCommand cmd = new SqlCommand();
            foreach (DataColumn column in target.Columns)
            {
                object value;
                if (source.Columns.Contains(column.ColumnName))
                    value = row[column.ColumnName];
                else if (string.Equals(column.ColumnName, "fchrStoreDefineID", StringComparison.OrdinalIgnoreCase))
                    value = storeId;
                else
                    continue;
                string name = "@p" + cmd.Parameters.Count;
                columns.Append(columns.Length == 0 ? "" : ", ").Append('[').Append(column.ColumnName).Append(']');
                values.Append(values.Length == 0 ? "" : ", ").Append(name);
                cmd.Parameters.Add(new SqlParameter(name, value));
            }
            SqlParameter[] parameters = new SqlParameter[cmd.Parameters.Count];
            cmd.Parameters.CopyTo(parameters, 0);
            cmd.Parameters.Clear();
            SqlAccess.ExecuteNonQuery(tran, CommandType.Text,
                "INSERT INTO [" + table + "] (" + columns + ") VALUES (" + values + ")", parameters);
        }

        private DataRow FindStore(string userId, string regKey)
        {
            DataTable table = Query(
                @"SELECT c.id, c.fchrStoreDefineID, s.fchrAccountID, s.fchrStoreName FROM DataConsumer c
                  INNER JOIN StoreDefine s ON s.fchrStoreDefineID = c.fchrStoreDefineID
                  WHERE c.id = @id AND c.regkey = @key AND c.fbitEnabled = 1 AND s.fbitUsed = 1",
                new SqlParameter("@id", userId ?? string.Empty), new SqlParameter("@key", regKey ?? string.Empty));
            return table.Rows.Count == 0 ? null : table.Rows[0];
        }

        private DataRow CheckStore(string userId, string regKey)
        {
            DataRow store = FindStore(userId, regKey);
            if (store == null)
                throw new InvalidOperationException("门店注册信息不正确，请在配置向导中重新注册门店。");
            return store;
        }

        private DataRow FindItem(DataRow store, string itemName, string accessMode)
        {
            DataTable table = Query(
                @"SELECT s.* FROM DataItemSchema s INNER JOIN dataitem d ON d.dataitemschemaid = s.id
                  WHERE d.dataconsumerid = @consumer AND s.name = @name AND s.accessmode = @mode
                    AND d.enabled = 1 AND s.enabled = 1 AND ISNULL(s.license, 'true') <> 'false'",
                new SqlParameter("@consumer", store["id"]), new SqlParameter("@name", itemName ?? string.Empty), new SqlParameter("@mode", accessMode));
            if (table.Rows.Count == 0)
                throw new InvalidOperationException("门店没有数据项：" + itemName);
            return table.Rows[0];
        }

        /// <summary>The state of the store's item (026 DataItemStatusType), the time of the step, the rows taken.</summary>
        private void SetItemState(DataRow store, DataRow schema, string timeColumn, int status, int size, string message)
        {
            SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text,
                "UPDATE dataitem SET status = @status, " + timeColumn + " = GETDATE(), size = CASE WHEN @size < 0 THEN size ELSE @size END, message = @message " +
                "WHERE dataconsumerid = @consumer AND dataitemschemaid = @schema",
                new SqlParameter("@status", status), new SqlParameter("@size", size), new SqlParameter("@message", (object)message ?? DBNull.Value),
                new SqlParameter("@consumer", store["id"]), new SqlParameter("@schema", schema["id"]));
        }

        private DataTable Query(string sql, params SqlParameter[] parameters)
        {
            return SqlAccess.ExecuteDataset(connectionString, CommandType.Text, sql, parameters).Tables[0];
        }

        private static string Result(bool pass, string desc)
        {
            return string.Format("<Result pass=\"{0}\" desc=\"{1}\"/>", pass ? "1" : "0", Attr(desc));
        }

        private static string Attr(object value)
        {
            return SecurityElement.Escape(Convert.ToString(value));
        }

        private static byte[] Compress(byte[] data)
        {
            MemoryStream ms = new MemoryStream();
            using (GZipStream zip = new GZipStream(ms, CompressionMode.Compress))
                zip.Write(data, 0, data.Length);
            return ms.ToArray();
        }

        private static byte[] UnCompress(byte[] data)
        {
            MemoryStream result = new MemoryStream();
            using (GZipStream zip = new GZipStream(new MemoryStream(data), CompressionMode.Decompress))
                zip.CopyTo(result);
            return result.ToArray();
        }
    }
}
