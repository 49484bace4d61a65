/*
 * Checks that ServerConfig saves its settings to App.config under cdxs\bin beside the test folder
 * and reads them back. It also checks how the connection strings are built from those settings.
 * Any existing config file is kept and restored, and a folder the test created is removed again.
 */
using System;
using System.IO;
using UFIDA.Retail.DataExchange;
using Xunit;

namespace UFIDA.Retail.DataExchange.Tests
{
    public class ServerConfigTests
    {
        // The head office's settings: saved by SetConfigObject into <install>\cdxs\bin\App.config and read back,
        // with the password kept encoded and given in clear in the connection strings.
        [Fact]
        public void SavedSettingsComeBackAndMakeTheConnectionStrings()
        {
            // The install root is the parent of the test's base directory, so the file lands in
            // <root>\cdxs\bin\App.config.
            string root = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.FullName;
            string dir = Path.Combine(root, "cdxs", "bin");
            // Remembers whether the folder existed, so cleanup removes only what the test created.
            bool made = !Directory.Exists(dir);
            Directory.CreateDirectory(dir);
            string file = Path.Combine(dir, "App.config");
            // An existing config is read in full so it can be written back afterwards.
            string kept = File.Exists(file) ? File.ReadAllText(file) : null;
            try
            {
                ServerConfig config = new ServerConfig();
                config.DataServer = "127.0.0.1";
                config.DataBase = "CDXS";
                config.BackDataBase = "BackOffice";
                config.DataUser = "sa";
                // The password is stored in encoded form, while the connection string must contain
                // it in clear (p@ss), so reading it back decodes it.
                config.DataPassowrd = ServerConfig.Encrypt("p@ss");
                config.GiftToken = false;
                ServerConfig.SetConfigObject(config);

                ServerConfig read = ServerConfig.GetConfigObject();
                Assert.False(read.GiftToken);
                // The back connection string uses BackDataBase as its catalog, with a 60 second
                // connect timeout and a pool of at most 512.
                Assert.Equal("DATA SOURCE=127.0.0.1;INITIAL CATALOG=BackOffice;USER ID=sa;PASSWORD=p@ss;CONNECT TIMEOUT=60;Max Pool Size=512",
                    read.GetBackConnectionString());
                // Given a catalog name, the back connection string uses it instead of
                // BackDataBase.
                Assert.Contains("INITIAL CATALOG=master;", read.GetBackConnectionString("master"));

                read.DataUser = "";
                // With no user the connection string cannot be built; Assert.Throws requires
                // exactly Exception, not a subclass.
                Assert.Throws<Exception>(() => read.GetConnectionString());
            }
            finally
            {
                // Restores the old file if there was one. Otherwise it deletes the whole cdxs tree
                // when the test made the folder, or only the file when the folder was already
                // there.
                if (kept != null) File.WriteAllText(file, kept);
                else if (made) Directory.Delete(Path.Combine(root, "cdxs"), true);
                else File.Delete(file);
            }
        }
    }
}
