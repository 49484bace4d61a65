/*
 * Reads a store's server, database, user and password from Sys_StoreDataBase in the main database
 * and joins them into a SQL Server connection string; a missing row or any exception gives null.
 */
using System;
using System.Linq;

using System.Data.SqlClient;
using System.Data;
using UFIDA.Retail.Utility;

public class BackendStoreHelper
{
    public BackendStoreHelper()
	{
    }

    public static string GetBackendStoreConnectionString(string storeID)
    {
        string connStr = DatabaseUtility.GetDataBaseConnectionString();

        // Single quotes are doubled, so O'Neil is matched as 'O''Neil'; a null ID formats as an
        // empty literal.
        string strSql = string.Format("SELECT fchrServerName, fchrDatabaseName, fchrDBuserName, fchrDBpassword from Sys_StoreDataBase where fchrStoreDefineID = '{0}'", storeID == null ? null : storeID.Replace("'", "''"));

        DataTable dt;
        try
        {
            dt = DatabaseUtility.ExecuteDataTable(connStr, strSql);
            if (dt.Rows.Count == 0)
            {
                return null;
            }
            // Only the first matching row is used.
            string serverName = Convert.ToString(dt.Rows[0]["fchrServerName"]);
            string databaseName = Convert.ToString(dt.Rows[0]["fchrDatabaseName"]);
            string u8Account = Convert.ToString(dt.Rows[0]["fchrDBuserName"]);
            string u8Password = Convert.ToString(dt.Rows[0]["fchrDBpassword"]);


            string connString = string.Format("server={0};database={1};user={2};password={3}", serverName, databaseName, u8Account, u8Password);

            return connString;
        }
        catch (Exception ex)
        {
            // The exception is logged by its message only.
            Logger.WriteLine(ex.Message);
            return null;
        }
    }
}
