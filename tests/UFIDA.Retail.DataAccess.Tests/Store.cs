using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.DataAccess.Tests
{
    /// <summary>
    /// The installation the tests run in (bin/ and the repository root's Data folder) and the store
    /// database of the SQL Server stand-in, with the template screens' tables (10_Components.sql).
    /// </summary>
    internal static class Store
    {
        public const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        private const string Master = "Data Source=127.0.0.1,1433;Initial Catalog=master;User ID=sa;Password=RetailPos1;Connect Timeout=30";

        public static readonly string Root = Path.GetFullPath(Path.Combine(Application.StartupPath, ".."));

        static Store()
        {
            Execute(Master, "IF DB_ID('RetailStore') IS NULL CREATE DATABASE RetailStore");
            string script = File.ReadAllText(Path.Combine(Root, "Data", "Database", "Store", "10_Components.sql"));
            foreach (string batch in Regex.Split(script, @"^GO\s*$", RegexOptions.Multiline))
            {
                if (batch.Trim().Length > 0) Execute(ConnectionString, batch);
            }
            SysPara.AddSysPara("DataPath", Path.Combine(Root, "Data"));
            SysPara.AddSysPara("SysConn", ConnectionString);
            SysPara.AddSysPara("UICultureName", "zh-CN");
            SysPara.AddSysPara("操作员ID", "00000000-0000-0000-0000-000000000001");
            SysPara.AddSysPara("操作员名称", "测试员");
            SysPara.AddSysPara("OperatorName", "测试员");
        }

        /// <summary>Sets up the database and the settings the program reads (once per test run).</summary>
        public static void Open()
        {
        }

        public static void Execute(string sql, params object[] values)
        {
            Execute(ConnectionString, sql, values);
        }

        /// <summary>
        /// Removes the test's in/out vouchers (those whose column matches the LIKE pattern), their lines and
        /// the stock rows their items got from the save (sp_ModifyInOutVouchStocks, where the stock tables exist).
        /// </summary>
        public static void DeleteInOutVouchers(string column, string pattern)
        {
            string vouchers = "SELECT fchrInOutVouchID FROM InOutVouch WHERE " + column + " LIKE @p0";
            Execute(ConnectionString, "IF OBJECT_ID('ItemStocks') IS NOT NULL DELETE FROM ItemStocks WHERE fchrItemID IN " +
                "(SELECT fchrItemID FROM InOutVouchDetail WHERE fchrInOutVouchID IN (" + vouchers + "))", pattern);
            Execute(ConnectionString, "DELETE FROM InOutVouchDetail WHERE fchrInOutVouchID IN (" + vouchers + ")", pattern);
            Execute(ConnectionString, "DELETE FROM InOutVouch WHERE " + column + " LIKE @p0", pattern);
        }

        public static DataTable Query(string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlCommand command = Command(connection, sql, values))
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                DataTable table = new DataTable();
                adapter.Fill(table);
                return table;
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
                command.Parameters.AddWithValue("@p" + i, values[i]);
            }
            return command;
        }
    }
}
