/*
 * Two xUnit test classes drive the frmDataMgmt dialog through Dialogs. The handler given to On
 * runs when the dialog opens. It sets the dialog's controls by reflection, clicks one button and
 * closes the form, so ShowDialog returns and the asserts then read the database through Store.
 * Each constructor inserts the rows a test needs, and Dispose removes them, on a fresh Guid set
 * per instance. The second class builds a database of its own, points the program at it with
 * Store.Use and points it back at RetailStore in Dispose.
 */
using System;
using System.Data;
using System.Windows.Forms;
using Xunit;

namespace UFIDA.Retail.Management.Tests
{
    /// <summary>
    /// 数据清理及初始化 (frmDataMgmt, a dialog of the menu): the voucher types picked, with the sales
    /// targets, are cleared up to the cutoff the user ticks; what is dated after it stays.
    /// </summary>
    public class DataClearTests : IDisposable
    {
        /// <summary>
        /// Dated 2000-06-01, before the 2001-01-01 cutoff, so it must be cleared; newVoucher is
        /// dated 2002-01-01, after the cutoff, so it must stay.
        /// </summary>
        private readonly string oldVoucher = Guid.NewGuid().ToString();
        private readonly string newVoucher = Guid.NewGuid().ToString();
        private readonly string oldTarget = Guid.NewGuid().ToString();

        public DataClearTests()
        {
            // The dialog reads the program's settings, which another test class may have left
            // pointing at its own database.
            Store.Use("RetailStore");
            Store.Execute("INSERT INTO InOutVouch (fchrInOutVouchID, fdtmDate) VALUES (@p0, '2000-06-01'), (@p1, '2002-01-01')", oldVoucher, newVoucher);
            // Each detail row reuses its voucher's id both as its own key and as the link to that
            // voucher.
            Store.Execute("INSERT INTO InOutVouchDetail (fchrInOutVouchDetailID, fchrInOutVouchID) VALUES (@p0, @p0), (@p1, @p1)", oldVoucher, newVoucher);
            Store.Execute("INSERT INTO SalesTargetPeriod (fchrSalesTargetPeriodID, fchrYear, fintPeriod, fdtmBeginDate, fdtmEndDate) VALUES (@p0, '2000', 1, '2000-01-01', '2000-12-31')", oldTarget);
        }

        public void Dispose()
        {
            // Removes whatever the clear left, which is at least newVoucher's rows, and all rows
            // if the test failed; detail rows go before their vouchers.
            Store.Execute("DELETE FROM InOutVouchDetail WHERE fchrInOutVouchID IN (@p0, @p1)", oldVoucher, newVoucher);
            Store.Execute("DELETE FROM InOutVouch WHERE fchrInOutVouchID IN (@p0, @p1)", oldVoucher, newVoucher);
            Store.Execute("DELETE FROM SalesTargetPeriod WHERE fchrSalesTargetPeriodID = @p0", oldTarget);
        }

        [Fact]
        public void PickedTypesAreClearedUpToTheCutoff()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmDataMgmt", delegate(Form form)
                {
                    ListBox list = Dialogs.Field<ListBox>(form, "listBoxData");
                    for (int i = 0; i < list.Items.Count; i++)
                    {
                        string type = (string)((DataRowView)list.Items[i])["fchrVoucherName"];
                        // Passing false deselects every other type, so only these two are cleared.
                        list.SetSelected(i, type == "inoutvouch" || type == "SalesTarget");
                    }
                    DateTimePicker cutoff = Dialogs.Field<DateTimePicker>(form, "dateTimePicker1");
                    // The cutoff only takes effect when its check box is ticked.
                    cutoff.Checked = true;
                    cutoff.Value = new DateTime(2001, 1, 1);
                    Dialogs.Field<Button>(form, "btn_ClearData").PerformClick();
                    // Closing the form is what lets ShowDialog below return.
                    form.Close();
                });
                new frmDataMgmt().ShowDialog();

