/*
 * Static helpers for the tests. One builds connection strings. Use points the program's AppConfig
 * and its SysConn parameter at a database. Execute and Scalar each open a fresh connection per
 * call, with values bound by position to @p0, @p1 and onward.
 */
using System.Data.SqlClient;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Management.Tests
{
    /// <summary>The store database as the program's settings name it, and the test's own statements on it.</summary>
    internal static class Store
    {
        /// <summary>
        /// Host and port in the comma form SQL Server accepts for TCP.
        /// </summary>
        public const string Server = "127.0.0.1,1433";

        public static string ConnectionString(string database)
        {
            return "Data Source=" + Server + ";Initial Catalog=" + database + ";User ID=sa;Password=RetailPos1;Connect Timeout=30";
        }

        /// <summary>Points the program's settings at a database, as its start does from its config.</summary>
        public static void Use(string database)
        {
            AppConfig.Instance.SSPIEnabled = false;
            AppConfig.Instance.DatabaseServer = Server;
            AppConfig.Instance.DatabaseName = database;
            AppConfig.Instance.DatabaseUserName = "sa";
            AppConfig.Instance.DatabasePassowrd = "RetailPos1";
            // The program also reads the connection string stored here, so it must follow the same
            // database.
            SysPara.AddSysPara("SysConn", ConnectionString(database));
        }

        public static int Execute(string sql, params object[] values)
        {
            // Always RetailStore, whatever database Use last selected.
            return ExecuteIn("RetailStore", sql, values);
        }

        public static int ExecuteIn(string database, string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString(database)))
            using (SqlCommand command = Command(connection, sql, values))
            {
                connection.Open();
                return command.ExecuteNonQuery();
            }
        }

        public static object Scalar(string sql, params object[] values)
        {
            return ScalarIn("RetailStore", sql, values);
        }

        public static object ScalarIn(string database, string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString(database)))
            using (SqlCommand command = Command(connection, sql, values))
            {
                connection.Open();
                // Returns the first column of the first row: null if there are no rows, and DBNull
                // if that value is NULL.
                return command.ExecuteScalar();
            }
        }

        private static SqlCommand Command(SqlConnection connection, string sql, object[] values)
        {
            SqlCommand command = new SqlCommand(sql, connection);
            for (int i = 0; i < values.Length; i++)
            {
                // For values {a, b}, @p0 is bound to a and @p1 to b; AddWithValue infers each
                // parameter's SQL type from its value.
                command.Parameters.AddWithValue("@p" + i, values[i]);
            }
            return command;
        }
    }
}
