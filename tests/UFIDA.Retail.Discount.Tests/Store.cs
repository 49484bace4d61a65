/*
 * Tracks every row a test inserts and deletes those rows again, and sets the shared settings and
 * message texts that the code under test reads. The constructor fills SysPara and the static
 * ItemData and DiscountData fields before any test code runs. Insert writes a row through Execute
 * and records the row's first column and value. Delete records a row without touching the
 * database. Dispose walks that list backwards, so rows added last are deleted first.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.Discount.Tests
{
    /// <summary>
    /// The store database of the SQL Server stand-in (created from Data/Database/Store), the settings the
    /// sale screen loads, and the test's own rows, removed again on Dispose.
    /// </summary>
    internal sealed class Store : IDisposable
    {
        /// <summary>
        /// Each connection that Scalar and Execute open uses this string, and the constructor
        /// registers the same string as SysConn for the code under test.
        /// </summary>
        public const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        /// <summary>
        /// Holds one entry per recorded row: the key is "table.column" and the value is the text of
        /// that column's value. Dispose reads the list back to front.
        /// </summary>
        private readonly List<KeyValuePair<string, string>> rows = new List<KeyValuePair<string, string>>();

        /// <summary>
        /// Resolves to the parent of the application's startup folder; the Data folder and the
        /// message XML are found under it.
        /// </summary>
        public static readonly string Root = Path.GetFullPath(Path.Combine(Application.StartupPath, ".."));

        public Store()
        {
            // These values live in the static SysPara and ItemData state, which every test in the
            // process shares; each new Store sets them again.
            SysPara.AddSysPara("SysConn", ConnectionString);
            SysPara.AddSysPara("PriceDecimalDigits", 2);
            SysPara.AddSysPara("QuantityDecimalDigits", 2);
            SysPara.AddSysPara("MoneyDecimalDigits", 2);
            SysPara.AddSysPara("DataPath", Path.Combine(Root, "Data"));
            XmlDocument messages = new XmlDocument();
            messages.Load(Path.Combine(Root, "Data/XML/Receipt/单据_零售单消息提示.xml"));
            ItemData.RetailXmlMessage = messages.DocumentElement;
            ItemData.IsSaleState = true;
            // Clears any member discount level that an earlier test left in the static field.
            DiscountData.objVipDiscountLevel = null;
        }

        /// <summary>
        /// Inserts a row (column, value pairs) that Dispose deletes by its first column.
        /// </summary>
        public void Insert(string table, params object[] columnValues)
        {
            // Arguments come in column, value pairs. For ("Item", "fchrItemID", id,
            // "fchrItemCode", c), names becomes [fchrItemID, fchrItemCode] and values becomes
            // [@p0, @p1]. An odd count runs past the array at columnValues[i + 1].
            List<string> names = new List<string>();
            List<string> values = new List<string>();
            object[] parameters = new object[columnValues.Length / 2];
            for (int i = 0; i < columnValues.Length; i += 2)
            {
                names.Add((string)columnValues[i]);
                values.Add("@p" + (i / 2));
                // Each value travels as a parameter named by its pair's position, which matches
                // the names that Command gives.
                parameters[i / 2] = columnValues[i + 1];
            }
            // Only the table and column names are written into the SQL text; the values are passed
            // as @p parameters.
            Execute("INSERT INTO " + table + " (" + string.Join(", ", names.ToArray()) + ") VALUES (" + string.Join(", ", values.ToArray()) + ")", parameters);
            // Dispose deletes by this key, so the first column passed should identify the row.
            rows.Add(new KeyValuePair<string, string>(table + "." + names[0], Convert.ToString(columnValues[1])));
        }

        /// <summary>
        /// Queues a row for Dispose to delete and runs nothing now. Because Dispose splits the key
        /// on '.', table and column names must contain no dot.
        /// </summary>
        public void Delete(string table, string key, string value)
        {
            rows.Add(new KeyValuePair<string, string>(table + "." + key, value));
        }

        public object Scalar(string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlCommand command = Command(connection, sql, values))
            {
                connection.Open();
                return command.ExecuteScalar();
            }
        }

        public void Execute(string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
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
                // A null argument becomes DBNull.Value, so the parameter is still sent to SQL
                // Server as NULL.
                command.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            }
            return command;
        }

        public void Dispose()
        {
            // Deletes in reverse order of recording, so a row inserted after another (for example
            // a serial number after its voucher line) is removed before it.
            for (int i = rows.Count - 1; i >= 0; i--)
            {
                string[] parts = rows[i].Key.Split('.');
                Execute("DELETE FROM " + parts[0] + " WHERE " + parts[1] + " = @p0", rows[i].Value);
            }
        }
    }
}
