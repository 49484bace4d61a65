/*
 * Writes one tagged entry before frmLogging is built and one after it, then clicks the refresh
 * menu item and checks that the later entry is listed above the earlier one.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Utility;
using Xunit;

namespace UFIDA.Retail.Management.Tests
{
    /// <summary>系统日志 (frmLogging): the entries the program's Logger writes are listed, newest first, and 刷新 reads them again.</summary>
    public class LoggingTests
    {
        [Fact]
        public void LoggedEntriesAreListedNewestFirst()
        {
            string message = "日志测试 " + Guid.NewGuid();
            Logger.WriteLine(message + " 1");
            // Answers any message box the form opens, so the test cannot hang on one.
            using (new Dialogs())
            using (frmLogging log = new frmLogging())
            {
                // Written after the form has loaded, so it can only appear if refresh reads the
                // log again.
                Logger.WriteLine(message + " 2");
                Dialogs.Field<ToolStripMenuItem>(log, "cm_Menu_Refresh").PerformClick();
                ListView list = Dialogs.Field<ListView>(log, "listLog");
                Assert.Equal(message + " 2", list.Items[0].SubItems[2].Text);
                Assert.Equal(message + " 1", list.Items[1].SubItems[2].Text);
            }
        }
    }
}