                // The texts of the message boxes shown become the first assert's failure text, so
                // a failed clear shows what the program reported.
                string messages = string.Join(" | ", dialogs.Messages.ToArray());
                Assert.True(0 == Convert.ToInt32(Store.Scalar("SELECT COUNT(*) FROM InOutVouch WHERE fchrInOutVouchID = @p0", oldVoucher)), messages);
                Assert.Equal(0, Convert.ToInt32(Store.Scalar("SELECT COUNT(*) FROM InOutVouchDetail WHERE fchrInOutVouchID = @p0", oldVoucher)));
                Assert.Equal(0, Convert.ToInt32(Store.Scalar("SELECT COUNT(*) FROM SalesTargetPeriod WHERE fchrSalesTargetPeriodID = @p0", oldTarget)));
                // Checked on the detail table, so a clear that removed later voucher details would
                // fail here.
                Assert.Equal(1, Convert.ToInt32(Store.Scalar("SELECT COUNT(*) FROM InOutVouchDetail WHERE fchrInOutVouchID = @p0", newVoucher)));
            }
        }
    }
}

namespace UFIDA.Retail.Management.Tests
{
    /// <summary>
    /// 数据清理及初始化 › 系统初始化 (frmDataMgmt, without the backup before it): the tables that the shipped
    /// BaseTableConfig.xml names keep their rows, every other table is emptied and the data status is reset.
    /// It runs on a database of its own, so that the store's database stays as it is for other tests.
    /// </summary>
    public class SystemInitializationTests : IDisposable
    {
        /// <summary>
        /// The database is dropped and created anew around each test, so it starts empty apart from
        /// the tables below.
        /// </summary>
        private const string Database = "MgmtInitTest";

        public SystemInitializationTests()
        {
            // Drops a copy left behind by a run that stopped before Dispose.
            Store.ExecuteIn("master", "IF DB_ID('" + Database + "') IS NOT NULL DROP DATABASE " + Database);
            Store.ExecuteIn("master", "CREATE DATABASE " + Database);
            Store.ExecuteIn(Database, "CREATE TABLE Setting (fchrCode varchar(40) NOT NULL PRIMARY KEY, fchrValue nvarchar(200) NULL)");
            // DataStatus starts at '1' so that the reset to '0' asserted below can be seen.
            Store.ExecuteIn(Database, "INSERT INTO Setting (fchrCode, fchrValue) VALUES ('DataStatus', '1'), ('LastSysInitDateTime', NULL)");
            Store.ExecuteIn(Database, "CREATE TABLE Operator (fchrLoginName varchar(40) NOT NULL PRIMARY KEY)");
            Store.ExecuteIn(Database, "INSERT INTO Operator (fchrLoginName) VALUES ('SYSTEM')");
            Store.ExecuteIn(Database, "CREATE TABLE InOutVouch (fchrInOutVouchID varchar(40) NOT NULL PRIMARY KEY)");
            Store.ExecuteIn(Database, "INSERT INTO InOutVouch (fchrInOutVouchID) VALUES ('voucher')");
            Store.Use(Database);
        }

        public void Dispose()
        {
            // Pooled connections from the test keep the database in use, and SQL Server will not
            // drop a database that is in use.
            System.Data.SqlClient.SqlConnection.ClearAllPools();
            Store.ExecuteIn("master", "IF DB_ID('" + Database + "') IS NOT NULL DROP DATABASE " + Database);
            Store.Use("RetailStore");
        }

        [Fact]
        public void InitializationKeepsTheBaseTablesAndEmptiesTheOthers()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmDataMgmt", delegate(Form form)
                {
                    // Unticked, so initialization runs without taking a backup first.
                    Dialogs.Field<CheckBox>(form, "checkBoxAutoBackupDatabase").Checked = false;
                    Dialogs.Field<Button>(form, "btn_SysInit").PerformClick();
                    form.Close();
                });
                new frmDataMgmt().ShowDialog();

                string messages = string.Join(" | ", dialogs.Messages.ToArray());
                Assert.True(0 == Convert.ToInt32(Store.ScalarIn(Database, "SELECT COUNT(*) FROM InOutVouch")), messages);
                // Operator keeps its one row, as a base table.
                Assert.Equal(1, Convert.ToInt32(Store.ScalarIn(Database, "SELECT COUNT(*) FROM Operator")));
                Assert.Equal("0", Store.ScalarIn(Database, "SELECT fchrValue FROM Setting WHERE fchrCode = 'DataStatus'"));
            }
        }
    }
}
