using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.IO.Compression;
using System.Windows.Forms;
using UFIDA.Retail.HotFix;
using Xunit;

namespace UFIDA.Retail.Tools.Tests
{
    /// <summary>
    /// The wizard's update client applying a store's patch package (UpdateFile/ beside the wizard) to a store
    /// installation, item by item as the wizard hands them over.
    /// </summary>
    public class HotFixTests : IDisposable
    {
        private readonly TestFolder folder = new TestFolder();
        private readonly UpdateClient client = new UpdateClient();
        private readonly List<string> messages = new List<string>();
        private readonly List<string> failures = new List<string>();
        private readonly string package;
        private readonly string store;

        public HotFixTests()
        {
            package = folder.Combine("package", "UpdateFile");
            store = folder.Combine("store");
            client.OutPutMsg += (message, progress, failed) => (failed ? failures : messages).Add(message);
        }

        public void Dispose()
        {
            folder.Dispose();
            // The wizard removes the backups when it finishes.
            string bak = Path.Combine(Application.StartupPath, "Bak");
            if (Directory.Exists(bak))
            {
                Directory.Delete(bak, true);
            }
        }

        private string Zip(string name, params string[] entries)
        {
            string zip = Path.Combine(package, name);
            Directory.CreateDirectory(package);
            using (ZipArchive archive = ZipFile.Open(zip, ZipArchiveMode.Create))
            {
                for (int i = 0; i < entries.Length; i += 2)
                {
                    using (StreamWriter writer = new StreamWriter(archive.CreateEntry(entries[i]).Open()))
                    {
                        writer.Write(entries[i + 1]);
                    }
                }
            }
            return zip;
        }

        [Fact]
        public void PackageFilesSettingsAndArchivesReachTheStore()
        {
            string oldExe = folder.Write("old", "store", "bin", "Sample.dll");
            folder.Write("new", "package", "UpdateFile", "Sample.dll");
            string settings = Zip("Settings.zip", "Receipt/单据_零售单模板.xml", "<Root />", "Config/Custom/Device.xml", "<Devices />");
            string pictures = Zip("Pictures.zip", "Logo/logo.txt", "logo");

            // The wizard joins the package folder and the item's file with backslashes.
            client.CopyFile(package + "\\Sample.dll", Path.Combine(store, "bin"), "Sample.dll", 1, true);
            client.ImportSettings(store, settings, 2);
            client.DeCompressFile(package + "\\Pictures.zip", Path.Combine(store, "Data"), 3);

            Assert.Empty(failures);
            Assert.Equal(3, messages.Count);
            Assert.Equal("new", File.ReadAllText(oldExe));
            Assert.Equal("old", File.ReadAllText(Path.Combine(Application.StartupPath, "Bak", "Sample.dll")));
            Assert.Equal("<Root />", File.ReadAllText(Path.Combine(store, "Data", "XML", "Receipt", "单据_零售单模板.xml")));
            Assert.True(File.Exists(Path.Combine(store, "Data", "XML", "Config", "Custom", "Device.xml")));
            Assert.Equal("logo", File.ReadAllText(Path.Combine(store, "Data", "Logo", "logo.txt")));
        }

        // A folder item on a store takes only the files written after the last patch, and moves the patch date on.
        [Fact]
        public void FolderItemTakesOnlyFilesNewerThanTheLastPatch()
        {
            DateTime lastPatch = new DateTime(2020, 1, 1);
            string older = folder.Write("older", "package", "UpdateFile", "Help", "old.htm");
            string newer = folder.Write("newer", "package", "UpdateFile", "Help", "sub", "new.htm");
            File.SetLastWriteTime(older, lastPatch.AddDays(-1));
            File.SetLastWriteTime(newer, lastPatch.AddDays(10));
            DateTime fileDateTime = lastPatch;

            client.CopyDirectoryForFront(package + "\\Help", Path.Combine(store, "Help"), 1, true, lastPatch, ref fileDateTime);

            Assert.Empty(failures);
            Assert.False(File.Exists(Path.Combine(store, "Help", "old.htm")));
            Assert.Equal("newer", File.ReadAllText(Path.Combine(store, "Help", "sub", "new.htm")));
            Assert.Equal(lastPatch.AddDays(10), fileDateTime);
        }

        // A failed item goes to the wizard as failed, with the item named, so that it offers Retry or Cancel.
        [Fact]
        public void FailedItemIsReportedAsFailed()
        {
            client.CopyFile(package + "\\Missing.dll", Path.Combine(store, "bin"), "Missing.dll", 4, true);
            client.DeCompressFile(folder.Write("not a zip", "package", "UpdateFile", "Broken.zip"), store, 5);

            Assert.Equal(2, failures.Count);
            Assert.Contains("Missing.dll", failures[0]);
            Assert.Contains("Broken.zip", failures[1]);
        }

        // A database script of the package runs batch by batch (split at GO) in the update's one transaction,
        // which the wizard commits when every item is done.
        [Fact]
        public void DatabaseScriptRunsInTheUpdateTransaction()
        {
            string script = folder.Write("CREATE TABLE HotFixSample (fchrCode varchar(20))\r\nGO\r\nINSERT INTO HotFixSample (fchrCode) VALUES ('A')\r\n  go  \r\nINSERT INTO HotFixSample (fchrCode) VALUES ('B')\r\n", "package", "UpdateFile", "Sample.sql");
            SqlConnection conn = new SqlConnection("Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1");
            SqlTransaction tran = null;
            try
            {
                client.ExeSqlFile(ref conn, ref tran, script, 1);

                Assert.Empty(failures);
                Assert.NotNull(tran);
                using (SqlCommand command = new SqlCommand("SELECT COUNT(*) FROM HotFixSample", conn, tran))
                {
                    Assert.Equal(2, Convert.ToInt32(command.ExecuteScalar()));
                }
            }
            finally
            {
                if (tran != null)
                {
                    tran.Rollback();
                }
                conn.Close();
            }
        }

        // The store's own settings file tells the wizard where the store is installed and whether it is an online
        // store, whose database is not patched from here.
        [Fact]
        public void StoreSettingsGiveInstallFolderAndKind()
        {
            string config = folder.Write("<?xml version=\"1.0\" encoding=\"utf-8\"?><configuration><appSettings>"
                + "<add key=\"useDataService\" value=\"true\" /><add key=\"databaseServer\" value=\"127.0.0.1\" />"
                + "<add key=\"UICultureName\" value=\"zh-CN\" />"
                + "</appSettings></configuration>", "store", "bin", "UFIDA.Retail.ControlPanel.exe.Config");

            FrontConfigurationReader reader = new FrontConfigurationReader(config);

            Assert.Equal(store, reader.InstallPath);
            Assert.True(reader.OnLine);
            Assert.Equal("zh-CN", reader.UICultureName);
        }
    }
}
