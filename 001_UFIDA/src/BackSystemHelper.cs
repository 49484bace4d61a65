using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Net.Sockets;
using UFIDA.Retail.BackendSystem;
using UFIDA.Retail.Utility;

/// <summary>
/// What the head office's back-system agents share: the exchange log of the running data item,
/// the reachability check of the back system's server, and the direct import of a store's upload
/// into the back-office database.
/// </summary>
public class BackSystemHelper
{
    /// <summary>The log of the data item being exchanged; null when its logging is off.</summary>
    public static DataItemLog DataLogger;

    /// <summary>"true" when the credit (owe sale) data item logs its exchanges.</summary>
    public static string IsLogEnable;

    /// <summary>The ID of the credit (owe sale) data item.</summary>
    public static string OweDataItemID;

    /// <summary>
    /// Whether the back system's server answers: a TCP connection to its address (host or
    /// http://host[:port][/...], port 80 by default) within three seconds.
    /// </summary>
    public static bool IsBackSystemOnLine(string serverAddress)
    {
        if (string.IsNullOrEmpty(serverAddress)) return false;
        string address = serverAddress.Contains("://") ? serverAddress : "http://" + serverAddress;
        Uri uri;
        if (!Uri.TryCreate(address, UriKind.Absolute, out uri)) return false;
        try
        {
            using (TcpClient client = new TcpClient())
            {
                IAsyncResult connecting = client.BeginConnect(uri.Host, uri.Port, null, null);
                bool connected = connecting.AsyncWaitHandle.WaitOne(3000) && client.Connected;
                if (connected) client.EndConnect(connecting);
                return connected;
            }
        }
        catch (Exception ex)
        {
            Tracer.WriteLine("后台系统服务器无法连接：" + ex.Message);
            return false;
        }
    }

    /// <summary>
    /// Writes every row of the uploaded DataSet XML into the back-office table of the same name,
    /// through the caller's transaction; the columns that the table lacks are left out. An error
    /// goes into error and message, and nothing more is written.
    /// </summary>
    public void DownLoadDatas(IDbTransaction transaction, string accountID, string storeDefineID, Stream data, ref string error, ref string message, string operationType)
    {
        SqlTransaction tran = (SqlTransaction)transaction;
        try
        {
            DataSet ds = new DataSet();
            ds.ReadXml(data);
            foreach (DataTable table in ds.Tables)
            {
                DataTable schema;
                using (SqlCommand cmd = new SqlCommand("SELECT * FROM [" + table.TableName + "] WHERE 1 = 0", tran.Connection, tran))
                using (SqlDataAdapter adapter = new SqlDataAdapter(cmd))
                {
                    schema = new DataTable();
                    adapter.Fill(schema);
                }
                foreach (DataRow row in table.Rows)
                {
                    using (SqlCommand insert = new SqlCommand("", tran.Connection, tran))
                    {
                        string columns = "", values = "";
                        foreach (DataColumn column in table.Columns)
                        {
                            if (!schema.Columns.Contains(column.ColumnName)) continue;
                            string name = "@p" + insert.Parameters.Count;
                            columns += (columns.Length > 0 ? "," : "") + "[" + column.ColumnName + "]";
                            values += (values.Length > 0 ? "," : "") + name;
                            insert.Parameters.AddWithValue(name, row[column]);
                        }
                        if (columns.Length == 0) continue;
                        insert.CommandText = "INSERT INTO [" + table.TableName + "] (" + columns + ") VALUES (" + values + ")";
                        insert.ExecuteNonQuery();
                    }
                }
            }
        }
        catch (Exception ex)
        {
            message = ex.Message;
            error = ex.Message;
            if (DataLogger != null) DataLogger.AddDataItemLog(LogDirection.Export, LogStatus.Error, "直接导入数据出错", ex.Message);
        }
    }
}
