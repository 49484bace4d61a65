/*
 * Static helpers that run SQL Server commands, stored procedures and bulk copies against
 * connection strings resolved at call time. Three getters ask ServerConfig for the back-office,
 * front and CDXS connection strings. Each adds pool-size keys when they are missing and falls back
 * to an appSettings entry if anything throws. The query helpers differ in how they fail:
 * ExecuteDataSet and ExecuteDataTable log the error and return null, while RunNonQuery, RunProc,
 * RunProcRDset, RunBulkCopy and ExecuteScalar let exceptions reach the caller. Each call opens and
 * closes its own connection, so nothing is held between calls.
 */
using System;
using System.Data;
using System.Configuration;
using System.Data.SqlClient;
using System.Web;
using UFIDA.Retail.Utility;

public class DatabaseUtility
{
    public DatabaseUtility()
    {
    }
    /// <summary>
    /// Uses the back-office connection, because the two-argument overload replaces a null
    /// connection string.
    /// </summary>
    public static DataSet ExecuteDataSet(string commandText)
    {
        return DatabaseUtility.ExecuteDataSet(null, commandText);
    }

    public static DataSet ExecuteDataSet(string connectionString, string commandText)
    {
        try
        {
            // A null or empty string selects the back-office database; any other value is used as
            // given.
            if (string.IsNullOrEmpty(connectionString))
            {
                connectionString = GetBackConnectionString();
            }

            // The adapter opens and closes its own connection during Fill.
            SqlDataAdapter adapter = new SqlDataAdapter(commandText, connectionString);

            DataSet result = new DataSet();
            adapter.Fill(result);

            return result;
        }
        catch (Exception ex)
        {
            // Any failure, including a bad connection string or a SQL error, is logged and turned
            // into null, so callers must test for null rather than catch.
            Logger.WriteLine(ex.Message);

            return null;
        }
    }
    /// <summary>
    /// 执行不返回任何值的SQL语句
    /// </summary>
    /// <param name="strsql">SQL语句</param>
    public static void RunNonQuery(string strsql)
    {
        // No try/catch here: connection and SQL errors propagate, and the using block still
        // disposes the connection.
        string strCon = GetBackConnectionString();

        using (SqlConnection connection = new SqlConnection(strCon))
        {
            connection.Open();

            SqlCommand command = new SqlCommand(strsql, connection);
            command.CommandType = CommandType.Text;
            command.ExecuteNonQuery();
            command.Dispose();
            connection.Close();
        }
    }

    /// <summary>
    /// 执行存储过程的方法：RunProc
    /// </summary>
    /// <param name="procName"></param>
    /// <param name="prams"></param>
    public static void RunProc(string procName, SqlParameter[] prams)
    {
        string strCon = GetBackConnectionString();

        using (SqlConnection connection = new SqlConnection(strCon))
        {
            connection.Open();

            SqlCommand command = new SqlCommand(procName, connection);
            command.CommandType = CommandType.StoredProcedure;
            // A null array runs the procedure with no parameters.
            if (prams != null)
            {
                foreach (SqlParameter parameter in prams)
                    command.Parameters.Add(parameter);
            }
            command.ExecuteNonQuery();
            // Clearing detaches the caller's SqlParameter objects, which ADO.NET requires before
            // the same objects can be added to another command.
            command.Parameters.Clear();
            command.Dispose();
            connection.Close();
        }
    }

    /// <summary>
    /// 执行批量复制方法：RunBulkCopy
    /// </summary>
    public static void RunBulkCopy(DataSet ds, string tableName, string Columns)
    {
        // A null set, or one with no tables, returns silently without opening a connection.
        if (ds == null || ds.Tables.Count == 0)
        {
            return;
        }

        string connectionString = GetBackConnectionString();

        using (SqlConnection sqlconn = new SqlConnection(connectionString))
        {
            sqlconn.Open();
            SqlBulkCopy sqlbc = new SqlBulkCopy(sqlconn);
            //服务器上目标表的名称
            sqlbc.DestinationTableName = tableName;

            //添加列对应与目标表的列名
            foreach (string name in Columns.Split(new string[] { "," }, StringSplitOptions.None))
            {
                // Columns is split on commas only, with no trimming, and each name maps a source
                // column to a destination column of the same name; e.g. "ID,Name" maps ID to ID
                // and Name to Name. Only Tables[0] is written.
                sqlbc.ColumnMappings.Add(name, name);
            }

            //数据
            sqlbc.WriteToServer(ds.Tables[0]);
            sqlbc.Close();
            sqlconn.Close();
        }
    }

    /// <summary>
    /// Runs a stored procedure and returns all its result sets in one DataSet. Unlike
    /// ExecuteDataSet, errors are thrown, not turned into null.
    /// </summary>
    public static DataSet RunProcRDset(string procName, SqlParameter[] prams)
    {
        DataSet ds = new DataSet();

        string strCon = GetBackConnectionString();

        using (SqlConnection connection = new SqlConnection(strCon))
        {
            connection.Open();
            SqlCommand command = new SqlCommand(procName, connection);
            command.CommandType = CommandType.StoredProcedure;

            // The adapter can be built before the parameters are added because it holds the
            // command itself, which carries its parameters when Fill executes it.
            SqlDataAdapter myDA = new SqlDataAdapter(command);

            if (prams != null)
            {
                foreach (SqlParameter parameter in prams)
                    command.Parameters.Add(parameter);
            }

            // The connection is already open, so Fill leaves it open; the using block closes it
            // after the return.
            myDA.Fill(ds);
            command.Parameters.Clear();
            command.Dispose();
            connection.Close();

            return ds;
        }
    }

