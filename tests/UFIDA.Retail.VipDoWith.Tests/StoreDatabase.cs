/*
 * Gives the tests one place to set up and reach the store database. Prepare creates the database
 * if it is absent and runs the member script once per process, batch by batch. On every call it
 * then registers the connection and the decimal-digit settings in SysPara. Execute and Scalar each
 * open a fresh connection and bind their values by position as @p0, @p1 and so on, so callers must
 * use those names in their SQL.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Tests
{
    /// <summary>
    /// The store database of the SQL Server stand-in, with the member and barcode script
    /// (Data/Database/Store/50_Vip.sql) applied, and the settings the parts read from it.
    /// </summary>
    internal static class StoreDatabase
    {
        public const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        private const string Master = "Data Source=127.0.0.1,1433;Initial Catalog=master;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        /// <summary>
        /// Set only after every batch has run, so a failure leaves it false and the next Prepare
        /// starts again from the creation check.
        /// </summary>
        private static bool prepared;

        /// <summary>
        /// Makes sure the tables exist and sets the connection and the digit settings.
        /// </summary>
        public static void Prepare()
        {
            if (!prepared)
            {
                Execute(Master, "IF DB_ID('RetailStore') IS NULL CREATE DATABASE RetailStore");
                string script = File.ReadAllText(Path.Combine(Application.StartupPath, "../Data/Database/Store/50_Vip.sql"));
                // GO is a batch separator for client tools, not T-SQL, so the script is split on
                // lines holding only GO; Multiline lets ^ and $ match at each line.
                foreach (string batch in Regex.Split(script, @"^GO\s*$", RegexOptions.Multiline))
                {
                    // Leading, trailing or adjacent GO lines leave empty or blank pieces, and
                    // these are skipped rather than sent.
                    if (batch.Trim().Length > 0) Execute(ConnectionString, batch);
                }
                prepared = true;
            }
            // These settings sit outside the prepared check, so they are set again on every call,
            // even after the script has run.
            SysPara.AddSysPara("SysConn", ConnectionString);
            SysPara.AddSysPara("DataPath", Path.GetFullPath(Path.Combine(Application.StartupPath, "../Data")));
            SysPara.AddSysPara("MoneyDecimalDigits", 2);
            SysPara.AddSysPara("PriceDecimalDigits", 2);
            SysPara.AddSysPara("QuantityDecimalDigits", 3);
            SysPara.AddSysPara("VIPPointDecimalDigits", 2);
        }

        public static void Execute(string sql, params object[] values)
        {
            Execute(ConnectionString, sql, values);
        }

        public static object Scalar(string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlCommand command = Command(connection, sql, values))
            {
                connection.Open();
                return command.ExecuteScalar();
            }
        }

        private static void Execute(string connectionString, string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = Command(connection, sql, values))
            {
                connection.Open();
                command.ExecuteNonQuery();
            }
        }

        private static SqlCommand Command(SqlConnection connection, string sql, object[] values)
        {
            SqlCommand command = new SqlCommand(sql, connection);
            for (int i = 0; i < values.Length; i++)
            {
                // AddWithValue given a plain null leaves the parameter with no value and the
                // command fails, so null is sent as DBNull.Value; values {"x", null} give @p0 =
                // 'x' and @p1 = NULL.
                command.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            }
            return command;
        }
    }
}
