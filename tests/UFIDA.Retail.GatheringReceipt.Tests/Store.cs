using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.GatheringReceipt.Tests
{
    /// <summary>
    /// The installation the tests run in (bin/ and the repository root's Data folder), the store database
    /// and the head office's database of the SQL Server stand-in (created from Data/Database), the head
    /// office's web service on this machine, and the settings a store's payment screen reads.
    /// </summary>
    internal static class Store
    {
        public const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        public const string BackOffice = "Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        /// <summary>The back system's stand-in (stubs/U8Erp), its own database.</summary>
        public const string BackSystem = "Data Source=127.0.0.1,1433;Initial Catalog=U8Erp;User ID=sa;Password=RetailPos1;Connect Timeout=30";

        public static readonly string Root = Path.GetFullPath(Path.Combine(Application.StartupPath, ".."));

        /// <summary>The head office's organization of this store and the store itself.</summary>
        public static readonly string AccountId = Guid.NewGuid().ToString();
        public static readonly string StoreId = Guid.NewGuid().ToString();

        static Store()
        {
            SysPara.AddSysPara("DataPath", Path.Combine(Root, "Data"));
            SysPara.AddSysPara("SysConn", ConnectionString);
            SysPara.AddSysPara("UICultureName", "zh-CN");
            SysPara.AddSysPara("AccountId", AccountId);
            SysPara.AddSysPara("StoreId", StoreId);
            SysPara.AddSysPara("StoreCode", "S029");
            SysPara.AddSysPara("StoreName", "测试门店");
            SysPara.AddSysPara("操作员ID", "00000000-0000-0000-0000-000000000001");
            SysPara.AddSysPara("操作员名称", "测试员");
            SysPara.AddSysPara("OperatorName", "测试员");
            SysPara.AddSysPara("MoneyDecimalDigits", 2);
            SysPara.AddSysPara("QuantityDecimalDigits", 2);
            SysPara.AddSysPara("MaxChangeMoney", 100);
            SysPara.AddSysPara("IsStoredCard", true);
            SysPara.AddSysPara("IsGiftToken", true);
            SysPara.AddSysPara("LoginDate", DateTime.Now);
            // The cashier takes the money at the till (1; 2 is a separate payment desk writing gathering
            // slips only): the bank terminal and the card checks run at the save.
            SysPara.AddSysPara("ReceiveMethod", "1");
            // The receipt printer of the settings: the CUPS PDF queue.
            SysPara.AddSysPara("PosPrintName", "PDF");
            // The head office on this machine, without a proxy.
            AppConfig.Instance.WebServerAddress = "127.0.0.1";
            AppConfig.Instance.WebServerPort = 8080;
            SysPara.AddSysPara("WebServerAddress", "127.0.0.1");
            SysPara.AddSysPara("WebServerPort", "8080");
            SysPara.AddSysPara("EnableProxy", false);
            SysPara.AddSysPara("ProxyDomain", "");
            SysPara.AddSysPara("ProxyUser", "");
            SysPara.AddSysPara("ProxyPwd", "");
            HeadOffice("INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrStoreCode, fchrStoreName, fbitUsed) VALUES (@p0, @p1, 'S029', N'测试门店', 1)", StoreId, AccountId);
        }

        /// <summary>Sets up the settings the program reads (once per test run).</summary>
        public static void Open()
        {
        }

        public static void Execute(string sql, params object[] values)
        {
            Run(ConnectionString, sql, values);
        }

        public static object Scalar(string sql, params object[] values)
        {
            return ScalarOn(ConnectionString, sql, values);
        }

        /// <summary>A statement on the head office's database.</summary>
        public static void HeadOffice(string sql, params object[] values)
        {
            Run(BackOffice, sql, values);
        }

        public static object HeadOfficeScalar(string sql, params object[] values)
        {
            return ScalarOn(BackOffice, sql, values);
        }

        /// <summary>A statement on the back system's database.</summary>
        public static void OnBackSystem(string sql, params object[] values)
        {
            Run(BackSystem, sql, values);
        }

        public static object BackSystemScalar(string sql, params object[] values)
        {
            return ScalarOn(BackSystem, sql, values);
        }

        public static DataTable Table(string sql, params object[] values)
        {
            using (SqlConnection conn = new SqlConnection(ConnectionString))
            using (SqlCommand cmd = Command(conn, sql, values))
            {
                DataTable table = new DataTable();
                new SqlDataAdapter(cmd).Fill(table);
                return table;
            }
        }

        private static void Run(string connectionString, string sql, object[] values)
        {
            using (SqlConnection conn = new SqlConnection(connectionString))
            using (SqlCommand cmd = Command(conn, sql, values))
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        private static object ScalarOn(string connectionString, string sql, object[] values)
        {
            using (SqlConnection conn = new SqlConnection(connectionString))
            using (SqlCommand cmd = Command(conn, sql, values))
            {
                conn.Open();
                return cmd.ExecuteScalar();
            }
        }

        private static SqlCommand Command(SqlConnection conn, string sql, object[] values)
        {
            SqlCommand cmd = new SqlCommand(sql, conn);
            for (int i = 0; i < values.Length; i++)
            {
                cmd.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            }
            return cmd;
        }
    }
}
