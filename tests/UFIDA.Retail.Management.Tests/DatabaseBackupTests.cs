using System;
using System.Data.SqlClient;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.Management.Tests
{
    /// <summary>
    /// 工具 › 数据库工具 (the main window's FrmDatabaseBackup and FrmDatabaseRestore): a backup, then a
    /// restore of it from the backup list, brings back a row deleted in between. It runs on a database
    /// of its own, so that the store's database stays as it is for other tests.
    /// </summary>
    public class DatabaseBackupTests : IDisposable
    {
        private const string Database = "MgmtBackupTest";
        private readonly string installDir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());

        public DatabaseBackupTests()
        {
            Store.ExecuteIn("master", "IF DB_ID('" + Database + "') IS NOT NULL DROP DATABASE " + Database);
            Store.ExecuteIn("master", "CREATE DATABASE " + Database);
            Store.ExecuteIn(Database, "CREATE TABLE Kept (fchrID varchar(40) NOT NULL PRIMARY KEY)");
            Store.ExecuteIn(Database, "INSERT INTO Kept (fchrID) VALUES ('row')");
            Store.Use(Database);
            AppConfig.Instance.InstallDir = installDir;
        }

        public void Dispose()
        {
            SqlConnection.ClearAllPools();
            Store.ExecuteIn("master", "IF DB_ID('" + Database + "') IS NOT NULL DROP DATABASE " + Database);
            Store.Use("RetailStore");
            AppConfig.Instance.InstallDir = null;
            if (Directory.Exists(installDir))
            {
                Directory.Delete(installDir, true);
            }
        }

        [Fact]
        public void RestoringTheBackupBringsBackADeletedRow()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FrmDatabaseBackup", delegate(Form form) { Dialogs.Field<Button>(form, "btnBackup").PerformClick(); });
                new FrmDatabaseBackup().ShowDialog();
                Store.ExecuteIn(Database, "DELETE FROM Kept");

                dialogs.On("FrmDatabaseRestore", delegate(Form form)
                {
                    Dialogs.Field<ListView>(form, "listViewBackup").Items[0].Selected = true;
                    Dialogs.Field<Button>(form, "btnRestore").PerformClick();
                });
                new FrmDatabaseRestore().ShowDialog();

                Assert.True(1 == Convert.ToInt32(Store.ScalarIn(Database, "SELECT COUNT(*) FROM Kept")), string.Join(" | ", dialogs.Messages.ToArray()));
            }
        }
    }
}
