/*
 * Saves one complete cash sale in the RetailStore database for the printing tests and deletes it
 * again on Dispose. The static constructor runs once, before the first instance. It creates the
 * database when it is absent and runs the printing script batch by batch. Each instance draws
 * fresh GUID keys and a new receipt code, so its rows and printouts can be told apart from any
 * other instance's. The constructor inserts the items, the sale and its lines, a settle style, and
 * the payment with its two lines; Dispose deletes child rows before their headers. Every statement
 * goes through Execute, which opens one connection per call.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace UFIDA.Retail.PosPrint.Tests
{
    /// <summary>
    /// A saved sale of the test's own in the store database (stand-in), with its items and
    /// payments, removed again on Dispose. The tables are the store script's (Data/Database/Store).
    /// </summary>
    internal sealed class StoreSale : IDisposable
    {
        /// <summary>
        /// This is public because the receipt tests pass it to the print arguments and the fill
        /// context, so the templates read the same rows this class writes.
        /// </summary>
        public const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        /// <summary>
        /// Connects to master, because the RetailStore catalog cannot be opened before the database
        /// has been created.
        /// </summary>
        private const string Master = "Data Source=127.0.0.1,1433;Initial Catalog=master;User ID=sa;Password=RetailPos1;Connect Timeout=30";

        public readonly string Id = Guid.NewGuid().ToString();
        /// <summary>
        /// "LS", then six digits of the current time, then a random number from 1000 to 9999:
        /// twelve characters in all. The printing tests use it as the marker to find this sale's
        /// PDF, so it has to differ between runs.
        /// </summary>
        public readonly string Code = "LS" + DateTime.Now.ToString("HHmmss") + new Random().Next(1000, 9999);
        public readonly string GatheringId = Guid.NewGuid().ToString();
        /// <summary>
        /// Two items, matching the two Item inserts in the constructor; Dispose deletes both by
        /// these ids.
        /// </summary>
        private readonly string[] itemIds = { Guid.NewGuid().ToString(), Guid.NewGuid().ToString() };
        private readonly string settleId = Guid.NewGuid().ToString();

        static StoreSale()
        {
            // The DB_ID guard lets reruns skip creation when the database is already there.
            Execute(Master, "IF DB_ID('RetailStore') IS NULL CREATE DATABASE RetailStore");
            string script = File.ReadAllText(Path.Combine(Application.StartupPath, "../Data/Database/Store/40_Printing.sql"));
            // SqlCommand cannot run a script that contains GO separators, so the script is split
            // on lines holding only GO. Multiline makes ^ and $ match at each line.
            foreach (string batch in Regex.Split(script, @"^GO\s*$", RegexOptions.Multiline))
            {
                // Skips the empty pieces, such as the one that follows a trailing GO.
                if (batch.Trim().Length > 0) Execute(ConnectionString, batch);
            }
        }

        /// <summary>
        /// 可口可乐 2 × 3.50 and 薯片 1 × 8.80 (15.80), paid in cash: 20.00 tendered, 4.20 change, saved as the
        /// payment screen saves it (GatheringDataHelper): the change is a second, negative cash line.
        /// </summary>
        public StoreSale()
        {
            // This and the next insert create the item rows that the receipt's lines point to by
            // fchrItemID.
            Execute(ConnectionString, "INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, @p2)", itemIds[0], "6901939621257", "可口可乐");
            Execute(ConnectionString, "INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, @p2)", itemIds[1], "6924743915763", "薯片");
            // A fixed sale time, so the printed timestamp can be asserted exactly.
            Execute(ConnectionString, "INSERT INTO RetailVouch (fchrRetailVouchID, fchrCode, fdtmDate) VALUES (@p0, @p1, @p2)", Id, Code, new DateTime(2024, 5, 6, 10, 20, 30));
            // 2 × 3.50 = 7.00 for the first item.
            Execute(ConnectionString, "INSERT INTO RetailVouchDetail (fchrRetailVouchDetailID, fchrRetailVouchID, fchrItemID, flotQuantity, flotPrice, flotMoney) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                Guid.NewGuid().ToString(), Id, itemIds[0], 2.0, 3.5, 7.0);
            // 1 × 8.80 = 8.80 for the second item, so the sale totals 15.80.
            Execute(ConnectionString, "INSERT INTO RetailVouchDetail (fchrRetailVouchDetailID, fchrRetailVouchID, fchrItemID, flotQuantity, flotPrice, flotMoney) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                Guid.NewGuid().ToString(), Id, itemIds[1], 1.0, 8.8, 8.8);
            Execute(ConnectionString, "INSERT INTO SettleStyle (fchrSettleID, fchrSettleCode, fchrSettleName) VALUES (@p0, @p1, @p2)", settleId, "01", "现金");
            // The amount taken is the sale's 15.80; the change is 20.00 − 15.80 = 4.20.
            Execute(ConnectionString, "INSERT INTO GatheringVouch (fchrGatheringVouchID, fchrRetailVouchID, flotGatheringMoney, flotChangeMoney) VALUES (@p0, @p1, @p2, @p3)", GatheringId, Id, 15.8, 4.2);
            // The cash tendered, 20.00, carries ftinOrder 1.
            Execute(ConnectionString, "INSERT INTO GatheringVouchDetail (fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, flotMoney, ftinOrder) VALUES (@p0, @p1, @p2, @p3, @p4)",
                Guid.NewGuid().ToString(), GatheringId, settleId, 20.0, 1);
            // The change is saved as a second cash line of −4.20, with no ftinOrder. The receipt
            // tests assert that "-4.20" never prints.
            Execute(ConnectionString, "INSERT INTO GatheringVouchDetail (fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, flotMoney) VALUES (@p0, @p1, @p2, @p3)",
                Guid.NewGuid().ToString(), GatheringId, settleId, -4.2);
        }

        /// <summary>
        /// Deletes payment lines before the payment, and sale lines before the sale, in the reverse
        /// of the insert order.
        /// </summary>
        public void Dispose()
        {
            Execute(ConnectionString, "DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID = @p0", GatheringId);
            Execute(ConnectionString, "DELETE FROM GatheringVouch WHERE fchrGatheringVouchID = @p0", GatheringId);
            Execute(ConnectionString, "DELETE FROM SettleStyle WHERE fchrSettleID = @p0", settleId);
            Execute(ConnectionString, "DELETE FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", Id);
            Execute(ConnectionString, "DELETE FROM RetailVouch WHERE fchrRetailVouchID = @p0", Id);
            Execute(ConnectionString, "DELETE FROM Item WHERE fchrItemID IN (@p0, @p1)", itemIds[0], itemIds[1]);
        }

        private static void Execute(string connectionString, string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                for (int i = 0; i < values.Length; i++)
                {
                    command.Parameters.AddWithValue("@p" + i, values[i]);
                }
                // A new connection for every statement; it closes when the using blocks end.
                connection.Open();
                command.ExecuteNonQuery();
            }
        }
    }
}
