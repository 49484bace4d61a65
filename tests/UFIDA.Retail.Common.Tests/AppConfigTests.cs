/*
 * Checks AppConfig.Instance, a shared object, by round trips through real config files. One test
 * saves settings into the test host's own exe config and loads them back. The other loads a
 * hand-written temporary config that has a cultures section group. Both tests change the shared
 * instance, so they sit in the SysPara collection, which runs its classes one at a time. Each test
 * restores or deletes the file it touched in a finally block.
 */
using System.Configuration;
using System.IO;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.Common.Tests
{
    [Collection("SysPara")]
    public class AppConfigTests
    {
        [Fact]
        public void SavedSettingsLoadBackWithTheDatabasePasswordEncrypted()
        {
            // SaveSettings writes the running program's own config file (here the test host's);
            // it is put back as it was afterwards.
            string configPath = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).FilePath;
            // The file may not exist yet for a fresh test host; existed decides whether the
            // finally block puts the old bytes back or deletes the file that SaveSettings created.
            bool existed = File.Exists(configPath);
            byte[] original = existed ? File.ReadAllBytes(configPath) : null;
            AppConfig config = AppConfig.Instance;
            try
            {
                config.SSPIEnabled = false;
                config.DatabaseServer = "127.0.0.1,1433";
                config.DatabaseName = "RetailStore";
                config.DatabaseUserName = "sa";
                config.DatabasePassowrd = "RetailPos1";
                config.WebServerAddress = "127.0.0.1";
                config.WebServerPort = 8080;
                config.NetworkCredentialPassword = "proxy secret";
                Assert.True(config.SaveSettings());

                // Reading the raw file text shows that neither password was written in plain form;
                // these assertions prove only that it is absent, not how it was encoded.
                string text = File.ReadAllText(configPath);
                Assert.DoesNotContain("RetailPos1", text);
                Assert.DoesNotContain("proxy secret", text);

                // Clearing these fields first means the asserted values can only come from the
                // file that LoadSettings reads, not from what was still in memory.
                config.DatabasePassowrd = null;
                config.NetworkCredentialPassword = null;
                config.WebServerPort = 0;
                Assert.True(config.LoadSettings(configPath));
                Assert.Equal("RetailPos1", config.DatabasePassowrd);
                Assert.Equal("proxy secret", config.NetworkCredentialPassword);
                Assert.Equal(8080, config.WebServerPort);
                // Both connection strings are built from the loaded fields: the normal one carries
                // the decrypted password, and the master one sets Initial Catalog to master
                // whatever DatabaseName holds.
                Assert.Contains("Password=RetailPos1", config.GetConnectionString());
                Assert.Contains("Initial Catalog=master", config.GetMasterConnectionString());
            }
            finally
            {
                if (existed)
                {
                    File.WriteAllBytes(configPath, original);
                }
                else
                {
                    File.Delete(configPath);
                }
            }
        }

        [Fact]
        public void CulturesComeFromTheConfigFileCulturesGroup()
        {
            // A GUID in the file name keeps the temporary config unique to this run.
            string path = Path.Combine(Path.GetTempPath(), "CommonTests" + System.Guid.NewGuid().ToString("N") + ".config");
            File.WriteAllText(path,
                "<?xml version='1.0' encoding='utf-8'?><configuration><configSections><sectionGroup name='cultures'>"
                + "<section name='culture0' type='UFIDA.Retail.Common.CultureConfigurationSection,UFIDA.Retail.Common'/>"
                + "<section name='culture2' type='UFIDA.Retail.Common.CultureConfigurationSection,UFIDA.Retail.Common'/>"
                + "</sectionGroup></configSections><cultures><culture0 index='0' desc='简体中文' code='zh-CN'/>"
                + "<culture2 index='2' desc='English' code='en-US'/></cultures>"
                + "<appSettings><add key='databaseName' value='Shop'/><add key='UICultureName' value='en-US'/></appSettings></configuration>");
            try
            {
                Assert.True(AppConfig.Instance.LoadSettings(path));
                // Sections culture0 and culture2 give exactly two codes in index order; the
                // missing index 1 adds no entry.
                Assert.Equal(new[] { "zh-CN", "en-US" }, AppConfig.Instance.SupporttingCultures);
                Assert.Equal("Shop", AppConfig.Instance.DatabaseName);
                Assert.Equal("en-US", AppConfig.Instance.UICultureName);
                // An absent password key loads as empty, not as a decryption failure.
                Assert.Equal("", AppConfig.Instance.DatabasePassowrd);
            }
            finally
            {
                File.Delete(path);
            }
        }
    }
}
