/*
 * Runs the SqlAccess helpers against a live SQL Server database. xUnit builds a new instance for
 * every test, so each test works on its own table, which the constructor creates and Dispose
 * drops. Rows go in through ExecuteNonQuery, ExecuteCommands or bulk copy, and are read back
 * through the scalar, table, dataset and reader helpers. The test itself takes transactions from
 * BeginTransaction and commits or rolls them back. The checks after a transaction read over a new
 * connection, so they see only what was kept.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;
using Xunit;

namespace UFIDA.Retail.Utility.Tests
{
    /// <summary>
    /// Runs against the SQL Server stand-in (stubs/SqlServer) on a table of its own.
    /// </summary>
    public class SqlAccessTests : IDisposable
    {
        /// <summary>
        /// Every test and helper uses this string. The login test builds its failing strings by
        /// replacing the password, the server-and-port part and the Connect Timeout part, so those
        /// substrings must stay written exactly as they are.
        /// </summary>
        private const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=master;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        /// <summary>
        /// Twelve hex digits of a new Guid give a name of letters and digits only. It can be joined
        /// into SQL unquoted, and the procedure test derives its procedure name from it.
        /// </summary>
        private readonly string table = "UtilityTest" + Guid.NewGuid().ToString("N").Substring(0, 12);

        /// <summary>
        /// The primary key on fchrCode is what makes a repeated insert fail in the ExecuteCommands
        /// test. The other two columns allow NULL, so an insert may give fchrCode alone.
        /// </summary>
        public SqlAccessTests()
        {
            SqlAccess.ExecuteNonQuery(ConnectionString, CommandType.Text,
                "CREATE TABLE " + table + " (fchrCode varchar(20) NOT NULL PRIMARY KEY, fchrName nvarchar(50) NULL, flotQuantity float NULL)");
        }

        public void Dispose()
        {
            SqlAccess.ExecuteNonQuery(ConnectionString, CommandType.Text, "DROP TABLE " + table);
        }

        /// <summary>
        /// Uses the transaction overload, so the row is written on the transaction's connection and
        /// is kept or undone with it. It returns the affected-row count, which is 1 for a new code.
        /// </summary>
        private int Insert(IDbTransaction transaction, string code, string name, double quantity)
        {
            return SqlAccess.ExecuteNonQuery(transaction, CommandType.Text,
                "INSERT INTO " + table + " (fchrCode, fchrName, flotQuantity) VALUES (@code, @name, @quantity)",
                new SqlParameter("@code", code), new SqlParameter("@name", name), new SqlParameter("@quantity", quantity));
        }

        /// <summary>
        /// Reads over a new connection, outside any transaction, so after a rollback it shows
        /// whether anything was kept.
        /// </summary>
        private int Count()
        {
            return Convert.ToInt32(SqlAccess.ExecuteScalar(ConnectionString, CommandType.Text, "SELECT COUNT(*) FROM " + table));
        }

        [Fact]
        public void NonQueryWithParametersThenScalarTableAndDataset()
        {
            SqlParameter[] parameters = { new SqlParameter("@code", "A01"), new SqlParameter("@name", "苹果"), new SqlParameter("@quantity", 2.5) };
            string insert = "INSERT INTO " + table + " (fchrCode, fchrName, flotQuantity) VALUES (@code, @name, @quantity)";
            Assert.Equal(1, SqlAccess.ExecuteNonQuery(ConnectionString, CommandType.Text, insert, parameters));
            // Callers pass the same parameter objects to the next call.
            parameters[0].Value = "A02";
            // This second call works only if the first call left the parameters free of its
            // command, since ADO.NET rejects a SqlParameter that another command's collection
            // still holds.
            Assert.Equal(1, SqlAccess.ExecuteNonQuery(ConnectionString, CommandType.Text, insert, parameters));

            object name = SqlAccess.ExecuteScalar(ConnectionString, CommandType.Text,
                "SELECT fchrName FROM " + table + " WHERE fchrCode = @code", new SqlParameter("@code", "A01"));
            Assert.Equal("苹果", name);

            // Only @code changed, so both rows carry @quantity 2.5. Ordered by code, A01 is row 0
            // and A02 is row 1.
            DataTable rows = SqlAccess.ExecuteDataTable(ConnectionString, "SELECT fchrCode, flotQuantity FROM " + table + " ORDER BY fchrCode");
            Assert.Equal(2, rows.Rows.Count);
            Assert.Equal("A02", rows.Rows[1]["fchrCode"]);
            Assert.Equal(2.5, rows.Rows[1]["flotQuantity"]);

            // @min is 1 and both rows hold 2.5, so both match; the one SELECT fills Tables[0].
            DataSet ds = SqlAccess.ExecuteDataset(ConnectionString, CommandType.Text,
                "SELECT * FROM " + table + " WHERE flotQuantity > @min", new SqlParameter("@min", 1));
            Assert.Equal(2, ds.Tables[0].Rows.Count);
        }

        [Fact]
        public void ReaderOnAnOpenConnection()
        {
            SqlAccess.ExecuteNonQuery(ConnectionString, CommandType.Text, "INSERT INTO " + table + " VALUES ('B01', N'梨', 3)");
            // Created unopened and outside a using block. The test opens it through SqlAccess.Open
            // and closes it through SqlAccess.Close, checking the state on each side.
            SqlConnection connection = new SqlConnection(ConnectionString);
            try
            {
                SqlAccess.Open(connection);
                using (IDataReader reader = SqlAccess.ExecuteReader(connection, CommandType.Text,
                    "SELECT fchrName, flotQuantity FROM " + table + " WHERE fchrCode = @code", new SqlParameter("@code", "B01")))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("梨", reader.GetString(0));
                    Assert.Equal(3.0, reader.GetDouble(1));
                    Assert.False(reader.Read());
                }
                // The caller's connection stays open after the reader closes.
                Assert.Equal(ConnectionState.Open, connection.State);
            }
            finally
            {
                SqlAccess.Close(connection);
            }
            Assert.Equal(ConnectionState.Closed, connection.State);
        }

        [Fact]
        public void TransactionCommitKeepsAndRollbackDropsTheRows()
        {
            // BeginTransaction receives the connection unopened. Both transactions run on it in
            // turn, and the second begins only after the first is committed.
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            {
                IDbTransaction transaction = SqlAccess.BeginTransaction(connection);
                Insert(transaction, "C01", "桃", 1);
                // Reads inside the transaction see its own rows.
                Assert.Equal(1, Convert.ToInt32(SqlAccess.ExecuteScalar(transaction, CommandType.Text, "SELECT COUNT(*) FROM " + table)));
                transaction.Commit();

                // This rollback undoes both C02's insert and C01's delete, so only the committed
                // C01 remains.
                transaction = SqlAccess.BeginTransaction(connection);
                Insert(transaction, "C02", "李", 1);
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, "DELETE FROM " + table + " WHERE fchrCode = 'C01'");
                transaction.Rollback();
            }

            DataTable rows = SqlAccess.ExecuteDataTable(ConnectionString, "SELECT fchrCode FROM " + table);
            Assert.Single(rows.Rows);
            Assert.Equal("C01", rows.Rows[0]["fchrCode"]);
        }

        [Fact]
        public void CommandsRollBackTogetherWhenOneFails()
        {
            string insert = "INSERT INTO " + table + " (fchrCode) VALUES ('D01')";
            // The second copy of the same insert breaks the primary key. A count of 0 afterwards
            // shows the first insert was undone too.
            Assert.ThrowsAny<SqlException>(() => SqlAccess.ExecuteCommands(ConnectionString, insert, insert));
            Assert.Equal(0, Count());

            // The UPDATE can find D01 only because it runs after the insert in the same call.
            SqlAccess.ExecuteCommands(ConnectionString, insert, "UPDATE " + table + " SET fchrName = N'改' WHERE fchrCode = 'D01'");
            Assert.Equal("改", SqlAccess.ExecuteScalar(ConnectionString, CommandType.Text, "SELECT fchrName FROM " + table));
        }

        [Fact]
        public void BulkCopyWritesEachTableInTheTransaction()
        {
            DataSet ds = new DataSet();
            // The DataTable takes the target table's name and two of its column names; fchrName is
            // absent.
            DataTable rows = ds.Tables.Add(table);
            rows.Columns.Add("fchrCode", typeof(string));
            rows.Columns.Add("flotQuantity", typeof(double));
            rows.Rows.Add("E01", 1.5);
            rows.Rows.Add("E02", 2.5);

            using (SqlConnection connection = new SqlConnection(ConnectionString))
            {
                IDbTransaction transaction = SqlAccess.BeginTransaction(connection);
                // The rollback and the zero count right after show that the copy went in under the
                // transaction.
                SqlAccess.ExecuteSqlBulkCopy(transaction, ConnectionString, ds);
                transaction.Rollback();
                Assert.Equal(0, Count());

                // The same rows are copied again; E01 and E02 do not clash because the first copy
                // was rolled back.
                transaction = SqlAccess.BeginTransaction(connection);
                SqlAccess.ExecuteSqlBulkCopy(transaction, ConnectionString, ds);
                transaction.Commit();
            }
            // 1.5 + 2.5 = 4.0, so both rows were kept exactly once.
            Assert.Equal(4.0, Convert.ToDouble(SqlAccess.ExecuteScalar(ConnectionString, CommandType.Text, "SELECT SUM(flotQuantity) FROM " + table)));
        }

        [Fact]
        public void FillDatasetNamesTheResultSetsAndPages()
        {
            for (int i = 1; i <= 5; i++)
            {
                SqlAccess.ExecuteNonQuery(ConnectionString, CommandType.Text, "INSERT INTO " + table + " (fchrCode, flotQuantity) VALUES (@code, @i)",
                    new SqlParameter("@code", "F0" + i), new SqlParameter("@i", i));
            }
            DataSet ds = new DataSet();
            // Two SELECTs run in one batch, and the names go to the result sets in order. Main
            // gets F01's single row; Detail gets the rows with quantity 4 and 5.
            SqlAccess.FillDataset(ConnectionString, CommandType.Text,
                "SELECT * FROM " + table + " WHERE fchrCode = 'F01'; SELECT * FROM " + table + " WHERE flotQuantity > 3",
                ds, new string[] { "Main", "Detail" });
            Assert.Single(ds.Tables["Main"].Rows);
            Assert.Equal(2, ds.Tables["Detail"].Rows.Count);

            // The same DataSet gains a third table, Page. With F01 to F05 in order, the two 2s
            // must select F03 and F04, the third and fourth rows.
            SqlAccess.FillDataset(ConnectionString, CommandType.Text, "SELECT fchrCode FROM " + table + " ORDER BY fchrCode", ds, "Page", 2, 2);
            Assert.Equal(new object[] { "F03", "F04" }, new object[] { ds.Tables["Page"].Rows[0][0], ds.Tables["Page"].Rows[1][0] });
        }

        [Fact]
        public void StoredProcedureTakesValuesInOrderOrNamedParameters()
        {
            string procedure = table + "Get";
            SqlAccess.ExecuteNonQuery(ConnectionString, CommandType.Text, "INSERT INTO " + table + " VALUES ('G01', N'枣', 7)");
            SqlAccess.ExecuteNonQuery(ConnectionString, CommandType.Text,
                "CREATE PROCEDURE " + procedure + " @code varchar(20), @min float AS SELECT fchrName FROM " + table + " WHERE fchrCode = @code AND flotQuantity >= @min");
            try
            {
                // Unnamed values follow the procedure's declared order, @code then @min. G01's
                // quantity 7 is at least 5, so one row returns.
                DataSet ds = SqlAccess.ExecuteDataset(ConnectionString, procedure, "G01", 5);
                Assert.Equal("枣", ds.Tables[0].Rows[0][0]);

                // The named parameters are listed in reverse of their declared order. @min 8
                // exceeds G01's 7, so no row should come back.
                using (SqlConnection connection = new SqlConnection(ConnectionString))
                using (IDataReader reader = SqlAccess.ExecuteReader(connection, procedure, new SqlParameter("@min", 8), new SqlParameter("@code", "G01")))
                {
                    Assert.False(reader.Read());
                }
            }
            finally
            {
                // Dropped in the finally, because dropping the table in Dispose does not remove a
                // procedure that refers to it.
                SqlAccess.ExecuteNonQuery(ConnectionString, CommandType.Text, "DROP PROCEDURE " + procedure);
            }
        }

        [Fact]
        public void ConnectionTestReportsTheLoginError()
        {
            int errNumber = 0;
            Assert.True(SqlAccess.TestDbConnection(ConnectionString, ref errNumber));

            // The sale and stock screens connect with the settings of the program's config file.
            Assert.True(SqlAccess.TestDbConnection(SqlAccess.GetConnectionString(), ref errNumber));

            // Only the password differs, so the server itself refuses the login with error 18456.
            Assert.False(SqlAccess.TestDbConnection(ConnectionString.Replace("RetailPos1", "wrong"), ref errNumber));
            // The start-up check repairs the database for a server's error, but not for -1, an
            // unreachable server.
            Assert.Equal(18456, errNumber);

            // Port 1 with a two-second timeout fails quickly without reaching a server. errNumber
            // still holds 18456 from the call above, so the -1 proves it was overwritten.
            Assert.False(SqlAccess.TestDbConnection(ConnectionString.Replace("127.0.0.1,1433", "127.0.0.1,1").Replace("Connect Timeout=30", "Connect Timeout=2"), ref errNumber));
            Assert.Equal(-1, errNumber);
        }
    }
}
