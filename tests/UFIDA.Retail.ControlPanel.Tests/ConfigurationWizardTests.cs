/*
 * Drives the configuration wizard dialog from inside its own Shown handler, clicking its buttons
 * and typing into controls it finds by name. Meanwhile a 50 ms WinForms timer watches
 * Application.OpenForms and dismisses each message box with OK, after recording its caption or its
 * text. The first test keeps the executable's config file bytes and runs the wizard to Finish. It
 * then reloads AppConfig from that file to check the typed values, and writes back or deletes the
 * file afterwards. The second test fills the same server pages, clicks the store button and
 * expects exactly one message text.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Configuration;
using Xunit;

namespace UFIDA.Retail.ControlPanel.Tests
{
    /// <summary>
    /// The menu's 配置向导 (019 FrmConfigurationWizzard, opened as a dialog): a user goes through its
    /// pages, enters the database, web server and receipt printer, and finishes; the settings are
    /// then in the program's config file (here the test host's, put back as it was afterwards).
    /// </summary>
    public class ConfigurationWizardTests
    {
        [Fact]
        public void FinishedWizardSavesThePagesSettingsInTheConfig()
        {
            // The path OpenExeConfiguration resolves for the running process, so the wizard's save
            // and the later reload and restore all use one file.
            string configPath = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).FilePath;
            bool existed = File.Exists(configPath);
            // The exact bytes are kept so the finally block can write the file back unchanged;
            // when no file existed it is deleted there instead.
            byte[] original = existed ? File.ReadAllBytes(configPath) : null;
            List<string> boxes = new List<string>();
            FrmConfigurationWizzard wizard = new FrmConfigurationWizzard();
            // A System.Windows.Forms.Timer ticks on the UI thread, so it keeps firing inside the
            // modal loops of ShowDialog and of any message box, which is how boxes get answered
            // while the test is blocked.
            Timer timer = new Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms)
                {
                    // Matched by the runtime type's name; only one box is handled per tick, and a
                    // second box waits for the next tick.
                    if (form.GetType().Name == "MessageBoxForm")
                    {
                        boxes.Add(form.Text);
                        form.DialogResult = DialogResult.OK;
                        return;
                    }
                }
            };
            // Shown is raised once the dialog is up inside its modal loop, so the clicks below act
            // on a live wizard.
            wizard.Shown += delegate
            {
                FillServerPages(wizard);
                ((CheckBox)Find(wizard, "checkBoxSameServer")).Checked = true;
                // The Next counts here and after the printer choice follow the wizard's page
                // order; a changed order puts the following Set or Finish on the wrong page.
                Next(wizard);
                Next(wizard);
                Set(wizard, "cboPOSPrinter", "WizardTestPOS");
                Next(wizard);
                Next(wizard);
                ((Button)Find(wizard, "btnFinish")).PerformClick();
                // If Finish left the wizard open, closing it still ends ShowDialog, so the asserts
                // run instead of the test hanging.
                if (wizard.Visible) wizard.Close();
            };
            try
            {
                timer.Start();
                wizard.ShowDialog();
                timer.Stop();
                // Any box raised during the run fails the test; boxes holds their captions.
                Assert.Empty(boxes);
                Assert.Equal(DialogResult.OK, wizard.DialogResult);

                // Reading the written file back into AppConfig.Instance lets the asserts compare
                // it with the values typed into the pages.
                Assert.True(AppConfig.Instance.LoadSettings(configPath));
                Assert.Equal("127.0.0.1,1433", AppConfig.Instance.DatabaseServer);
                Assert.Equal("RetailPos1", AppConfig.Instance.DatabasePassowrd);
                Assert.Equal(8080, AppConfig.Instance.WebServerPort);
                Assert.Equal("WizardTestPOS", AppConfig.Instance.POSPrinter);
            }
            finally
            {
                timer.Dispose();
                if (existed) File.WriteAllBytes(configPath, original);
                else File.Delete(configPath);
                // The shared AppConfig.Instance is loaded again after the file is put back, so
                // later code in the process does not see the wizard's values.
                AppConfig.Instance.LoadSettings();
            }
        }

        // The registration of the web server page (the stores of the account at the head office) reaches the
        // head office's exchange server, whose licence read refuses it: the wizard shows that refusal.
        [Fact]
        public void StoreRegistrationEndsInTheLicenceRefusal()
        {
            List<string> boxes = new List<string>();
            FrmConfigurationWizzard wizard = new FrmConfigurationWizzard();
            Timer timer = new Timer();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms)
                {
                    if (form.GetType().Name == "MessageBoxForm")
                    {
                        // Here the box's message text is read from its non-public msgbox_text
                        // field rather than its caption.
                        boxes.Add((string)form.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(form));
                        form.DialogResult = DialogResult.OK;
                        return;
                    }
                }
            };
            wizard.Shown += delegate
            {
                FillServerPages(wizard);
                Set(wizard, "txtSysUserName", "demo");
                Set(wizard, "txtSysPasword", "demo");
                ((Button)Find(wizard, "btnSelStore")).PerformClick();
                wizard.Close();
            };
            timer.Start();
            wizard.ShowDialog();
            timer.Dispose();
            // Array equality checks count and order: exactly one box, with this text.
            Assert.Equal(new[] { "未找到加密狗监听服务。" }, boxes.ToArray());
        }

        private static Control Find(Form wizard, string name)
        {
            // Searching all children reaches controls nested in panels; [0] throws when no control
            // has the name, failing the test on a renamed control.
            return wizard.Controls.Find(name, true)[0];
        }

        private static void Set(Form wizard, string name, string text)
        {
            Find(wizard, name).Text = text;
        }

        /// <summary>The database page with this machine's stand-in and its login, then the head office's address.</summary>
        private static void FillServerPages(FrmConfigurationWizzard wizard)
        {
                // The first Next leaves the opening page; SSPI is unticked before the SQL login
                // fields are filled.
                Next(wizard);
                ((CheckBox)Find(wizard, "checkBoxSSPI")).Checked = false;
                Set(wizard, "txtDatabaseServer", "127.0.0.1,1433");
                Set(wizard, "txtDatabaseName", "RetailStore");
                Set(wizard, "txtDatabaseUserName", "sa");
                Set(wizard, "txtDatabasePassword", "RetailPos1");
                // The second Next moves on to the head office's web server address and port.
                Next(wizard);
                Set(wizard, "txtWebServerAddress", "127.0.0.1");
                Set(wizard, "txtWebServerPort", "8080");
        }

        private static void Next(Form wizard)
        {
            ((Button)Find(wizard, "btnNext")).PerformClick();
        }
    }
}