    /// <summary>
    /// Behaves like ExecuteDataSet but loads only the first result set into a single table.
    /// </summary>
    public static DataTable ExecuteDataTable(string connectionString, string commandText)
    {
        try
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                connectionString = GetBackConnectionString();
            }

            SqlDataAdapter adapter = new SqlDataAdapter(commandText, connectionString);

            DataTable result = new DataTable();
            adapter.Fill(result);

            return result;
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return null;
        }
    }

    public static DataTable ExecuteDataTable(string commandText)
    {
        return DatabaseUtility.ExecuteDataTable(null, commandText);
    }

    /// <summary>
    /// 获取连接字符串（默认为后台连接字符串）
    /// </summary>
    /// <returns></returns>
    public static string GetConnectionString()
    {
        return GetBackConnectionString();
    }

    /// <summary>
    /// 获取后台数据库连接字符串
    /// </summary>
    /// <returns></returns>
    public static string GetBackConnectionString()
    {
        // GetConfigObject is called on every request for a connection string.
        UFIDA.Retail.DataExchange.ServerConfig config;
        string connString;
        try
        {
            config = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
            connString = config.GetBackConnectionString();
            // Pool keys are appended only when absent, and the match is case-sensitive. For
            // example, "Data Source=s;Initial Catalog=db" becomes "Data Source=s;Initial
            // Catalog=db;Max Pool Size=500;Min Pool Size=0".
            if (connString.IndexOf("Max Pool Size") == -1)
            {
                connString += ";Max Pool Size=500";
            }
            if (connString.IndexOf("Min Pool Size") == -1)
            {
                connString += ";Min Pool Size=0";
            }
            return connString;
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            //如果报销系统数据库连接失败，则用零售系统默认的数据库配置连接入库
            string data = ConfigurationManager.AppSettings["backConnectionString"];
            // The fallback string is returned without pool keys and is null when the appSettings
            // entry is missing. A null from config.GetBackConnectionString also lands here,
            // through the exception thrown by IndexOf.
            return data;
        }
    }

    /// <summary>
    /// The name of the back-office database, as its connection string gives it.
    /// </summary>
    public static string GetBackDataBaseName()
    {
        return new SqlConnectionStringBuilder(GetBackConnectionString()).InitialCatalog;
    }

    /// <summary>
    /// 获取前台数据库连接字符串
    /// </summary>
    /// <returns></returns>
    public static string GetDataBaseConnectionString()
    {
        UFIDA.Retail.DataExchange.ServerConfig config;
        string connString;
        try
        {
            config = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
            // Applies the same pooling and fallback rules as GetBackConnectionString, using the
            // front database entry and the databaseConnectionString setting.
            connString = config.GetDataBaseConnectionString();
            if (connString.IndexOf("Max Pool Size") == -1)
            {
                connString += ";Max Pool Size=500";
            }
            if (connString.IndexOf("Min Pool Size") == -1)
            {
                connString += ";Min Pool Size=0";
            }
            return connString;
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            string data = ConfigurationManager.AppSettings["databaseConnectionString"];
            return data;
        }
    }

    /// <summary>
    /// 获取参照数据库连接字符串
    /// </summary>
    /// <returns></returns>
    public static string GetCDXSConnectionString()
    {
        UFIDA.Retail.DataExchange.ServerConfig config;
        string connString;
        try
        {
            config = UFIDA.Retail.DataExchange.ServerConfig.GetConfigObject();
            // Applies the same pooling and fallback rules, using config.GetConnectionString and
            // the cdxsConnectionString setting.
            connString = config.GetConnectionString();
            if (connString.IndexOf("Max Pool Size") == -1)
            {
                connString += ";Max Pool Size=500";
            }
            if (connString.IndexOf("Min Pool Size") == -1)
            {
                connString += ";Min Pool Size=0";
            }
            return connString;
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            string data = ConfigurationManager.AppSettings["cdxsConnectionString"];
            return data;
        }
    }

    /// <summary>
    /// Defaults to the back-office connection.
    /// </summary>
    public static string ExecuteScalar(string commandText)
    {
       return DatabaseUtility.ExecuteScalar(commandText,true);        
    }

    /// <summary>
    /// bBack true targets the back-office database and false the CDXS database. Returns the first
    /// column of the first row as text: null when there are no rows, and an empty string when that
    /// cell is SQL NULL, because DBNull.Value is not null and converts to "".
    /// </summary>
    public static string ExecuteScalar(string commandText,bool bBack)
    {
        string directConnectionString = null;

        if (bBack)
        {
            directConnectionString = GetBackConnectionString();
        }
        else
        {
            directConnectionString = GetCDXSConnectionString();
        }
        string result = null;
        using (SqlConnection conn = new SqlConnection(directConnectionString))
        {
            // Unlike ExecuteDataSet, open and query errors propagate to the caller.
            conn.Open();
            SqlCommand command = new SqlCommand(commandText, conn);

            object value = command.ExecuteScalar();
            if (value != null)
            {
                result = value.ToString();
            }
            command.Dispose();
            conn.Close();
        }
        return result;
    }

    /// <summary>
    /// 获取Sql的字符串，用,分隔
    /// </summary>
    /// <param name="inArray"></param>
    /// <returns></returns>
    public static string GetSqlCommaString(string[] inArray)
    {
        // A null or empty array gives an empty string, not an empty quoted list.
        if (inArray == null || inArray.Length == 0)
        {
            return string.Empty;
        }

        // Values are wrapped in doubled quotes for use inside an outer SQL string literal. For
        // example, {"a","b"} gives ''a'',''b'', which reads as 'a','b' once that literal is
        // unescaped.
        return "''" + string.Join("'',''", inArray) + "''";
    }
}
