using System;
using System.Data.SqlClient;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.Management.Tests
{
    /// <summary>
    /// 工具 › 数据库工具 (the main window's FrmDatabaseBackup and FrmDatabaseRestore): a backup to a file the
    /// user chose is listed by the installation's backup list, and a restore of it from that list brings
    /// back a row deleted in between. It runs on a database of its own, so that the store's database stays
    /// as it is for other tests, and gives the installation's backup list back as it was.
    /// </summary>
    public class DatabaseBackupTests : IDisposable
    {
        private const string Database = "MgmtBackupTest";
        private readonly string chosenFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".bak");
        private readonly string backupList = Path.Combine(AppConfig.Instance.InstallDir, "Backup/BackupInfo.xml");
        private readonly byte[] oldBackupList;

        public DatabaseBackupTests()
        {
            Store.ExecuteIn("master", "IF DB_ID('" + Database + "') IS NOT NULL DROP DATABASE " + Database);
            Store.ExecuteIn("master", "CREATE DATABASE " + Database);
            Store.ExecuteIn(Database, "CREATE TABLE Kept (fchrID varchar(40) NOT NULL PRIMARY KEY)");
            Store.ExecuteIn(Database, "INSERT INTO Kept (fchrID) VALUES ('row')");
            Store.Use(Database);
            oldBackupList = File.Exists(backupList) ? File.ReadAllBytes(backupList) : null;
        }

        public void Dispose()
        {
            SqlConnection.ClearAllPools();
            Store.ExecuteIn("master", "IF DB_ID('" + Database + "') IS NOT NULL DROP DATABASE " + Database);
            Store.Use("RetailStore");
            File.Delete(chosenFile);
            if (oldBackupList != null)
            {
                File.WriteAllBytes(backupList, oldBackupList);
            }
            else
            {
                File.Delete(backupList);
            }
        }

        [Fact]
        public void ABackupToAChosenFileIsListedAndRestored()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FrmDatabaseBackup", delegate(Form form)
                {
                    Dialogs.Field<TextBox>(form, "txtBackupFilePath").Text = chosenFile;
                    Dialogs.Field<Button>(form, "btnBackup").PerformClick();
                });
                new FrmDatabaseBackup().ShowDialog();
                Store.ExecuteIn(Database, "DELETE FROM Kept");
                using (FrmDatabaseRestore restore = new FrmDatabaseRestore())
                {
                    ListView list = Dialogs.Field<ListView>(restore, "listViewBackup");
                    Assert.True(list.Items.Count > 0 && list.Items[0].SubItems[2].Text == chosenFile, string.Join(" | ", dialogs.Messages.ToArray()));
                }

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
